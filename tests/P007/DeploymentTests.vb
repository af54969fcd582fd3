Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports OBVOTIX.UpdateService
Imports Xunit

Namespace P007

    ''' <summary>
    ''' The update-server stand-in (stubs/UpdateServer) on https://127.0.0.1:8443 with an empty data dir,
    ''' and the update service started on it as mono-service starts it (OnStart, then its own timers).
    ''' </summary>
    Public Class ServiceFixture
        Inherits OBVOTIX.UpdateService.UpdateService

        Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Public ReadOnly DataDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"updateserver-{Guid.NewGuid():N}")).FullName
        Private ReadOnly Server As Process

        Public Sub New()
            Server = Process.Start(New ProcessStartInfo("sh", $"-c 'exec ""$0"" ""$1"" > ""$1/server.log"" 2>&1' ""{Path.Combine(RepoRoot, "stubs", "UpdateServer", "start.sh")}"" ""{DataDir}""") With {.UseShellExecute = False})
            For Attempt As Integer = 1 To 120
                Try
                    Using Client As New TcpClient("127.0.0.1", 8443)
                        Exit For
                    End Using
                Catch ex As SocketException
                    Thread.Sleep(250)
                End Try
            Next
            Start()
        End Sub

        Public Sub Start()
            Dim After As Integer = Posts().Length
            OnStart(New String() {})
            WaitForPost("is RUNNING", After:=After)
        End Sub

        Public Sub Restart()
            OnStop()
            Start()
        End Sub

        ''' <summary>One of the service's own timers.</summary>
        Public Function Timer(Name As String) As Timers.Timer
            Return CType(GetType(OBVOTIX.UpdateService.UpdateService).GetField($"_{Name}", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me), Timers.Timer)
        End Function

        ''' <summary>What the service posted to the server, a message a line.</summary>
        Public Function Posts() As String()
            Dim Log As String = Path.Combine(DataDir, "posted.log")
            Return If(File.Exists(Log), File.ReadAllLines(Log), New String() {})
        End Function

        ''' <summary>The first posted message (after the first After ones, answering message Id) whose text holds Text.</summary>
        Public Function WaitForPost(Text As String, Optional Id As String = Nothing, Optional After As Integer = 0, Optional Seconds As Integer = 60) As String
            Dim Deadline As Date = Now.AddSeconds(Seconds)
            Do
                Dim Found As String = Posts().Skip(After).FirstOrDefault(Function(Line) Line.Contains(Text) AndAlso (Id Is Nothing OrElse Line.Contains($"<MSGRID>{Id}</MSGRID>")))
                If Found IsNot Nothing Then Return Found
                If Now > Deadline Then Throw New TimeoutException($"Nothing posted with ""{Text}"" for {Id}: {String.Join(vbLf, Posts().Where(Function(Line) Id Is Nothing OrElse Line.Contains(Id)))}")
                Thread.Sleep(250)
            Loop
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            OnStop()
            ' OnStop leaves two timers running, and a handler that is running starts its timer again.
            For Attempt As Integer = 1 To 60
                For Each Name As String In {"tmrCheckTimers", "tmrListenForMessages", "tmrRetrieveGalPCIpAddress", "tmrServiceAssistantMonitor", "tmrCheckForFailedMustUpdates"}
                    Timer(Name).Stop()
                Next
                Thread.Sleep(100)
            Next
            Server.Kill()
            Server.WaitForExit()
            Directory.Delete(DataDir, True)
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' Deployment messages queued on the server for the running service, as its owner queues them
    ''' (a file in queue/BelviZo); the installer is the stand-in (stubs/Installer) served on fileDownload.
    ''' </summary>
    Public Class DeploymentTests
        Implements IClassFixture(Of ServiceFixture), IDisposable

        Private Shared Sequence As Integer
        Private ReadOnly Service As ServiceFixture

        Public Sub New(Service As ServiceFixture)
            Me.Service = Service
        End Sub

        Private Function Queue(Type As String, ParamArray Pairs() As String) As String
            Dim Id As String = $"{Now:yyyyMMddHHmmss}{Interlocked.Increment(Sequence):D3}"
            Dim Folder As String = Directory.CreateDirectory(Path.Combine(Service.DataDir, "queue", "BelviZo")).FullName
            File.WriteAllText(Path.Combine(Folder, $"{Id}.tmp"), New XElement("Message", New XElement("MSGID", Id), New XElement("MSGTYP", Type), New XElement("MSGCTM", Now.ToString("s")),
                New XElement("MSGRCP", "BelviZo"), New XElement("MSGSND", "GALAppPublisher"), New XElement("MSGTXT", String.Join("##", Pairs))).ToString())
            File.Move(Path.Combine(Folder, $"{Id}.tmp"), Path.Combine(Folder, $"{Id}.xml"))
            Return Id
        End Function

        Private Function PayloadPath(Program As String, Version As String) As String
            Return Path.Combine(Directory.CreateDirectory(Path.Combine(Service.DataDir, "files")).FullName, $"{Program}_{Version.Replace("."c, "_"c)}.exe")
        End Function

        ''' <summary>
        ''' Serves the stand-in installer of this program and version; the message pairs that name it, after
        ''' More (the first pair of a key counts).
        ''' </summary>
        Private Function Payload(Program As String, Version As String, ParamArray More() As String) As String()
            Dim FilePath As String = PayloadPath(Program, Version)
            File.Copy(Path.Combine(ServiceFixture.RepoRoot, "stubs", "Installer", "bin", "Release", "net48", "Installer.exe"), FilePath, True)
            Using Hasher = Security.Cryptography.MD5.Create(), Stream As FileStream = File.OpenRead(FilePath)
                Return More.Concat({$"GALPRG={Program}", $"FilenameForUpdate={Path.GetFileName(FilePath)}", $"MD5={String.Concat(Hasher.ComputeHash(Stream).Select(Function(B) B.ToString("x2")))}",
                        $"Filesize={Stream.Length}", $"InstallVersion={Version}", "VerifyChecksumBeforeInstall=True", "VerifyUpdateFileSize=True"}).ToArray()
            End Using
        End Function

        Private Shared Sub RunInstaller(Exe As String)
            Using Run As Process = Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" /S") With {.UseShellExecute = False})
                Run.WaitForExit()
                Assert.Equal(0, Run.ExitCode)
            End Using
        End Sub

        Private Sub Preinstall(Program As String, Version As String)
            Payload(Program, Version)
            RunInstaller(PayloadPath(Program, Version))
        End Sub

        Private Function Reports(Id As String) As String()
            Return Service.Posts().Where(Function(Line) Line.Contains($"<MSGRID>{Id}</MSGRID>")).ToArray()
        End Function

        <Fact>
        Public Sub UpdateCodeInstallsTheProgramReportingEachStepTo100()
            Dim Id As String = Queue("UpdateCode", Payload("Bailiff", "1.2.3", "ShowNotificationBeforeUpdate=True"))
            Assert.Contains("Progress=100", Service.WaitForPost("Install completed. Success.Current Version:1.2.3", Id))
            Assert.Equal("1.2.3", GalProgramUtilities.GetInstalledGalProgramVersion("Bailiff"))
            For Each [Step] As String In {"MessageStatus=Consumed", "MD5 is correct.", "File size match.", "Run Bailiff_1_2_3.exe - success.", "Before-update notification shown"}
                Assert.Contains(Reports(Id), Function(Line) Line.Contains([Step]))
            Next
            Assert.DoesNotContain(Reports(Id), Function(Line) Line.Contains("After-update notification"))
        End Sub

        <Fact>
        Public Sub WrongMd5FailsWithNothingRunUnlessTheMessageTurnsTheCheckOff()
            Dim WrongMd5 As Func(Of String, String) = Function(Pair) If(Pair.StartsWith("MD5="), "MD5=0123456789abcdef0123456789abcdef", Pair)
            Dim Checked As String = Queue("UpdateCode", Payload("Public_Defender", "1.0.1").Select(WrongMd5).ToArray())
            Service.WaitForPost("MD5 mismatch.. Install failed.", Checked)
            Assert.DoesNotContain(Reports(Checked), Function(Line) Line.Contains("Running Public_Defender"))
            Assert.Null(GalProgramUtilities.GetInstalledGalProgramVersion("Public_Defender"))

            Dim Unchecked As String = Queue("UpdateCode", Payload("Public_Defender", "1.0.1", "VerifyChecksumBeforeInstall=False").Select(WrongMd5).ToArray())
            Service.WaitForPost("Install completed. Success.", Unchecked)
        End Sub

        <Fact>
        Public Sub SameVersionAsInstalledIsRunOnlyWhenReinstallIsAllowed()
            Preinstall("Imaging", "1.4.0")
            Dim Refused As String = Queue("UpdateCode", Payload("Imaging", "1.4.0"))
            Service.WaitForPost("reinstall is not permitted.. Install failed.", Refused)
            Assert.DoesNotContain(Reports(Refused), Function(Line) Line.Contains("Running Imaging"))

            Dim Allowed As String = Queue("UpdateCode", Payload("Imaging", "1.4.0", "AllowSameVersionReinstall=True"))
            Service.WaitForPost("Install completed. Success.", Allowed)
            Assert.Contains(Reports(Allowed), Function(Line) Line.Contains("Allowing reinstallation."))
        End Sub

        <Fact>
        Public Sub ServUpdateCodeUpdatesAnInstalledProgram()
            Preinstall("EPay", "2.0.0")
            Dim Id As String = Queue("ServUpdateCode", Payload("EPay", "2.1.0", "ShowNotificationAfterUpdate=True"))
            Service.WaitForPost("Update completed. Success.Current Version:2.1.0", Id)
            Assert.Equal("2.1.0", GalProgramUtilities.GetInstalledGalProgramVersion("EPay"))
            Assert.Contains(Reports(Id), Function(Line) Line.Contains("After-update notification shown"))
            Assert.DoesNotContain(Reports(Id), Function(Line) Line.Contains("Before-update notification"))
        End Sub

        <Fact>
        Public Sub UninstallStartRunsTheUninstallerAfterItsWaitAndFailsForAProgramNotInstalled()
            Preinstall("Probation", "3.0.0")
            Dim Id As String = Queue("UninstallStart", "GALPRG=Probation", "VERSION=3.0.0")
            Dim NotInstalled As String = Queue("UninstallStart", "GALPRG=Pretrial", "VERSION=3.0.1")
            Service.WaitForPost("Failed uninstall. The program is NOT installed.", NotInstalled)
            Service.WaitForPost("Uninstall success.", Id, Seconds:=120)
            Assert.Null(GalProgramUtilities.GetInstalledGalProgramVersion("Probation"))
            Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Probation"))
        End Sub

        <Fact>
        Public Sub MustStopInstallCancelsARunningInstallAndUninstall()
            Preinstall("Drop_Box", "4.0.0")
            Dim Install As String = Queue("UpdateCode", Payload("Pretrial", "5.0.0", $"ScheduledUpdateDatetime={Now.AddSeconds(20):s}"))
            Dim Uninstall As String = Queue("UninstallStart", "GALPRG=Drop_Box", "VERSION=4.0.0")
            Service.WaitForPost("is scheduled for", Install)
            Service.WaitForPost("begin in 60 seconds", Uninstall)
            Queue("Must_Stop_Install", $"UpdateID={Install}", "PRG=Pretrial")
            Queue("Must_Stop_Install", $"UninstallID={Uninstall}", "PRG=Drop_Box")
            ' The cancelled install stops in its download, and says so as a failed download.
            Service.WaitForPost("Install failed.", Install)
            Service.WaitForPost("Uninstall for Drop_Box has been cancelled.", Uninstall, Seconds:=90)
            Assert.DoesNotContain(Reports(Install), Function(Line) Line.Contains("Running Pretrial"))
            Assert.Null(GalProgramUtilities.GetInstalledGalProgramVersion("Pretrial"))
            Assert.Equal("4.0.0", GalProgramUtilities.GetInstalledGalProgramVersion("Drop_Box"))
        End Sub

        <Fact>
        Public Sub FailedMustSucceedUpdateIsKeptEncryptedAndRetriedUntilItSucceedsOrExpires()
            ' The retries come on the service's 3-minute timer: none before the test shortens it.
            Service.Timer("tmrCheckForFailedMustUpdates").Interval = 180000
            Dim Pairs() As String = Payload("Jury", "6.0.0", "UpdateMustSucceed=True")
            File.Move(PayloadPath("Jury", "6.0.0"), PayloadPath("Jury", "6.0.0") & ".later")
            Dim Expires As Date = Now.AddSeconds(20)
            Dim ExpiringPairs() As String = Payload("Employee_Management", "6.0.1", "UpdateMustSucceed=True", "UpdateCanExpire=True", $"UpdateExpiration={Expires:s}")
            File.Delete(PayloadPath("Employee_Management", "6.0.1"))
            Dim Id As String = Queue("ServUpdateCode", Pairs)
            Dim Expiring As String = Queue("ServUpdateCode", ExpiringPairs)
            Service.WaitForPost("File download failed.. Update failed.", Id)
            Service.WaitForPost("File download failed.. Update failed.", Expiring)
            Dim Kept As String = Path.Combine(WorkingDirectory.GetWorkingDirectory(), "xml", "mupd", $"{Id}.xml")
            Dim KeptExpiring As String = Path.Combine(WorkingDirectory.GetWorkingDirectory(), "xml", "mupd", $"{Expiring}.xml")
            Assert.True(File.Exists(KeptExpiring))
            Assert.DoesNotContain("Jury", File.ReadAllText(Kept))

            File.Move(PayloadPath("Jury", "6.0.0") & ".later", PayloadPath("Jury", "6.0.0"))
            Thread.Sleep(TimeSpan.FromTicks(Math.Max(0, (Expires.AddSeconds(1) - Now).Ticks)))
            Try
                Service.Timer("tmrCheckForFailedMustUpdates").Interval = 1000
                Service.WaitForPost("Install completed. Success.Current Version:6.0.0", Id)
                For Attempt As Integer = 1 To 40
                    If Not File.Exists(Kept) AndAlso Not File.Exists(KeptExpiring) Then Exit For
                    Thread.Sleep(250)
                Next
                Assert.False(File.Exists(Kept))
                Assert.False(File.Exists(KeptExpiring))
                Assert.Single(Reports(Expiring), Function(Line) Line.Contains("Starting "))
            Finally
                Service.Timer("tmrCheckForFailedMustUpdates").Interval = 180000
            End Try
        End Sub

        <Fact>
        Public Sub ServUpdateCodeForTheServiceRunsItsInstallerAndTheRestartedServiceReportsIt()
            Preinstall("UpdateService", "1.0.0")
            Dim Id As String = Queue("ServUpdateCode", Payload("UpdateService", "1.1.0"))
            Service.WaitForPost("Self-update initiated", Id)
            For Attempt As Integer = 1 To 120
                If GalProgramUtilities.GetInstalledGalProgramVersion("UpdateService") = "1.1.0" Then Exit For
                Thread.Sleep(250)
            Next
            Using Kept As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GAL\OBVOTIX\UPDATESERVICE")
                Assert.Equal($"1.0.0#{Id}", Kept.GetValue("UPDATESERVICEINF"))
            End Using

            Service.Restart()
            Assert.Contains("Current Version:1.1.0. Previous version:1.0.0.", Service.WaitForPost("Self-update COMPLETED", Id))
            Using Kept As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\GAL\OBVOTIX\UPDATESERVICE")
                Assert.Null(Kept.GetValue("UPDATESERVICEINF"))
            End Using
        End Sub

        ''' <summary>Uninstalls what a test installed, with the uninstaller it registered.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each Program As String In {"Bailiff", "Public_Defender", "Imaging", "EPay", "Probation", "Drop_Box", "Pretrial", "Jury", "UpdateService"}
                Using Entry As RegistryKey = Registry.LocalMachine.OpenSubKey($"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{Program}")
                    If Entry IsNot Nothing Then RunInstaller(CStr(Entry.GetValue("UninstallString")))
                End Using
            Next
        End Sub

    End Class

End Namespace
