' Wraps Win32 user32 and kernel32 calls so callers can find, inspect, move, reparent, show and
' message windows using plain Integer handles, and can also query processes, module handles, power
' status and tick count, or play a system beep. Each public wrapper turns its Integer handle into
' an IntPtr before the native call and turns IntPtr results back with ToInt32, so handles travel
' as 32-bit integers throughout. Name lookups go through FindWindow, and GetWindowHandle and
' GetModuleHandle accept the text "NULL", in any case, to mean a null argument. To walk windows,
' call GetWindowFirst, then GetWindowNext on each returned handle until it gives 0, and use
' GetWindowChild to descend a level. The class has no fields, so no state carries between calls.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class WindowManager
    Implements IDisposable

#Region "Win32API Declarations"

    ''''''''''''''' WIN32 function aliases & other consts regarding to Win32.

    'Const defs:[?]
    Const FILE_DEVICE_HAL = &H101
    Const METHOD_BUFFERED = &H0
    Const FILE_ANY_ACCESS = &H0

    'MessageBox params...:
    Const MB_ICONASTERISK = &H40
    ''' <summary>
    ''' These MB_ values are also the sound types MessageBeep accepts, and MB_OK (0) plays the
    ''' default sound.
    ''' </summary>
    Const MB_ICONEXCLAMATION = &H30
    Const MB_ICONHAND = &H10
    Const MB_ICONQUESTION = &H20
    Const MB_OK = &H0

#Region "window framework APIs"

    ''' <summary>
    ''' These are GetWindow commands: GetWindowFirst, GetWindowNext and GetWindowChild pass FIRST,
    ''' NEXT and CHILD.
    ''' </summary>
    Const GW_HWNDFIRST = 0
    Const GW_HWNDLAST = 1
    Const GW_HWNDNEXT = 2
    Const GW_HWNDPREV = 3
    Const GW_OWNER = 4
    Const GW_CHILD = 5

    ''' <summary>
    ''' Posting this message through PostMessageToWindow asks the target window to close, and the
    ''' window may still refuse.
    ''' </summary>
    Const WM_CLOSE = &H10

    'User32
    Private Declare Function dzSetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    ''' <summary>
    ''' hWndInsertAfter is typed Integer so that special z-order values such as -1 can be passed as
    ''' plain numbers.
    ''' </summary>
    Private Declare Function dzSetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function dzGetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer

    Private Declare Function dzGetParent Lib "user32" Alias "GetParent" (ByVal hWnd As IntPtr) As IntPtr

    Private Declare Function dzSetParent Lib "user32" Alias "SetParent" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Private Declare Function dzIsWindow Lib "user32" Alias "IsWindow" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function dzIsWindowVisible Lib "user32" Alias "IsWindowVisible" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Function GetActiveWindow Lib "user32" Alias "GetActiveWindow" () As IntPtr
    Private Declare Function dzShowWindow Lib "user32" Alias "ShowWindow" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Integer

    Private Declare Function dzPostMessage Lib "USER32.DLL" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

#End Region

#Region "get window text & class"

    ''' <summary>
    ''' The A entry points marshal strings as ANSI, and the StringBuilder's capacity must be at
    ''' least cch so the native write fits.
    ''' </summary>
    Private Declare Function dzGetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Integer) As Integer ' Get the text caption of given window.
    Private Declare Function dzSetWindowText Lib "user32" Alias "SetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As String) As Integer ' Set text caption of given window.
    Private Declare Function dzGetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer ' Get theclass of given window.

    ''' <summary>
    ''' Sequential layout keeps the four fields in Win32 RECT order, so dzGetWindowRect can fill the
    ''' structure through ByRef.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
   Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' GetWindow is declared to return Integer, so the enumeration wrappers can return its result
    ''' with no ToInt32 conversion.
    ''' </summary>
    Private Declare Function dzGetWindow Lib "user32" Alias "GetWindow" (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As Integer
    Private Declare Function dzGetWindowRect Lib "user32" Alias "GetWindowRect" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Integer

    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As IntPtr, ByVal hWnd2 As IntPtr, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr

    ''' <summary>
    ''' With SetLastError set, Marshal.GetLastWin32Error is meaningful after the call, and a result
    ''' of zero means no window on this thread has mouse capture.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetCapture", SetLastError:=True)> _
    Public Shared Function GetCapture() As IntPtr
    End Function

#End Region

#Region "proc & module tools"
    ' Get the handle of given module.

    Private Declare Function dzGetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpModuleName As String) As IntPtr

#End Region

#Region "msgbox & beep"
    ' Emit diff. sys. sounds.
    Private Declare Function dzMessageBeep Lib "user32" Alias "MessageBeep" (ByVal wType As Integer) As Integer

    ' Retrieves the number of milliseconds that have elapsed since the system was started...:

    Private Declare Function dzGetTickCount Lib "kernel32" Alias "GetTickCount" () As Integer

#End Region

#Region "system power state"

    ''' <summary>
    ''' Field order and sizes follow SYSTEM_POWER_STATUS: four bytes, then two 32-bit counts of
    ''' seconds.
    ''' </summary>
    Protected Friend Structure PowerStatus
        Dim AcLineStatus As Byte
        Dim BatteryFlag As Byte

        Dim BatteryLifePercent As Byte
        Dim Reserved1 As Byte

        Dim BatteryLifeTime As Integer
        Dim BatteryFullLifeTime As Integer
    End Structure
    ''' <summary>
    ''' ByRef lets the native call fill the caller's structure in place.
    ''' </summary>
    Private Declare Function GetSystemPowerStatus Lib "kernel32" (ByRef ps As PowerStatus) As Boolean


    ''' <summary>
    ''' Passing Nothing for either argument sends a null pointer, which matches any class or any
    ''' title.
    ''' </summary>
    Private Declare Function FindWindow Lib "USER32.DLL" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Function PostMessage Lib "USER32.DLL" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

#End Region

    ''' <summary>
    ''' Returns nonzero only when the window was actually brought to the foreground.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer

#End Region
    ''' <summary>
    ''' Any exception from LoadFrom, such as a missing file or a bad image, gives False. The
    ''' Assembly object is not kept, so the call only reports whether loading succeeded.
    ''' </summary>
    Private Function LoadAssembly(ByVal AssemblyName As String) As Boolean
        Try
            System.Reflection.Assembly.LoadFrom(AssemblyName)
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function
#Region "window functions"

    Public Function GetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer
        Return dzGetWindowLong(New IntPtr(hWnd), nIndex)
    End Function

    '' Changes an attribute of the specified window... even resizes and repositions it...
    Public Function SetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
        ' Returns the attribute's previous value, and 0 can mean either failure or a previous
        ' value of zero.
        Return dzSetWindowLong(New IntPtr(hWnd), nIndex, dwNewLong)
    End Function

    Public Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        Return dzSetWindowPos(New IntPtr(hwnd), hWndInsertAfter, x, y, cx, cy, wFlags)
    End Function

    ''' <summary>
    ''' Returns 0 when the window has no parent or owner, or when the handle is not valid.
    ''' </summary>
    Public Function GetParent(ByVal hWnd As Integer) As Integer
        Return dzGetParent(New IntPtr(hWnd)).ToInt32
    End Function

    Public Function SetParent(ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
        ' Returns the previous parent's handle, or 0 on failure.
        Return dzSetParent(New IntPtr(hWndChild), New IntPtr(hWndNewParent)).ToInt32
    End Function

    Public Function IsWindow(ByVal hWnd As Integer) As Boolean
        Return dzIsWindow(New IntPtr(hWnd))
    End Function

    ''' <summary>
    ''' Reports the visible style bit of the window and of its ancestors, so it can be True for a
    ''' window that is covered.
    ''' </summary>
    Public Function IsWindowVisible(ByVal hWnd As Integer) As Boolean
        Return dzIsWindowVisible(New IntPtr(hWnd))
    End Function

    ''' <summary>
    ''' Names are matched without regard to case. The first match wins, and 0 means no process has
    ''' that name. An exception from reading Handle is not caught here.
    ''' The handle stays open for the caller once the Process object is gone.
    ''' </summary>
    Public Function GetProcessHandle(ByVal ProcessName As String) As Integer
        Dim pArray() As Process = Process.GetProcesses
        For Each Proce As Process In pArray
            If String.Compare(Proce.ProcessName, ProcessName, True) = 0 Then
                Dim hProcess As Integer = Proce.Handle.ToInt32
                ' Marking the SafeHandle invalid stops its release from closing the handle, which
                ' is what keeps hProcess usable after the Process object is gone.
                Proce.SafeHandle.SetHandleAsInvalid()
                Return hProcess
            End If
        Next
        Return 0
    End Function

    Public Function GetProcesses() As String()
        Dim pArray() As Process = Process.GetProcesses
        ' GetUpperBound gives the last index, so three processes give bound 2 and three slots. An
        ' empty snapshot gives -1, which makes an empty array.
        Dim Process_Names(pArray.GetUpperBound(0)) As String
        Dim j As Integer = 0
        For Each Proce As Process In pArray
            Process_Names(j) = Proce.ProcessName
            j += 1
        Next
        Return Process_Names

    End Function

    Public Function KillProcess(ByVal ProcessName As String)
        Dim Process_ As Process
        ' Matches the process name without its extension and kills every match. No match does
        ' nothing, and exceptions from Kill reach the caller.
        For Each Process_ In Process.GetProcessesByName(ProcessName)
            Process_.Kill()
        Next
    End Function

    Public Function GetModuleHandle(ByVal ModuleName As String) As Integer
        Dim mn As String
        ' With a null name, GetModuleHandle returns the handle of the calling process's own
        ' executable module.
        If ModuleName.ToUpper = "NULL" Then
            mn = Nothing
        Else
            mn = ModuleName
        End If
        Return dzGetModuleHandle(mn).ToInt32
    End Function

    Public Function GetActiveWindowHandle() As Integer
        ' Only windows attached to the calling thread's message queue count, and the result is 0
        ' otherwise.
        Return GetActiveWindow.ToInt32
    End Function

    Public Function GetWindowHandle(ByVal ClassName As String, ByVal WindowName As String) As Integer
        Dim cn As String
        ' For example, ("NULL", "Settings") searches by title alone. FindWindow looks only at
        ' top-level windows and returns 0 when none matches.
        If ClassName.ToUpper = "NULL" Then
            cn = Nothing
        Else
            cn = ClassName
        End If
        Dim wn As String
        If WindowName.ToUpper = "NULL" Then
            wn = Nothing
        Else
            wn = WindowName
        End If

        Return (FindWindow(cn, wn)).ToInt32
    End Function

    Public Function GetClassName(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        ' The API writes at most StrLen-1 characters plus a terminator, so a StrLen of 5 and an
        ' 8-character class name return the first 4 characters.
        Dim sb As New StringBuilder("", StrLen)
        dzGetClassName(New IntPtr(hWnd), sb, StrLen)
        Return sb.ToString
    End Function

    Public Function GetWindowText(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        Dim sb As New StringBuilder("", StrLen)
        ' Truncates in the same way as GetClassName, and a window with no caption gives an empty
        ' string.
        dzGetWindowText(New IntPtr(hWnd), sb, StrLen)
        Return sb.ToString
    End Function

    Public Function SetWindowText(ByVal hWnd As Integer, ByVal WindowText As String) As String
        ' The native result is nonzero on success and zero on failure, and it reaches the caller
        ' as text such as "1" or "0".
        Return dzSetWindowText(New IntPtr(hWnd), WindowText)
    End Function

    Public Function GetWindowFirst(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_HWNDFIRST)
    End Function

    Public Function GetWindowNext(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_HWNDNEXT)
    End Function

    Public Function GetWindowChild(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_CHILD)
    End Function

    Public Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Try
            ' New IntPtr matches the IntPtr Declare exactly, so overload resolution calls the
            ' native PostMessage rather than this method.
            Return PostMessage(New IntPtr(hWnd), wMsg, wParam, lParam)
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function ShowWindow(ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
        ' Returns nonzero if the window was visible before the call, whatever nCmdShow requests.
        Return dzShowWindow(New IntPtr(hWnd), nCmdShow)
    End Function

    Public Function GetWindowRect(ByVal hWnd As Integer) As Integer()
        Dim o() As Integer
        Dim windowRect As New RECT
        ' Coordinates are in screen pixels. If the call fails, the new RECT keeps its zero fields.
        dzGetWindowRect(New IntPtr(hWnd), windowRect)
        ' The result is ordered Left, Top, Right, Bottom, so width is o(2)-o(0). For example, Left
        ' 100 and Right 740 give a width of 640.
        ReDim o(3)
        o(0) = windowRect.Left
        o(1) = windowRect.Top
        o(2) = windowRect.Right
        o(3) = windowRect.Bottom
        Return o
    End Function

    Private Sub SendKeys(ByVal keys As String)

    End Sub

    Public Function BringWindowToFront(ByVal WindowName As String) As Boolean
        Try
            ' Needs an exact, whole-title match, and FindWindow returns the first such window it
            ' finds.
            Dim hWnd As IntPtr = FindWindow(Nothing, WindowName)
            If (hWnd.Equals(IntPtr.Zero)) Then Return False
            ' The system may refuse to change the foreground window, and that refusal also gives
            ' False.
            Return SetForegroundWindow(hWnd) <> 0
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function BringWindowToFrontC(ByVal ClassName As String) As Boolean
        Try
            ' Same flow as BringWindowToFront, but the window is matched by class name alone.
            Dim hWnd As IntPtr = FindWindow(ClassName, Nothing)
            If (hWnd.Equals(IntPtr.Zero)) Then Return False
            Return SetForegroundWindow(hWnd) <> 0
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function PostMessageToWindow(ByVal WindowName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

        Try
            Dim hWnd As IntPtr = FindWindow(Nothing, WindowName)
            If (hWnd.Equals(IntPtr.Zero)) Then Return False
            ' PostMessage queues the message and returns at once, so True means only that the
            ' message was queued, not that it was handled.
            Return PostMessage(hWnd, wMsg, wParam, lParam)
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Function PostMessageToWindowC(ByVal ClassName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

        Try
            ' Finds the target by class name alone, and the first match receives the message.
            Dim hWnd As IntPtr = FindWindow(ClassName, Nothing)
            If (hWnd.Equals(IntPtr.Zero)) Then Return False
            Return PostMessage(hWnd, wMsg, wParam, lParam)
        Catch e As Exception
            Return False
        End Try
    End Function

#End Region

#Region "control processing"
    Private Function PostMessageToControl(ByVal ctl As Control, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Try
            Return False
        Catch e As Exception
            Return False
        End Try
    End Function

#End Region

#Region "input panel handling"
    Public Property InputPanel() As Boolean
        Get
            Dim inputPanelEnabled As Boolean = False
            Return inputPanelEnabled
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

#End Region

    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer

        ' Packs the device type into bits 16 and up, access into bits 14-15, the function into
        ' bits 2-13 and the method into bits 0-1. For example, &H101, 1, 0, 0 gives &H1010004.
        Return ((DeviceType) << 16) Or ((Access) << 14) Or ((Func) << 2) Or (Method)

    End Function

    Public Function SoftReset() As Integer
        Return 0

    End Function


    Public Function GetACLineStatus() As Integer
        Try
            Dim cps As New PowerStatus
            ' The Boolean result is ignored. On failure the new structure stays zeroed, which
            ' yields 0.
            GetSystemPowerStatus(cps)
            ' Gives 0 for offline, 1 for online and 255 for unknown, and a caught exception also
            ' returns 0.
            Return cps.AcLineStatus
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetBatteryLifePercent() As Integer
        Try
            Dim cps As New PowerStatus
            GetSystemPowerStatus(cps)
            ' Ranges from 0 to 100, with 255 meaning unknown.
            Return cps.BatteryLifePercent
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function MessageBeep(ByVal wType As Integer) As Integer
        Try
            ' Returns nonzero when the sound was queued.
            Return dzMessageBeep(wType)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetTickCount() As Integer
        Try
            ' The count wraps about every 49.7 days, and as a signed Integer it turns negative
            ' after about 24.9 days.
            Return dzGetTickCount()
        Catch ex As Exception
            ' ignore...
        End Try
    End Function

#Region "dispose"

    ''' <summary>
    ''' The class holds no fields, so there is nothing here to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub 'Dispose

#End Region

End Class
