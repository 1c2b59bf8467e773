''' <summary>
''' Tests WindowManager against live DesktopWindow forms. Open shows a window and uses Pump to wait
''' until a title lookup finds it, and each test then works on that window through its handle. Pump
''' keeps this thread's message loop turning so posted messages and closes get processed.
''' </summary>
Public Class WindowManagerTests

    Private wm As New WindowManager

    ''' <summary>
    ''' Pumps messages in 20 ms steps until done is true or 10 seconds pass, then returns done's
    ''' final value, so a timeout shows as False.
    ''' </summary>
    Private Shared Function Pump(ByVal done As Func(Of Boolean)) As Boolean
        Dim last As DateTime = DateTime.Now.AddSeconds(10)
        While Not done() AndAlso DateTime.Now < last
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return done()
    End Function

    ' A shown window, once the X server has it.
    Private Function Open(ByVal title As String) As DesktopWindow
        Dim w As New DesktopWindow(300, 200, "testwin", title, False)
        w.Show()
        Pump(Function() wm.GetWindowHandle("NULL", title) <> 0)
        Return w
    End Function

    <Fact>
    Public Sub PostedCloseIsCancelledOnceThenCloses()
        Dim w As DesktopWindow = Open("close test")
        Dim closings As Integer = 0
        AddHandler w.Closing, Sub(s, e)
                                  closings += 1
                                  If closings = 1 Then w.CancelClose()
                              End Sub
        Assert.True(wm.PostMessageToWindow("close test", &H10, 0, 0))
        Assert.True(Pump(Function() closings = 1))
        ' Lets the cancelled close finish before checking that the form is still visible.
        Application.DoEvents()
        Assert.True(w.Form.Visible)
        Assert.True(wm.PostMessageToWindow("close test", &H10, 0, 0))
        Assert.True(Pump(Function() w.Form.IsDisposed))
        Assert.Equal(2, closings)
    End Sub

    <Fact>
    Public Sub WindowTextIsCutAtStrLenLessOne()
        Using w As DesktopWindow = Open("abcdefgh")
            Dim hWnd As Integer = wm.GetWindowHandle("NULL", "abcdefgh")
            ' A buffer of 5 holds 4 characters plus the terminator, so the 8-character title comes
            ' back as abcd.
            Assert.Equal("abcd", wm.GetWindowText(hWnd, 5))
            Assert.Equal("abcdefgh", wm.GetWindowText(hWnd, 256))
        End Using
    End Sub

    <Fact>
    Public Sub RectOfAWindowPlacedBySetWindowPos()
        Using w As DesktopWindow = Open("rect test")
            Dim hWnd As Integer = wm.GetWindowHandle("NULL", "rect test")
            Assert.Equal(1, wm.SetWindowPos(hWnd, 0, 100, 50, 250, 120, 4))
            ' Flag 4 keeps the Z order; a 250 by 120 window at 100,50 gives right 100+250=350 and
            ' bottom 50+120=170.
            Assert.Equal({100, 50, 350, 170}, wm.GetWindowRect(hWnd))
        End Using
    End Sub

    <Fact>
    Public Sub NullClassOrTitleMatchesAny()
        Using w As DesktopWindow = Open("null test")
            Dim hWnd As Integer = wm.GetWindowHandle("NULL", "null test")
            Assert.NotEqual(0, hWnd)
            Assert.Equal(hWnd, wm.GetWindowHandle(wm.GetClassName(hWnd, 64), "null test"))
            ' Both arguments are NULL in some case, so any top-level window matches.
            Assert.NotEqual(0, wm.GetWindowHandle("null", "NULL"))
            Assert.Equal(0, wm.GetWindowHandle("NULL", "no such window"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessesAreListedWholeUnknownHasNoHandleAndTicksRise()
        Dim names() As String = wm.GetProcesses()
        Assert.Contains(Process.GetCurrentProcess().ProcessName, names)
        Assert.DoesNotContain(Nothing, names)
        Assert.Equal(0, wm.GetProcessHandle("no-such-process"))
        Dim ticks As Integer = wm.GetTickCount()
        Threading.Thread.Sleep(100)
        Assert.InRange(wm.GetTickCount() - ticks, 90, 5000)
    End Sub

End Class
