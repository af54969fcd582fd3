' Runs long operations on background threads: an uninstall that reports every step as a status and
' a percentage, and a loop that keeps a notification-area process alive. UninstallWorker.OnDoWork
' checks its inputs and confirms the uninstaller sits beside the main executable. It then waits 60
' seconds for a possible cancel, runs the uninstaller and verifies the removal, sending each step
' through SendProgress, which updates Status, appends to UninstallLog and posts to the API client.
' CancelUninstall sets two flags, and OnDoWork reads them once, when the wait ends.
' NotificationAreaMonitorWorker is started by StartMonitoring, polls the process, restarts it
' through UpdateServiceTaskScheduling and waits longer as failed restarts accumulate.
Imports System.IO
Imports OBVOTIX.Services.Diagnostics

Namespace UpdateService

    ''' <summary>
    ''' Each concrete worker fixes ServiceType and the OperationType text; UninstallWorker puts that
    ''' text into its status messages.
    ''' </summary>
    Public MustInherit Class BackgroundWorker
        Inherits System.ComponentModel.BackgroundWorker
        Public Enum ServiceTypes
            Update
            Install
            Uninstall
        End Enum
        ''' <summary>
        ''' Passed through SendProgress into both the Status property and each UninstallLog entry.
        ''' </summary>
        Public Enum OperationStatus
            Completed
            Failed
            Pending
            UpdateIsScheduled
            InProgress
            Cancelled
        End Enum

        Public MustOverride ReadOnly Property ServiceType As ServiceTypes
        Public MustOverride ReadOnly Property OperationType As String
    End Class

    Public Class UninstallWorker
        Inherits BackgroundWorker
        ''' <summary>
        ''' Parsed from GalProgramToUninstall by its setter; it drives the installed-exe and version
        ''' lookups and goes with every progress post.
        ''' </summary>
        Private GalProgramOption As GALProgramOption
        ''' <summary>
        ''' Backing field for Status, overwritten first in each SendProgress call, so Status holds
        ''' the latest step even when logging fails.
        ''' </summary>
        Private PropertyVarStatus As OperationStatus
        Private PropertyVarGalProgram As String
        ''' <summary>
        ''' Set only by CancelUninstall; read together with CancellationPending once the 60-second
        ''' wait ends.
        ''' </summary>
        Private Property IsCancelled As Boolean = False

        Public Property ClientId As String
        Public Property ProcessId As String
        Public Property ResponseMessageId As String
        Public Property Version As String
        Public Property GalProgramToUninstall As String
            Get
                Return PropertyVarGalProgram
            End Get
            Set(value As String)
                ' Stored before parsing, so the getter returns the raw text even when parsing
                ' fails.
                PropertyVarGalProgram = value
                Try
                    Dim result As GALProgramOption
                    ' Trimmed and matched case-insensitively, so a name with stray spaces or other
                    ' casing still finds its member; no match gives UNKNOWN. A Nothing value
                    ' throws at Trim, the empty Catch swallows it and GalProgramOption keeps its
                    ' previous value.
                    If [Enum].TryParse(value.Trim, True, result) Then
                        GalProgramOption = result
                    Else
                        GalProgramOption = GALProgramOption.UNKNOWN
                    End If
                Catch ex As Exception
                End Try
            End Set
        End Property

        Public Property UninstallString As String
        Public Property UninstallLog As UninstallServiceLog

        Public ReadOnly Property Status As OperationStatus
            Get
                Return PropertyVarStatus
            End Get
        End Property

        Public Overrides ReadOnly Property ServiceType As ServiceTypes
            Get
                Return ServiceTypes.Uninstall
            End Get
        End Property

        Public Overrides ReadOnly Property OperationType As String
            Get
                Return "Uninstall"
            End Get
        End Property

        Public Sub New()
            ' Enable progress reporting
            Me.WorkerReportsProgress = True
            ' Required for CancelUninstall, since CancelAsync throws InvalidOperationException
            ' when cancellation support is off.
            Me.WorkerSupportsCancellation = True
        End Sub

        Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)
            Try
                ' Created before the first SendProgress, which writes to it; without it each
                ' SendProgress call would throw inside its own Catch and skip the API post as
                ' well.
                UninstallLog = New UninstallServiceLog(ProcessId)
                UninstallLog.UninstallId = ProcessId
                UninstallLog.GalProgramUninstalled = GalProgramToUninstall

                ' Raises DoWork, so any attached handlers run on this worker thread before the
                ' uninstall steps.
                MyBase.OnDoWork(e)
                SendProgress(OperationStatus.Pending, $"{OperationType} of {GalProgramToUninstall} is pending.", Now, 10)
                If Not String.IsNullOrEmpty(Version) AndAlso Not String.IsNullOrEmpty(GalProgramToUninstall) Then
                    ' Sent as soon as both inputs are present, before any install checks, so it
                    ' goes out even when a later check fails.
                    UpdateServiceApiClient.SendDeleteRequest(ResponseMessageId)
                    UninstallString = GalProgramUtilities.GetUninstallString(Version)

                    ' Cannot uninstall if we cannot find the MainExe. 
                    Dim MainExe As String = GalProgramUtilities.GetInstalledGalProgramExe(GalProgramOption)
                    ' An empty installed version counts as not installed and gets its own message,
                    ' ahead of the uninstall-string check.
                    If String.IsNullOrEmpty(GalProgramUtilities.GetInstalledGalProgramVersion(GalProgramOption)) Then
                        Throw New Exception("The program is NOT installed.")
                    Else
                        If Not String.IsNullOrEmpty(UninstallString) AndAlso Not String.IsNullOrEmpty(MainExe) Then
                            Dim UninstallDirectory As String = Path.GetDirectoryName(UninstallString)
                            Dim MainExeDirectory As String = Path.GetDirectoryName(MainExe)
                            If Not String.IsNullOrEmpty(UninstallDirectory) AndAlso Not String.IsNullOrEmpty(MainExeDirectory) Then
                                If UninstallDirectory.ToLower <> MainExeDirectory.ToLower Then
                                    Throw New Exception($"Error. UninstallDirectory={UninstallDirectory}.MainExeDirectory={MainExeDirectory}.")
                                End If
                            Else
                                Throw New Exception($"The uninstall dir is invalid or main exe cannot be found.")
                            End If

                            SendProgress(OperationStatus.InProgress, "Checking for uninstaller...", Now, 25)
                            ' UninstallString is used unchanged as a file path here and as the
                            ' executable in ExecuteUninstall, so it must name an existing file.
                            If File.Exists(UninstallString) Then
                                SendProgress(OperationStatus.InProgress, $"Uninstaller found. Checking if the program {GalProgramToUninstall} is in use.", Now, 50)
                                If Not GalProgramUtilities.IsGalProgramRunning(GalProgramToUninstall) Then
                                    SendProgress(OperationStatus.InProgress, $"The uninstallation is going to begin in 60 seconds. You can still stop the uninstall process.", Now, 60)
                                    ' Blocks the worker thread for the full 60 seconds; the sleep
                                    ' is not interrupted, so a cancel requested during it is seen
                                    ' only by the check that follows.
                                    System.Threading.Thread.Sleep(60000)
                                    ' The only cancellation check in the run; once the uninstaller
                                    ' starts, CancelUninstall has no effect on it.
                                    If Not CancellationPending AndAlso Not IsCancelled Then
                                        SendProgress(OperationStatus.InProgress, $"Running uninstaller..", Now, 70)
                                        ' ExecuteUninstall returns True or throws, so a failed run
                                        ' ends in the Catch below as Failed.
                                        Dim UninstallResult As Boolean = ExecuteUninstall()
                                        If UninstallResult Then
                                            SendProgress(OperationStatus.InProgress, $"{OperationType} - completed for {GalProgramToUninstall}.", Now, 80)
                                            SendProgress(OperationStatus.InProgress, $"Veryfing {OperationType} operation.", Now, 90)
                                            System.Threading.Thread.Sleep(15000)
                                            ' Either sign is enough: the installed version can no
                                            ' longer be found, or the main executable is gone from
                                            ' disk.
                                            If String.IsNullOrEmpty(GalProgramUtilities.GetInstalledGalProgramVersion(GalProgramOption)) OrElse Not File.Exists(MainExe) Then
                                                ' Read by OnRunWorkerCompleted, which sends one more
                                                ' Completed message after this one.
                                                e.Result = True
                                                SendProgress(OperationStatus.Completed, $"Uninstall success.", Now, 100)
                                            Else
                                                Throw New Exception($"The program is still available.")
                                            End If
                                        End If
                                    Else
                                        ' Reports Cancelled and throws OperationCanceledException,
                                        ' which the first Catch below turns into e.Cancel.
                                        HandleCancellation()
                                    End If
                                Else
                                    Throw New Exception($"Program {GalProgramToUninstall} is currently in use.")
                                End If
                            Else
                                Throw New Exception("Unistaller is not present.")
                            End If
                        Else
                            Throw New Exception($"Unable to find uninstall string for program '{GalProgramToUninstall}' published by '{GalProgramUtilities.GalPublisherRegistryValue}' with version '{Version}'.")
                        End If
                    End If
                Else
                    Throw New Exception("Version and Gal Program to uninstall are missing.")
                End If
            Catch ex As OperationCanceledException
                ' Thrown by HandleCancellation: the run completes as cancelled.
                e.Cancel = True
            Catch ex As Exception
                ' Every other exception above is caught here and reported as Failed at 100 percent.
                ' None reaches e.Error.
                SendProgress(OperationStatus.Failed, $"Failed uninstall. {ex.Message}", Now, 100)
            End Try
        End Sub

        Protected Overrides Sub OnRunWorkerCompleted(e As System.ComponentModel.RunWorkerCompletedEventArgs)
            ' After a cancelled run, Cancelled is reported here a second time, because
            ' HandleCancellation already sent it.
            MyBase.OnRunWorkerCompleted(e)
            ' Handle completion (success or cancellation)
            If e.Cancelled Then
                SendProgress(OperationStatus.Cancelled, $"Uninstall for {GalProgramToUninstall} has been cancelled.", Now, 100)
            ElseIf e.Error IsNot Nothing Then
                SendProgress(OperationStatus.Failed, $"Uninstall for {GalProgramToUninstall} has failed.", Now, 100)
            Else
                ' Handle successful completion. 
                If CBool(e.Result) = True Then
                    ' Reached only when e.Result is True; a failed run leaves it Nothing, and
                    ' CBool(Nothing) is False, so nothing more is sent.
                    SendProgress(OperationStatus.Completed, $"{OperationType} success.", Now, 100)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every failure in here is swallowed, so a reporting problem never interrupts the
        ''' uninstall steps.
        ''' </summary>
        Private Sub SendProgress(UninstallStatus As OperationStatus, StatusMessage As String, LogTimestamp As Date, ProgressPercentage As Integer)
            Try
                PropertyVarStatus = UninstallStatus
                UninstallLog.AddLogEntry(UninstallStatus, StatusMessage, LogTimestamp, ProgressPercentage)
                ' The operation tag is the fixed text UNINSTALL, whatever OperationType returns.
                UpdateServiceApiClient.SendProgressStatus(StatusMessage, ClientId, GalProgramOption, "UNINSTALL", ResponseMessageId, ProgressPercentage)
            Catch ex As Exception
            End Try
        End Sub

        Private Function ExecuteUninstall() As Boolean
            Dim ExeFile As String = UninstallString
            ' Passes the /S switch to the uninstaller named by UninstallString.
            Dim Arguments As String = " /S"

            Dim stdOut As String = Nothing
            Dim stdErr As String = Nothing
            ExecuteUninstall = GalProgramUtilities.RunExecutable(ExeFile, Arguments, stdOut, stdErr)
            ' A False from RunExecutable becomes an exception, so OnDoWork reports it as Failed; a
            ' True reports 80 percent, which OnDoWork then repeats with its own message.
            If ExecuteUninstall = True Then
                SendProgress(OperationStatus.InProgress, $"Run {UninstallString} - completed.", Now, 80)
            Else
                Throw New Exception($"Uninstall run failed.")
            End If

            Return ExecuteUninstall
        End Function

        ''' <summary>
        ''' Reports Cancelled and then throws. OnDoWork catches that and marks the run cancelled.
        ''' </summary>
        Private Sub HandleCancellation()
            ' Clean up resources if necessary
            SendProgress(OperationStatus.Cancelled, $"Uninstall for {GalProgramToUninstall} has been cancelled.", Now, 100)

            ' Throws an OperationCanceledException to indicate cancellation.
            Throw New OperationCanceledException("Uninstall process was cancelled.")
        End Sub

        ''' <summary>
        ''' Takes effect only before the post-wait check in OnDoWork; after that both flags are set
        ''' but nothing reads them.
        ''' </summary>
        Public Sub CancelUninstall()
            IsCancelled = True
            Me.CancelAsync()
        End Sub

    End Class

    ''' <summary>
    ''' Differs from InstallWorker only in the ServiceType and OperationType it reports.
    ''' </summary>
    Public Class UpdateWorker
        Inherits InstallWorker

        Public Overrides ReadOnly Property ServiceType As ServiceTypes
            Get
                Return ServiceTypes.Update
            End Get
        End Property

        Public Overrides ReadOnly Property OperationType As String
            Get
                Return "Update"
            End Get
        End Property

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Inherits the framework BackgroundWorker directly, not the abstract base above, so it has no
    ''' ServiceType.
    ''' </summary>
    Public Class NotificationAreaMonitorWorker
        Inherits System.ComponentModel.BackgroundWorker

        Private OBVOTIXEventLog As OBVOTIX.Services.Diagnostics.EventLog
        ''' <summary>
        ''' Created by StartMonitoring and cancelled by StopMonitoring. If the worker is started
        ''' with RunWorkerAsync directly, it stays Nothing, the loop condition throws, and the outer
        ''' Catch logs the error and ends the run.
        ''' </summary>
        Private CancellationTokenSource As Threading.CancellationTokenSource
        ''' <summary>
        ''' Milliseconds between checks while the process is running; 60000 unless changed.
        ''' </summary>
        Public Property CheckInterval As Integer

        ''' <summary>
        ''' Shadowed as read-only so callers through this type see True and cannot switch the
        ''' feature off; the constructor sets the base flags to match.
        ''' </summary>
        Public Shadows ReadOnly Property WorkerReportsProgress As Boolean
            Get
                Return True
            End Get
        End Property

        Public Shadows ReadOnly Property WorkerSupportsCancellation As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub New()
            CheckInterval = 60000
            MyBase.WorkerReportsProgress = True
            MyBase.WorkerSupportsCancellation = True
            OBVOTIXEventLog = New OBVOTIX.Services.Diagnostics.EventLog(OBVOTIX.Services.Diagnostics.EventLogs.System)
        End Sub

        Public Sub StartMonitoring()
            ' A second call while a run is active is ignored and keeps the current token source.
            If Not Me.IsBusy Then
                CancellationTokenSource = New Threading.CancellationTokenSource()
                Me.RunWorkerAsync()
            End If
        End Sub

        Public Sub StopMonitoring()
            ' Only requests a stop; the loop notices it after its current sleep, which can be
            ' CheckInterval or, after repeated failures, up to 12 hours plus 5 seconds.
            If CancellationTokenSource IsNot Nothing Then
                CancellationTokenSource.Cancel()
            End If
        End Sub

        ''' <summary>
        ''' Backoff after consecutive failed restarts, in milliseconds: failures 1 to 2 wait 1
        ''' minute, 3 to 9 wait 30 minutes, 10 to 29 wait 2 hours, 30 to 39 wait 8 hours, and 40 or
        ''' more wait 12 hours.
        ''' </summary>
        Private Function GetDelayBasedOnAttempts(AttemptNumber As Integer) As Integer
            Select Case True
                Case AttemptNumber < 3
                    Return 60000
                Case AttemptNumber >= 3 And AttemptNumber < 10
                    Return 1800000
                Case AttemptNumber >= 10 And AttemptNumber < 30
                    Return 7200000
                Case AttemptNumber >= 30 And AttemptNumber < 40
                    Return 28800000
                Case Else
                    Return 43200000
            End Select
        End Function

        Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)
            Try
                MyBase.OnDoWork(e)

                Dim startTime As Date = Now
                OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker started monitoring at {startTime:G}")

                ' Both persist across passes and are reset only by a successful restart; for
                ' example, the third failure in a row gives a count of 3 and a sleep of 5000 +
                ' 1800000 ms.
                Dim restartFailureCount As Integer
                Dim delayMilliseconds As Integer

                ' Stops on either StopMonitoring or CancelAsync, checked only between sleeps.
                While Not CancellationTokenSource.Token.IsCancellationRequested AndAlso Not CancellationPending
                    ' Reset on each pass; it picks which wait follows, even when the check throws.
                    Dim attemptedRestart As Boolean = False
                    Try
                        If Not ServiceAssistantUtilities.IsOBVOTIXNotificationAreaRunning() Then
                            attemptedRestart = True
                            OBVOTIXEventLog.WriteEntry("OBVOTIXNotificationArea.exe is not running. Attempting to restart.")

                            ' Try to restart directly
                            If UpdateServiceTaskScheduling.RestartOBVOTIXNotificationArea() Then
                                restartFailureCount = 0
                                delayMilliseconds = 0
                                OBVOTIXEventLog.WriteEntry("Successfully restarted OBVOTIXNotificationArea.exe")
                                Me.ReportProgress(100, "OBVOTIXNotificationArea.exe restarted successfully")
                            Else
                                ' Restart failed
                                restartFailureCount += 1
                                delayMilliseconds = GetDelayBasedOnAttempts(restartFailureCount)
                                OBVOTIXEventLog.WriteEntry("Failed to restart OBVOTIXNotificationArea.exe")
                                Me.ReportProgress(0, "Failed to restart OBVOTIXNotificationArea.exe")
                            End If
                        Else
                            ' Percentages act as status codes here: 100 means restarted, 50
                            ' running, and 0 a failure.
                            Me.ReportProgress(50, "OBVOTIXNotificationArea.exe is running normally")
                        End If
                    Catch ex As Exception
                        ' An exception leaves the failure count unchanged; if it came after a
                        ' restart began, the previous delay is reused for the wait.
                        OBVOTIXEventLog.WriteEntry($"Error in ServiceAssistantMonitorWorker: {ex} {ex.StackTrace}")
                        Me.ReportProgress(0, $"Monitoring error: {ex.Message}")
                    End Try

                    ' Wait before next check
                    If Not attemptedRestart Then
                        Threading.Thread.Sleep(CheckInterval) ' Wait for the normal interval if the process was running
                    Else
                        ' After a successful restart this waits 5 seconds; after a failure, 5
                        ' seconds plus the backoff.
                        Threading.Thread.Sleep(5000 + delayMilliseconds) ' Wait a short time plus the delay after a failed restart
                    End If
                End While

                OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker stopped monitoring at {Now:G}")
            Catch ex As Exception
                ' Logs the error and returns normally, so e.Error stays Nothing and the completion
                ' handler reports a normal finish.
                Try
                    If OBVOTIXEventLog IsNot Nothing Then
                        OBVOTIXEventLog.WriteEntry($"{ex} {ex.StackTrace}")
                    End If
                Catch
                End Try
            End Try
        End Sub

        Protected Overrides Sub OnRunWorkerCompleted(e As System.ComponentModel.RunWorkerCompletedEventArgs)
            MyBase.OnRunWorkerCompleted(e)

            ' This method never sets e.Cancel, so a stop through either flag reaches the
            ' normal-completion branch unless a DoWork handler set it.
            If e.Cancelled Then
                OBVOTIXEventLog.WriteEntry("ServiceAssistantMonitorWorker was cancelled")
            ElseIf e.Error IsNot Nothing Then
                OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker completed with error: {e.Error}")
            Else
                OBVOTIXEventLog.WriteEntry("ServiceAssistantMonitorWorker completed normally")
            End If
        End Sub
    End Class

End Namespace
