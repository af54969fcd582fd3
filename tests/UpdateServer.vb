Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' The update-server stand-in (stubs/UpdateServer/start.sh) on https://127.0.0.1:8443 with an
''' empty data dir (a test may queue messages in DataDir/queue/<recipient>/), started once for the
''' tests of the collection "UpdateServer" and stopped after.
''' </summary>
Public Class UpdateServerFixture
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly DataDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"updateserver-{Guid.NewGuid():N}")).FullName
    Private Server As Process

    ''' <summary>
    ''' Probes by opening a TCP connection: a refused connection raises SocketException and reads as
    ''' not listening.
    ''' </summary>
    Private Shared Function Listening() As Boolean
        Try
            Using Client As New TcpClient("127.0.0.1", 8443)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub New()
        ' Checked first so that another listener on the port is not mistaken for the newly started
        ' server.
        If Listening() Then Throw New InvalidOperationException("Something else listens on 127.0.0.1:8443 already.")
        ' Through exec the script replaces the shell, so Server is the script's own process and
        ' Kill reaches it. Its output goes to server.log inside DataDir.
        Server = Process.Start(New ProcessStartInfo("sh", $"-c 'exec ""$0"" ""$1"" > ""$1/server.log"" 2>&1' ""{Path.Combine(RepoRoot, "stubs", "UpdateServer", "start.sh")}"" ""{DataDir}""") With {.UseShellExecute = False})
        ' 120 attempts of 250 ms each allow about 30 seconds for startup.
        For Attempt As Integer = 1 To 120
            If Listening() Then Return
            ' Stops waiting early once the script has died, so its log is reported at once.
            If Server.HasExited Then Exit For
            Thread.Sleep(250)
        Next
        Throw New TimeoutException("The update-server stand-in did not start: " & File.ReadAllText(Path.Combine(DataDir, "server.log")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        ' Waiting for exit before the delete keeps the server from writing into DataDir while it
        ' is removed.
        Server.WaitForExit()
        Directory.Delete(DataDir, True)
    End Sub

End Class

''' <summary>
''' Tests marked with this collection name share one fixture, and so one server.
''' </summary>
<CollectionDefinition("UpdateServer")>
Public Class UpdateServerCollection
    Implements ICollectionFixture(Of UpdateServerFixture)
End Class
