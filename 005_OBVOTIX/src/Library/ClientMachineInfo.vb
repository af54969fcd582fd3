Imports System.Net.NetworkInformation
Imports System.Net.Sockets

''' <summary>
''' What the service tells the update server about this machine.
''' </summary>
Public NotInheritable Class ClientMachineInfo

    Private Sub New()
    End Sub

    Public Shared Function GetComputerName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' The first IPv4 address of an interface that is up and not the loopback; the loopback
    ''' address when there is none.
    ''' </summary>
    Public Shared Function GetLocalMachineIPAddress() As String
        For Each Nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If Nic.OperationalStatus <> OperationalStatus.Up OrElse Nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            For Each Address As UnicastIPAddressInformation In Nic.GetIPProperties().UnicastAddresses
                If Address.Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.Address.ToString()
            Next
        Next
        Return "127.0.0.1"
    End Function

    ''' <summary>
    ''' The name of the client the user works from (a remote session's CLIENTNAME), else this
    ''' machine's name.
    ''' </summary>
    Public Shared Function GetClientName() As String
        Dim ClientName As String = Environment.GetEnvironmentVariable("CLIENTNAME")
        Return If(String.IsNullOrEmpty(ClientName), Environment.MachineName, ClientName)
    End Function

    Public Shared Function GetLoggedInUser() As String
        Return Environment.UserName
    End Function

    ''' <summary>
    ''' DOMAIN\user of the logged-in user, for registering a task in that user's session.
    ''' </summary>
    Public Shared ReadOnly Property DomainAndUsername As String
        Get
            Return $"{Environment.UserDomainName}\{GetLoggedInUser()}"
        End Get
    End Property

    Public Shared ReadOnly Property IsConnectedToInternet As Boolean
        Get
            Return NetworkInterface.GetIsNetworkAvailable()
        End Get
    End Property

    ''' <summary>
    ''' Asks the system to restart in the given seconds, naming the update that needs it; False
    ''' when the restart could not be scheduled.
    ''' </summary>
    Public Shared Function ScheduleReboot(ProcessId As String, ResponseMessageId As String, DelaySeconds As Integer) As Boolean
        Try
            Using Shutdown As Process = Process.Start(New ProcessStartInfo("shutdown.exe", $"/r /t {DelaySeconds} /c ""Restart after update {ProcessId} ({ResponseMessageId})""") With {.UseShellExecute = False, .CreateNoWindow = True})
                Shutdown.WaitForExit()
                Return Shutdown.ExitCode = 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
