Imports System.IO
Imports Xunit

Namespace P009

    ''' <summary>
    ''' The service's installer (UpdateServiceInstaller) run as a user runs it: the InstallUtil wrapper
    ''' (OBVOTIX.exe) with the InstallUtil stand-in at its fixed path, the service control stand-in
    ''' (stubs/ServiceManager/sc.exe) first on PATH, and services, scheduled tasks and the event log
    ''' kept in the test's own folder.
    ''' </summary>
    <Collection("Desktop")>
    Public Class ServiceInstallerTests
        Implements IDisposable

        Private ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
        Private ReadOnly ServiceExe As String = PartExe("005_OBVOTIX", "BelviZo.exe")
        Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"service-installer-{Guid.NewGuid():N}")).FullName
        Private ReadOnly Services As String = Path.Combine(WorkDir, "services")
        Private ReadOnly Tasks As String = Directory.CreateDirectory(Path.Combine(WorkDir, "tasks", "GAL")).FullName

        Public Sub New()
            Run("sh", $"""{Path.Combine(Stubs, "InstallUtil", "place.sh")}"" ""{WorkDir}""")
        End Sub

        Private Function Run(FileName As String, Arguments As String) As Integer
            Dim Info As New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .WorkingDirectory = WorkDir}
            Info.EnvironmentVariables("PATH") = Path.Combine(Stubs, "ServiceManager") & Path.PathSeparator & Info.EnvironmentVariables("PATH")
            Info.EnvironmentVariables("SC_SERVICES") = Services
            Info.EnvironmentVariables("TASKSCHEDULER_DIR") = Path.GetDirectoryName(Tasks)
            Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(WorkDir, "eventlog")
            Using Started As Process = Process.Start(Info)
                Assert.True(Started.WaitForExit(120000))
                Return Started.ExitCode
            End Using
        End Function

        Private Function RunWrapper(Arguments As String) As Integer
            Return Run("mono", $"""{PartExe("001_OBVOTIX", "OBVOTIX.exe")}"" {Arguments} ""{ServiceExe}""")
        End Function

        <Fact>
        Public Sub InstallRemovesTheEarlierServiceRegistersItWithItsEventSourceAndStartsIt()
            Assert.Equal(0, Run(Path.Combine(Stubs, "ServiceManager", "sc.exe"), "create BelviZo binPath= /earlier/BelviZo.exe"))
            Assert.Equal(0, RunWrapper("/i"))
            Assert.Equal(ServiceExe, File.ReadAllText(Path.Combine(Services, "BelviZo")).Trim())
            Assert.True(Directory.Exists(Path.Combine(WorkDir, "eventlog", "OBVOTIX", "BelviZo")))
            ' Started by the installer: the running service tells its state, from the service manager, over its pipe.
            Using Client As New P008.PipeClient("-command GETSTATUS")
                Assert.Matches("^<Response success=""true""><Data><Status><Result>Running</Result><IsAPIRunning>(Running|Unreacheable)</IsAPIRunning><Version",
                               Client.WaitFor("<Response"))
            End Using
        End Sub

        <Fact>
        Public Sub UninstallStopsTheAssistantDeletesTheTasksAndRemovesTheService()
            Assert.Equal(0, RunWrapper("/i"))
            File.Copy("/bin/sleep", Path.Combine(WorkDir, "OBVOTIXNotificationArea"))
            Using Assistant As Process = Process.Start(Path.Combine(WorkDir, "OBVOTIXNotificationArea"), "120")
                File.WriteAllText(Path.Combine(Tasks, "OBVOTIXNotificationArea.xml"), "<Task />")
                Assert.Equal(0, RunWrapper("/u"))
                Assert.True(Assistant.HasExited)
            End Using
            Assert.Empty(Directory.GetFiles(Tasks))
            ' Neither the service's registration nor the lock file of the service it started is left:
            ' sc.exe removes that file once the service has stopped.
            Assert.Empty(Directory.GetFiles(Services))
            Assert.False(Directory.Exists(Path.Combine(WorkDir, "eventlog", "OBVOTIX", "BelviZo")))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Run(Path.Combine(Stubs, "ServiceManager", "sc.exe"), "stop BelviZo")
            Directory.Delete(WorkDir, True)
        End Sub

    End Class

End Namespace
