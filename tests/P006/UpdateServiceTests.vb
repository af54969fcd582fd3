Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml.Linq
Imports Xunit

Namespace P006

    ''' <summary>
    ''' The update service (BelviZo.exe) copied to a folder of its own, as installed, and run under
    ''' mono-service against the update-server stand-in.
    ''' </summary>
    <Collection("UpdateServer")>
    Public Class UpdateServiceTests
        Implements IDisposable

        ''' <summary>
        ''' The collection fixture shared by every class in the "UpdateServer" collection. LastId
        ''' marks where a test's own posts begin, and WaitForPosted is how each test waits on the
        ''' service.
        ''' </summary>
        Private ReadOnly Server As UpdateServerFixture
        ''' <summary>
        ''' xUnit builds a new instance for each test, so each test gets its own empty folder, named
        ''' with a hyphen-free GUID. The service copy, its config, service.log and belvizo.lock stay
        ''' apart from other tests, and Dispose deletes the folder.
        ''' </summary>
        Private ReadOnly ServiceDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"belvizo-{Guid.NewGuid():N}")).FullName
        ''' <summary>
        ''' Set only by StartService. Tests that host the service in an AppDomain, or never start
        ''' it, leave it Nothing, which Dispose checks.
        ''' </summary>
        Private Service As Process

        ''' <summary>Windows always has a MachineGuid, which the service's ClientID is made from; Mono's registry is given one.</summary>
        Shared Sub New()
            ' CreateSubKey opens the key if it exists and creates it otherwise, so this also works
            ' on an empty Mono registry. The shared constructor runs once, before the first test
            ' of the class.
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Cryptography")
                If Key.GetValue("MachineGuid") Is Nothing Then
                    ' Written only when the value is missing, so a value that is already there,
                    ' and the ClientID made from it, is kept across runs. /etc/machine-id is read
                    ' as a GUID in 32-digit form, and a random GUID is used where that file is
                    ' absent. The stored string is in the hyphenated form.
                    Key.SetValue("MachineGuid", If(File.Exists("/etc/machine-id"), Guid.Parse(File.ReadAllText("/etc/machine-id").Trim()), Guid.NewGuid()).ToString())
                End If
            End Using
        End Sub

        Public Sub New(Server As UpdateServerFixture)
            Me.Server = Server
            ' Copies every file beside the built BelviZo.exe, including its config, so tests can
            ' edit the config of their own copy. The folder is new, so the copy without overwrite
            ' finds no file already in place.
            For Each Built As String In Directory.GetFiles(Path.GetDirectoryName(PartExe("005_OBVOTIX", "BelviZo.exe")))
                File.Copy(Built, Path.Combine(ServiceDir, Path.GetFileName(Built)))
            Next
        End Sub

        ''' <summary>Starts the service; returns the id its posts come after, once it posted RUNNING.</summary>
        Private Function StartService() As String
            ' Taken before the process starts, so this start's STARTING and RUNNING posts sort
            ' after it. Posted compares file names ordinally against this id.
            Dim Mark As String = Server.LastId()
            ' exec makes mono-service replace sh, so Service.Id is mono-service's own pid, which
            ' Signal sends to. The lock file and service.log are relative to ServiceDir.
            Service = Process.Start(New ProcessStartInfo("sh", $"-c 'exec mono-service --no-daemon -l:belvizo.lock BelviZo.exe >>service.log 2>&1'") With {.UseShellExecute = False, .WorkingDirectory = ServiceDir})
            ' Throws TimeoutException if RUNNING is not posted within the default 30 s, failing
            ' the test there.
            Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "is RUNNING")
            Return Mark
        End Function

        Private Sub Signal(Name As String)
            ' Name is the signal without its SIG prefix: Signal("TERM") runs "kill -TERM <pid>".
            ' The first test shows USR1 pausing and USR2 resuming the service.
            Process.Start("kill", $"-{Name} {Service.Id}").WaitForExit()
        End Sub

        Private Sub StopService()
            Signal("TERM")
            ' WaitForExit(30000) returns False on timeout, so a service that does not stop fails
            ' the assert instead of hanging the run.
            Assert.True(Service.WaitForExit(30000))
        End Sub

        Private Shared Function Statuses(Posted As List(Of XElement), MessageId As String) As String()
            ' Returns the first "##" pair of each MessageProcessingStatus text answering
            ' MessageId, in posting order. For example, "MessageStatus=Read##…" gives
            ' "MessageStatus=Read". A text without "##" is kept whole.
            Return Posted.Where(Function(M) M.Element("MSGTYP").Value = "MessageProcessingStatus" AndAlso M.Element("MSGRID").Value = MessageId).
                Select(Function(M) M.Element("MSGTXT").Value.Split({"##"}, StringSplitOptions.None)(0)).ToArray()
        End Function

        <Fact>
        Public Sub StartPostsStartingRunningAndHeartbeats_PauseContinueAndStopPostTheirStatus()
            Dim Mark As String = StartService()
            ' Count:=2 waits for both status reports. Posted sorts by id, so Status(0) is the
            ' earlier one.
            Dim Status As List(Of XElement) = Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "ServiceStatus=BelviZo is ", Count:=2)
            Assert.StartsWith("ServiceStatus=BelviZo is STARTING", Status(0).Element("MSGTXT").Value)
            Assert.StartsWith("ServiceStatus=BelviZo is RUNNING", Status(1).Element("MSGTXT").Value)
            ' The test process runs on the same machine as the service, so its own OSVersion is
            ' the value the heartbeat must carry between "##" separators.
            Assert.Contains($"##OSVER={Environment.OSVersion.Version}##", Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "Heartbeat=")(0).Element("MSGTXT").Value)

            Signal("USR1")
            Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "ServiceStatus=BelviZo is PAUSED")
            ' Paused, it leaves a message queued past its timers' 15-second check; continued, it takes it.
            Dim Request As String = Server.Queue("BelviZo", "Must_Stop_Install")
            Thread.Sleep(20000)
            ' Empty means not even a Read status was posted for the request while the service was
            ' paused.
            Assert.Empty(Statuses(Server.Posted(Mark), Request))
            Signal("USR2")
            Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "ServiceStatus=BelviZo is RESUMING")
            ' RespondingTo ties the Consumed status to this request's id through MSGRID.
            Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Consumed", Request)
            StopService()
            ' One second is enough here, because the NOT RUNNING report is expected to be posted
            ' already by the time the process has exited.
            Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "ServiceStatus=BelviZo is NOT RUNNING", Seconds:=1)
            ' One ClientID throughout, made from the machine's MachineGuid.
            Assert.Single(Server.Posted(Mark).Where(Function(M) M.Element("MSGRCP").Value = "GALAppPublisher").Select(Function(M) M.Element("MSGSND").Value).Distinct())
        End Sub

        <Fact>
        Public Sub AQueuedMessageIsReadOnceThenConsumedOrUnknown_AndNotAgainAfterARestart()
            Dim Mark As String = StartService()
            ' The first post after Mark is this start's STARTING report, and its sender is the
            ' ClientID. A message queued to it and one queued to "BelviZo" both reach the service.
            Dim ClientID As String = Server.Posted(Mark)(0).Element("MSGSND").Value
            Dim Handled As String = Server.Queue(ClientID, "Must_Stop_Install")
            Dim Unhandled As String = Server.Queue("BelviZo", "NotificationMessage", "Title=Hello")
            Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Unknown", Unhandled)
            Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Consumed", Handled)
            Dim Posted As List(Of XElement) = Server.Posted(Mark)
            ' The expected list is two Reads and then the final status, in posting order, with
            ' nothing else for the same id.
            Assert.Equal({"MessageStatus=Read", "MessageStatus=Read", "MessageStatus=Consumed"}, Statuses(Posted, Handled))
            Assert.Equal({"MessageStatus=Read", "MessageStatus=Read", "MessageStatus=Unknown"}, Statuses(Posted, Unhandled))

            StopService()
            ' The new Mark comes after everything posted by the first run, so the checks below see
            ' only the restarted service.
            Mark = StartService()
            ' A message queued after the restart is handled in the same poll that skips the two read before.
            Dim Later As String = Server.Queue("BelviZo", "Must_Stop_Install")
            Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Consumed", Later)
            ' No status at all for the earlier ids after the restart shows that the restarted
            ' service did not read them again.
            Assert.Empty(Statuses(Server.Posted(Mark), Handled))
            Assert.Empty(Statuses(Server.Posted(Mark), Unhandled))
        End Sub

        <Fact>
        Public Sub MachineProgramsAndHealthRequestsAreAnsweredFromThisMachine()
            ' A program of the suite installed: its exe in the programs folder, its version in the GAL settings.
            Dim Config As XDocument = XDocument.Load(Path.Combine(ServiceDir, "BelviZo.exe.config"))
            ' Written before StartService, so the service reads the programs folder from its
            ' config when it starts.
            Config.Root.Element("appSettings").Add(New XElement("add", New XAttribute("key", "GalProgramsFolder"), New XAttribute("value", Path.Combine(ServiceDir, "GAL"))))
            Config.Save(Path.Combine(ServiceDir, "BelviZo.exe.config"))
            Directory.CreateDirectory(Path.Combine(ServiceDir, "GAL", "Pretrial"))
            ' The Pretrial folder holds a copy of LanneTo.exe, and the version goes under the
            ' LanneTo key. The test expects the report to pair Pretrial with 7.1.2.
            File.Copy(PartExe("002_LanneTo", "LanneTo.exe"), Path.Combine(ServiceDir, "GAL", "Pretrial", "Pretrial.exe"))
            Using Settings As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\GAL\LanneTo")
                Settings.SetValue("VersionString", "7.1.2")
            End Using
            ' The Finally block removes the version key even when an assert fails, so later tests
            ' never see this program.
            Try
                Dim Mark As String = StartService()
                Dim MachineRequest As String = Server.Queue("BelviZo", "MachineInfoRequest")
                Dim ProgramsRequest As String = Server.Queue("BelviZo", "GalProgramsInfoRequest")
                Dim HealthRequest As String = Server.Queue("BelviZo", "HealthInfoRequest")

                ' An empty Text matches any MSGTXT, because Contains("") is always True. Only the
                ' type and the request id select the answer.
                Dim Machine As String = Server.WaitForPosted(Mark, "ClientMachineInformation", "", MachineRequest)(0).Element("MSGTXT").Value
                ' The fields are expected in this order, each taken from the test's own process on
                ' the same machine.
                Assert.Contains($"##OSVER={Environment.OSVersion.Version}##OSARC={If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")}##CLNM={Environment.MachineName}##LOGUSR={Environment.UserName}", Machine)
                Assert.DoesNotContain("UNKNOWN", Machine)
                ' The message type is matched exactly as the service spells it.
                Server.WaitForPosted(Mark, "GalProgamInformation", "Pretrial=7.1.2", ProgramsRequest)
                ' One report per entry of the product's event log, among them the service's start.
                Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "EntryText=BelviZo STARTED running", HealthRequest, Seconds:=60)
            Finally
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\GAL\LanneTo")
            End Try
        End Sub

        <Fact>
        Public Sub WithTheServerAwayTheServiceRunsOnAndItsRetryFindsTheServerAgain()
            ' Taken before the server stops, because LastId reads the posted folder and every post
            ' of this test comes after it.
            Dim Mark As String = Server.LastId()
            Server.StopServer()
            ' Setting ApplicationBase and ConfigurationFile makes the service load its assemblies
            ' and appSettings from its own copy, as it would in its own process.
            Dim Domain As AppDomain = AppDomain.CreateDomain("BelviZo", Nothing, New AppDomainSetup With {.ApplicationBase = ServiceDir, .ConfigurationFile = Path.Combine(ServiceDir, "BelviZo.exe.config")})
            Try
                ' InProcessService is a MarshalByRefObject, so the call returns a proxy. Every
                ' call below runs inside the service's domain.
                Dim InProcess As InProcessService = CType(Domain.CreateInstanceFromAndUnwrap(GetType(InProcessService).Assembly.Location, GetType(InProcessService).FullName), InProcessService)
                ' The String() is wrapped in an Object() so it arrives as OnStart's single
                ' argument. Passed bare, it would be taken as the ParamArray itself, and no
                ' arguments would be given.
                InProcess.Invoke("OnStart", New Object() {New String() {}})
                ' The enabled listening timer shows that OnStart finished even though no server
                ' answered.
                UpdateServerFixture.WaitUntil(Function() InProcess.IsTimerRunning("tmrListenForMessages"), 30)
                ' Empty because no server was found at start.
                Assert.Equal("", InProcess.GalPcDns)

                Server.StartServer()
                Dim Request As String = Server.Queue("BelviZo", "Must_Stop_Install")
                ' Polls skip while no server is known ...
                Thread.Sleep(7000)
                ' The timer stays enabled, so the polls keep firing and return without reading.
                Assert.True(InProcess.IsTimerRunning("tmrListenForMessages"))
                Assert.Empty(Statuses(Server.Posted(Mark), Request))
                ' ... until the 5-minute retry finds it; its timer's handler is called here.
                InProcess.Invoke("tmrRetrieveGalPCIpAddress_Elapsed", Nothing, Nothing)
                Server.WaitForPosted(Mark, "MessageProcessingStatus", "MessageStatus=Consumed", Request)
                ' After the retry the domain name is known, and the queued request is taken.
                Assert.Equal("localhost", InProcess.GalPcDns)
                InProcess.Invoke("OnStop")
                Server.WaitForPosted(Mark, "UpdateServiceHealthReport", "ServiceStatus=BelviZo is NOT RUNNING")
            Finally
                ' Unloading runs even when the test fails. A server the test left stopped is
                ' started again so later tests in the collection have one.
                InProcessService.Unload(Domain)
                If Not Server.IsRunning Then Server.StartServer()
            End Try
        End Sub

        <Fact>
        Public Sub WithoutAMachineGuidTheClientIDStaysTheSame()
            Dim Saved As Object
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Cryptography")
                Saved = Key.GetValue("MachineGuid")
                ' DeleteValue needs the value to exist; the shared constructor ensures it does.
                Key.DeleteValue("MachineGuid")
            End Using
            Try
                ' Created in the test's own domain, without starting it; only its ClientID is
                ' read.
                Dim NewService As New Global.OBVOTIX.UpdateService.UpdateService()
                Dim ClientID As Reflection.PropertyInfo = NewService.GetType().GetProperty("ClientID", BindingFlags.Instance Or BindingFlags.NonPublic)
                ' Two reads of the non-public ClientID must agree even with no MachineGuid to
                ' derive it from.
                Assert.Equal(ClientID.GetValue(NewService), ClientID.GetValue(NewService))
            Finally
                Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Cryptography")
                    ' Puts the saved value back so later tests keep the same ClientID.
                    Key.SetValue("MachineGuid", Saved)
                End Using
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kills only a service that was started and still runs. The folder is then deleted
            ' with everything in it.
            If Service IsNot Nothing AndAlso Not Service.HasExited Then Service.Kill()
            Directory.Delete(ServiceDir, True)
        End Sub

    End Class

    ''' <summary>
    ''' The service's class in an AppDomain whose folder and config are the service's copy, as in its
    ''' own process; its handlers are called by name, as the service host and its timers call them.
    ''' </summary>
    Public Class InProcessService
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Created in whichever domain creates this object, so it reads that domain's configuration
        ''' file.
        ''' </summary>
        Private ReadOnly Service As New Global.OBVOTIX.UpdateService.UpdateService()

        Public Sub Invoke(Name As String, ParamArray Args As Object())
            ' Looks up a non-public instance method by name. Args are passed as given, so their
            ' count must match the handler's parameters.
            Service.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Service, Args)
        End Sub

        Public Function IsTimerRunning(Name As String) As Boolean
            ' Read as a non-public property, not a field. Nothing or a disabled timer both count
            ' as not running.
            Dim Timer As Timers.Timer = CType(Service.GetType().GetProperty(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Service), Timers.Timer)
            Return Timer IsNot Nothing AndAlso Timer.Enabled
        End Function

        ''' <summary>
        ''' Unloads the service's domain, waiting 30 s at most: Mono's unload can wait for ever on a
        ''' service thread blocked in a native call.
        ''' </summary>
        Public Shared Sub Unload(Domain As AppDomain)
            ' A background thread, so an unload that never returns does not keep the test process
            ' alive. Join returns after 30 s whether or not the unload finished.
            Dim Unloading As New Thread(Sub() AppDomain.Unload(Domain)) With {.IsBackground = True}
            Unloading.Start()
            Unloading.Join(30000)
        End Sub

        Public ReadOnly Property GalPcDns As String
            Get
                ' Static values are kept per AppDomain, so this must be read here, in the
                ' service's domain, to see what the service found.
                Return Global.OBVOTIX.GalPCDomainNameProvider.GalPcDns
            End Get
        End Property

    End Class

End Namespace
