' Uninstalls one program on a background worker and reports every step as a status and a
' percentage. The caller sets ClientId, ProcessId, ResponseMessageId, Version and
' GalProgramToUninstall before starting the worker. OnDoWork checks that the program is installed,
' that its uninstaller exists in the main exe's directory, and that the program is not running. It
' then waits 60 seconds for a cancel, runs the uninstaller silently and verifies the removal. Each
' step goes through SendProgress, which updates Status, the UninstallLog and the message queue.
' Any failure is thrown, caught once and reported as Failed.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports OBVOTIX.OBVOTIXGalqueMsgque
Public Class GalProgramUninstallService
    Inherits GalProgramService

    ' Property variables
    Private CurrentGalProgramOption As GALProgramOption
    Private PropertyVarStatus As GalProgramService.OperationStatus
    Private PropertyVarGalProgram As String
    ''' <summary>
    ''' Set by CancelUninstall and read together with CancellationPending after the grace wait.
    ''' </summary>
    Private Property IsCancelled As Boolean = False

    Private _ClientId As String
    Private _ProcessId As String
    Private _ResponseMessageId As String
    Private _Version As String
    Private _UninstallString As String

    Private _UninstallLog As UninstallServiceLog

    ' Allows the remote client to know the end process status eg. success or failed

    Public Property ClientId As String
        Get
            Return _ClientId
        End Get
        Set(value As String)
            _ClientId = value
        End Set
    End Property

    Public Property ProcessId As String
        Get
            Return _ProcessId
        End Get
        Set(value As String)
            _ProcessId = value
        End Set
    End Property

    Public Property ResponseMessageId As String
        Get
            Return _ResponseMessageId
        End Get
        Set(value As String)
            _ResponseMessageId = value
        End Set
    End Property

    Public Property Version As String
        Get
            Return _Version
        End Get
        Set(value As String)
            _Version = value
        End Set
    End Property

    Public Property GalProgramToUninstall As String
        Get
            Return PropertyVarGalProgram
        End Get
        Set(ByVal value As String)
            PropertyVarGalProgram = value
            ' Matching ignores letter case and surrounding spaces, and a name that matches no enum
            ' member becomes UNKNOWN. A Nothing value makes Trim throw, which is swallowed, so the
            ' earlier option stays while the stored name becomes Nothing.
            Try
                Dim ParsedOption As GALProgramOption
                If [Enum].TryParse(value.Trim(), True, ParsedOption) Then
                    CurrentGalProgramOption = ParsedOption
                Else
                    CurrentGalProgramOption = GALProgramOption.UNKNOWN
                End If
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public Property UninstallString As String
        Get
            Return _UninstallString
        End Get
        Set(value As String)
            _UninstallString = value
        End Set
    End Property

    Public Property UninstallLog As UninstallServiceLog
        Get
            Return _UninstallLog
        End Get
        Set(value As UninstallServiceLog)
            _UninstallLog = value
        End Set
    End Property

    Public ReadOnly Property Status As GalProgramService.OperationStatus
        Get
            Return PropertyVarStatus
        End Get
    End Property

    Public Overrides ReadOnly Property ServiceType As GalProgramService.ServiceTypes
        Get
            Return GalProgramService.ServiceTypes.Uninstall
        End Get
    End Property

    Public Overrides ReadOnly Property OperationType As String
        Get
            Return "Uninstall"
        End Get
    End Property

    ''' <summary>
    ''' Both flags must be on, because CancelUninstall relies on CancelAsync, which throws when
    ''' cancellation is not supported.
    ''' </summary>
    Public Sub New()
        WorkerReportsProgress = True
        WorkerSupportsCancellation = True
    End Sub

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)


        Try

            ' The log must exist before the first SendProgress, which writes every status into it.
            UninstallLog = New UninstallServiceLog(ProcessId)

            UninstallLog.UninstallId = ProcessId
            UninstallLog.GalProgramUninstalled = GalProgramToUninstall


            MyBase.OnDoWork(e)

            'send progress with pending status
            SendProgress(GalProgramService.OperationStatus.Pending, $"{OperationType} of {GalProgramToUninstall} is pending.", Date.Now, 10)

            If Not String.IsNullOrEmpty(Version) AndAlso Not String.IsNullOrEmpty(GalProgramToUninstall) Then

                ' This runs before any of the checks below, so it happens even when a later check
                ' fails.
                GalqueMsgqueApiClient.SendDeleteRequest(ResponseMessageId)
                UninstallString = GalProgramUtilities.GetUninstallString(Version)
                Dim CurrentInstalledGalProgramExe As String = GalProgramUtilities.GetInstalledGalProgramExe(CurrentGalProgramOption)

                ' An empty installed version counts as not installed, and the Catch reports that
                ' case as Failed.
                If String.IsNullOrEmpty(GalProgramUtilities.GetInstalledGalProgramVersion(CurrentGalProgramOption)) Then

                    Throw New Exception("The program is NOT installed.")

                End If

                If Not String.IsNullOrEmpty(UninstallString) AndAlso Not String.IsNullOrEmpty(CurrentInstalledGalProgramExe) Then

                    'Optional check if path to execute for uninstall is under the same directory as main exe path.
                    Dim UninstallDir As String = Path.GetDirectoryName(UninstallString)

                    Dim MainExeDir As String = Path.GetDirectoryName(CurrentInstalledGalProgramExe)


                    If Not String.IsNullOrEmpty(UninstallDir) AndAlso Not String.IsNullOrEmpty(MainExeDir) Then

                        If UninstallDir.ToLower <> MainExeDir.ToLower Then

                            Throw New Exception($"Error. UninstallDirectory={UninstallDir}.MainExeDirectory={MainExeDir}.")

                        End If

                    Else

                        Throw New Exception("The uninstall dir is invalid or main exe cannot be found.")

                    End If

                    SendProgress(GalProgramService.OperationStatus.InProgress, "Checking for uninstaller...", Date.Now, 25)

                    ' Percentages sent along the success path are 10, 25, 50, 60, 70, 80, 80, 90
                    ' and finally 100.
                    If File.Exists(UninstallString) Then

                        SendProgress(GalProgramService.OperationStatus.InProgress,
                                 $"Uninstaller found. Checking if the program {GalProgramToUninstall} is in use.", Date.Now, 50)

                        If Not GalProgramUtilities.IsGalProgramRunning(GalProgramToUninstall) Then

                            SendProgress(GalProgramService.OperationStatus.InProgress, "The uninstallation is going to begin in 60 seconds. You can still stop the uninstall process.", Date.Now, 60)
                            ' This is the grace window. A CancelUninstall during it is seen only
                            ' when the sleep ends, because nothing interrupts Thread.Sleep.
                            Thread.Sleep(60000)

                            If Not CancellationPending AndAlso Not IsCancelled Then

                                SendProgress(GalProgramService.OperationStatus.InProgress, "Running uninstaller..", Date.Now, 70)

                                Dim UninstallResult As Boolean = ExecuteUninstall()

                                ' ExecuteUninstall either returns True or throws, so reaching this
                                ' branch means the uninstaller reported success.
                                If UninstallResult Then

                                    SendProgress(GalProgramService.OperationStatus.InProgress, $"{OperationType} - completed for {GalProgramToUninstall}.", Date.Now, 80)

                                    'we want to check the existence of executable; it's last to be deleted and first to be set first when installing
                                    SendProgress(GalProgramService.OperationStatus.InProgress, $"Veryfing {OperationType} operation.", Date.Now, 90)
                                    ' Waits 15 seconds before the check below. Success needs
                                    ' either the installed version to be gone or the main exe file
                                    ' to be missing.
                                    Thread.Sleep(15000)

                                    If String.IsNullOrEmpty(GalProgramUtilities.GetInstalledGalProgramVersion(CurrentGalProgramOption)) _
                                        OrElse Not File.Exists(CurrentInstalledGalProgramExe) Then

                                        e.Result = True
                                        SendProgress(GalProgramService.OperationStatus.Completed, "Uninstall success.", Date.Now, 100)

                                    Else

                                        Throw New System.Exception("The program is still available.")

                                    End If

                                End If

                            Else

                                HandleCancellation()

                            End If

                        Else

                            Throw New Exception($"Program {GalProgramToUninstall} is currently in use.")

                        End If

                    Else

                        Throw New Exception("Unistaller is not present.")

                    End If

                Else
                    'Unable to find uninstall string for program

                    Throw New Exception($"Unable to find uninstall string for program '{GalProgramToUninstall}' published by 'Sample Vendor Co.' with version '{Version}'.")

                End If

            Else
                'Version and Gal Program to uninstall are missing.
                Throw New Exception("Version and Gal Program to uninstall are missing.")

            End If

        Catch ex As OperationCanceledException

            ' The cancellation from HandleCancellation: OnRunWorkerCompleted reports Cancelled.
            e.Cancel = True

        Catch ex As Exception

            ' Every other failure ends here. It is reported as Failed and not rethrown, so
            ' e.Result stays unset.
            SendProgress(GalProgramService.OperationStatus.Failed, $"Failed uninstall. {ex.Message}", Date.Now, 100)

        End Try


    End Sub

    ''' <summary>
    ''' Runs after OnDoWork ends. e.Cancelled comes from the e.Cancel set in the
    ''' OperationCanceledException catch. Failures caught in OnDoWork leave e.Error empty and
    ''' e.Result unset, so nothing more is sent for them here. On success, Completed is sent a
    ''' second time with the OperationType wording.
    ''' </summary>
    Protected Overrides Sub OnRunWorkerCompleted(e As RunWorkerCompletedEventArgs)
        MyBase.OnRunWorkerCompleted(e)

        If e.Cancelled Then

            SendProgress(GalProgramService.OperationStatus.Cancelled, $"Uninstall for {GalProgramToUninstall} has been cancelled.", Date.Now, 100)

        ElseIf e.Error IsNot Nothing Then

            SendProgress(GalProgramService.OperationStatus.Failed, $"Uninstall for {GalProgramToUninstall} has failed.", Date.Now, 100)

        ElseIf CBool(e.Result) Then

            SendProgress(GalProgramService.OperationStatus.Completed, $"{OperationType} success.", Date.Now, 100)

        End If


    End Sub

    ''' <summary>
    ''' Keeps Status equal to the last reported state. Every exception is swallowed, so a failed log
    ''' write or queue send never stops the uninstall and only drops that one report.
    ''' </summary>
    Private Sub SendProgress(UninstallStatus As OperationStatus, StatusMessage As String, LogTimestamp As Date, ProgressPercentage As Integer)

        Try

            PropertyVarStatus = UninstallStatus

            UninstallLog.AddLogEntry(UninstallStatus, StatusMessage, LogTimestamp, ProgressPercentage)

            GalqueMsgqueApiClient.SendProgressStatus(StatusMessage, ClientId, CurrentGalProgramOption, "UNINSTALL", ResponseMessageId, ProgressPercentage)

        Catch ex As Exception

        End Try

    End Sub

    Private Function ExecuteUninstall() As Boolean

        ' Runs the uninstaller with the " /S" argument. A False result becomes an exception, which
        ' OnDoWork's Catch reports as Failed.
        Dim UninstallResult As Boolean = GalProgramUtilities.RunExecutable(UninstallString, " /S", Nothing, Nothing)

        If UninstallResult Then

            SendProgress(GalProgramService.OperationStatus.InProgress, $"Run {UninstallString} - completed.", Date.Now, 80)

            Return UninstallResult

        Else

            Throw New Exception("Uninstall run failed.")

        End If

    End Function

    Private Sub HandleCancellation()

        ' Reports Cancelled right away, and OnRunWorkerCompleted reports it again.
        SendProgress(GalProgramService.OperationStatus.Cancelled, $"Uninstall for {GalProgramToUninstall} has been cancelled.", Date.Now, 100)

        ' Leaves OnDoWork at once. Its Catch sets e.Cancel, so OnRunWorkerCompleted reports
        ' Cancelled as well.
        Throw New OperationCanceledException("Uninstall process was cancelled.")

    End Sub

    ''' <summary>
    ''' Both flags are checked only once, right after the 60-second wait. A cancel that arrives
    ''' after the uninstaller has started changes nothing.
    ''' </summary>
    Public Sub CancelUninstall()

        IsCancelled = True

        CancelAsync()

    End Sub

End Class
