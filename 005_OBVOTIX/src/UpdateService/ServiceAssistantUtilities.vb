Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace UpdateService
''' <summary>
''' Provides functionality to control and enumerate the OBVOTIX Service Assistant (notification area tray)
''' helper process, including checking for it in logged-on GUI sessions and stopping its processes.
''' </summary>
Public Class ServiceAssistantUtilities
    ''' <summary>
    ''' Executable name (without .exe) of the OBVOTIX Service Assistant process.
    ''' </summary>
    Public Const ServiceAssistantProcessName As String = "OBVOTIXNotificationArea"

    ' ---------- Interop for WTS (Windows Terminal Services) enumeration ----------
    Private Enum WTS_CONNECTSTATE_CLASS As Integer
        ''' <summary>
        ''' Members must stay in this order: State is marshalled as an integer, so WTSActive must be
        ''' 0 and WTSInit 9, as in the native enumeration.
        ''' </summary>
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum

    ''' <summary>
    ''' The LPStr name field matches the ANSI WTSEnumerateSessions entry point that the default
    ''' DllImport character set binds to.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure WTS_SESSION_INFO
        Public SessionId As Integer
        <MarshalAs(UnmanagedType.LPStr)> Public pWinStationName As String
        Public State As WTS_CONNECTSTATE_CLASS
    End Structure

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSEnumerateSessions(
    hServer As IntPtr,
    Reserved As Integer,
    Version As Integer,
    ByRef ppSessionInfo As IntPtr,
    ByRef pCount As Integer) As Boolean
    End Function

    <DllImport("wtsapi32.dll")>
    Private Shared Sub WTSFreeMemory(pMemory As IntPtr)
    End Sub

    ' ---------- Interop for toolbar button info ----------
    Private Structure TBBUTTONINFO
        Public cbSize As UInteger
        Public dwMask As UInteger
        Public idCommand As Integer
        Public iImage As Integer
        Public fsState As Byte
        Public fsStyle As Byte
        Public cx As UInt16
        Public lParam As IntPtr
        Public pszText As IntPtr
        Public cchText As Integer
    End Structure
    ''' <summary>
    ''' Retrieves the process IDs of all running Service Assistant processes.
    ''' When multiple users are logged in, remote sessions may also host the Service Assistant
    ''' process; those are included as well.
    ''' </summary>
    ''' <returns>A list of Process Ids as found in process properties.</returns>
    Public Shared Function GetServiceAssistantActiveProcessIds() As List(Of String)
        Dim pids As New List(Of String)
        Try
            ' Use WMI to find service assistant processes across all sessions
            Dim ProcessSearcher As New ManagementObjectSearcher($"SELECT ProcessId, SessionId, Name FROM Win32_Process WHERE Name = '{ServiceAssistantProcessName}.exe'")

            ' ProcessId is stored as text; KillServiceAssistantProcesses parses it back and skips
            ' anything that is not a number.
            For Each TargetProcess As ManagementObject In ProcessSearcher.Get()
                pids.Add(CStr(TargetProcess("ProcessId")))
            Next
        Catch ex As Exception
            ' Log the exception if needed
        End Try
        ' Any WMI failure returns an empty list, which callers cannot tell apart from no processes
        ' running.
        Return pids
    End Function
    ''' <summary>
    ''' Detects whether the Service Assistant process has any GUI window in an actively logged-on session.
    ''' Uses WMI to list processes with the configured name and, for positive SessionId values, uses
    ''' Windows Terminal Services APIs to check whether the session is active.
    ''' </summary>
    ''' <returns>True if a GUI process of the Service Assistant exists in an active session; otherwise False.</returns>
    Public Shared Function IsOBVOTIXNotificationAreaRunningWithUI() As Boolean
        Try
            Dim ProcessSearcher As New ManagementObjectSearcher($"SELECT SessionId, Name FROM Win32_Process WHERE Name = '{ServiceAssistantProcessName}.exe'")

            For Each TargetProcess As ManagementObject In ProcessSearcher.Get()
                Dim SessionId As Integer = CInt(TargetProcess("SessionId"))
                Dim ProcessName As String = CStr(TargetProcess("Name"))

                ' Session 0 is the non-interactive services session, so only positive session ids
                ' can have a visible tray icon.
                If SessionId > 0 Then
                    If IsSessionActive(SessionId) Then
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the OBVOTIX Service Assistant process if it is running by name.
    ''' Uses System.Diagnostics.Process.Kill for reliability across sessions.
    ''' </summary>
    ''' <returns>True if the process is not running or every process ended within timeout; otherwise False.</returns>
    Public Shared Function StopServiceAssistant() As Boolean
        Dim Stopped As Boolean = True
        Try
            If IsOBVOTIXNotificationAreaRunning() Then
                For Each AssistantProcess As Process In Process.GetProcessesByName(ServiceAssistantProcessName)
                    Try
                        AssistantProcess.Kill()
                        ' Every process must end; one that already ended counts as stopped.
                        Stopped = AssistantProcess.WaitForExit(60000) AndAlso Stopped
                    Catch ex As Exception
                        ' Log exception
                        Stopped = AssistantProcess.HasExited AndAlso Stopped
                    End Try
                Next
            Else
                ' Not running
                Stopped = True
            End If
            Return Stopped
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Kills all running Service Assistant processes found through WMI.
    ''' </summary>
    Public Shared Sub KillServiceAssistantProcesses()
        Dim processId As Integer
        Try
            ' Get active Service Assistant Process Ids
            Dim ServiceAssistantActiveProcessIds As List(Of String) = GetServiceAssistantActiveProcessIds()

            For Each idStr In ServiceAssistantActiveProcessIds
                If Integer.TryParse(idStr, processId) Then
                    Try
                        Dim proc As Process = System.Diagnostics.Process.GetProcessById(processId)
                        proc.Kill()
                        ' A timeout after 30 seconds is not reported; GetProcessById throws if the
                        ' process already exited, and the catch lets the loop go on.
                        proc.WaitForExit(30000)
                    Catch ex As Exception
                        ' Optionally log the exception, but do not rethrow
                    End Try
                End If
            Next
        Catch ex As Exception
            ' Optionally log the exception, but do not rethrow
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether a Service Assistant process is running, regardless of session state.
    ''' </summary>
    ''' <returns>
    ''' True when at least one Service Assistant process is running; otherwise False.
    ''' Exceptions are caught and treated as not running (False).
    ''' </returns>
    Public Shared Function IsOBVOTIXNotificationAreaRunning() As Boolean
        Try
            ' Any failure reads as not running.
            Return (Process.GetProcessesByName(ServiceAssistantProcessName).Length > 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Determines whether a Windows Terminal Services session is currently active.
    ''' </summary>
    ''' <param name="SessionId">The session identifier to check.</param>
    ''' <returns>True if the session is active; otherwise False.</returns>
    Private Shared Function IsSessionActive(SessionId As Integer) As Boolean
        Dim SessionInfoBuffer As IntPtr = IntPtr.Zero
        Dim Count As Integer = 0
        Try
            ' A zero server handle means the local machine, and Version must be 1.
            If WTSEnumerateSessions(IntPtr.Zero, 0, 1, SessionInfoBuffer, Count) Then
                Dim SessionInfoSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
                Dim Current As IntPtr = SessionInfoBuffer
                For i = 0 To Count - 1
                    Dim Info As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(Current, GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                    If Info.SessionId = SessionId AndAlso Info.State = WTS_CONNECTSTATE_CLASS.WTSActive Then
                        Return True
                    End If
                    ' Entries form one contiguous array, so each step advances by the marshalled
                    ' size of one entry.
                    Current = IntPtr.Add(Current, SessionInfoSize)
                Next
            End If
        Catch ex As Exception
            ' ignore and fallback
        Finally
            ' Freeing in Finally releases the buffer even when the loop returns True early.
            If SessionInfoBuffer <> IntPtr.Zero Then WTSFreeMemory(SessionInfoBuffer)
        End Try
        Return False
    End Function
End Class
End Namespace
