Imports System.Diagnostics
Imports System.Threading
Imports System.Threading.Tasks

Namespace UpdateService

''' <summary>
''' Schedules and tracks machine restart operations using shutdown.exe.
''' </summary>
Public Class MachineRestarter
    Implements IDisposable

    ' ── Events ────────────────────────────────────────────────────────────────
    Public Event RestartInitiated As EventHandler(Of RestartEventArgs)
    Public Event RestartFailed As EventHandler(Of RestartFailedEventArgs)
    Public Event LogMessage As EventHandler(Of LogEventArgs)

    ' ── Private State ─────────────────────────────────────────────────────────
    Private _disposed As Boolean = False

    ' ── Public Properties ─────────────────────────────────────────────────────
    ''' <summary>
    ''' Gets or sets the delay in seconds before restart executes. Default is 0 (immediate).
    ''' </summary>
    Public Property DelaySeconds As Integer = 0

    ''' <summary>
    ''' Gets or sets whether to force-close applications. Default is True.
    ''' </summary>
    Public Property ForceClose As Boolean = True

    ''' <summary>
    ''' Gets or sets the shutdown message to display. Default is standard message.
    ''' </summary>
    Public Property ShutdownMessage As String = "Planned application maintenance"

    ' ── Public Methods ────────────────────────────────────────────────────────

    ''' <summary>Initiates a machine restart via shutdown.exe.</summary>
    Public Function Restart() As Boolean
        ' Runs shutdown.exe synchronously, and both events are raised on the caller's thread.
        Dim result As Boolean
        Dim ex As Exception = Nothing

        ' Try shutdown.exe
        result = TryShutdownCommand(ex)

        If result Then
            RaiseEvent RestartInitiated(Me, New RestartEventArgs("Restart started."))
        Else
            ' Every failing path in TryShutdownCommand sets the exception, so this event always
            ' carries one.
            RaiseEvent RestartFailed(Me, New RestartFailedEventArgs(ex))
        End If

        Return result
    End Function

    ''' <summary>Attempts to abort a pending restart (within the delay window).</summary>
    Public Function AbortShutdown() As Boolean
        Dim proc As Process = Nothing
        Try
            proc = New Process()
            Dim startInfo As New ProcessStartInfo() With {
                .FileName = "shutdown.exe",
                .Arguments = "/a",
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True}
            proc.StartInfo = startInfo
            proc.Start()
            proc.WaitForExit(5000)
            Dim exitCode As Integer = proc.ExitCode

            Log("Shutdown abort command executed")
            ' Only exit code 0 counts as a successful abort.
            Return (exitCode = 0)
        Catch ex As Exception
            Log($"Failed to abort shutdown: {ex.Message}")
            Return False
        Finally
            If proc IsNot Nothing Then proc.Dispose()
        End Try
    End Function

    ''' <summary>Schedules a restart after the given delay (async).</summary>
    Public Async Function ScheduleRestartAsync(delaySeconds As Integer,
                                               Optional cancellationToken As System.Threading.CancellationToken =
                                                   Nothing) As Task(Of Boolean)
        ' The total wait is delaySeconds here plus DelaySeconds passed to /t. Example: 60 and 30
        ' give about 90 seconds before the restart.
        Log($"Restart scheduled in {delaySeconds} seconds")

        Try
            ' Cancelling during the wait ends here with False, and shutdown.exe is never run.
            Await Task.Delay(TimeSpan.FromSeconds(delaySeconds), cancellationToken)
            Return Restart()
        Catch ex As TaskCanceledException
            Log("Scheduled restart was cancelled")
            Return False
        End Try
    End Function

    ' ── Private Methods ───────────────────────────────────────────────────────

    ''' <summary>Schedules restart using shutdown.exe command-line utility.</summary>
    Private Function TryShutdownCommand(ByRef lastError As Exception) As Boolean
        Dim proc As Process = Nothing
        Try
            Log("Attempting restart via shutdown.exe")

            ' Build shutdown command arguments
            Dim args As String = $"/r /t {DelaySeconds}"

            ' /f closes running applications without waiting for them.
            If ForceClose Then args &= " /f"

            ' /d p:4:2 records a planned shutdown reason code for the restart.
            args &= " /d p:4:2"

            ' Add message if specified
            If Not String.IsNullOrEmpty(ShutdownMessage) Then
                ' Double quotes become apostrophes so the message stays one quoted argument.
                ' Example: Say "hi" becomes /c "Say 'hi'".
                args &= $" /c ""{ShutdownMessage.Replace("""", "'")}"""
            End If

            proc = New Process()

            Dim startInfo As New ProcessStartInfo() With {
                .FileName = "shutdown.exe",
                .Arguments = args,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True}

            proc.StartInfo = startInfo
            proc.Start()
            ' Both redirected streams are read to the end before waiting, so a full output pipe
            ' cannot block the child while this thread waits on it.
            Dim stdOut As String = proc.StandardOutput.ReadToEnd()
            Dim stdErr As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit(10000)  ' Wait up to 10 seconds for command to execute
            Dim exitCode As Integer = proc.ExitCode

            If exitCode = 0 Then
                Log("Restart initiated via shutdown.exe")
                Return True
            Else
                ' The stderr text is included so the failure event shows why shutdown.exe refused.
                lastError = New Exception($"shutdown.exe failed with exit code {exitCode}: {stdErr}")
                Log(lastError.Message)
                Return False
            End If

        Catch ex As Exception
            lastError = ex
            Log($"shutdown.exe method failed: {ex.Message}")
            Return False
        Finally
            If proc IsNot Nothing Then proc.Dispose()
        End Try
    End Function

    ''' <summary>Logs a message through the event system.</summary>
    Private Sub Log(message As String)
        ' With no subscribers this does nothing.
        RaiseEvent LogMessage(Me, New LogEventArgs(message))
    End Sub

    ' ── IDisposable ──────────────────────────────────────────────────────────
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            ' Only the flag is set; the class holds no process or handle between calls.
            _disposed = True  ' No managed resources to release in this class
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' ── Event Args Classes ────────────────────────────────────────────────────

    Public Class RestartEventArgs
        Inherits EventArgs

        Public Sub New(reason As String)
            _Reason = reason
            _Timestamp = Now()
        End Sub

        Public ReadOnly Property Reason As String
        Public ReadOnly Property Timestamp As DateTime

    End Class

    Public Class RestartFailedEventArgs
        Inherits EventArgs

        Public Sub New(ex As System.Exception)
            _Exception = ex
            _Timestamp = Now()
        End Sub

        Public ReadOnly Property Exception As System.Exception
        Public ReadOnly Property Timestamp As DateTime


    End Class

    Public Class LogEventArgs
        Inherits EventArgs

        Public Sub New(message As String)
            _Message = message
            _Timestamp = Now()
        End Sub

        Public ReadOnly Property Message As String
        Public ReadOnly Property Timestamp As DateTime

    End Class

End Class

End Namespace
