Imports System.Configuration.Install
Imports System.Diagnostics

Namespace Services

    Public NotInheritable Class InstallerUtils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Swaps the event log installers inside the service installer for one that registers the
        ''' service name as a source of the product's event log.
        ''' </summary>
        Public Shared Sub ReplaceEventLogInstaller(ServiceInstaller As System.ServiceProcess.ServiceInstaller)
            For Each Existing As EventLogInstaller In ServiceInstaller.Installers.OfType(Of EventLogInstaller)().ToList()
                ServiceInstaller.Installers.Remove(Existing)
            Next
            ServiceInstaller.Installers.Add(New EventLogInstaller With {.Source = ServiceInstaller.ServiceName, .Log = Diagnostics.EventLog.ProductLogName})
        End Sub

    End Class

End Namespace
