Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports OBVOTIX.EventLog
Imports OBVOTIX.EventLog.UpdateProgressEventMessage
Imports OBVOTIX.GalProgramService

''' <summary>
''' Runs one install as a background worker. OnDoWork performs up to two attempts. SendProgress fans
''' each step out to the log, worker progress, the message queue and the user display.
''' OnRunWorkerCompleted sends the final outcome, and CancelUpdate is the only public way to stop a
''' run.
''' </summary>
Public Class GalProgramInstallService
    Inherits GalProgramService
    ''' <summary>
    ''' Holds the last status passed to SendProgress, so Status always mirrors the most recent step.
    ''' The cancel handler and OnRunWorkerCompleted also overwrite it. PerformCleanupTasks reads it
    ''' to decide whether the must-update record is deleted.
    ''' </summary>
    Private PropertyVarStatus As OperationStatus
    ''' <summary>
    ''' Set only by the GalProgram setter. It is the enum form of the program that goes to every
    ''' progress message, download, restart lookup and queue send.
    ''' </summary>
    Private GalProgramOption As GALProgramOption
    Private PropertyVarGalProgram As String

    ''' <summary>
    ''' Recreated at the start of every attempt, so a retry starts a fresh log under the same
    ''' ProcessId. OnRunWorkerCompleted writes into whichever log the last attempt left.
    ''' </summary>
    Private InstallLog As InstallServiceLog
    Private OBVOTIXEventLog As OBVOTIX.EventLog.OBVOTIXEventLogger
    ''' <summary>
    ''' Created per attempt before any check runs. It is filled and written only by
    ''' CreateMustUpdateFileIfEnabled, which copies every setting so the same install can be
    ''' reconstructed later.
    ''' </summary>
    Private GalProgramInstallServiceDataTransferObject As GalProgramInstallServiceDto

    Public Property ClientId As String
    ''' <summary>
    ''' ProcessId is the key for the install log, the must-update record, the acknowledgement
    ''' request, notification de-duplication, the reboot request and the mupd file name. Changing it
    ''' mid-run would disconnect these from each other.
    ''' </summary>
    Public Property ProcessId As String
    Public Property ResponseMessageId As String

    ''' <summary>
    ''' galprogram filename e.g. COMMSSetup (2025.01.02.0006).exe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property GalProgram() As String
        Get
            Return PropertyVarGalProgram
        End Get
        Set
            ' The raw string is kept as given for display, version lookups and process checks.
            ' Only the enum copy below is parsed.
            PropertyVarGalProgram = Value

            Try
                Dim OutCode As GALProgramOption
                ' Parsing trims and ignores case, so " x " matches an enum member named X.
                ' Enum.TryParse also accepts numeric text, so "3" yields the value 3 even if no
                ' member has it. A Nothing value makes Trim throw; the empty Catch swallows it and
                ' leaves GalProgramOption unchanged.
                If ([Enum].TryParse(Value.Trim, True, OutCode)) Then
                    GalProgramOption = OutCode
                Else
                    GalProgramOption = GALProgramOption.UNKNOWN
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Expected to be a name relative to the download directory. IsFilenameInsideDownloadDirectory
    ''' rejects anything that resolves outside it before download, run or delete.
    ''' </summary>
    Public Property Filename As String
    Public Property InstallVersion As String
    ''' <summary>
    ''' Compared by CheckMD5 against the downloaded file, but only when VerifyChecksumBeforeInstall
    ''' is set.
    ''' </summary>
    Public Property FilenameMD5 As String
    ''' <summary>
    ''' Nothing, or a time already past, means the install proceeds immediately. A future time makes
    ''' OnDoWork idle until then, polling for cancellation.
    ''' </summary>
    Public Property ExecuteDate As Date?
    ''' <summary>
    ''' When true, sends progress and operation messages on the msgque.
    ''' Otherwise, progress messages are not sent but the close/failed operations are still sent.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SendProgressMessagesToMsgQue() As Boolean = True

