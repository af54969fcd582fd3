Imports System.Runtime.InteropServices
Imports System.Text

Namespace UpdateService
''' <summary>
''' Provides functionality to enumerate, minimize, restore, and close windows
''' belonging to a specific process.
''' </summary>
Public Class ProcessWindowViewer
    ''' <summary>
    ''' Collection of windows discovered for the target process.
    ''' </summary>
    Private _Windows As List(Of WindowInfo)
    ''' <summary>
    ''' The same list instance is kept for the object's lifetime; RefreshWindows clears and refills
    ''' it in place, so a held reference sees new results.
    ''' </summary>
    Public ReadOnly Property Windows As List(Of WindowInfo)
        Get
            Return _Windows
        End Get
    End Property
    ''' <summary>
    ''' Target process name (for enumerating windows).
    ''' </summary>
    Private PropertyVarProcessName As String
    Public Property ProcessName As String
        Get
            Return PropertyVarProcessName
        End Get
        Set(ByVal value As String)
            PropertyVarProcessName = value
        End Set
    End Property
    ''' <summary>
    ''' Runtime handle of the target process (only set if the Process overload was used).
    ''' </summary>
    Private GalProcess As Process
    ''' <summary>
    ''' Win32 PID to filter EnumWindows results.
    ''' </summary>
    Private TargetPID As Integer

    ' -------- Constants --------
    Private Const SW_MINIMIZE As Integer = 6
    ''' <summary>
    ''' Standard Win32 values: SW_MINIMIZE 6, SW_RESTORE 9, WM_CLOSE 0x10.
    ''' </summary>
    Private Const SW_RESTORE As Integer = 9
    Private Const WM_CLOSE As UInt32 = &H10UI

    ' -------- Win32 API --------

    ''' <summary>
    ''' Enumerates all top-level windows on the screen.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function EnumWindows(
        lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Retrieves the identifier of the thread that created the specified window and,
    ''' optionally, the identifier of the process that created the window.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowThreadProcessId(
        hWnd As IntPtr, ByRef lpdwProcessId As Integer) As UInt32
    End Function

    ''' <summary>
    ''' Determines whether the specified window is visible.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Retrieves the text of the specified window's title bar, if the window has one.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function GetWindowText(
        hWnd As IntPtr, lpString As StringBuilder, nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Shows or hides the window according to nCmdShow.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Places (posts) a message in the message queue associated with the thread that
    ''' created the specified window and returns without waiting for the thread to process
    ''' the message.
    ''' Note: WM_CLOSE is delivered to windows that respect the close action; the window
    ''' may still veto closing (MessageBox or close-prevention).
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function PostMessage(
        hWnd As IntPtr, Msg As UInt32, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Determines whether the specified window handle identifies an existing window.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    ' -------- Delegates --------

    ''' <summary>
    ''' Delegate used with EnumWindows to receive each window handle.
    ''' </summary>
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Enumerates windows belonging to the target process, populates <see cref="Windows"/>,
    ''' including only visible windows that have a non-empty title.
    ''' </summary>
    Public Sub RefreshWindows()
        ' Clearing first drops windows that closed since the last refresh, so the list holds only
        ' this enumeration's results.
        Windows.Clear()

        ' EnumWindows visits top-level windows only, so child controls never appear; the callback
        ' returns True on every path to keep enumeration going.
        EnumWindows(Function(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
                        ' Minimal holder for the window's process id
                        Dim PID As Integer = 0

                        ' Buffer that will receive the window title
                        Dim TitleValue As New StringBuilder(256)

                        ' Resulting title string (captured after GetWindowText fills the buffer)
                        Dim Title As String = TitleValue.ToString

                        ' Ignore windows that aren't currently visible
                        If Not IsWindowVisible(hWnd) Then
                            Return True
                        End If

                        ' Discover the owning process
                        PID = 0
                        ' The owning PID arrives through the ByRef argument; the returned thread
                        ' id is ignored. A TargetPID of 0 matches nothing, so the list stays
                        ' empty.
                        GetWindowThreadProcessId(hWnd, PID)

                        ' Match by PID only
                        If Me.TargetPID > 0 AndAlso PID = Me.TargetPID Then
                            ' Retrieve the window title into the buffer
                            TitleValue = New StringBuilder(256)
                            ' The 256-character buffer includes the terminating null, so titles
                            ' longer than 255 characters come back truncated.
                            GetWindowText(hWnd, TitleValue, TitleValue.Capacity)

                            ' Convert the buffer to the title string
                            Title = TitleValue.ToString
                            ' Track non-empty-titled top-level windows of target process
                            If Not String.IsNullOrWhiteSpace(Title) Then
                                Windows.Add(New WindowInfo(Title, hWnd, PID))
                            End If
                        End If
                        Return True ' continue enumeration
                    End Function, IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Minimizes the window (does not terminate the application).
    ''' </summary>
    ''' <param name="window">Window to minimize.</param>
    ''' <returns>True on success.</returns>
    Public Function MinimizeWindow(ByVal window As WindowInfo) As Boolean
        ' ShowWindow's result reports whether the window was visible before the call, not whether
        ' the command took effect.
        Return ShowWindow(window.Handle, SW_MINIMIZE)
    End Function

    ''' <summary>
    ''' Restores a minimized window.
    ''' </summary>
    ''' <param name="window">Window to restore.</param>
    ''' <returns>True on success.</returns>
    Public Function RestoreWindow(ByVal window As WindowInfo) As Boolean
        Return ShowWindow(window.Handle, SW_RESTORE)
    End Function

    ''' <summary>
    ''' Sends WM_CLOSE to the target window handle to request a close action.
    ''' Application may prompt the user, cancel, or close asynchronously.
    ''' </summary>
    ''' <param name="window">Window to close.</param>
    ''' <returns>
    ''' True if the window no longer exists within the timeout; False otherwise.
    ''' </returns>
    Public Function CloseWindow(ByVal window As WindowInfo) As Boolean
        ' Send the close request
        If Not PostMessage(window.Handle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero) Then
            ' PostMessage returns without waiting, so False here only means the message could not
            ' be queued, for example because the handle no longer exists.
            Return False
        End If
        ' Poll until window disappears. Timeout ~3 seconds.
        Dim Sw As New Stopwatch()
        ' Checks at least once, then every 100 ms for up to 3000 ms, about 30 checks; the window
        ' may still close after False is returned.
        Sw.Start()
        Do
            If Not IsWindow(window.Handle) Then
                Return True
            End If
            Threading.Thread.Sleep(100)
        Loop While Sw.ElapsedMilliseconds < 3000
        Return False
    End Function
    ''' <summary>
    ''' Creates a ProcessWindowViewer for the first process instance matching processName.
    ''' </summary>
    ''' <param name="processName">Process name without “.exe”.</param>
    ''' <remarks>
    ''' If you already have a runtime Process handle, prefer the overload that accepts
    ''' the Process object to avoid enumerating processes by name.
    ''' </remarks>
    Public Sub New(ByVal processName As String)
        Me.ProcessName = processName
        ' With no matching process FirstOrDefault yields 0, and with several instances only the
        ' first one returned is targeted.
        Me.TargetPID = Diagnostics.Process.GetProcessesByName(processName).Select(Function(p) p.Id).FirstOrDefault
        Me._Windows = New List(Of WindowInfo)
    End Sub

    ''' <summary>
    ''' Creates a ProcessWindowViewer for a specific Process runtime handle.
    ''' </summary>
    ''' <param name="GalProgramProcess">Process to track (runtime handle).</param>
    Public Sub New(ByVal GalProgramProcess As Process)
        Me.GalProcess = GalProgramProcess
        Me.TargetPID = GalProgramProcess.Id
        Me._Windows = New List(Of WindowInfo)
    End Sub
End Class
End Namespace
