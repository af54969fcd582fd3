Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Namespace UpdateService
Public Enum VerificationStatus
    Pass
    Fail
End Enum

Public Enum InstallDestination
    InstallDir
    CommonOCXs
    CommonDLLs
    CommonOther
    SystemDir
    GalRoot
    GalTablesGAL
    GalTablesClient
    Unknown
End Enum

<RunInstaller(True)>
Public Class UpdateServiceInstaller
    Inherits Installer

    Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Replace EventLogInstaller of this class's Installer objects with Installer objects that
        '   when installed, use the Service Name for the Event Log Source, instead of the Application Name.
        Try
            ' If this fails, the default event log installer stays in place.
            Services.InstallerUtils.ReplaceEventLogInstaller(OBVOTIXServiceInstall)
        Catch ex As Exception
        End Try
    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OBVOTIXServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.OBVOTIXServiceInstall = New System.ServiceProcess.ServiceInstaller()
        '
        'OBVOTIXServiceProcessInstaller
        '
        Me.OBVOTIXServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.OBVOTIXServiceProcessInstaller.Password = Nothing
        Me.OBVOTIXServiceProcessInstaller.Username = Nothing
        Me.OBVOTIXServiceProcessInstaller.Username = Nothing
        '
        'OBVOTIXServiceInstall
        '
        Me.OBVOTIXServiceInstall.Description = "OBVOTIX Update Service updates GAL software products.  If this service is disabled" &
    " or stopped, your GAL software will not be kept up to date."
        Me.OBVOTIXServiceInstall.DisplayName = "OBVOTIX Update Service"
        Me.OBVOTIXServiceInstall.ServiceName = "BelviZo"
        Me.OBVOTIXServiceInstall.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'UpdateServiceInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.OBVOTIXServiceProcessInstaller, Me.OBVOTIXServiceInstall})

    End Sub
    Friend WithEvents OBVOTIXServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents OBVOTIXServiceInstall As System.ServiceProcess.ServiceInstaller

    Protected Overrides Sub OnBeforeInstall(ByVal savedState As IDictionary)
        Try
            ' Uninstall the service, this is done so we can recover from bad installation situations
            ' when a upgrade install has been attempted.
            If (Services.ServiceControl.ServiceControlManager.IsServiceInstalled(OBVOTIXServiceInstall.ServiceName)) Then
                ' An earlier registration under this service name is removed first so a failed
                ' upgrade can be rerun; otherwise the service installer fails because the service
                ' already exists. Errors are logged and the install goes on.
                Services.ServiceControl.ServiceControlManager.UninstallService(Me.OBVOTIXServiceInstall.ServiceName)
            End If
        Catch ex As Exception
            Services.Diagnostics.EventLog.WriteEntry(String.Format("{0} {1}", ex, ex.StackTrace), Services.Diagnostics.EventLogs.Application)
        End Try

        MyBase.OnBeforeInstall(savedState)
    End Sub

    Private Sub OBVOTIXServiceInstall_BeforeUninstall(sender As System.Object, e As System.Configuration.Install.InstallEventArgs) Handles OBVOTIXServiceInstall.BeforeUninstall
        Try
            ' Runs before the service is removed so helper processes and scheduled tasks do not
            ' outlive it. Any failure is logged and the uninstall still proceeds.
            ServiceAssistantUtilities.KillServiceAssistantProcesses()
            ServiceAssistantUtilities.StopServiceAssistant()
            ' Flags of 0 leave hidden tasks out of the list, so only visible tasks in this folder
            ' are deleted.
            For Each task As TaskScheduler.IRegisteredTask In TaskService.GetGALTaskFolder().GetTasks(0)
                TaskService.DeleteGALTask(task.Name)
            Next
        Catch ex As Exception
            Services.Diagnostics.EventLog.WriteEntry(String.Format("{0} {1}", ex, ex.StackTrace), Services.Diagnostics.EventLogs.Application)
        End Try
    End Sub

    Private Sub OBVOTIXServiceInstall_AfterInstall(sender As System.Object, e As System.Configuration.Install.InstallEventArgs) Handles OBVOTIXServiceInstall.AfterInstall
        Try
            Using sc As ServiceProcess.ServiceController = New ServiceProcess.ServiceController(OBVOTIXServiceInstall.ServiceName)
                ' An Automatic start type only applies at the next boot, so the service is started
                ' here. A failed start is logged and does not fail the install.
                sc.Start()
            End Using
        Catch ex As Exception
            Services.Diagnostics.EventLog.WriteEntry(String.Format("{0} {1}", ex, ex.StackTrace), Services.Diagnostics.EventLogs.Application)
        End Try
    End Sub
End Class
End Namespace