#Region "Install Options"
    Public Property ShowNotificationAfterUpdate As Boolean
    Public Property ShowNotificationBeforeUpdate As Boolean
    Public Property WaitForGALProcessExit As Boolean
    Public Property KillGalProgramBeforeUpdate As Boolean
    Public Property CloseApplicationsGracefully As Boolean
    Public Property AutoRestartGalProgramIfNeeded As Boolean
    Public Property RequireRebootAfterUpdate As Boolean
    Public Property AllowSameVersionReinstall As Boolean
    ''' <summary>
    ''' Passed through to the download call. This is separate from RetryUpdateOnFail, which repeats
    ''' the whole attempt.
    ''' </summary>
    Public Property RetryDownloadCount As Integer
    Public Property RequireInternetConnection As Boolean
    Public Property RetryUpdateOnFail As Boolean
    Public Property AllowUserToDefer As Boolean
    Public Property MaxDeferDays As Integer
    Public Property BlockUpdateDuringWorkHours As Boolean
    Public Property ForceUpdateAfterDeadline As Boolean
    Public Property EnableLogging As Boolean
    Public Property IncludeDebugInfo As Boolean
    Public Property LogToEventViewer As Boolean
    Public Property ShowProgressToUser As Boolean
    Public Property AllowUserCancel As Boolean
    Public Property RequireAcknowledgementToProceed As Boolean
    Public Property VerifyChecksumBeforeInstall As Boolean
    Public Property VerifyUpdateFileSize As Boolean
    ''' <summary>
    ''' Expected byte size of the download, checked only when VerifyUpdateFileSize is set.
    ''' </summary>
    Public Property Filesize As Long
    Public Property UpdateMustSucceed As Boolean
    Public Property UseTempDownloadDirectory As Boolean
    Public Property CleanTempFilesAfterUpdate As Boolean
    Public Property UpdateCanExpire As Boolean
    ''' <summary>
    ''' Only consulted when UpdateCanExpire is set. The same value also bounds the wait in
    ''' WaitForGalProcessExit.
    ''' </summary>
    Public Property UpdateExpiration As Date
#End Region

    ''' <summary>
    ''' Set by CancelUpdate and checked alongside CancellationPending in every wait loop and before
    ''' running the installer.
    ''' </summary>
    Private Property IsCancelled As Boolean = False
    ''' <summary>
    ''' Filled after a successful run and appended to the final success messages, both in OnDoWork
    ''' and in OnRunWorkerCompleted.
    ''' </summary>
    Private Property ProgramVersionAfterInstall As String

    Public ReadOnly Property Status() As OperationStatus
        Get
            Return PropertyVarStatus
        End Get
    End Property
    ''' <summary>
    ''' ReportProgress checks this member rather than the base flag, so the base progress call is
    ''' made on every report.
    ''' </summary>
    Public ReadOnly Property WorkerReportsProgress As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property WorkerSupportsCancellation As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ServiceType As ServiceTypes
        Get
            ' Because this returns Install, the version comparison branch in OnDoWork that tests
            ' for Update is skipped in this class, and the new-installation message is sent
            ' instead.
            Return GalProgramService.ServiceTypes.Install
        End Get
    End Property
    Public Overrides ReadOnly Property OperationType As String
        Get
            ' Used in progress texts and passed to the acknowledgement request as the operation
            ' name.
            Return "Install"
        End Get
    End Property

    Public Sub New()

        ' These base flags must be set before the worker starts, or ReportProgress and CancelAsync
        ' would be rejected by the worker.
        MyBase.WorkerReportsProgress = True ' Set this property before the worker starts
        MyBase.WorkerSupportsCancellation = True ' Set this property before the worker starts
        OBVOTIXEventLog = New OBVOTIX.EventLog.OBVOTIXEventLogger(OBVOTIX.EventLog.ServiceLogs.JUMS, False)
    End Sub

    Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
        ' Perform the update operations asynchronously
        ' Report progress using Me.ReportProgress()
        ' Handle cancellation using CancellationPending and HandleCancellation()
        ' Exit the OnDoWork method if the update is complete or cancelled
        ' Perform the necessary operations for updating
        Dim UpdateCompleted As Boolean = False
        Dim DownloadSucceeded As Boolean
        Dim attempts As Integer
        Dim AttemptsMax As Integer

        ' RetryUpdateOnFail allows exactly one extra attempt. A generic exception in attempt 1
        ' loops again, while cancellation or success ends the loop. For example, a download
        ' failure with retry on gives attempts 1 and 2, then stops.
        AttemptsMax = If(RetryUpdateOnFail, 2, 1)

        ' UpdateCompleted is set only after the installer ran and verification messages were sent.
        ' attempts starts at 0 and is incremented before the body, so the first pass is attempt 1.
        While attempts < AttemptsMax AndAlso Not UpdateCompleted

            attempts += 1

            ' Each attempt gets its own log object, filled with the identifiers before any step
            ' can write to it.
            InstallLog = New InstallServiceLog(ProcessId)
            InstallLog.UpdateId = ProcessId
            InstallLog.GalProgramUpdated = GalProgram
            InstallLog.GalProgramFilename = Filename
            Try

                ' Save everything to file before doing anything.
                GalProgramInstallServiceDataTransferObject = New GalProgramInstallServiceDto(ProcessId)

                ' Writing happens only when UpdateMustSucceed is set and the record does not exist
                ' yet. The same call at each failure exit therefore writes nothing on those calls
                ' once the record is on disk.
                CreateMustUpdateFileIfEnabled()

                ' A denial or acknowledgement error is raised as an ordinary exception. It is
                ' counted as a failed attempt, so with RetryUpdateOnFail the user is asked a
                ' second time.
                If Not UserAcceptedOperation(Me.OperationType) Then
                    Throw New Exception($"User denied {Me.OperationType}.")
                End If

                If BlockUpdateDuringWorkHours Then

                    ' Now.Hour from 8 through 17 inclusive blocks the install, which covers 08:00
                    ' to 17:59. At 17:45 the hour is 17, so the wait continues; at 18:00 it ends.
                    If Now.Hour >= 8 AndAlso Now.Hour <= 17 Then

                        SendProgress(OperationStatus.Pending, "Current configuration requires hours to be before 8am or after 5pm. No update is allowed during working hours. Waiting.", Now, 3, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, "Current configuration requires hours to be before 8am or after 5pm. No update is allowed during working hours. Waiting.")

                        ' The hour is re-read each pass, so the loop exits at the first poll after
                        ' 18:00.
                        While Now.Hour >= 8 AndAlso Now.Hour <= 17
                            If Me.CancellationPending OrElse IsCancelled Then
                                HandleCancellation()
                                Exit While
                            End If

                            ' The five-minute sleep means a cancellation or the end of working
                            ' hours is noticed up to five minutes late.
                            Thread.Sleep(TimeSpan.FromMinutes(5))
                        End While
                        SendProgress(OperationStatus.Pending, "Proceeding with update.", Now, 4, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, "Proceeding with update.")
                    End If
                End If

                ' Only the second attempt adds this notice. The first attempt goes straight to the
                ' pending message.
                If attempts > 1 Then

                    SendProgress(OperationStatus.Pending, $"{Me.OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}. ATTEMPT #2.", Now, 5, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, $"{Me.OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}. ATTEMPT #2.")
                End If
                SendProgress(OperationStatus.Pending, $"{Me.OperationType} is pending.", Now, 5, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, $"{Me.OperationType} is pending.")

                ' The HasValue guard keeps a null ExecuteDate on the immediate branch. Because the
                ' idle loop runs before the internet and expiry checks, those checks see
                ' conditions at the scheduled time.
                If ExecuteDate.HasValue AndAlso ExecuteDate > Now Then
                    InstallLog.UpdateScheduledTime = ExecuteDate
                    SendProgress(OperationStatus.UpdateIsScheduled, $"{Me.OperationType} is scheduled for {ExecuteDate:MM/dd/yyyy HHmm}. Entering idle mode.", Now, 10, GalProgramOption, ProgressStatus.Waiting, InstallVersion, "")
                    ' Idle until ExecuteDate
                    While Now < ExecuteDate
                        If Me.CancellationPending OrElse IsCancelled Then
                            HandleCancellation()
                            Exit While
                        End If

                        Thread.Sleep(30000) ' Check cancellation every 30 seconds
                    End While
                Else
                    SendProgress(OperationStatus.Pending, $"{Me.OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}.", Now, 10, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, "")
                End If

                If RequireInternetConnection Then
                    ' Checked after any scheduled or working-hours wait, so connectivity is judged
                    ' when the install actually starts.
                    If Not ClientMachineInfo.IsConnectedToInternet() Then
                        Throw New Exception($"There is no connection to the internet. Current configuration requires the internet connection. Time currently:{Now}.")
                    End If
                End If

                If UpdateCanExpire Then
                    ' An expired update throws before anything is downloaded. With
                    ' RetryUpdateOnFail the second attempt fails the same way.
                    If Now > UpdateExpiration Then
                        Throw New Exception($"The update has already expired. Expiration date:{UpdateExpiration}. Time currently:{Now}.")
                    End If
                End If
                ' The before-update notification is shown once per run, not again on the retry.
                If attempts = 1 Then
                    ShowBeforeUpdateNotificationIfNeeded()
                End If
                SendProgress(OperationStatus.InProgress, $"Starting {Me.OperationType} for {GalProgram}.", Now, 20, GalProgramOption, ProgressStatus.Processing, InstallVersion, "")

                If Not String.IsNullOrEmpty(Filename) Then
                    ' Rejects names that resolve outside the download directory before anything is
                    ' fetched, so the download, run and cleanup all use a path confirmed to be
                    ' inside it.
                    If Not IsFilenameInsideDownloadDirectory() Then
                        Throw New Exception($"Filename {Filename} does not resolve to a file in the download directory.")
                    End If
                    SendProgress(OperationStatus.InProgress, $"Downloading {Filename}...", Now, 25, GalProgramOption, ProgressStatus.Sending, InstallVersion, $"Downloading {Filename}.")

                    ' Both cancellation flags are read here and passed at call time.
                    ' RetryDownloadCount governs repeats inside the download itself.
                    DownloadSucceeded = UpdateServiceApiClient.DownloadExecutable(Filename, GetDownloadDirectory, ResponseMessageId, GalProgramOption, ClientId, "INSTALL", 30, Me.CancellationPending, IsCancelled, RetryDownloadCount)

                    If DownloadSucceeded Then
                        ' Even a reported success must leave the file where later steps look for
                        ' it. Otherwise the attempt fails before any version or checksum work.
                        If Not File.Exists(Path.Combine(GetDownloadDirectory, Filename)) Then
                            Throw New FileNotFoundException($"Exe file {Filename} not found.")
                        End If

                        SendProgress(OperationStatus.InProgress, $"File {Filename} downloaded successfully.", Now, 32, GalProgramOption, ProgressStatus.Processing, InstallVersion, $"File {Filename} downloaded successfully.")

                        ' Compares the version embedded in the file name with the version
                        ' currently installed. Only an exact match triggers the reinstall rule;
                        ' older or newer versions pass through.
                        If GalProgramUtilities.AreVersionsSame(GalProgramUtilities.GetVersionFromFilename(Filename), GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)) Then

                            If AllowSameVersionReinstall = False Then
                                Throw New Exception($"Based on the configuration save version reinstall is not permitted.")
                            Else
                                SendProgress(OperationStatus.InProgress, $"Allowing reinstallation.", Now, 35, GalProgramOption, ProgressStatus.Processing, InstallVersion, $"Reinstallation.")
                            End If
                        End If

                        SendProgress(OperationStatus.InProgress, $"Performing MD5 security check on {Filename}.", Now, 40, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Security check.")

                        ' OrElse skips CheckMD5 entirely when verification is off, and the flow
                        ' continues on the same path as a verified match.
                        If Not VerifyChecksumBeforeInstall OrElse GalProgramUtilities.CheckMD5(FilenameMD5, Path.Combine(GetDownloadDirectory, Filename)) Then

                            SendProgress(OperationStatus.InProgress, "MD5 is correct.", Now, 42, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Security check - success.")

                            If VerifyUpdateFileSize Then
                                ' Size checking is independent of the MD5 setting. A mismatch
                                ' throws FileNotFoundException, which the generic catch treats
                                ' like any other failed attempt.
                                If GalProgramUtilities.CheckFileSize(Path.Combine(GetDownloadDirectory, Filename), Filesize) Then

                                    SendProgress(OperationStatus.InProgress, $"Security check passed. File size match.", Now, 45, GalProgramOption, ProgressStatus.Processing, InstallVersion, "File security - success.")
                                Else
                                    Throw New FileNotFoundException($"Security check failed. Filesize does not match.")
                                End If
                            End If
                            Dim ProgramClosed As Boolean

                            SendProgress(OperationStatus.InProgress, $"Checking if the program {GalProgram} is in use.", Now, 50, GalProgramOption, ProgressStatus.Processing, InstallVersion, "")

                            ' Select Case True takes the first enabled option only. Kill outranks
                            ' waiting, which outranks graceful close. If none is set,
                            ' ProgramClosed stays False and the next block is skipped.
                            Select Case True
                                Case KillGalProgramBeforeUpdate
                                    SendProgress(OperationStatus.InProgress, $"Trying to kill the {GalProgram} application.", Now, 51, GalProgramOption, ProgressStatus.Processing, InstallVersion, "")
                                    ProgramClosed = GalProgramUtilities.KillGalProgram(GalProgram)
                                Case WaitForGALProcessExit
                                    SendProgress(OperationStatus.InProgress, $"Waiting for the user to exit the {GalProgram} app.", Now, 51, GalProgramOption, ProgressStatus.Processing, InstallVersion, "")
                                    ProgramClosed = GalProgramUtilities.WaitForGalProcessExit(GalProgram, UpdateCanExpire, UpdateExpiration)
                                Case CloseApplicationsGracefully
                                    SendProgress(OperationStatus.InProgress, $"Closing {GalProgram} application gracefully.", Now, 51, GalProgramOption, ProgressStatus.Processing, InstallVersion, "")
                                    ProgramClosed = GalProgramUtilities.CloseApplicationsGracefully(GalProgram)
                            End Select

                            ' Or evaluates all three flags. This block only applies when one of
                            ' the close strategies was actually tried.
                            If KillGalProgramBeforeUpdate Or WaitForGALProcessExit Or CloseApplicationsGracefully Then
                                ' And evaluates both sides, so the running check always happens.
                                ' The attempt fails only when the close call reported failure and
                                ' the program is still running; a reported failure with the
                                ' program already gone proceeds.
                                If Not ProgramClosed And GalProgramUtilities.IsGalProgramRunning(GalProgram) Then
                                    Throw New Exception($"Program {GalProgram} is still open. The update service was unable to close or kill the program.")
                                Else
                                    Select Case True
                                        Case KillGalProgramBeforeUpdate
                                            SendProgress(OperationStatus.InProgress, $"{GalProgram} was killed.", Now, 55, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Exiting the program.")
                                        Case WaitForGALProcessExit
                                            SendProgress(OperationStatus.InProgress, $"User exited the {GalProgram} program.", Now, 55, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Exiting the program.")
                                        Case CloseApplicationsGracefully
                                            SendProgress(OperationStatus.InProgress, $"{GalProgram} program was closed gracefully.", Now, 55, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Exiting the program.")
                                    End Select
                                End If
                            End If

                            ' Checked again whether or not a close strategy ran. With no strategy
                            ' configured, a running program ends the attempt at the in-use
                            ' exception below.
                            If Not GalProgramUtilities.IsGalProgramRunning(GalProgram) Then
                                SendProgress(OperationStatus.InProgress, $"The program {GalProgram} is NOT running.", Now, 60, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Program exited.")

                                ' The last cancellation point before the installer starts. Past
                                ' this line, a cancellation request is not acted on for this
                                ' attempt.
                                If Not (CancellationPending OrElse IsCancelled) Then
                                    Dim VersionBeforeUpdate As String
                                    ' Captured before the run so the post-run version can be
                                    ' compared against it.
                                    VersionBeforeUpdate = GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)
                                    SendProgress(OperationStatus.InProgress, $"Running {Filename}.", Now, 70, GalProgramOption, ProgressStatus.Running, InstallVersion, $"Updating to {InstallVersion}.")

                                    ' ExecuteUpdate either returns True or throws, so a failed run
                                    ' reaches the generic catch rather than skipping this block.
                                    If ExecuteUpdate() Then

                                        SendProgress(OperationStatus.InProgress, $"{Me.OperationType} - success for {GalProgram}.", Now, 80, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")

                                        Dim VersionAfterUpdate As String
                                        ' Read after the installer exits. It becomes
                                        ' ProgramVersionAfterInstall and appears in the success
                                        ' messages.
                                        VersionAfterUpdate = GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)
                                        SendProgress(OperationStatus.InProgress, $"Veryfing {Me.OperationType} operation.", Now, 90, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")

                                        ' Each comparison branch only sends a message. None of
                                        ' them fails the attempt, even when an older version is
                                        ' detected.
                                        If ServiceType = ServiceTypes.Update Then
                                            Select Case True
                                                Case GalProgramUtilities.IsNewerVersion(VersionBeforeUpdate, VersionAfterUpdate)
                                                    SendProgress(OperationStatus.InProgress, $"Newer version was installed. {Me.OperationType} completed. Version installed {VersionAfterUpdate}", Now, 95, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")
                                                Case GalProgramUtilities.AreVersionsSame(VersionBeforeUpdate, VersionAfterUpdate)
                                                    SendProgress(OperationStatus.InProgress, $"Reinstall of the program {GalProgram} was a success. {Me.OperationType} completed. Version installed {VersionAfterUpdate}", Now, 95, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")
                                                Case GalProgramUtilities.IsOlderVersionInstalled(VersionAfterUpdate, VersionBeforeUpdate)
                                                    SendProgress(OperationStatus.InProgress, $"Older version was installed. Version installed {VersionAfterUpdate}", Now, 95, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")
                                            End Select
                                        Else
                                            SendProgress(OperationStatus.InProgress, $"{GalProgram} - new installation completed. {Me.OperationType} completed. Version installed {VersionAfterUpdate}", Now, 95, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Verifying.")
                                        End If

                                        Me.ProgramVersionAfterInstall = VersionAfterUpdate

                                        If AutoRestartGalProgramIfNeeded Then
                                            Dim GalProgramExeFilename As String
                                            ' The restart is skipped silently when no installed
                                            ' executable path is found or the path does not exist.
                                            ' A failed restart is reported but does not fail the
                                            ' install.
                                            GalProgramExeFilename = GalProgramUtilities.GetInstalledGalProgramExe(GalProgramOption)
                                            If Not String.IsNullOrEmpty(GalProgramExeFilename) Then
                                                If File.Exists(GalProgramExeFilename) Then
                                                    If UpdateServiceTaskScheduling.RestartGalProgram(GalProgramExeFilename) Then
                                                        SendProgress(OperationStatus.InProgress, $"Restarted program {GalProgram}.", Now, 97, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Restarting the program.")
                                                    Else
                                                        SendProgress(OperationStatus.InProgress, $"Unable to restart program {GalProgram}.", Now, 97, GalProgramOption, ProgressStatus.Verifying, InstallVersion, "Unable to restart the program.")
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Sent before e.Result is set. This notification reports
                                        ' Completed at 99 percent, which updates Status ahead of
                                        ' the final message.
                                        ShowAfterUpdateNotificationIfNeeded()

                                        ' OnRunWorkerCompleted reads this Boolean to send the
                                        ' success message. Failed attempts never set it.
                                        e.Result = True

                                        UpdateCompleted = True
                                        If RequireRebootAfterUpdate Then
                                            ' Turning off user display here means the reboot
                                            ' messages, the final completion message and the
                                            ' completion handler's user message are not shown to
                                            ' the user. The queue and log still receive them.
                                            ShowProgressToUser = False
                                            SendProgress(OperationStatus.Completed, "Trying to reboot client machine.", Now, 100, GalProgramOption, ProgressStatus.Done, InstallVersion, "Trying to reboot client machine.")
                                            ' The 20 passed here matches the 20 seconds announced
                                            ' in the success message below. A failed scheduling is
                                            ' reported but the run still counts as completed.
                                            If ClientMachineInfo.ScheduleReboot(ProcessId, ResponseMessageId, 20) Then
                                                SendProgress(OperationStatus.Completed, "Rebooting client machine in 20 seconds.", Now, 100, GalProgramOption, ProgressStatus.Done, InstallVersion, "Rebooting client machine in 20 seconds.")
                                            Else
                                                SendProgress(OperationStatus.Completed, "Not able to reboot client machine.", Now, 100, GalProgramOption, ProgressStatus.Done, InstallVersion, "Not able to reboot client machine.")
                                            End If
                                        End If
                                        ' This last SendProgress leaves Status at Completed, which
                                        ' lets PerformCleanupTasks delete the must-update record
                                        ' in the Finally block.
                                        SendProgress(OperationStatus.Completed, $"{Me.OperationType} completed. Success.{If(String.IsNullOrEmpty(ProgramVersionAfterInstall), "", $"Current Version:{ProgramVersionAfterInstall}")}", Now, 100, GalProgramOption, ProgressStatus.Done, InstallVersion, "Completed. Success.")
                                    End If

                                Else
                                    HandleCancellation()
                                End If
                            Else
                                ' Each failure exit records the must-update file before throwing.
                                ' The generic catch then logs the exception, reports failure and
                                ' may retry.
                                CreateMustUpdateFileIfEnabled()
                                Throw New Exception($"Program {GalProgram} is currently in use.")
                            End If
                        Else
                            CreateMustUpdateFileIfEnabled()
                            Throw New Exception($"MD5 mismatch.")
                        End If
                    Else
                        CreateMustUpdateFileIfEnabled()
                        Throw New Exception($"File download failed.")
                    End If
                Else
                    CreateMustUpdateFileIfEnabled()
                    Throw New Exception($"Filename for the update is missing.")
                End If

            Catch ex As OperationCanceledException
                ' Cancelled: OnRunWorkerCompleted reports it, no further attempt is made, and the
                ' cleanup drops its must-update file.
                PropertyVarStatus = OperationStatus.Cancelled
                ' The Finally block still runs PerformCleanupTasks before Exit While takes effect.
                ' The Cancel flag is what OnRunWorkerCompleted sees as e.Cancelled.
                e.Cancel = True
                Exit While
            Catch ex As Exception
                Try
                    ' Event log write errors are swallowed so that the failure report below is
                    ' always attempted.
                    OBVOTIXEventLog.WriteEntry(ex.Message)
                    OBVOTIXEventLog.WriteEntry(ex.StackTrace)
                Catch e2 As Exception
                End Try
                CreateMustUpdateFileIfEnabled()
                ' Sets Status to Failed. Cleanup then keeps the must-update record, and
                ' ReportProgress sends a failure message to the queue even when progress messages
                ' are off.
                SendProgress(OperationStatus.Failed, $"{ex.Message}. {Me.OperationType} failed.", Now, 100, GalProgramOption, ProgressStatus.Failed, InstallVersion, $"Failed. {ex.Message}")
                IncludeDebugDetailsIfEnabled(ex.StackTrace & vbNewLine & ex.Message, OperationStatus.Failed, 100)
            Finally
                ' Runs after every attempt, successful, failed or cancelled. A retry therefore
                ' downloads the file again if cleanup removed it.
                PerformCleanupTasks()
            End Try
        End While

    End Sub
    Private Sub ShowBeforeUpdateNotificationIfNeeded()

        Try
            If ShowNotificationBeforeUpdate Then
                ' The synchronizer decides per program, type and ProcessId whether to show this.
                ' It can suppress a notification that another path already showed.
                If NotificationSynchronizer.ShouldShowNotification(GalProgram, NotificationSynchronizer.NotificationType.BeforeUpdate, ProcessId) Then

                    ' Show the balloon tip notification through the event viewer notification
                    Dim updateNotification As New UpdateNotificationEventMessage(0) With {
                    .Title = "Software Update Starting",
                    .Message = $"The {GalProgramUtilities.GetGalProgramDisplayName(GalProgram)} software update is about to begin. Please save your work and close the application if it is currently running.",
                    .TimeoutSeconds = 30
                }
                    updateNotification.Send()

                    SendProgress(OperationStatus.InProgress, $"Before-update notification shown to user for {GalProgram}.", Now, 15, GalProgramOption, ProgressStatus.Processing, InstallVersion, "Notification shown.")
                End If
            End If
        Catch ex As Exception
            ' Notification errors are only logged. A failure to notify never stops the install.
            OBVOTIXEventLog.WriteEntry($"Error showing before-update notification: {ex}")
        End Try

    End Sub
    Private Sub ShowAfterUpdateNotificationIfNeeded()
        Try
            If ShowNotificationAfterUpdate Then
                ' Gated the same way as the before-update notification, but with the AfterUpdate
                ' type, so the two are tracked separately.
                If NotificationSynchronizer.ShouldShowNotification(GalProgram, NotificationSynchronizer.NotificationType.AfterUpdate, ProcessId) Then

                    ' Show the balloon tip notification through the event viewer notification
                    Dim updateNotification As New UpdateNotificationEventMessage(0) With {
                    .Title = "Software Update Completed",
                    .Message = $"The {GalProgramUtilities.GetGalProgramDisplayName(GalProgram)} software has been successfully updated to version {InstallVersion}.",
                    .TimeoutSeconds = 15
                }
                    updateNotification.Send()

                    SendProgress(OperationStatus.Completed, $"After-update notification shown to user for {GalProgram}.", Now, 99, GalProgramOption, ProgressStatus.Done, InstallVersion, "Update notification shown.")
                End If
            End If

        Catch ex As Exception
            ' Logged and swallowed, so a successful install is still reported as successful.
            OBVOTIXEventLog.WriteEntry($"Error showing after-update notification: {ex}")
        End Try
    End Sub
    Private Sub CreateMustUpdateFileIfEnabled()
        Try
            ' And evaluates both operands. If the transfer object was never created, the property
            ' access throws and the empty catch hides it, and nothing is written.
            If UpdateMustSucceed And Not GalProgramInstallServiceDataTransferObject.DataTransferFileExists Then

                ' Every install setting is copied so the stored record carries the full
                ' configuration of this run.
                GalProgramInstallServiceDataTransferObject.Encrypt = True
                GalProgramInstallServiceDataTransferObject.ClientId = ClientId
                GalProgramInstallServiceDataTransferObject.ProcessId = ProcessId
                GalProgramInstallServiceDataTransferObject.ResponseMessageId = ResponseMessageId
                GalProgramInstallServiceDataTransferObject.GalProgram = GalProgram
                GalProgramInstallServiceDataTransferObject.Filename = Filename
                GalProgramInstallServiceDataTransferObject.FilenameMD5 = FilenameMD5
                GalProgramInstallServiceDataTransferObject.ExecuteDate = ExecuteDate
                GalProgramInstallServiceDataTransferObject.InstallVersion = InstallVersion
                GalProgramInstallServiceDataTransferObject.RequireInternetConnection = RequireInternetConnection
                GalProgramInstallServiceDataTransferObject.RetryUpdateOnFail = RetryUpdateOnFail
                GalProgramInstallServiceDataTransferObject.AllowUserToDefer = AllowUserToDefer
                GalProgramInstallServiceDataTransferObject.MaxDeferDays = MaxDeferDays
                GalProgramInstallServiceDataTransferObject.BlockUpdateDuringWorkHours = BlockUpdateDuringWorkHours
                GalProgramInstallServiceDataTransferObject.ForceUpdateAfterDeadline = ForceUpdateAfterDeadline
                GalProgramInstallServiceDataTransferObject.EnableLogging = EnableLogging
                GalProgramInstallServiceDataTransferObject.IncludeDebugInfo = IncludeDebugInfo
                GalProgramInstallServiceDataTransferObject.AllowUserCancel = AllowUserCancel

                GalProgramInstallServiceDataTransferObject.ShowProgressToUser = ShowProgressToUser

                GalProgramInstallServiceDataTransferObject.RetryDownloadCount = RetryDownloadCount

                GalProgramInstallServiceDataTransferObject.RequireAcknowledgementToProceed = RequireAcknowledgementToProceed
                GalProgramInstallServiceDataTransferObject.VerifyChecksumBeforeInstall = VerifyChecksumBeforeInstall
                GalProgramInstallServiceDataTransferObject.VerifyUpdateFileSize = VerifyUpdateFileSize
                GalProgramInstallServiceDataTransferObject.Filesize = Filesize
                GalProgramInstallServiceDataTransferObject.UseTempDownloadDirectory = UseTempDownloadDirectory
                GalProgramInstallServiceDataTransferObject.CleanTempFilesAfterUpdate = CleanTempFilesAfterUpdate
                GalProgramInstallServiceDataTransferObject.UpdateCanExpire = UpdateCanExpire
                GalProgramInstallServiceDataTransferObject.LogToEventViewer = LogToEventViewer
                GalProgramInstallServiceDataTransferObject.AllowSameVersionReinstall = AllowSameVersionReinstall
                GalProgramInstallServiceDataTransferObject.CloseApplicationsGracefully = CloseApplicationsGracefully

                GalProgramInstallServiceDataTransferObject.AutoRestartGalProgramIfNeeded = AutoRestartGalProgramIfNeeded
                GalProgramInstallServiceDataTransferObject.KillGalProgramBeforeUpdate = KillGalProgramBeforeUpdate
                ' When the update cannot expire, the record still gets a concrete expiration: the
                ' moment of writing plus 20 years.
                GalProgramInstallServiceDataTransferObject.UpdateExpiration = If(UpdateCanExpire, UpdateExpiration, Now.AddYears(20))


                GalProgramInstallServiceDataTransferObject.WaitForGALProcessExit = WaitForGALProcessExit
                GalProgramInstallServiceDataTransferObject.ShowNotificationBeforeUpdate = ShowNotificationBeforeUpdate
                GalProgramInstallServiceDataTransferObject.ShowNotificationAfterUpdate = ShowNotificationAfterUpdate
                GalProgramInstallServiceDataTransferObject.RequireRebootAfterUpdate = RequireRebootAfterUpdate
                GalProgramInstallServiceDataTransferObject.SendProgressMessagesToMsgQue = SendProgressMessagesToMsgQue
                GalProgramInstallServiceDataTransferObject.UpdateMustSucceed = UpdateMustSucceed
                ' Written once. Later calls in the same run see the file exists and skip the copy.
                GalProgramInstallServiceDataTransferObject.WriteToFile()

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Steps run in order inside one Try. An error in an earlier step is logged and prevents the
    ''' later steps, including the record deletion.
    ''' </summary>
    Private Sub PerformCleanupTasks()
        Try
            ' Perform cleanup tasks here
            CleanupDownloadedFile()
            NotificationSynchronizer.CleanupExpiredNotifications()

            If UpdateMustSucceed Then
                ' This path is built from the working directory, the common XML folder, a mupd
                ' subfolder and the ProcessId.
                If File.Exists(Path.Combine(WorkingDirectory.GetWorkingDirectory(), WorkingDirectory.CommonXmlFilesDirectory, "mupd", $"{ProcessId}.xml")) Then
                    ' The record is kept when Status is Failed or any other in-progress value, so
                    ' an unfinished or failed install leaves it on disk. Completed and Cancelled
                    ' remove it.
                    If (Me.Status = GalProgramService.OperationStatus.Completed Or Me.Status = GalProgramService.OperationStatus.Cancelled) Then
                        File.Delete(Path.Combine(WorkingDirectory.GetWorkingDirectory(), WorkingDirectory.CommonXmlFilesDirectory, "mupd", $"{ProcessId}.xml"))
                    End If
                End If
            End If
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"Error during cleanup tasks: {ex}")
        End Try

    End Sub
    Private Function CanUserDefer() As Boolean
        ' Check if the installation settings allow the user to defer the update process
        Return AllowUserToDefer
    End Function
    Private Function GetMaxDeferDays() As Integer
        ' Get the maximum number of days the user can defer the update process
        Return MaxDeferDays
    End Function
    Private Function ShouldForceUpdateAfterDeadline() As Boolean
        ' Check if the update should be forced after the maximum deferral period

        Return (ForceUpdateAfterDeadline And UpdateCanExpire) AndAlso Now > UpdateExpiration
    End Function
    Private Sub LogInfoIfEnabled(UpdateStatus As OperationStatus, StatusMessage As String, LogTimestamp As DateTime, ProgressPercentage As Integer)
        If EnableLogging Then
            ' The whole log is written after every entry, so the file on disk is current even if
            ' the process stops mid-install.
            InstallLog.AddLogEntry(UpdateStatus, StatusMessage, LogTimestamp, ProgressPercentage)
            InstallLog.WriteToFile()
        End If
        If LogToEventViewer Then
            OBVOTIXEventLog.WriteEntry($"{StatusMessage}")
        End If

    End Sub
    Private Sub IncludeDebugDetailsIfEnabled(debuginfo As String, OperationStatus As OperationStatus, ProgressPercentage As Integer)
        ' Check if the installation settings include debug information
        If IncludeDebugInfo Then
            OBVOTIXEventLog.WriteEntry($"{debuginfo}")
            ' Adds the entry without writing the file. It reaches disk only through a later
            ' WriteToFile on the same log object.
            InstallLog.AddLogEntry(OperationStatus, debuginfo, Now, ProgressPercentage)
        End If
    End Sub
    Private Sub SendProgressToEventViewer(program As GALProgramOption, status As OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus, PercentageComplete As Integer, version As String, info As String)
        ' The only gate for user-visible progress. Setting ShowProgressToUser to False silences
        ' this path while queue and log reporting continue.
        If ShowProgressToUser Then
            OBVOTIX.EventLog.UpdateProgressEventMessage.SendProgress(OBVOTIX.EventLog.ServiceLogs.JUMS, program, status, PercentageComplete, version, info, 10)
        End If
    End Sub
    Private Function CanUserCancelUpdate() As Boolean
        ' Check if the installation settings allow the user to cancel the update
        Return AllowUserCancel
    End Function
    Private Function UserAcceptedOperation(ByVal Operation As String) As Boolean
        Dim result As Boolean

        ' Without the acknowledgement requirement this returns before the Try, so none of the
        ' synchronizer calls, including the Finally cleanup, run.
        If Not RequireAcknowledgementToProceed Then
            Return True
        End If

        Try
            ' Clean up any expired processes
            UpdateAcknowledgementSynchronizer.CleanupExpiredProcesses()

            ' Send pending progress message
            SendProgress(OperationStatus.Pending, "Waiting for user acknowledgement to proceed with the operation.", Now, 1, GalProgramOption, ProgressStatus.Waiting, InstallVersion, "Waiting for user response.")

            ' Request user acknowledgement
            result = UpdateAcknowledgementSynchronizer.RequestUserAcknowledgement(ProcessId, Operation, GalProgram, InstallVersion)

            If result Then
                SendProgress(OperationStatus.Pending, "User accepted the operation. Proceeding.", Now, 5, GalProgramOption, ProgressStatus.Scheduling, InstallVersion, "User accepted.")
            Else
                ' Reports Cancelled here, but the caller turns a False result into an ordinary
                ' exception, so the attempt ends as Failed.
                SendProgress(OperationStatus.Cancelled, "User denied the operation or acknowledgement timed out.", Now, 100, GalProgramOption, ProgressStatus.Cancelled, InstallVersion, "User denied or timeout.")
            End If

            Return result
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"Error in UserAcceptedOperation: {ex}")
            ' Any error during the request counts as a denial, so the install does not proceed
            ' without an explicit acceptance.
            Return False
        Finally
            ' Always ensure cleanup
            UpdateAcknowledgementSynchronizer.Instance.UnregisterActiveProcess(ProcessId)
            ' Unregistering and saving run on every path through the Try, including exceptions, so
            ' a finished request never stays registered under this ProcessId.
            UpdateAcknowledgementSynchronizer.Instance.SaveState()
        End Try
    End Function
    Private Function IsFilenameInsideDownloadDirectory() As Boolean
        If String.IsNullOrEmpty(Filename) Then
            Return False
        End If
        Dim DownloadDirectory As String = GetDownloadDirectory()
        ' An empty download directory falls back to ".", which GetFullPath resolves against the
        ' current directory.
        Dim BaseDirectory As String = Path.GetFullPath(If(String.IsNullOrEmpty(DownloadDirectory), ".", DownloadDirectory))
        If Not BaseDirectory.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            ' The trailing separator stops prefix matches on sibling folders. Without it, a base
            ' of C:\dl would also accept C:\dl2\x.exe.
            BaseDirectory &= Path.DirectorySeparatorChar
        End If
        Dim FullFilename As String = Path.GetFullPath(Path.Combine(BaseDirectory, Filename))
        ' Relative names with .. are resolved first, so C:\dl\ plus ..\x.exe becomes C:\x.exe and
        ' fails. An absolute Filename replaces the base in Path.Combine and is rejected unless it
        ' lies inside the base.
        Return FullFilename.StartsWith(BaseDirectory, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function GetDownloadDirectory() As String
        ' Download, existence check, MD5, size check, run and cleanup all call this method again.
        ' Changing UseTempDownloadDirectory during a run would point those steps at different
        ' folders.
        If UseTempDownloadDirectory Then
            ' Use temporary directory for download
            Return Path.GetTempPath()
        Else
            ' Use the specified download directory from the configuration
            Return WorkingDirectory.GetWorkingDirectory()
        End If
    End Function
    Private Sub CleanupTempFilesIfNeeded(filePath As String)
        ' Uses the same flag as CleanupDownloadedFile but takes any path and does no containment
        ' check.
        If CleanTempFilesAfterUpdate AndAlso File.Exists(filePath) Then
            ' Clean up the temporary file after update if enabled
            File.Delete(filePath)
        End If
    End Sub
    Private Sub SendProgress(UpdateStatus As OperationStatus, StatusMessage As String, LogTimestamp As DateTime, ProgressPercentage As Integer, program As GALProgramOption, status As OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus, version As String, info As String)
        ' Status is updated before any reporting, so observers and PerformCleanupTasks see the
        ' newest status even if a later reporting step fails.
        PropertyVarStatus = UpdateStatus

        LogInfoIfEnabled(UpdateStatus, StatusMessage, LogTimestamp, ProgressPercentage)

        ' Passes False for the override, so queue sending is governed only by
        ' SendProgressMessagesToMsgQue. The status is passed so failures can still be forced
        ' through.
        ReportProgress(ProgressPercentage, StatusMessage, False, UpdateStatus)

        SendProgressToEventViewer(program, status, ProgressPercentage, version, info)

    End Sub
    Private Function ExecuteUpdate() As Boolean
        Dim UpdateSuccess As Boolean
        Dim exeRunsuccess AS boolean
        Dim ProgramExeFilename As String
        ' Re-checked here so the executable path is confirmed again right before it is run.
        If Not IsFilenameInsideDownloadDirectory() Then
            Throw New Exception($"Filename {Filename} does not resolve to a file in the download directory.")
        End If
        ProgramExeFilename = Path.Combine(GetDownloadDirectory, Filename)
        Dim ExeOutput As String = Nothing
        Dim ExeError As String = Nothing

        ' Runs the downloaded file with the argument given here. Output and error text are
        ' captured into the two locals, which this method does not read.
        exeRunsuccess = GalProgramUtilities.RunExecutable(ProgramExeFilename, " /S", ExeOutput, ExeError)

        If exeRunsuccess Then

            SendProgress(OperationStatus.InProgress, $"Run {Filename} - success.", Now, 75, GalProgramOption, ProgressStatus.Running, InstallVersion, "Executing update.")

            UpdateSuccess = exeRunsuccess
        Else
            ' A failed run throws rather than returning False, so the caller's failure path is the
            ' generic catch.
            Throw New Exception("Executable run failed.")
        End If

        Return UpdateSuccess
    End Function
    Private Sub HandleCancellation()
        ' Throwing unwinds straight to the OperationCanceledException catch in OnDoWork, which
        ' ends the retry loop and marks the run cancelled.
        Throw New OperationCanceledException("Update process was cancelled.")
    End Sub

    Private Sub CleanupDownloadedFile()

        Try
            ' Returning early here means a file outside the download directory is never deleted.
            If Not IsFilenameInsideDownloadDirectory() Then
                Return
            End If
            Dim filePath As String = Path.Combine(GetDownloadDirectory, Filename)

            ' Delete the file if CleanTempFilesAfterUpdate is true and the file exists
            If CleanTempFilesAfterUpdate AndAlso File.Exists(filePath) Then
                ' Deletion only happens when cleanup is enabled. Errors are swallowed so cleanup
                ' cannot turn a success into a failure.
                File.Delete(filePath)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ReportProgress(Percent As Integer, StatusMessage As String, Optional OverrideSendingMessages As Boolean = False, Optional Status As OperationStatus = OperationStatus.InProgress)
        Try
            ' Raise the ProgressChanged event to report progress to the UI

            If WorkerReportsProgress Then
                ' Raises the worker's progress event with the message as user state.
                MyBase.ReportProgress(Percent, StatusMessage)
            End If

            ' Send a message to the message queue with progress status
            If SendProgressMessagesToMsgQue And Not OverrideSendingMessages Then
                GalqueMsgqueApiClient.SendProgressStatus(StatusMessage, ClientId, GalProgramOption, "INSTALL", ResponseMessageId, Percent)
            End If

            ' Ensures failures still reach the queue when progress messages are disabled. For
            ' example, with the setting off and status Failed, one "Operation failed." message is
            ' sent at 100. With the setting on, this branch is skipped so the failure is not sent
            ' twice.
            If Status = OperationStatus.Failed And Not SendProgressMessagesToMsgQue Then
                GalqueMsgqueApiClient.SendProgressStatus($"Operation failed. {StatusMessage}", ClientId, GalProgramOption, "INSTALL", ResponseMessageId, 100)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub OnRunWorkerCompleted(ByVal e As RunWorkerCompletedEventArgs)
        ' Handle the completion of the update operation

        ' If cancelled, handle the cancellation and clean up
        ' Report any errors that occurred during the update
        ' Report the final progress or completion status

        If e.Cancelled Then ' User cancelled
            ' Update was cancelled
            PropertyVarStatus = OperationStatus.Cancelled
            ' The cancelled branch sends its queue message directly, regardless of
            ' SendProgressMessagesToMsgQue.
            InstallLog.AddLogEntry(OperationStatus.Cancelled, $"Update for {GalProgram} has been cancelled.", DateTime.Now, 100)
            LogInfoIfEnabled(OperationStatus.Cancelled, $"Update for {GalProgram} has been cancelled.", DateTime.Now, 100)

            GalqueMsgqueApiClient.SendProgressStatus($"Update for {GalProgram} has been cancelled.", ClientId, GalProgramOption, "INSTALL", ResponseMessageId, 100)
            SendProgressToEventViewer(GalProgramOption, ProgressStatus.Cancelled, 100, InstallVersion, $"Operation cancelled.")

        ElseIf e.Error IsNot Nothing Then
            ' Update failed
            PropertyVarStatus = OperationStatus.Failed
            ' e.Error is set only when an exception escapes OnDoWork's own handlers. Failures
            ' caught inside the loop never reach this branch.
            InstallLog.AddLogEntry(OperationStatus.Failed, $"Update for {GalProgram} has failed.", DateTime.Now, 100)
            LogInfoIfEnabled(OperationStatus.Failed, $"Update for {GalProgram} has failed.", DateTime.Now, 100)

            GalqueMsgqueApiClient.SendProgressStatus($"Update for {GalProgram} has failed.", ClientId, GalProgramOption, "INSTALL", ResponseMessageId, 100)
            SendProgressToEventViewer(GalProgramOption, ProgressStatus.Failed, 100, InstallVersion, $"Update for {GalProgram} has failed.")
            ' Records the must-update file when an escaped exception ended the run.
            CreateMustUpdateFileIfEnabled()
        Else
            ' CType of Nothing gives False, so attempts that failed inside OnDoWork send nothing
            ' here. Their failure was already reported from the catch block.
            If CType(e.Result, Boolean) Then
                PropertyVarStatus = OperationStatus.Completed
                InstallLog.AddLogEntry(OperationStatus.Completed, $"Success.", DateTime.Now, 100)
                LogInfoIfEnabled(OperationStatus.Completed, $"Success.", DateTime.Now, 100)

                ' Appends the installed version when one was read, matching the final message sent
                ' from OnDoWork.
                GalqueMsgqueApiClient.SendProgressStatus($"Success.{If(String.IsNullOrEmpty(ProgramVersionAfterInstall), "", $"Current Version:{ProgramVersionAfterInstall}")}", ClientId, GalProgramOption, "INSTALL", ResponseMessageId, 100)
                SendProgressToEventViewer(GalProgramOption, ProgressStatus.Done, 100, InstallVersion, $"Success.")
            End If

        End If
    End Sub
    Public Sub CancelUpdate()
        ' The local flag is set as well as CancelAsync, so wait loops and the download call see
        ' the request through IsCancelled as well as CancellationPending.
        IsCancelled = True
        MyBase.CancelAsync()
    End Sub
End Class
