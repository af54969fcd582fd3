Imports System.IO
Imports System.Xml.Linq
Imports Xunit

Namespace P008

    ''' <summary>
    ''' The service under mono-service, as a user starts it, from a copy of its folder that holds an
    ''' assistant beside it (the stand-in pipe client under the name OBVOTIXNotificationArea.exe); the
    ''' service's exe is signed with the test certificate (stubs/CodeSigning/sign.sh).
    ''' </summary>
    <Collection("Desktop")>
    Public Class NotificationAreaMonitorTests
        Implements IDisposable

        Private ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"monitor-{Guid.NewGuid():N}")).FullName

        ''' <summary>Assistant processes started from this test's folder.</summary>
        Private Function Assistants() As Process()
            Return Process.GetProcessesByName("OBVOTIXNotificationArea").Where(Function(P) File.ReadAllText($"/proc/{P.Id}/cmdline").Contains(Folder)).ToArray()
        End Function

        Private Sub Run(FileName As String, Arguments As String, Optional Environment As String = Nothing)
            Dim Info As New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False}
            If Environment IsNot Nothing Then Info.EnvironmentVariables(Environment.Split("="c)(0)) = Environment.Split("="c)(1)
            Using Started As Process = Process.Start(Info)
                Started.WaitForExit(60000)
            End Using
        End Sub

        ''' <summary>Runs the service until Done holds or 150 s pass (a failed restart is tried again 65 s on), then stops it as mono-service does; its lock file goes with its folder (a
        ''' service killed before its signal handler is set leaves the file, and mono-service then refuses to start).</summary>
        Private Sub RunService(Signers As String(), Done As Func(Of Boolean))
            Dim Service As String = Path.Combine(Folder, "service")
            If Directory.Exists(Service) Then Directory.Delete(Service, True)
            Directory.CreateDirectory(Service)
            For Each Part As String In Directory.GetFiles(Path.Combine(Root, "005_OBVOTIX", "src", "bin", "Release", "net48"))
                File.Copy(Part, Path.Combine(Service, Path.GetFileName(Part)))
            Next
            File.Copy(Path.Combine(Root, "stubs", "PipeClient", "bin", "Release", "net48", "PipeClient.exe"), Path.Combine(Service, "OBVOTIXNotificationArea.exe"))
            For Each Signer As String In Signers
                Dim Signed As String = Path.Combine(Service, Signer.Split(":"c)(0))
                Run("sh", $"""{Path.Combine(Root, "stubs", "CodeSigning", "sign.sh")}"" ""{Signed}""", $"SIGNING_DIR={Path.Combine(Folder, Signer.Split(":"c)(1))}")
                If Signer.EndsWith(":altered") Then
                    ' One byte of the signature's RSA value, which ends the file.
                    Dim Bytes As Byte() = File.ReadAllBytes(Signed)
                    Bytes(Bytes.Length - 20) = Bytes(Bytes.Length - 20) Xor CByte(1)
                    File.WriteAllBytes(Signed, Bytes)
                End If
            Next
            Dim Info As New ProcessStartInfo("mono-service", $"--no-daemon ""-l:{Path.Combine(Service, "lock")}"" ""{Path.Combine(Service, "BelviZo.exe")}""") With {.UseShellExecute = False}
            Info.EnvironmentVariables("TASKSCHEDULER_DIR") = Path.Combine(Folder, "tasks")
            Using Running As Process = Process.Start(Info)
                Dim Deadline As Date = Now.AddSeconds(150)
                While Not Done() AndAlso Now < Deadline
                    Threading.Thread.Sleep(500)
                End While
                Run("kill", Running.Id.ToString())
                Running.WaitForExit(20000)
            End Using
        End Sub

        <Fact>
        Public Sub RestartsTheAssistantThroughATaskOnlyWhenSignedLikeTheService()
            Dim Refusals As Func(Of Integer) = Function() If(EventLog.Exists("OBVOTIX"), New EventLog("OBVOTIX").Entries.Cast(Of EventLogEntry)().Count(
                Function(Entry) Entry.Message.StartsWith("Failed to restart OBVOTIXNotificationArea.exe")), 0)
            ' Unsigned, signed by another certificate, and signed like the service with its signature
            ' altered: not started.
            Dim Before As Integer = Refusals()
            RunService({"BelviZo.exe:key"}, Function() Refusals() > Before)
            Assert.True(Refusals() > Before)
            Before = Refusals()
            RunService({"BelviZo.exe:key", "OBVOTIXNotificationArea.exe:other"}, Function() Refusals() > Before)
            Assert.True(Refusals() > Before)
            Before = Refusals()
            RunService({"BelviZo.exe:key", "OBVOTIXNotificationArea.exe:key:altered"}, Function() Refusals() > Before)
            Assert.True(Refusals() > Before)
            Assert.Empty(Assistants())

            Dim Runtimes As String() = {}
            Dim FirstSeen As Date = Date.MaxValue
            ' The task as registered, read whenever its file is written (the service deletes it once
            ' the program has started).
            Dim Registered As XElement = Nothing
            Using Watcher As New FileSystemWatcher(Directory.CreateDirectory(Path.Combine(Folder, "tasks", "GAL")).FullName, "*.xml")
                AddHandler Watcher.Changed, Sub(Sender, Change)
                                                Try
                                                    Registered = XElement.Load(Change.FullPath)
                                                Catch ex As Exception
                                                End Try
                                            End Sub
                Watcher.EnableRaisingEvents = True
                RunService({"BelviZo.exe:key", "OBVOTIXNotificationArea.exe:key"}, Function()
                                                                                        Runtimes = Assistants().Select(Function(P) P.MainModule.FileName).ToArray()
                                                                                        If Runtimes.Any() AndAlso FirstSeen = Date.MaxValue Then FirstSeen = Now
                                                                                        Return Now.AddSeconds(-8) > FirstSeen
                                                                                    End Function)
            End Using
            ' Started once (the next check, 5 s on, finds it running), by the task stand-in, through
            ' the runtime that the stand-in names after the program; registered for the logged-in
            ' user with an interactive token at the highest run level.
            Assert.StartsWith(Path.Combine(Folder, "tasks"), Runtimes.Single())
            Assert.Equal($"{Environment.UserDomainName}\{Environment.UserName}", Registered.Element("UserId").Value)
            Assert.Equal("TASK_LOGON_INTERACTIVE_TOKEN", Registered.Element("LogonType").Value)
            Assert.Equal("TASK_RUNLEVEL_HIGHEST", Registered.Element("RunLevel").Value)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each Assistant As Process In Assistants()
                Assistant.Kill()
            Next
            Directory.Delete(Folder, True)
        End Sub

    End Class

End Namespace
