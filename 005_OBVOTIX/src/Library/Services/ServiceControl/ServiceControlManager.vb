Namespace Services.ServiceControl

    ''' <summary>
    ''' Asks the system's service manager, through its control tool sc.exe, about services and
    ''' removes one.
    ''' </summary>
    Public NotInheritable Class ServiceControlManager

        Private Sub New()
        End Sub

        Public Shared Function IsServiceInstalled(ServiceName As String) As Boolean
            Return ServiceControl("query", ServiceName) = 0
        End Function

        ''' <summary>
        ''' Stops the service if it runs, then removes its registration.
        ''' </summary>
        Public Shared Sub UninstallService(ServiceName As String)
            ServiceControl("stop", ServiceName)
            If ServiceControl("delete", ServiceName) <> 0 Then Throw New InvalidOperationException($"The service {ServiceName} could not be removed.")
        End Sub

        ''' <summary>sc.exe's exit code: 0 on success.</summary>
        Private Shared Function ServiceControl(Command As String, ServiceName As String) As Integer
            Using Tool As Process = Process.Start(New ProcessStartInfo("sc.exe", $"{Command} ""{ServiceName}""") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True})
                Tool.StandardOutput.ReadToEnd()
                Tool.WaitForExit()
                Return Tool.ExitCode
            End Using
        End Function

    End Class

End Namespace
