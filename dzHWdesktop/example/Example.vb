' Opens a window with a menu, finds it by its title, prints its values, renames it and closes it
' with WM_CLOSE: the first close is cancelled, the second ends the program.
Module Example

    Const WM_CLOSE = &H10

    ''' <summary>
    ''' WithEvents lets win_Closing below handle this window's Closing event, and False leaves the
    ''' form a plain window rather than an MDI container.
    ''' </summary>
    Private WithEvents win As New DesktopWindow(320, 240, "example", "dzHWdesktop example", False)
    Private wm As New WindowManager
    ''' <summary>
    ''' Counts Closing events; Tick reads it to inspect and rename the window only once, and
    ''' win_Closing uses it to cancel just the first close.
    ''' </summary>
    Private closes As Integer = 0

    Sub Main()
        win.MainMenuStart()
        win.ItemMenuStart("File")
        win.AddMenuItem("Quit")
        win.ItemMenuEnd()
        win.MainMenuEnd()
        win.Left = 40
        win.Top = 30
        Dim timer As New Timer
        timer.Interval = 500
        AddHandler timer.Tick, AddressOf Tick
        ' Started before Run because Run blocks, so the 500 ms ticks arrive while the window's
        ' message loop is running.
        timer.Start()
        win.Run()
        Console.WriteLine("closed after " & closes & " close requests")
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        If closes = 0 Then
            Dim hWnd As Integer = wm.GetWindowHandle("NULL", "dzHWdesktop example")
            Console.WriteLine("handle: " & hWnd)
            Console.WriteLine("class: " & wm.GetClassName(hWnd, 256))
            Console.WriteLine("text: " & wm.GetWindowText(hWnd, 256))
            Dim rect() As Integer = wm.GetWindowRect(hWnd)
            Console.WriteLine("rect: left " & rect(0) & ", top " & rect(1) & ", right " & rect(2) & ", bottom " & rect(3))
            wm.SetWindowText(hWnd, "renamed example")
            Console.WriteLine("renamed: " & wm.GetWindowText(hWnd, 256))
        End If
        ' Runs on every tick and finds the window by its new title; the second close is not
        ' cancelled, so the form closes and Run returns.
        Console.WriteLine("WM_CLOSE posted: " & wm.PostMessageToWindow("renamed example", WM_CLOSE, 0, 0))
    End Sub

    Private Sub win_Closing(ByVal sender As Object, ByVal e As EventArgs) Handles win.Closing
        closes += 1
        If closes = 1 Then
            win.CancelClose()
            Console.WriteLine("first close cancelled")
        End If
    End Sub

End Module
