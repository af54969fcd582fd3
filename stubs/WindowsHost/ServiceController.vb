' Stand-in for System.ServiceProcess.ServiceController, which Mono does not implement on Linux: only
' the members the update service calls, asking the service manager stand-in (stubs/ServiceManager/
' sc.exe, found on PATH) to query, start and stop a service. Declared in the service's namespace
' OBVOTIX, whose types Visual Basic prefers over imported ones, so the service's calls bind to it as
' they stand (OBVOTIX.ServiceProcess for the partly qualified ServiceProcess.ServiceController).
Imports System.ServiceProcess
Imports System.Text.RegularExpressions

Namespace OBVOTIX

    Public Class ServiceController
        Implements IDisposable

        Private ReadOnly ServiceName As String

        Public Sub New(name As String)
            ServiceName = name
        End Sub

        ''' <summary>
        ''' The service's state as the service manager reports it (sc.exe's STATE numbers are the
        ''' enumeration's values).
        ''' </summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return CType(CInt(Regex.Match(Control("query"), "STATE\s*:\s*(\d+)").Groups(1).Value), ServiceControllerStatus)
            End Get
        End Property

        Public Sub Start()
            Control("start")
        End Sub

        Public Sub [Stop]()
            Control("stop")
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim Deadline As Date = Now + timeout
            Do Until Status = desiredStatus
                If Now > Deadline Then Throw New System.ServiceProcess.TimeoutException($"The service {ServiceName} did not reach {desiredStatus} in time.")
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' sc.exe's answer; its failure (an unknown service, say) as an InvalidOperationException.
        ''' </summary>
        Private Function Control(Command As String) As String
            Using Tool As Process = Process.Start(New ProcessStartInfo("sc.exe", $"{Command} ""{ServiceName}""") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True})
                Dim Output As String = Tool.StandardOutput.ReadToEnd()
                Tool.WaitForExit()
                If Tool.ExitCode <> 0 Then Throw New InvalidOperationException(Output.Trim())
                Return Output
            End Using
        End Function

    End Class

End Namespace

Namespace OBVOTIX.ServiceProcess

    Public Class ServiceController
        Inherits OBVOTIX.ServiceController

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

    End Class

End Namespace
