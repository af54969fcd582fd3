Option Explicit On

Imports System.IO
Imports System.Threading
Imports OBVOTIX.Services.Core

Namespace UpdateService
''' <summary>
''' Runs one install of a program as a background job, configured entirely through the public
''' properties before the run starts. OnDoWork drives the whole sequence and sends every status
''' change through SendProgress. SendProgress updates Status, writes the install log, and reports to
''' the base worker, the message queue and the pipe client. When UpdateMustSucceed is set, a
''' must-update file is written at the start of each attempt and on failures. PerformCleanupTasks
''' deletes that file only after a Completed or Cancelled outcome.
''' </summary>
Public Class InstallWorker
    Inherits BackgroundWorker
    ''' <summary>
    ''' Holds the status of the most recent SendProgress call, or the value set by the cancellation
    ''' handler and OnRunWorkerCompleted. PerformCleanupTasks reads it to decide whether the
    ''' must-update file may be deleted, so a Failed value keeps that file.
    ''' </summary>
    Private PropertyVarStatus As OperationStatus
    ''' <summary>
    ''' Parsed in the GalProgram setter and passed with the progress, download and status calls;
    ''' UNKNOWN when the text matches no enum member.
    ''' </summary>
    Private PropertyVarGalProgramOption As GALProgramOption
    Private PropertyVarGalProgram As String
    ''' <summary>
    ''' Replaced at the start of every attempt in OnDoWork, so each attempt gets its own log object.
    ''' LogInfoIfEnabled, IncludeDebugDetailsIfEnabled and OnRunWorkerCompleted dereference it, so
    ''' they rely on OnDoWork having created it first.
    ''' </summary>
    Private InstallLog As InstallServiceLog
    ''' <summary>
    ''' System event log writer created in the constructor. It is used for errors, for debug details
    ''' and, when LogToEventViewer is True, for every logged status message.
    ''' </summary>
    Private OBVOTIXEventLog As OBVOTIX.Services.Diagnostics.EventLog
    ''' <summary>
    ''' Also recreated per attempt. CreateMustUpdateFileIfEnabled fills and writes it, and its empty
    ''' Catch swallows the exception raised if this is still Nothing.
    ''' </summary>
    Private GalProgramInstallServiceDataTransferObject As DeploymentInstructionsDto
    Public Property ClientId As String
    ''' <summary>
    ''' ProcessId can be used to follow individual process via logs.
    ''' </summary>
    Public Property ProcessId As String
    ''' <summary>
    ''' Passed unchanged to every UpdateServiceApiClient call and to ScheduleReboot.
    ''' </summary>
    Public Property ResponseMessageId As String
    ''' <summary>
    ''' INSTALL for Installations. This denotes the Gal program to update. ex: APP, STR, etc..
    ''' </summary>
    Public Property GalProgram As String
        Get
            Return PropertyVarGalProgram
        End Get
        Set(value As String)
            ' The raw text is stored as given, while the enum copy is parsed from the trimmed
            ' text, case-insensitively. A Nothing value makes Trim throw; the empty Catch swallows
            ' it and the enum field keeps whatever it held before.
            PropertyVarGalProgram = value
            Try
                Dim enumValue As GALProgramOption

                If [System].Enum.TryParse(Of GALProgramOption)(value.Trim, True, enumValue) Then
                    PropertyVarGalProgramOption = enumValue
                Else
                    PropertyVarGalProgramOption = GALProgramOption.UNKNOWN
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property Filename As String
    Public Property InstallVersion As String
    ''' <summary>
    ''' Expected checksum given to CheckMD5; consulted only when VerifyChecksumBeforeInstall is
    ''' True.
    ''' </summary>
    Public Property FilenameMD5 As String
    ''' <summary>
    ''' Nothing or a past time starts the run at once; a future time makes OnDoWork wait until that
    ''' time.
    ''' </summary>
    Public Property ExecuteDate As DateTime?
    ''' <summary>
    ''' Defaults to True; while True, every progress message is also sent to the API through
    ''' ReportProgress.
    ''' </summary>
    Public Property SendProgressMessagesToMsgQue As Boolean = True


    ' Feature Gates (all from GalProgramDeploymentInstructionsDto)
    Public Property ShowNotificationAfterUpdate As Boolean
    Public Property ShowNotificationBeforeUpdate As Boolean
    Public Property WaitForGALProcessExit As Boolean
    Public Property KillGalProgramBeforeUpdate As Boolean
    Public Property CloseApplicationsGracefully As Boolean
    Public Property AutoRestartGalProgramIfNeeded As Boolean
    Public Property RequireRebootAfterUpdate As Boolean
    Public Property AllowSameVersionReinstall As Boolean
    ''' <summary>
    ''' Handed to DownloadExecutable for its own download retries; separate from the whole-run retry
    ''' controlled by RetryUpdateOnFail.
    ''' </summary>
    Public Property RetryDownloadCount As Integer
    Public Property RequireInternetConnection As Boolean
    Public Property RetryUpdateOnFail As Boolean
    Public Property AllowUserToDefer As Boolean
    Public Property MaxDeferDays As Integer
    Public Property BlockUpdateDuringWorkHours As Boolean
    Public Property ForceUpdateAfterDeadline As Boolean 'Force update regardless of what is selected on the client
    Public Property EnableLogging As Boolean
    Public Property IncludeDebugInfo As Boolean
    Public Property LogToEventViewer As Boolean
    Public Property ShowProgressToUser As Boolean
    Public Property AllowUserCancel As Boolean
    Public Property RequireAcknowledgementToProceed As Boolean
    Public Property VerifyChecksumBeforeInstall As Boolean
    Public Property VerifyUpdateFileSize As Boolean
    ''' <summary>
    ''' Expected size compared against the downloaded file by CheckFileSize, only when
    ''' VerifyUpdateFileSize is True.
    ''' </summary>
    Public Property Filesize As Long
    Public Property UpdateMustSucceed As Boolean
    Public Property UseTempDownloadDirectory As Boolean
    Public Property CleanTempFilesAfterUpdate As Boolean
    Public Property UpdateCanExpire As Boolean
    ''' <summary>
    ''' Only honoured when UpdateCanExpire is True. When it is False, CreateMustUpdateFileIfEnabled
    ''' stores a date 20 years ahead instead.
    ''' </summary>
    Public Property UpdateExpiration As DateTime
    ''' <summary>
    ''' Set by CancelUpdate and polled next to CancellationPending in the waiting loops and right
    ''' before the installer runs.
    ''' </summary>
    Private Property IsCancelled As Boolean = False
    ''' <summary>
    ''' Set after verification and appended to the final success messages when not empty.
    ''' </summary>
    Private Property ProgramVersionAfterInstall As String 'this is the program version after the install completes.
    ''' <summary>
    ''' The named pipe server used to deliver progress, notifications, and events to the UI client.
    ''' </summary>
    Public Property PipeServer As UpdateServicePipeServer
    ''' <summary>
    ''' Hides the base Status and returns the value kept in PropertyVarStatus.
    ''' </summary>
    Public Overloads ReadOnly Property Status As OperationStatus
        Get
            Return PropertyVarStatus
        End Get
    End Property
    ''' <summary>
    ''' Always returns True. ReportProgress checks Me.WorkerReportsProgress, which resolves here, so
    ''' base progress reporting is never skipped.
    ''' </summary>
    Public Overloads ReadOnly Property WorkerReportsProgress As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always True, matching what the constructor sets on the base worker.
    ''' </summary>
    Public Overloads ReadOnly Property WorkerSupportsCancellation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The fixed Install value makes OnDoWork's verification step always take its Install branch in
    ''' this class.
    ''' </summary>
    Public Overrides ReadOnly Property ServiceType As ServiceTypes
        Get
            Return ServiceTypes.Install
        End Get
    End Property

    Public Overrides ReadOnly Property OperationType As String
        Get
            Return "Install"
        End Get
    End Property

    ''' <summary>
    ''' Enables progress and cancellation on the base worker and creates the event log writer used
    ''' by every error path. The event log is therefore available before any property is set.
    ''' </summary>
    Public Sub New()
        MyBase.New
        MyBase.WorkerReportsProgress = True
        MyBase.WorkerSupportsCancellation = True
        OBVOTIXEventLog = New OBVOTIX.Services.Diagnostics.EventLog(OBVOTIX.Services.Diagnostics.EventLogs.SystemLogs)
    End Sub
    ''' <summary>
    ''' Runs one attempt, or two when RetryUpdateOnFail is True. A successful attempt sets e.Result
    ''' to True and stops the loop. An OperationCanceledException ends the loop as cancelled. Any
    ''' other exception is logged and reported as Failed, and then the next attempt, if any, starts.
    ''' PerformCleanupTasks runs after every attempt, including a final failed one.
    ''' </summary>
    Protected Overloads Overrides Sub OnDoWork(ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim IsUserClosedApplication As Boolean
        Dim exePath As String
        Dim VersionBeforeInstall As String
        Dim VersionAfterInstall As String
        Dim RetryCount As Integer
        Dim MaxRetries As Integer = If(RetryUpdateOnFail, 2, 1)
        Dim UpdateSucceeded As Boolean = False

        ' Example: with RetryUpdateOnFail True, a first attempt failing on "MD5 mismatch." leaves
        ' RetryCount 1 and UpdateSucceeded False. A second attempt then runs from the top with a
        ' fresh log and DTO.
        While RetryCount < MaxRetries AndAlso Not UpdateSucceeded
            RetryCount += 1

            InstallLog = New InstallServiceLog(ProcessId)
            InstallLog.UpdateId = ProcessId
            InstallLog.GalProgramUpdated = GalProgram
            InstallLog.GalProgramFilename = Filename
            Try
                ' Initialize the DTO
                GalProgramInstallServiceDataTransferObject = New DeploymentInstructionsDto(ProcessId)

                'first, check if we need to write to file.
                CreateMustUpdateFileIfEnabled()

                ' Check if the operation requires user permission
                If Not AskUserForPermissionToRunOperation(OperationType) Then
                    ' Forcing RetryCount to MaxRetries makes the loop condition false after the
                    ' catch, so a denial is reported once as Failed and never retried.
                    RetryCount = MaxRetries
                    Throw New Exception($"User denied {OperationType}.")
                End If

                ' Check the time to block update if necessary.
                If BlockUpdateDuringWorkHours Then
                    ' Hours 8 through 17 are blocked, which covers 08:00 up to 17:59 local time.
                    ' At 17:30 the hour is 17 and the worker waits; at 18:00 it proceeds.
                    If Now.Hour >= 8 AndAlso Now.Hour <= 17 Then
                        SendProgress(OperationStatus.Pending, $"Current configuration requires hours to be before 8am or after 5pm. No update is allowed during working hours. Waiting.", Now, 3, PropertyVarGalProgramOption, "Running", InstallVersion, $"Current configuration requires hours to be before 8am or after 5pm. No update is allowed during working hours. Waiting.")
                        While Now.Hour >= 8 AndAlso Now.Hour <= 17
                            ' Cancellation is only noticed between the five-minute sleeps, so a
                            ' cancel request can take up to five minutes to take effect here.
                            If CancellationPending OrElse IsCancelled Then
                                HandleCancellation()
                                Exit Sub
                            End If
                            Threading.Thread.Sleep(TimeSpan.FromMinutes(5))
                        End While
                        SendProgress(OperationStatus.Pending, $"Proceeding with update.", Now, 4, PropertyVarGalProgramOption, "Running", InstallVersion, $"Proceeding with update.")
                    End If
                End If

                'Show progress that we are about to start the update specifically if this is attempt #2.
                If RetryCount > 1 Then
                    SendProgress(OperationStatus.Pending, $"{OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}. ATTEMPT #2.", Now, 5, PropertyVarGalProgramOption, "Running", InstallVersion, $"{OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}. ATTEMPT #2.")
                End If

                SendProgress(OperationStatus.Pending, $"{OperationType} is pending.", Now, 5, PropertyVarGalProgramOption, "Running", InstallVersion, $"{OperationType} is pending.")

                ' Check if ExecuteDate is provided and if it's in the future
                If ExecuteDate.HasValue AndAlso ExecuteDate > Now Then
                    InstallLog.UpdateScheduledTime = ExecuteDate
                    SendProgress(OperationStatus.UpdateIsScheduled, $"{OperationType} is scheduled for {ExecuteDate:MM/dd/yyyy HHmm}. Entering idle mode.", Date.Now, 10, PropertyVarGalProgramOption, "Scheduled", InstallVersion, "")
                    ' Enter idle mode and wait for ExecuteDate
                    While Date.Now < ExecuteDate.Value
                        ' Checked once per 30-second sleep, so a cancel during the scheduled wait
                        ' takes effect within about 30 seconds.
                        If CancellationPending OrElse IsCancelled Then
                            HandleCancellation()
                            Exit Sub
                        End If
                        Threading.Thread.Sleep(30000) ' Sleep for 30 seconds before checking again
                    End While
                Else
                    ' When ExecuteDate is Nothing, the interpolated date text is empty.
                    SendProgress(OperationStatus.Pending, $"{OperationType} process begins {ExecuteDate:MM/dd/yyyy HHmm}.", Date.Now, 10, PropertyVarGalProgramOption, "Running", InstallVersion, "")
                End If

                ' Check if internet connection is required and available
                If RequireInternetConnection AndAlso Not ClientMachineInfo.IsConnectedToInternet Then
                    Throw New Exception($"There is no connection to the internet. Current configuration requires the internet connection. Time currently:{Now}.")
                End If
                ' Check if update can expire and has expired
                If UpdateCanExpire AndAlso Now > UpdateExpiration Then
                    Throw New Exception($"The update has already expired. Expiration date:{UpdateExpiration}. Time currently:{Now}.")
                End If

                ' Show notification only on the first attempt (RetryCount = 1)
                If RetryCount = 1 Then
                    ShowBeforeUpdateNotificationIfNeeded()
                End If

                SendProgress(OperationStatus.InProgress, $"Starting {OperationType} for {GalProgram}.", Date.Now, 20, PropertyVarGalProgramOption, "Preparing", InstallVersion, "")
                ' Download file is needed.
                If Not String.IsNullOrEmpty(Filename) Then
                    SendProgress(OperationStatus.InProgress, $"Downloading {Filename}...", Date.Now, 25, PropertyVarGalProgramOption, "Downloading", InstallVersion, $"Downloading {Filename}.")
                    ' Computed before downloading. A Filename that resolves outside the download
                    ' directory throws InvalidOperationException and fails the attempt before
                    ' anything is fetched.
                    Dim downloadFilePath As String = GetDownloadFilePath()
                    ' A False return leads to the "File download failed." branch. A True return is
                    ' still followed by an existence check on the computed path.
                    If UpdateServiceApiClient.DownloadExecutable(Filename, GetDownloadDirectory(), ResponseMessageId, PropertyVarGalProgramOption, ClientId, "INSTALL", 30, CancellationPending, IsCancelled, RetryDownloadCount) Then
                        If Not File.Exists(downloadFilePath) Then
                            Throw New FileNotFoundException($"Exe file {Filename} not found.")
                        End If
                        SendProgress(OperationStatus.InProgress, $"File {Filename} downloaded successfully.", Date.Now, 32, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"File {Filename} downloaded successfully.")
                        ' Check installed version
                        If GalProgramUtilities.AreVersionsSame(GalProgramUtilities.GetVersionFromFilename(Filename), GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)) Then
                            If Not AllowSameVersionReinstall Then
                                Throw New Exception($"Based on the configuration save version reinstall is not permitted.")
                            End If
                            SendProgress(OperationStatus.InProgress, $"Allowing reinstallation.", Date.Now, 35, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Reinstallation.")
                        End If
                        'Security check begin'
                        SendProgress(OperationStatus.InProgress, $"Performing MD5 security check on {Filename}.", Date.Now, 40, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Security check.")
                        ' OrElse short-circuits, so with VerifyChecksumBeforeInstall False,
                        ' CheckMD5 is never called and the branch proceeds as if the check had
                        ' passed. With it True, a mismatch falls through to the "MD5 mismatch."
                        ' Else.
                        If Not VerifyChecksumBeforeInstall OrElse GalProgramUtilities.CheckMD5(FilenameMD5, downloadFilePath) Then
                            SendProgress(OperationStatus.InProgress, $"MD5 is correct.", Now, 42, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Security check - success.")
                            If VerifyUpdateFileSize Then
                                ' Verify the size of downloaded file
                                If GalProgramUtilities.CheckFileSize(downloadFilePath, Filesize) Then
                                    SendProgress(OperationStatus.InProgress, $"Security check passed. File size match.", Date.Now, 45, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"File security - success.")
                                Else
                                    ' Handled by the general handler like every other failure,
                                    ' regardless of the exception type.
                                    Throw New FileNotFoundException($"Security check failed. Filesize does not match.")
                                End If
                            End If
                            SendProgress(OperationStatus.InProgress, $"Checking if the program {GalProgram} is in use.", Date.Now, 50, PropertyVarGalProgramOption, "Preparing", InstallVersion, "")
                            ' # Gal program is set to close. Kill it.
                            Select Case True
                                Case KillGalProgramBeforeUpdate
                                    SendProgress(OperationStatus.InProgress, $"Trying to kill the {GalProgram} application.", DateTime.Now, 51, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"")
                                    IsUserClosedApplication = GalProgramUtilities.KillGalProgram(GalProgram)
                                Case WaitForGALProcessExit
                                    SendProgress(OperationStatus.InProgress, $"Waiting for the user to exit the {GalProgram} app.", DateTime.Now, 51, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"")
                                    IsUserClosedApplication = GalProgramUtilities.WaitForGalProcessExit(GalProgram, UpdateCanExpire, UpdateExpiration)
                                Case CloseApplicationsGracefully
                                    SendProgress(OperationStatus.InProgress, $"Closing {GalProgram} application gracefully.", DateTime.Now, 51, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"")
                                    IsUserClosedApplication = GalProgramUtilities.CloseApplicationsGracefully(GalProgram)
                            End Select
                            ' Runs only when at least one closing strategy was configured.
                            If KillGalProgramBeforeUpdate Or WaitForGALProcessExit Or CloseApplicationsGracefully Then
                                'check if program still running
                                If Not IsUserClosedApplication And GalProgramUtilities.IsGalProgramRunning(GalProgram) Then
                                    Throw New Exception($"Program {GalProgram} is still open. The update service was unable to close or kill the program.")
                                End If
                                ' Uses the same first-True order as the closing step, so the
                                ' message matches the strategy that actually ran.
                                Select Case True
                                    Case KillGalProgramBeforeUpdate
                                        SendProgress(OperationStatus.InProgress, $"{GalProgram} was killed.", DateTime.Now, 55, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Exiting the program.")
                                    Case WaitForGALProcessExit
                                        SendProgress(OperationStatus.InProgress, $"User exited the {GalProgram} program.", DateTime.Now, 55, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Exiting the program.")
                                    Case CloseApplicationsGracefully
                                        SendProgress(OperationStatus.InProgress, $"{GalProgram} program was closed gracefully.", DateTime.Now, 55, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Exiting the program.")
                                End Select

                            End If
                            ' Applies whether or not a closing strategy ran. With no flag set and
                            ' the program open, the attempt writes the must-update file and fails
                            ' as "currently in use".
                            If Not GalProgramUtilities.IsGalProgramRunning(GalProgram) Then
                                SendProgress(OperationStatus.InProgress, $"The program {GalProgram} is NOT running.", Now, 60, PropertyVarGalProgramOption, "Preparing", InstallVersion, $"Program exited.")
                                ' Last cancellation check before the installer runs; nothing after
                                ' this point looks at a cancel request.
                                If Not CancellationPending AndAlso Not IsCancelled Then

                                    'check installed package version.
                                    VersionBeforeInstall = GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)
                                    'we should be ready to update now.
                                    SendProgress(OperationStatus.InProgress, $"Running {Filename}.", Now, 70, PropertyVarGalProgramOption, "Updating", InstallVersion, $"Updating to {InstallVersion}.")

                                    ' ExecuteUpdate returns True or throws, so there is no False
                                    ' path here; a failed run lands in the general handler.
                                    If ExecuteUpdate() Then
                                        SendProgress(OperationStatus.InProgress, $"{OperationType} - success for {GalProgram}.", Date.Now, 80, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                        ' Check the version after installation
                                        VersionAfterInstall = GalProgramUtilities.GetInstalledGalProgramVersion(GalProgram)
                                        SendProgress(OperationStatus.InProgress, $"Veryfing {OperationType} operation.", Date.Now, 90, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                        ' Compare versions to ensure the installation was successful
                                        Select Case ServiceType
                                            Case ServiceTypes.Install
                                                ' The first True comparison picks the message. If
                                                ' none of the three returns True, no 95 percent
                                                ' message is sent and the run still continues to
                                                ' completion.
                                                Select Case True
                                                    Case GalProgramUtilities.IsNewerVersion(VersionBeforeInstall, VersionAfterInstall)
                                                        SendProgress(OperationStatus.InProgress, $"Newer version was installed. {OperationType} completed. Version installed {VersionAfterInstall}", Date.Now, 95, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                                    Case GalProgramUtilities.AreVersionsSame(VersionBeforeInstall, VersionAfterInstall)
                                                        SendProgress(OperationStatus.InProgress, $"Reinstall of the program {GalProgram} was a success. {OperationType} completed. Version installed {VersionAfterInstall}", Date.Now, 95, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                                    Case GalProgramUtilities.IsOlderVersionInstalled(VersionAfterInstall, VersionBeforeInstall)
                                                        SendProgress(OperationStatus.InProgress, $"Older version was installed. Version installed {VersionAfterInstall}", Date.Now, 95, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                                End Select
                                            Case Else
                                                SendProgress(OperationStatus.InProgress, $"{GalProgram} - new installation completed. {OperationType} completed. Version installed {VersionAfterInstall}", Date.Now, 95, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Verifying.")
                                        End Select

                                        ProgramVersionAfterInstall = VersionAfterInstall

                                        ' Restart is attempted only when the installed executable
                                        ' path is found and the file exists; otherwise the step is
                                        ' skipped without a message.
                                        If AutoRestartGalProgramIfNeeded Then
                                            exePath = GalProgramUtilities.GetInstalledGalProgramExe(PropertyVarGalProgramOption)

                                            If Not String.IsNullOrEmpty(exePath) AndAlso File.Exists(exePath) Then
                                                If UpdateServiceTaskScheduling.RestartGalProgram(exePath) Then
                                                    SendProgress(OperationStatus.InProgress, $"Restarted program {GalProgram}.", Date.Now, 97, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Restarting the program.")
                                                Else
                                                    SendProgress(OperationStatus.InProgress, $"Unable to restart program {GalProgram}.", Date.Now, 97, PropertyVarGalProgramOption, "Verifying", InstallVersion, "Unable to restart the program.")
                                                End If
                                            End If
                                        End If
                                        ' Show notification after the update completes
                                        ShowAfterUpdateNotificationIfNeeded()
                                        ' Handle RequireRebootAfterUpdate option.
                                        'Suppress additional messages so that it does not go to the client.
                                        '#Reboot now. The last message the user should see here.
                                        e.Result = True
                                        UpdateSucceeded = True

                                        If RequireRebootAfterUpdate Then
                                            ' Turning this off makes SendProgressToClient return
                                            ' early. The reboot messages and the final completion
                                            ' message below then reach the log, the base worker
                                            ' and the message queue, but not the pipe client.
                                            ShowProgressToUser = False
                                            'let user see the update is almost completed.

                                            SendProgress(OperationStatus.Completed, $"Trying to reboot client machine.", DateTime.Now, 100, PropertyVarGalProgramOption, "Completed", InstallVersion, "Trying to reboot client machine.")
                                            ' The reboot is scheduled 20 seconds out. The result
                                            ' only chooses which message is sent and never changes
                                            ' the success outcome.
                                            If ClientMachineInfo.ScheduleReboot(ProcessId, ResponseMessageId, 20) Then
                                                SendProgress(OperationStatus.Completed, $"Rebooting client machine in 20 seconds.", DateTime.Now, 100, PropertyVarGalProgramOption, "Completed", InstallVersion, "Rebooting client machine in 20 seconds.")
                                            Else
                                                SendProgress(OperationStatus.Completed, $"Not able to reboot client machine.", DateTime.Now, 100, PropertyVarGalProgramOption, "Completed", InstallVersion, "Not able to reboot client machine.")
                                            End If
                                        End If
                                        'sending progress as complete. Adding a nicer version number
                                        SendProgress(OperationStatus.Completed, $"{OperationType} completed. Success.{If(String.IsNullOrEmpty(ProgramVersionAfterInstall), $"", $"Current Version:{ProgramVersionAfterInstall}")}", Date.Now, 100, PropertyVarGalProgramOption, "Completed", InstallVersion, "Completed. Success.")
                                    End If
                                Else
                                    HandleCancellation()
                                End If
                            Else
                                CreateMustUpdateFileIfEnabled()
                                Throw New Exception($"Program {GalProgram} is currently in use.")
                            End If
                        Else
                            CreateMustUpdateFileIfEnabled()
                            Throw New Exception("MD5 mismatch.")
                        End If
                    Else
                        CreateMustUpdateFileIfEnabled()
                        Throw New Exception("File download failed.")
                    End If
                Else
                    CreateMustUpdateFileIfEnabled()
                    Throw New Exception("Filename for the update is missing.")
                End If
                ' Continue While still runs the Finally block before the loop condition is tested
                ' again.
                Continue While
            Catch ex As OperationCanceledException
                ' Thrown by HandleCancellation: no retry, the run completes as cancelled, and the
                ' cleanup below drops its must-update file.
                PropertyVarStatus = OperationStatus.Cancelled
                e.Cancel = True
                Exit While
            Catch ex As Exception
                ' The event log writes have their own Try, so a logging failure cannot stop the
                ' failure from being reported below.
                Try
                    OBVOTIXEventLog.WriteEntry(ex.Message)
                    OBVOTIXEventLog.WriteEntry(ex.StackTrace)
                Catch ex2 As Exception

                End Try
                ' Writes the must-update file if this attempt has not already written it, so the
                ' install can be repeated later.
                CreateMustUpdateFileIfEnabled()

                ' Sets the status to Failed, which keeps the must-update file during cleanup. It
                ' also makes ReportProgress send the failure to the message queue even when
                ' SendProgressMessagesToMsgQue is False.
                SendProgress(OperationStatus.Failed, $"{ex.Message}. {OperationType} failed.", Date.Now, 100, PropertyVarGalProgramOption, "Failed", InstallVersion, $"Failed. {ex.Message}")
                ' Stack trace and message are combined into one entry, stack trace first.
                IncludeDebugDetailsIfEnabled(ex.StackTrace & vbNewLine & ex.Message, OperationStatus.Failed, 100)

            Finally
                ' Perform cleanup on end
                PerformCleanupTasks()
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Sends the notification with a 30-second timeout and records progress at 15 percent. Any
    ''' exception is written to the event log and never interrupts the install.
    ''' </summary>
    Private Sub ShowBeforeUpdateNotificationIfNeeded()
        Try
            ' Only show the before-update notification if the synchronizer indicates we should
            ' (prevents duplicate notifications when both install and update services run in the same process)
            If ShowNotificationBeforeUpdate AndAlso NotificationSynchronizer.ShouldShowNotification(GalProgram, NotificationSynchronizer.NotificationType.BeforeUpdate, ProcessId) Then
                SendNotificationToClient("Software Update Starting",
                    $"The {GalProgramUtilities.GetGalProgramDisplayName(GalProgram)} software update is about to begin. Please save your work and close the application if it is currently running.",
                    30)
                SendProgress(OperationStatus.InProgress,
                    $"Before-update notification shown to user for {GalProgram}.", Now, 15, PropertyVarGalProgramOption, "", InstallVersion, "Notification shown.")
            End If
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"Error showing before-update notification: {ex}")
        End Try
    End Sub
    ''' <summary>
    ''' The message quotes InstallVersion, the requested version, not the version read back after
    ''' install. It is sent with a 15-second timeout and a Completed progress entry at 99 percent;
    ''' errors are only logged.
    ''' </summary>
    Private Sub ShowAfterUpdateNotificationIfNeeded()
        Try
            ' Only show the after-update notification if the synchronizer indicates we should
            ' (prevents duplicate notifications when both install and update services run in the same process)
            If ShowNotificationAfterUpdate AndAlso NotificationSynchronizer.ShouldShowNotification(GalProgram, NotificationSynchronizer.NotificationType.AfterUpdate, ProcessId) Then
                SendNotificationToClient("Software Update Completed",
                    $"The {GalProgramUtilities.GetGalProgramDisplayName(GalProgram)} software has been successfully updated to version {InstallVersion}.",
                    15)
                SendProgress(OperationStatus.Completed,
                    $"After-update notification shown to user for {GalProgram}.", Now, 99, PropertyVarGalProgramOption, "", InstallVersion, "Update notification shown.")
            End If
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Sends only when a pipe client is connected, and blocks until the send finishes. Send errors
    ''' are ignored, so a missing UI never fails the install.
    ''' </summary>
    Private Sub SendNotificationToClient(Title As String, Body As String, TimeoutSeconds As Integer)
        If PipeServer IsNot Nothing AndAlso PipeServer.IsClientConnected Then
            Try
                PipeServer.SendNotificationAsync(Title, Body, TimeoutSeconds).GetAwaiter().GetResult()
            Catch ex As Exception
                ' do nothing.
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Copies every setting into the DTO and writes it encrypted, so the same install can be
    ''' repeated later with identical options. It writes only when UpdateMustSucceed is True and the
    ''' DTO reports no existing file, so repeated calls in one attempt write at most once. All
    ''' errors are swallowed.
    ''' </summary>
    Private Sub CreateMustUpdateFileIfEnabled()
        Try
            ' The non-short-circuit And evaluates DataTransferFileExists even when
            ' UpdateMustSucceed is False.
            If UpdateMustSucceed And Not GalProgramInstallServiceDataTransferObject.DataTransferFileExists Then
                'Let's make sure a file gets written in case of an error that the update can happen next time the computer starts as expected.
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
                ' With expiry disabled, an expiration 20 years after the moment of writing is
                ' stored instead of the unused UpdateExpiration value.
                GalProgramInstallServiceDataTransferObject.UpdateExpiration = If(UpdateCanExpire, UpdateExpiration, Now.AddYears(20))
                GalProgramInstallServiceDataTransferObject.WaitForGALProcessExit = WaitForGALProcessExit
                GalProgramInstallServiceDataTransferObject.ShowNotificationBeforeUpdate = ShowNotificationBeforeUpdate
                GalProgramInstallServiceDataTransferObject.ShowNotificationAfterUpdate = ShowNotificationAfterUpdate
                GalProgramInstallServiceDataTransferObject.RequireRebootAfterUpdate = RequireRebootAfterUpdate
                GalProgramInstallServiceDataTransferObject.SendProgressMessagesToMsgQue = SendProgressMessagesToMsgQue
                GalProgramInstallServiceDataTransferObject.UpdateMustSucceed = UpdateMustSucceed
                GalProgramInstallServiceDataTransferObject.WriteToFile()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs after every attempt. It removes the downloaded file when CleanTempFilesAfterUpdate is
    ''' set, clears expired notification records, and removes the must-update XML only after a
    ''' Completed or Cancelled outcome. Errors are logged to the event log and not rethrown.
    ''' </summary>
    Private Sub PerformCleanupTasks()
        Try
            CleanupDownloadedFile()

            ' Clean up expired notifications from the synchronizer
            NotificationSynchronizer.CleanupExpiredNotifications()

            ' delete the mupd file if options have been met.
            If UpdateMustSucceed AndAlso File.Exists(Path.Combine(WorkingDirectory.GetWorkingDirectory(), WorkingDirectory.CommonXmlFilesDirectory, DeploymentInstructionsDto.XmlSubfolder, String.Format("{0}.xml", ProcessId))) AndAlso (PropertyVarStatus = OperationStatus.Completed Or PropertyVarStatus = OperationStatus.Cancelled) Then
                File.Delete(Path.Combine(WorkingDirectory.GetWorkingDirectory(), WorkingDirectory.CommonXmlFilesDirectory, DeploymentInstructionsDto.XmlSubfolder, String.Format("{0}.xml", ProcessId)))
            End If
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"Error during cleanup tasks: {ex}")
        End Try
    End Sub
    ''' <summary>
    ''' Returns AllowUserToDefer unchanged.
    ''' </summary>
    Private Function CanUserDefer() As Boolean
        ' Logic to check if the user can defer the operation
        Return AllowUserToDefer
    End Function

    ''' <summary>
    ''' Returns MaxDeferDays unchanged.
    ''' </summary>
    Private Function GetMaxDeferDays() As Integer
        ' Return the maximum number of days the operation can be deferred
        Return MaxDeferDays
    End Function

    ''' <summary>
    ''' True only when forcing is enabled, expiry is enabled and the current local time is past
    ''' UpdateExpiration; False when any one of the three fails.
    ''' </summary>
    Private Function ShouldForceUpdateAfterDeadline() As Boolean
        ' Logic to determine if the update should be forced after the deadline
        Return ForceUpdateAfterDeadline AndAlso UpdateCanExpire AndAlso Now > UpdateExpiration
    End Function

    'it is controlled outside the logging function if the logging should occur.
    Private Sub LogInfoIfEnabled(UpdateStatus As OperationStatus, StatusMessage As String, LogTimestamp As Date, ProgressPercentage As Integer)
        ' With EnableLogging, the log is written to file after each added entry. LogToEventViewer
        ' independently copies the message to the system event log.
        If EnableLogging Then
            InstallLog.AddLogEntry(UpdateStatus, StatusMessage, LogTimestamp, ProgressPercentage)
            InstallLog.WriteToFile()
        End If
        If LogToEventViewer Then
            OBVOTIXEventLog.WriteEntry($"{StatusMessage}")
        End If
    End Sub

    'it is controlled, if debug should happen.
    Private Sub IncludeDebugDetailsIfEnabled(debuginfo As String, OperationStatus As OperationStatus, ProgressPercentage As Integer)
        ' Adds the entry to the log object without calling WriteToFile. It also writes to the
        ' event log whenever IncludeDebugInfo is True, regardless of LogToEventViewer.
        If IncludeDebugInfo Then
            OBVOTIXEventLog.WriteEntry($"{debuginfo}")
            InstallLog.AddLogEntry(OperationStatus, debuginfo, Now, ProgressPercentage)
        End If
    End Sub

    ''' <summary>
    ''' Send progress to the UI through the named pipe server.
    ''' </summary>
    Private Sub SendProgressToClient(program As GALProgramOption, status As String, PercentageComplete As Integer, version As String, info As String)
        ' Does nothing when ShowProgressToUser is False or there is no pipe server. Unlike
        ' SendNotificationToClient, it does not check IsClientConnected and relies on the empty
        ' catch for send failures.
        Try
            If Not ShowProgressToUser Then Exit Sub
            If PipeServer Is Nothing Then Exit Sub
            PipeServer.SendProgressAsync(program.ToString(), status, PercentageComplete, version, info).GetAwaiter().GetResult()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns AllowUserCancel unchanged.
    ''' </summary>
    Private Function CanUserCancelUpdate() As Boolean
        ' Logic to check if the user can cancel the update
        Return AllowUserCancel
    End Function

    ''' <summary>
    ''' Returns True at once when no acknowledgement is required. Otherwise it blocks in
    ''' RequestUserAcknowledgement and returns the user's answer; an exception counts as a denial.
    ''' Once inside the Try, the Finally always unregisters this ProcessId and saves the
    ''' synchronizer state.
    ''' </summary>
    Private Function AskUserForPermissionToRunOperation(Operation As String) As Boolean
        If Not RequireAcknowledgementToProceed Then
            Return True
        End If
        Try
            UpdateAcknowledgementSynchronizer.CleanupExpiredProcesses()

            SendProgress(OperationStatus.Pending,
                        $"Waiting for user acknowledgement to proceed with the operation.",
                        Date.Now, 1, PropertyVarGalProgramOption, "Waiting for the user response", InstallVersion, "Waiting for user response.")

            Dim result As Boolean = UpdateAcknowledgementSynchronizer.RequestUserAcknowledgement(
                ProcessId, Operation, GalProgram, InstallVersion)

            If result Then
                SendProgress(OperationStatus.Pending,
                            $"User accepted the operation. Proceeding.",
                            Date.Now, 5, PropertyVarGalProgramOption, $"User accepted. {OperationType} proceeding.", InstallVersion, "User accepted.")
            Else
                ' Reports Cancelled at 100 percent. OnDoWork then throws, so the attempt ends as
                ' Failed without a retry.
                SendProgress(OperationStatus.Cancelled,
                            $"User denied the operation or acknowledgement timed out.",
                            Date.Now, 100, PropertyVarGalProgramOption, "Denied or cancelled.", InstallVersion, "User denied or timeout.")
            End If

            Return result

        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"Error in UserAcceptedOperation: {ex}")
            Return False
        Finally
            ' This ensures state is saved if process active
            UpdateAcknowledgementSynchronizer.Instance.UnregisterActiveProcess(ProcessId)
            UpdateAcknowledgementSynchronizer.Instance.SaveState()
        End Try
    End Function

    ''' <summary>
    ''' Uses the system temp folder when UseTempDownloadDirectory is True, otherwise the working
    ''' directory. Download, existence check and cleanup all resolve through this.
    ''' </summary>
    Private Function GetDownloadDirectory() As String
        ' Returns the directory to download the files to, considering UseTempDownloadDirectory
        Return If(UseTempDownloadDirectory, Path.GetTempPath(), WorkingDirectory.GetWorkingDirectory())
    End Function

    ''' <summary>
    ''' Example: with base C:\Work and Filename "..\x.exe", the full path resolves to C:\x.exe,
    ''' which does not start with "C:\Work\", so it throws. Appending the separator stops
    ''' "C:\Work2\x.exe" from passing as inside "C:\Work". A rooted Filename replaces the base in
    ''' Path.Combine and fails the same test unless it lies inside.
    ''' </summary>
    Private Function GetDownloadFilePath() As String
        ' Returns the path of the update file, which must lie inside the download directory
        Dim baseDirectory As String = GetDownloadDirectory()
        ' An empty base directory is checked against the current directory.
        Dim baseFullPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseDirectory), ".", baseDirectory))
        Dim fileFullPath As String = Path.GetFullPath(Path.Combine(baseFullPath, Filename))
        If Not baseFullPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFullPath &= Path.DirectorySeparatorChar
        End If
        If Not fileFullPath.StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException($"Update file {Filename} is outside the download directory.")
        End If
        ' Returns the path built from the unnormalised base, so callers get the same form as
        ' GetDownloadDirectory returns.
        Return Path.Combine(baseDirectory, Filename)
    End Function

    ''' <summary>
    ''' Deletes the given file only when CleanTempFilesAfterUpdate is True and the file exists.
    ''' Unlike CleanupDownloadedFile, it lets delete errors propagate.
    ''' </summary>
    Private Sub CleanupTempFilesIfNeeded(filePath As String)
        ' Cleanup temporary files if CleanTempFilesAfterUpdate is set to True
        If CleanTempFilesAfterUpdate AndAlso File.Exists(filePath) Then
            File.Delete(filePath)
        End If
    End Sub
    ''' <summary>
    ''' The single point for status changes. The status is stored first so cleanup and Status see
    ''' it, then it is logged, reported to the base worker and message queue, and sent to the pipe
    ''' client. Each channel applies its own enable flag.
    ''' </summary>
    Private Sub SendProgress(UpdateStatus As OperationStatus, StatusMessage As String, LogTimestamp As Date, ProgressPercentage As Integer, program As GALProgramOption, status As String, version As String, info As String)
        PropertyVarStatus = UpdateStatus
        LogInfoIfEnabled(UpdateStatus, StatusMessage, LogTimestamp, ProgressPercentage)
        ReportProgress(ProgressPercentage, StatusMessage, False, UpdateStatus)
        SendProgressToClient(program, status, ProgressPercentage, version, info)
    End Sub

    ''' <summary>
    ''' Runs the downloaded file with the " /S" argument and returns True on success; a failed run
    ''' throws rather than returning False. The captured output and error text are not used.
    ''' </summary>
    Private Function ExecuteUpdate() As Boolean
        Dim filePath As String = GetDownloadFilePath()
        ' Run the executable
        Dim Arguments As String = " /S"
        Dim success As Boolean
        Dim standardoutput As String = Nothing
        Dim standarderror As String = Nothing

        success = GalProgramUtilities.RunExecutable(filePath, Arguments, standardoutput, standarderror)

        If success Then
            SendProgress(OperationStatus.InProgress, $"Run {Filename} - success.", Date.Now, 75, PropertyVarGalProgramOption, $"{OperationType} finishing.", InstallVersion, "Executing update.")
            Return success
        Else
            Throw New Exception($"Executable run failed.")
        End If
    End Function

    ''' <summary>
    ''' Always throws, so callers leave through OnDoWork's OperationCanceledException handler.
    ''' </summary>
    Private Sub HandleCancellation()
        ' Handle cancellation gracefully
        Throw New OperationCanceledException("Update process was cancelled.")
    End Sub
    ''' <summary>
    ''' Resolves the same path as the download. Any error, including the outside-directory check, is
    ''' ignored so cleanup never fails the attempt.
    ''' </summary>
    Private Sub CleanupDownloadedFile()
        Try
            Dim FilePath As String = GetDownloadFilePath()
            If CleanTempFilesAfterUpdate AndAlso File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Base progress goes out whenever Me.WorkerReportsProgress is True, which is always. The
    ''' message-queue copy is sent when SendProgressMessagesToMsgQue is True, unless
    ''' OverrideSendingMessages is set. All errors are ignored.
    ''' </summary>
    Private Sub ReportProgress(ByVal Percent As Integer, ByVal StatusMessage As String, Optional OverrideSendingMessages As Boolean = False, Optional Status As OperationStatus = OperationStatus.InProgress)
        Try
            If Me.WorkerReportsProgress Then
                ' Inform the Background worker class to report progress with the necessary info.
                MyBase.ReportProgress(Percent, StatusMessage)
            End If

            'request to send progress through messag que
            If SendProgressMessagesToMsgQue And Not OverrideSendingMessages Then
                UpdateServiceApiClient.SendProgressStatus(StatusMessage, ClientId, PropertyVarGalProgramOption, "INSTALL", ResponseMessageId, Percent)
            End If

            ' Example: a Failed status with the queue option True goes out once through the block
            ' above. With it False, only this block sends it, prefixed "Operation failed." and at
            ' 100 percent, so failures reach the API either way.
            If Status = OperationStatus.Failed And Not SendProgressMessagesToMsgQue Then
                UpdateServiceApiClient.SendProgressStatus($"Operation failed. {StatusMessage}", ClientId, PropertyVarGalProgramOption, "INSTALL", ResponseMessageId, 100)
            End If

        Catch ex As Exception
            ' it's too late to stop anything so we just ignore the error and go on.
        End Try
    End Sub

    ''' <summary>
    ''' Chooses one of three outcomes: cancelled, error, or e.Result True. If every attempt failed,
    ''' OnDoWork never set e.Result, CBool of Nothing is False, and no branch runs. Those failures
    ''' were already reported from OnDoWork's handler.
    ''' </summary>
    Protected Overloads Overrides Sub OnRunWorkerCompleted(ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            PropertyVarStatus = OperationStatus.Cancelled
            InstallLog.AddLogEntry(OperationStatus.Cancelled, $"Update for {GalProgram} has been cancelled.", Now, 100)
            LogInfoIfEnabled(OperationStatus.Cancelled, $"Update for {GalProgram} has been cancelled.", Now, 100)
            UpdateServiceApiClient.SendProgressStatus($"Update for {GalProgram} has been cancelled.", ClientId, PropertyVarGalProgramOption, "INSTALL", ResponseMessageId, 100)
            SendProgressToClient(PropertyVarGalProgramOption, "Cancelled", 100, InstallVersion, "Operation cancelled.")
        Else
            If e.Error IsNot Nothing Then
                ' An error happened before we could complete our work.
                PropertyVarStatus = OperationStatus.Failed
                InstallLog.AddLogEntry(OperationStatus.Failed, $"Update for {GalProgram} has failed.", Now, 100)
                LogInfoIfEnabled(OperationStatus.Failed, $"Update for {GalProgram} has failed.", Now, 100)
                UpdateServiceApiClient.SendProgressStatus($"Update for {GalProgram} has failed.", ClientId, PropertyVarGalProgramOption, "INSTALL", ResponseMessageId, 100)
                SendProgressToClient(PropertyVarGalProgramOption, "Failed", 100, InstallVersion, $"Update for {GalProgram} has failed.")
                ' An error that escaped OnDoWork also leaves a must-update file, so the install
                ' can be attempted again.
                CreateMustUpdateFileIfEnabled()
            ElseIf CBool(e.Result) Then
                ' Tell the user we're done.
                PropertyVarStatus = OperationStatus.Completed
                InstallLog.AddLogEntry(OperationStatus.Completed, "Success.", Now, 100)
                LogInfoIfEnabled(OperationStatus.Completed, "Success.", Now, 100)
                ' Same version suffix rule as the final message in OnDoWork.
                UpdateServiceApiClient.SendProgressStatus($"Success.{If(String.IsNullOrEmpty(ProgramVersionAfterInstall), $"", $"Current Version:{ProgramVersionAfterInstall}")}", ClientId, PropertyVarGalProgramOption, "INSTALL", ResponseMessageId, 100)
                SendProgressToClient(PropertyVarGalProgramOption, "Completed", 100, InstallVersion, "Success.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets the local flag and requests base cancellation; OnDoWork checks both at the same points.
    ''' Neither stops an installer that is already running.
    ''' </summary>
    Public Sub CancelUpdate()
        IsCancelled = True
        CancelAsync()
    End Sub

End Class
End Namespace
