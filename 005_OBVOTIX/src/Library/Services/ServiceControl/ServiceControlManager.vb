Imports System.Configuration.Install
Imports System.ServiceProcess

Namespace Services.ServiceControl

    ''' <summary>
    ''' Asks the system's service manager about services and removes one.
    ''' </summary>
    Public NotInheritable Class ServiceControlManager

        Private Sub New()
        End Sub

        Public Shared Function IsServiceInstalled(ServiceName As String) As Boolean
            Return ServiceController.GetServices().Any(Function(Service) String.Equals(Service.ServiceName, ServiceName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Stops the service if it runs, then removes its registration.
        ''' </summary>
        Public Shared Sub UninstallService(ServiceName As String)
            Using Service As New ServiceController(ServiceName)
                If Service.Status <> ServiceControllerStatus.Stopped Then
                    Service.Stop()
                    Service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30))
                End If
            End Using
            Using Remover As New ServiceInstaller With {.ServiceName = ServiceName, .Context = New InstallContext()}
                Remover.Uninstall(Nothing)
            End Using
        End Sub

    End Class

End Namespace
