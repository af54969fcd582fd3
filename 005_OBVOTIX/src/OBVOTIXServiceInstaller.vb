Imports System.ComponentModel
Imports System.ServiceProcess
Imports OBVOTIX.EventLog

<RunInstaller(True)> Public Class OBVOTIXServiceInstaller
    Inherits System.Configuration.Install.Installer
    Private components As System.ComponentModel.IContainer
    Private OBVOTIXEventLog As OBVOTIXEventLogger

    'UserInstall overrides the Dispose method of Installer to dispose of the components.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (Me.components Is Nothing) Then Me.components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Friend WithEvents OBVOTIXServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents OBVOTIXServiceInstall As System.ServiceProcess.ServiceInstaller

    'Required by the Visual Basic Component Designer.
    'It can be modified using the Visual Basic Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OBVOTIXServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller
        Me.OBVOTIXServiceInstall = New System.ServiceProcess.ServiceInstaller
        '
        'OBVOTIXServiceProcessInstaller
        '
        Me.OBVOTIXServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.OBVOTIXServiceProcessInstaller.Password = Nothing
        Me.OBVOTIXServiceProcessInstaller.Username = Nothing
        '
        'OBVOTIXServiceInstall
        '
        Me.OBVOTIXServiceInstall.Description = "OBVOTIX Update Service updates Contoso software products.  If this service is disabled" &
    " or stopped, your Contoso software will not be kept up to date."
        Me.OBVOTIXServiceInstall.DisplayName = "OBVOTIX Update Service"
        Me.OBVOTIXServiceInstall.ServiceName = "BelviZo"
        Me.OBVOTIXServiceInstall.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'OBVOTIXServiceInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.OBVOTIXServiceProcessInstaller, Me.OBVOTIXServiceInstall})

    End Sub

    Private Function UninstallService(ByVal serviceName As String) As Boolean

        Dim uninstallStatus As Boolean

        Dim myProcessStartInfo = New ProcessStartInfo

        myProcessStartInfo.FileName = "sc.exe"
        myProcessStartInfo.Arguments = String.Format("delete {0}", serviceName)
        myProcessStartInfo.RedirectStandardOutput = True
        myProcessStartInfo.RedirectStandardError = True
        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.CreateNoWindow = True

        Try
            Using sc As New ServiceController(OBVOTIXServiceInstall.ServiceName)

                Try
                    ' Stop Updater Service
                    sc.Stop()
                    ' The wait is at most 15 seconds. A timeout, or a service that is not running,
                    ' throws here and is logged, and the delete still runs.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 15))

                Catch ex As Exception
                    ' Caught exception trying to stop OBVOTIX Update Service, but continuing with uninstall
                    OBVOTIXEventLog.WriteEntry(String.Format("{0}", ex))

                End Try
            End Using

            ' Use ProcessStartInfo to start the new system process
            Using process As Process = System.Diagnostics.Process.Start(myProcessStartInfo)

                ' Check results
                process.StandardOutput.ReadToEnd()
                ' The output is discarded. Only the exit code decides the result.
                process.StandardError.ReadToEnd()

                ' Waits at most 120000 ms, which is 2 minutes.
                process.WaitForExit(120000)

                ' Only exit code 0 counts as success.
                If process.ExitCode <> 0 Then
                    ' Fail
                    uninstallStatus = False
                Else
                    ' success
                    uninstallStatus = True
                End If
            End Using

        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry(String.Format("{0}", ex))
        End Try

        ' uninstallStatus starts as False, so any exception above also returns False.
        Return uninstallStatus

    End Function

    Public Sub New()
        MyBase.New()
        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OBVOTIXEventLog = New EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.UpdateService, False)
    End Sub

    Protected Overrides Sub OnBeforeInstall(ByVal savedState As System.Collections.IDictionary)

        ' Any existing service with this name is deleted first so the new registration does not
        ' collide with it. The result is ignored, so a missing service does not block the install.
        UninstallService(OBVOTIXServiceInstall.ServiceName)

        MyBase.OnBeforeInstall(savedState)

    End Sub

    ' Deregister Update Task on Uninstall
    Private Sub OBVOTIXServiceInstall_BeforeUninstall(sender As Object, e As Configuration.Install.InstallEventArgs) Handles OBVOTIXServiceInstall.BeforeUninstall
        ' Failures are logged and swallowed so the uninstall continues. If a step fails, the steps
        ' after it in this block are skipped.
        Try

            ' Kill Service Assistant processes
            ServiceAssistantUtilities.KillServiceAssistantProcesses()
            ServiceAssistantUtilities.StopServiceAssistant()

            ' Delete any Tasks stored in the task folder
            For Each task As TaskScheduler.IRegisteredTask In TaskService.GetGALTaskFolder().GetTasks(0)

                ' Delete Tasks
                TaskService.DeleteGALTask(task.Name)
            Next

        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry(String.Format("{0}", ex))

        End Try

    End Sub

    Private Sub OBVOTIXServiceInstall_AfterInstall(sender As Object, e As Configuration.Install.InstallEventArgs) Handles OBVOTIXServiceInstall.AfterInstall
        Try
            ' Start Service
            Using sc As New ServiceController(OBVOTIXServiceInstall.ServiceName)
                ' A start failure is swallowed so the install itself still succeeds.
                sc.Start()
            End Using

        Catch ex As Exception
            ' Do nothing, it's simply a start failure for unknown reasons
        End Try
    End Sub

End Class
