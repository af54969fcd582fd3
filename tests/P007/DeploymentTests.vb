Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32
Imports OBVOTIX.UpdateService

Namespace P007

    ''' <summary>
    ''' Deployment messages for the update service (BelviZo.exe, copied to a folder of its own and run
    ''' under mono-service) queued on the update-server stand-in as its owner queues them; the installers
    ''' are the stand-in (stubs/Installer) served on fileDownload. Programs go to &lt;service folder&gt;/GAL:
    ''' the service's GalProgramsFolder, and the environment's for the installers it runs.
    ''' </summary>
    <Collection("UpdateServer")>
    Public Class DeploymentTests
        Implements IDisposable

        ''' <summary>
        ''' The registry key where installers put their uninstall entries. Dispose and the uninstall
        ''' test look under it.
        ''' </summary>
        Private Const UninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        Private ReadOnly Server As UpdateServerFixture
        Private ReadOnly ServiceDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"belvizo-{Guid.NewGuid():N}")).FullName
        ''' <summary>
        ''' Both the service's config and the environment point here, so deleting ServiceDir also
        ''' removes what was installed.
        ''' </summary>
        Private ReadOnly ProgramsFolder As String = Path.Combine(ServiceDir, "GAL")
        ''' <summary>
        ''' Taken before anything this test queues. Progress and Reports see only posts after it.
        ''' </summary>
        Private ReadOnly Mark As String
        Private Service As Process

        Public Sub New(Server As UpdateServerFixture)
            Me.Server = Server
            Mark = Server.LastId()
            ' A new copy of the service has read nothing yet, so what earlier tests left queued is cleared.
            Array.ForEach(Directory.GetFiles(Directory.CreateDirectory(Path.Combine(Server.DataDir, "queue", "BelviZo")).FullName), AddressOf File.Delete)
            For Each Built As String In Directory.GetFiles(Path.GetDirectoryName(PartExe("005_OBVOTIX", "BelviZo.exe")))
                File.Copy(Built, Path.Combine(ServiceDir, Path.GetFileName(Built)))
            Next
            Dim Config As XDocument = XDocument.Load(Path.Combine(ServiceDir, "BelviZo.exe.config"))
            Config.Root.Element("appSettings").Add(New XElement("add", New XAttribute("key", "GalProgramsFolder"), New XAttribute("value", ProgramsFolder)))
            Config.Save(Path.Combine(ServiceDir, "BelviZo.exe.config"))
            ' Set in the test process, so mono-service, the installers it runs, and a service
            ' hosted in an AppDomain all see the same folder.
            Environment.SetEnvironmentVariable("GalProgramsFolder", ProgramsFolder)
        End Sub

        Private Sub StartService()
            ' Uses its own mark, not the constructor's, so a second start waits for its own
            ' RUNNING report.
            Dim After As String = Server.LastId()
            Service = Process.Start(New ProcessStartInfo("sh", "-c 'exec mono-service --no-daemon -l:belvizo.lock BelviZo.exe >>service.log 2>&1'") With {.UseShellExecute = False, .WorkingDirectory = ServiceDir})
            Server.WaitForPosted(After, "UpdateServiceHealthReport", "is RUNNING")
        End Sub

        Private Function InstallerFile(Program As String, Version As String) As String
            ' Dots become underscores: ("Bailiff", "1.2.3") gives files/Bailiff_1_2_3.exe. The
            ' tests expect that name in the service's "Run … - success." step.
            Return Path.Combine(Directory.CreateDirectory(Path.Combine(Server.DataDir, "files")).FullName, $"{Program}_{Version.Replace("."c, "_"c)}.exe")
        End Function

        ''' <summary>
        ''' Serves the stand-in installer of this program and version; the message text that names it,
        ''' More first (the first pair of a key counts).
        ''' </summary>
        Private Function Deployment(Program As String, Version As String, ParamArray More() As String) As String
            Dim FilePath As String = InstallerFile(Program, Version)
            ' Copies the built installer from stubs/Installer. Overwrite is allowed because a test
            ' may deploy the same program and version twice.
            File.Copy(Path.Combine(UpdateServerFixture.RepoRoot, "stubs", "Installer", "bin", "Release", "net48", "Installer.exe"), FilePath, True)
            Using Hasher = Security.Cryptography.MD5.Create(), Stream As FileStream = File.OpenRead(FilePath)
                ' The hash is lowercase hex, two digits per byte. Stream.Length is the file size.
                ' The text joins More and then the fixed pairs with "##". Deployment("Imaging",
                ' "1.4.0", "AllowSameVersionReinstall=True") gives
                ' "AllowSameVersionReinstall=True##GALPRG=Imaging##FilenameForUpdate=Imaging_1_4_0.exe##MD5=…##…".
                ' A key repeated in More therefore overrides its fixed pair.
                Return String.Join("##", More.Concat({$"GALPRG={Program}", $"FilenameForUpdate={Path.GetFileName(FilePath)}", $"MD5={String.Concat(Hasher.ComputeHash(Stream).Select(Function(B) B.ToString("x2")))}",
                                                      $"Filesize={Stream.Length}", $"InstallVersion={Version}", "VerifyChecksumBeforeInstall=True", "VerifyUpdateFileSize=True"}))
            End Using
        End Function

        Private Shared Sub RunInstaller(Exe As String)
            ' Runs the installer under mono with /S, waits for it, and fails the test on any exit
            ' code other than 0.
            Using Run As Process = Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" /S") With {.UseShellExecute = False})
                Run.WaitForExit()
                Assert.Equal(0, Run.ExitCode)
            End Using
        End Sub

        Private Sub Preinstall(Program As String, Version As String)
            ' Called only to place the installer file; the message text it returns is not needed.
            Deployment(Program, Version)
            ' Run before the service starts, so the program is already installed when the service
            ' handles the test's messages.
            RunInstaller(InstallerFile(Program, Version))
        End Sub

        Private Function Installed(Program As String) As Boolean
            ' A program counts as installed when ProgramsFolder/Program/Program.exe exists.
            Return File.Exists(Path.Combine(ProgramsFolder, Program, $"{Program}.exe"))
        End Function

        ''' <summary>A value under HKLM, read afresh (Mono keeps an open key's values as first read).</summary>
        Private Shared Function Setting(KeyPath As String, Name As String) As Object
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath)
                ' Nothing when the key is missing.
                Return Key?.GetValue(Name)
            End Using
        End Function

        Private Function Progress(Id As String, Text As String, Optional Seconds As Integer = 60) As String
            ' The first ProgressStatusMessage answering Id whose text contains Text, waiting 60 s
            ' by default.
            Return Server.WaitForPosted(Mark, "ProgressStatusMessage", Text, Id, Seconds:=Seconds)(0).Element("MSGTXT").Value
        End Function

        ''' <summary>The texts of all that was posted in answer to message Id.</summary>
        Private Function Reports(Id As String) As String()
            ' Posts of every type count here, so both processing statuses and progress lines are
            ' searched.
            Return Server.Posted(Mark).Where(Function(M) M.Element("MSGRID").Value = Id).Select(Function(M) M.Element("MSGTXT").Value).ToArray()
        End Function

        <Fact>
        Public Sub UpdateCodeInstallsTheProgramReportingEachStepTo100()
            StartService()
            Dim Id As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Bailiff", "1.2.3", "ShowNotificationBeforeUpdate=True"))
            ' The final progress line must also carry Progress=100.
            Assert.Contains("Progress=100", Progress(Id, "Install completed. Success.Current Version:1.2.3"))
            Assert.True(Installed("Bailiff"))
            For Each [Step] As String In {"MessageStatus=Consumed", "MD5 is correct.", "File size match.", "Run Bailiff_1_2_3.exe - success.", "Before-update notification shown"}
                Assert.Contains(Reports(Id), Function(Text) Text.Contains([Step]))
            Next
            ' Only the before-update flag was set, so no after-update notification may be
            ' reported.
            Assert.DoesNotContain(Reports(Id), Function(Text) Text.Contains("After-update notification"))
        End Sub

        <Fact>
        Public Sub WrongMd5FailsWithNothingRunUnlessTheMessageTurnsTheCheckOff()
            StartService()
            ' Put first in More, so it overrides the MD5 computed from the file.
            Dim WrongMd5 As String = "MD5=0123456789abcdef0123456789abcdef"
            Dim Checked As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Public_Defender", "1.0.1", WrongMd5))
            Progress(Checked, "MD5 mismatch.. Install failed.")
            ' No "Running" line means the installer was never started.
            Assert.DoesNotContain(Reports(Checked), Function(Text) Text.Contains("Running Public_Defender"))
            Assert.False(Installed("Public_Defender"))

            ' VerifyChecksumBeforeInstall=False comes before the default True, so the check is
            ' turned off and the wrong MD5 no longer matters.
            Dim Unchecked As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Public_Defender", "1.0.1", WrongMd5, "VerifyChecksumBeforeInstall=False"))
            Progress(Unchecked, "Install completed. Success.")
        End Sub

        <Fact>
        Public Sub SameVersionAsInstalledIsRunOnlyWhenReinstallIsAllowed()
            ' Installs 1.4.0 before the service starts, so the same version is already in place.
            Preinstall("Imaging", "1.4.0")
            StartService()
            Dim Refused As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Imaging", "1.4.0"))
            Progress(Refused, "reinstall is not permitted.. Install failed.")
            Assert.DoesNotContain(Reports(Refused), Function(Text) Text.Contains("Running Imaging"))

            ' The same text as before, plus the flag allowing a reinstall.
            Dim Allowed As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Imaging", "1.4.0", "AllowSameVersionReinstall=True"))
            Progress(Allowed, "Install completed. Success.")
            Assert.Contains(Reports(Allowed), Function(Text) Text.Contains("Allowing reinstallation."))
        End Sub

        <Fact>
        Public Sub ServUpdateCodeUpdatesAnInstalledProgram()
            Preinstall("EPay", "2.0.0")
            StartService()
            ' The program is updated from 2.0.0 to 2.1.0, with only the after-update flag set.
            Dim Id As String = Server.Queue("BelviZo", "ServUpdateCode", Deployment("EPay", "2.1.0", "ShowNotificationAfterUpdate=True"))
            Progress(Id, "Update completed. Success.Current Version:2.1.0")
            Assert.Contains(Reports(Id), Function(Text) Text.Contains("After-update notification shown"))
            Assert.DoesNotContain(Reports(Id), Function(Text) Text.Contains("Before-update notification"))
        End Sub

        <Fact>
        Public Sub UninstallStartRunsTheUninstallerAfterItsWaitAndFailsForAProgramNotInstalled()
            Preinstall("Probation", "3.0.0")
            StartService()
            Dim Id As String = Server.Queue("BelviZo", "UninstallStart", "GALPRG=Probation##VERSION=3.0.0")
            ' Pretrial is never installed in this test's folder.
            Dim NotInstalled As String = Server.Queue("BelviZo", "UninstallStart", "GALPRG=Pretrial##VERSION=3.0.1")
            ' This one is expected to fail at once, before the other one's uninstall finishes.
            Progress(NotInstalled, "Failed uninstall. The program is NOT installed.")
            ' 120 s leaves room for the 60-second wait before the uninstaller runs.
            Progress(Id, "Uninstall success.", Seconds:=120)
            Assert.False(Installed("Probation"))
            ' The uninstaller must also remove its own uninstall entry.
            Assert.Null(Registry.LocalMachine.OpenSubKey($"{UninstallKey}\Probation"))
        End Sub

        <Fact>
        Public Sub MustStopInstallCancelsARunningInstallAndUninstall()
            Preinstall("Drop_Box", "4.0.0")
            StartService()
            ' "s" gives the sortable local form, such as 2000-01-31T12:00:00. Twenty seconds ahead
            ' lets the install begin before it is cancelled.
            Dim Install As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Pretrial", "5.0.0", $"ScheduledUpdateDatetime={Now.AddSeconds(20):s}"))
            Dim Uninstall As String = Server.Queue("BelviZo", "UninstallStart", "GALPRG=Drop_Box##VERSION=4.0.0")
            ' Ten minutes ahead, so it is still waiting for its time when cancelled.
            Dim Waiting As String = Server.Queue("BelviZo", "UpdateCode", Deployment("Jury", "5.0.1", $"ScheduledUpdateDatetime={Now.AddMinutes(10):s}"))
            ' Each is acknowledged before any cancellation is queued.
            Progress(Install, "is scheduled for")
            Progress(Uninstall, "begin in 60 seconds")
            Progress(Waiting, "is scheduled for")
            ' Each cancellation names its target by id and program.
            Server.Queue("BelviZo", "Must_Stop_Install", $"UpdateID={Install}##PRG=Pretrial")
            Server.Queue("BelviZo", "Must_Stop_Install", $"UninstallID={Uninstall}##PRG=Drop_Box")
            Server.Queue("BelviZo", "Must_Stop_Install", $"UpdateID={Waiting}##PRG=Jury")
            ' The cancelled install stops in its download, and says so as a failed download.
            Progress(Install, "Install failed.")
            ' One cancelled while it waits for its time ends as cancelled, and is not tried again.
            Progress(Waiting, "Update for Jury has been cancelled.", Seconds:=90)
            ' "failed" is matched case-sensitively. "Install failed." would match, so this shows
            ' the waiting update never reached a failure line.
            Assert.DoesNotContain(Reports(Waiting), Function(Text) Text.Contains("failed"))
            Progress(Uninstall, "Uninstall for Drop_Box has been cancelled.", Seconds:=90)
            ' The short pause lets a late "Failed uninstall" report arrive before the check.
            Threading.Thread.Sleep(2000)
            Assert.DoesNotContain(Reports(Uninstall), Function(Text) Text.Contains("Failed uninstall"))
            Assert.DoesNotContain(Reports(Install), Function(Text) Text.Contains("Running Pretrial"))
            Assert.False(Installed("Pretrial"))
            ' The cancelled uninstall leaves the program in place.
            Assert.True(Installed("Drop_Box"))
        End Sub

        <Fact>
        Public Sub FailedMustSucceedUpdateIsKeptEncryptedAndRetriedUntilItSucceedsOrExpires()
            ' In the service's config, as in its own process; its 3-minute timer's handler is called here.
            Dim MustUpdates As String = Path.Combine(WorkingDirectory.GetWorkingDirectory(), "xml", "mupd")
            ' Clears kept updates left by earlier runs, so only this test's files are checked.
            If Directory.Exists(MustUpdates) Then Directory.Delete(MustUpdates, True)
            Dim Domain As AppDomain = AppDomain.CreateDomain("BelviZo", Nothing, New AppDomainSetup With {.ApplicationBase = ServiceDir, .ConfigurationFile = Path.Combine(ServiceDir, "BelviZo.exe.config")})
            Try
                ' Reuses the P006 host, so the 3-minute timer's handler can be called directly.
                Dim InProcess As P006.InProcessService = CType(Domain.CreateInstanceFromAndUnwrap(GetType(P006.InProcessService).Assembly.Location, GetType(P006.InProcessService).FullName), P006.InProcessService)
                InProcess.Invoke("OnStart", New Object() {New String() {}})
                Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "is RUNNING")
                Dim Text As String = Deployment("Jury", "6.0.0", "UpdateMustSucceed=True")
                ' Renamed after the text is built, so the MD5 and size in the message stay right
                ' while the download fails.
                File.Move(InstallerFile("Jury", "6.0.0"), InstallerFile("Jury", "6.0.0") & ".later")
                Dim Expires As Date = Now.AddSeconds(20)
                Dim ExpiringText As String = Deployment("Employee_Management", "6.0.1", "UpdateMustSucceed=True", "UpdateCanExpire=True", $"UpdateExpiration={Expires:s}")
                ' Deleted outright. This update can only end by expiring.
                File.Delete(InstallerFile("Employee_Management", "6.0.1"))
                Dim Id As String = Server.Queue("BelviZo", "ServUpdateCode", Text)
                Dim Expiring As String = Server.Queue("BelviZo", "ServUpdateCode", ExpiringText)
                Progress(Id, "File download failed.. Update failed.")
                Progress(Expiring, "File download failed.. Update failed.")
                Dim Kept As String = Path.Combine(MustUpdates, $"{Id}.xml")
                Dim KeptExpiring As String = Path.Combine(MustUpdates, $"{Expiring}.xml")
                ' A failed must-succeed update is kept as <message id>.xml.
                Assert.True(File.Exists(KeptExpiring))
                ' ReadAllText needs the file to exist. No plain "Jury" in it shows that the kept
                ' copy is encrypted.
                Assert.DoesNotContain("Jury", File.ReadAllText(Kept))

                File.Move(InstallerFile("Jury", "6.0.0") & ".later", InstallerFile("Jury", "6.0.0"))
                ' Waits until the second update's expiration has passed before the retry.
                UpdateServerFixture.WaitUntil(Function() Now > Expires, 30)
                InProcess.Invoke("tmrCheckForFailedMustUpdates_Elapsed", Nothing, Nothing)
                Progress(Id, "Install completed. Success.Current Version:6.0.0")
                ' Both kept files go: one because its retry succeeded, the other because it
                ' expired.
                UpdateServerFixture.WaitUntil(Function() Not File.Exists(Kept) AndAlso Not File.Exists(KeptExpiring), 10)
                ' A single "Starting " line shows the expired update was not tried again.
                Assert.Single(Reports(Expiring), Function(Line) Line.Contains("Starting "))
                InProcess.Invoke("OnStop")
            Finally
                P006.InProcessService.Unload(Domain)
            End Try
        End Sub

        <Fact>
        Public Sub ServUpdateCodeForTheServiceRunsItsInstallerAndTheRestartedServiceReportsIt()
            ' Installs 1.0.0 before the service starts, which writes the version that the update
            ' changes.
            Preinstall("UpdateService", "1.0.0")
            StartService()
            Dim Id As String = Server.Queue("BelviZo", "ServUpdateCode", Deployment("UpdateService", "1.1.0"))
            Progress(Id, "Self-update initiated")
            ' While its installer replaces it, the service takes no more messages.
            Dim Later As String = Server.Queue("BelviZo", "Must_Stop_Install")
            ' The new installer writing 1.1.0 shows it ran.
            UpdateServerFixture.WaitUntil(Function() CStr(Setting("SOFTWARE\GAL\UpdateService", "VersionString")) = "1.1.0", 30)
            ' Holds "<previous version>#<message id>" until the restarted service reports the
            ' update.
            Assert.Equal($"1.0.0#{Id}", Setting("SOFTWARE\GAL\OBVOTIX\UPDATESERVICE", "UPDATESERVICEINF"))

            Threading.Thread.Sleep(20000)
            ' Twenty seconds without any answer to Later shows no messages were taken during the
            ' update.
            Assert.Empty(Reports(Later))

            ' The new version's installer would start the service again; here it is started by hand.
            Process.Start("kill", $"-TERM {Service.Id}").WaitForExit()
            ' Stopped by TERM, as StopService does in P006, before the service is started again.
            Assert.True(Service.WaitForExit(30000))
            StartService()
            ' The restarted service takes the message it left.
            Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Consumed", Later)
            Assert.Contains("Current Version:1.1.0. Previous version:1.0.0.", Progress(Id, "Self-update COMPLETED"))
            ' Cleared once the completion has been reported.
            UpdateServerFixture.WaitUntil(Function() Setting("SOFTWARE\GAL\OBVOTIX\UPDATESERVICE", "UPDATESERVICEINF") Is Nothing, 10)
        End Sub

        <Fact>
        Public Sub AnInstallerWritingMuchOutputRunsToItsEnd()
            ' Writes 300000 bytes to both stdout and stderr, more than a pipe buffer typically
            ' holds, so the child blocks unless both streams are drained while it runs. Task.Run
            ' lets a hang show as a failed 60-second Wait instead of stalling the test.
            Dim Run As Task(Of Boolean) = Task.Run(Function() GalProgramUtilities.RunExecutable("sh", "-c ""head -c 300000 /dev/zero; head -c 300000 /dev/zero >&2"""))
            Assert.True(Run.Wait(60000))
            Assert.True(Run.Result)
        End Sub

        <Fact>
        Public Sub AMustSucceedUpdateThatCannotBeEncryptedLeavesNoPlainCopy()
            ' The tests' config has no "enc" key, so encrypting fails.
            Dim MustUpdates As String = Directory.CreateDirectory(Path.Combine(WorkingDirectory.GetWorkingDirectory(), "xml", "mupd")).FullName
            ' Counted before the write, since earlier tests may leave files in this folder.
            Dim Before As Integer = Directory.GetFiles(MustUpdates).Length
            ' A random hyphen-free id keeps this DTO's file apart from any other.
            Dim Instructions As New DeploymentInstructionsDto(Guid.NewGuid().ToString("N")) With {.Encrypt = True, .GalProgram = "Jury"}
            Instructions.WriteToFile()
            ' Encryption failed, so no transfer file is reported.
            Assert.False(Instructions.DataTransferFileExists)
            ' The same file count shows no plain copy was left behind.
            Assert.Equal(Before, Directory.GetFiles(MustUpdates).Length)
        End Sub

        ''' <summary>Stops the service and uninstalls what the test installed, with the uninstallers it registered.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Service IsNot Nothing AndAlso Not Service.HasExited Then Service.Kill()
            Using Uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey(UninstallKey)
                ' An empty list stands in when the Uninstall key is missing.
                For Each Name As String In If(Uninstall?.GetSubKeyNames(), New String() {})
                    Dim Uninstaller As String = CStr(Setting($"{UninstallKey}\{Name}", "UninstallString"))
                    ' Only uninstallers inside this test's ServiceDir that still exist are run, so
                    ' other tests' entries are left alone. Each run must exit with code 0.
                    If Uninstaller?.StartsWith(ServiceDir) AndAlso File.Exists(Uninstaller) Then RunInstaller(Uninstaller)
                Next
            End Using
            ' Deleting the folder also removes the programs installed under GAL.
            Directory.Delete(ServiceDir, True)
        End Sub

    End Class

End Namespace
