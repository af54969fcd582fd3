Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports OBVOTIX.UpdateService
Imports Xunit

Namespace P008

    ''' <summary>
    ''' The stand-in pipe client (stubs/PipeClient) in the desktop program's place, run as a process;
    ''' the lines it prints are collected.
    ''' </summary>
    Public Class PipeClient
        Implements IDisposable

        Private ReadOnly Client As Process
        ''' <summary>
        ''' Holds lines that WaitFor has not yet looked at; each TryTake removes one, so a line used
        ''' by one WaitFor call is never seen by the next, and lines skipped while searching are
        ''' dropped.
        ''' </summary>
        Private ReadOnly Pending As New BlockingCollection(Of String)
        ''' <summary>
        ''' Keeps every printed line, whatever WaitFor did with it, so tests can count lines
        ''' afterwards and the timeout message can show the whole output.
        ''' </summary>
        Public ReadOnly Lines As New ConcurrentQueue(Of String)

        ''' <summary>
        ''' Starts the client, waits for its "Connected" line, then, when a server is given, polls
        ''' IsClientConnected up to 100 times at 100 ms (about 10 s); the loop ends without an error
        ''' if the flag never turns on.
        ''' </summary>
        Public Sub New(Arguments As String, Optional Server As UpdateServicePipeServer = Nothing)
            ' Four levels up from the test output folder reaches the repository root that holds
            ' the stubs folder.
            Dim Exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "PipeClient", "bin", "Release", "net48", "PipeClient.exe"))
            Client = Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" {Arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            AddHandler Client.OutputDataReceived, Sub(Sender, E)
                                                      ' A Nothing line marks the end of the output stream
                                                      ' and is not queued.
                                                      If E.Data Is Nothing Then Return
                                                      Lines.Enqueue(E.Data)
                                                      Pending.Add(E.Data)
                                                  End Sub
            ' Reading starts only after the handler is attached, so no early line is missed.
            Client.BeginOutputReadLine()
            WaitFor("Connected")
            ' The server takes the client as its send target once it has checked the answer.
            For Attempt As Integer = 1 To 100
                ' Without a server there is nothing to wait for, so the constructor returns right
                ' after "Connected".
                If Server Is Nothing OrElse Server.IsClientConnected Then Return
                Thread.Sleep(100)
            Next
        End Sub

        ''' <summary>The next printed line holding Text, within 30 s; lines before it are passed over.</summary>
        Public Function WaitFor(Text As String) As String
            Dim Line As String = Nothing
            Dim Deadline As Date = Now.AddSeconds(30)
            ' The remaining time is clamped at 0 because TryTake rejects negative timeouts other
            ' than -1, which would wait forever; with the 30 s deadline passed at 31 s, the
            ' timeout is 0 and TryTake returns False at once if nothing is queued.
            While Pending.TryTake(Line, CInt(Math.Max(0, (Deadline - Now).TotalMilliseconds)))
                If Line.Contains(Text) Then Return Line
            End While
            ' Joins every line printed so far, not just the unread ones, so the failure shows the
            ' client's whole output.
            Throw New TimeoutException($"The pipe client printed no ""{Text}"": {String.Join(" | ", Lines)}")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill is skipped for a client that ended by itself; the wait of up to 10 s lets the
            ' exit finish before the handle is released.
            If Not Client.HasExited Then Client.Kill()
            Client.WaitForExit(10000)
            Client.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' The service's pipe server "BelviZoPipe", started as OnStart starts it, with the stand-in client
    ''' in the desktop program's place; installs run through the service's InstallWorker.
    ''' </summary>
    <Collection("Desktop")>
    Public Class PipeServerTests
        Implements IDisposable

        ''' <summary>
        ''' xUnit builds a new instance for each Fact, so every test gets its own server and
        ''' cancellation source.
        ''' </summary>
        Private ReadOnly Server As New UpdateServicePipeServer()
        Private ReadOnly Stopping As New CancellationTokenSource()
        ''' <summary>
        ''' The service assembly's own folder holds "xml", where the acknowledgement state file and
        ''' the notification lock file used below are kept.
        ''' </summary>
        Private ReadOnly XmlFolder As String = Path.Combine(Path.GetDirectoryName(GetType(UpdateServicePipeServer).Assembly.Location), "xml")

        Public Sub New()
            Directory.CreateDirectory(XmlFolder)
            ' The constructor fails the test at once if the server does not start. The next line
            ' hands the server to the acknowledgement synchronizer, so requests for an answer go
            ' out over this pipe.
            Assert.True(Server.StartServer(Stopping.Token))
            UpdateAcknowledgementSynchronizer.SetPipeServer(Server)
        End Sub

        ''' <summary>
        ''' Runs one install on the worker's own thread and polls IsBusy up to 600 times at 100 ms,
        ''' so an install lasting more than about 60 s throws TimeoutException.
        ''' </summary>
        Private Function RunInstall(Optional Acknowledge As Boolean = False, Optional Notify As Boolean = False, Optional ProcessId As String = Nothing) As InstallWorker
            ' Each call gets a new ProcessId unless one is given; the notification test passes the
            ' same id twice to see the second notification held back.
            Dim Worker As New InstallWorker With {.PipeServer = Server, .ProcessId = If(ProcessId, Guid.NewGuid().ToString("N")), .GalProgram = "Jury",
                .InstallVersion = "2.0", .ShowProgressToUser = True, .RequireAcknowledgementToProceed = Acknowledge, .ShowNotificationBeforeUpdate = Notify}
            Worker.RunWorkerAsync()
            For Attempt As Integer = 1 To 600
                If Not Worker.IsBusy Then Return Worker
                Thread.Sleep(100)
            Next
            Throw New TimeoutException("The install did not end.")
        End Function

        <Fact>
        Public Sub GetStatusOfAServiceTheServiceManagerDoesNotKnowGetsTheErrorAnswer()
            Dim SavedPath As String = Environment.GetEnvironmentVariable("PATH")
            Dim Services As String = Path.Combine(Path.GetTempPath(), $"services-{Guid.NewGuid():N}")
            ' Putting the ServiceManager folder first on PATH makes the service's sc calls reach
            ' that folder's sc. SC_SERVICES points at a folder that is never created, so no
            ' service is known.
            Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "ServiceManager")) & Path.PathSeparator & SavedPath)
            Environment.SetEnvironmentVariable("SC_SERVICES", Services)
            Try
                ' No server is passed, so the constructor does not wait on IsClientConnected;
                ' GETSTATUS needs only the pipe.
                Using Client As New PipeClient("-command GETSTATUS")
                    Assert.Equal("<Response success=""false""><Error>Internal error: [SC] query FAILED 1060: The specified service does not exist as an installed service.</Error></Response>", Client.WaitFor("<Response"))
                End Using
            Finally
                ' PATH and SC_SERVICES belong to the whole test process, so they are put back even
                ' when the assertion fails.
                Environment.SetEnvironmentVariable("PATH", SavedPath)
                Environment.SetEnvironmentVariable("SC_SERVICES", Nothing)
                If Directory.Exists(Services) Then Directory.Delete(Services, True)
            End Try
        End Sub

        <Fact>
        Public Sub UnknownCommandAndCommandWithoutNameGetErrorsAndTextThatIsNoXmlIsPassedOver()
            ' "no xml" is sent before the command and produces no response of its own: the first
            ' response read belongs to Reboot, whose name comes back upper-cased as REBOOT.
            Using Client As New PipeClient("-send ""no xml"" -command Reboot")
                Assert.Equal("<Response success=""false""><Error>Unknown command: REBOOT</Error></Response>", Client.WaitFor("<Response"))
            End Using
            ' A Command element with no name yields its own error text, distinct from the
            ' unknown-command one.
            Using Client As New PipeClient("-send ""<Command />""")
                Assert.Equal("<Response success=""false""><Error>Missing command name.</Error></Response>", Client.WaitFor("<Response"))
            End Using
        End Sub

        <Fact>
        Public Sub AcknowledgementDecidesWhetherTheInstallGoesOnAndIsKeptFifteenMinutes()
            ' The state is the file updack_sync.xml, read afresh on each use.
            Dim StateFile As String = Path.Combine(XmlFolder, "updack_sync.xml")
            ' Writes the time through the shared synchronizer instance and saves it to the state
            ' file; passing Nothing clears the earlier answer, so the next install has to ask
            ' again.
            Dim AnswerTime = Sub(Time As Date?)
                                 Dim State As UpdateAcknowledgementSynchronizer = UpdateAcknowledgementSynchronizer.Instance
                                 State.LastAcknowledgementTime = Time
                                 State.SaveState()
                             End Sub
            AnswerTime(Nothing)
            ' No client connected: the answer is No.
            Assert.Equal(BackgroundWorker.OperationStatus.Failed, RunInstall(Acknowledge:=True).Status)
            ' The refusal is saved as well, as LastUserResponse false.
            Assert.Contains("<LastUserResponse>false</LastUserResponse>", File.ReadAllText(StateFile))

            AnswerTime(Nothing)
            ' The client is told to answer No; the three lines it prints trace the refusal from
            ' the answer to the Failed status.
            Using Client As New PipeClient("-ack no", Server)
                Assert.Equal(BackgroundWorker.OperationStatus.Failed, RunInstall(Acknowledge:=True).Status)
                Client.WaitFor("Answered No")
                Client.WaitFor("User denied or timeout.")
                Assert.Contains("Failed. User denied Install.", Client.WaitFor("<Status>Failed</Status>"))
            End Using

            ' Another process's answer, saved since, counts here too.
            File.WriteAllText(StateFile, File.ReadAllText(StateFile).Replace("<LastUserResponse>false</LastUserResponse>", "<LastUserResponse>true</LastUserResponse>"))
            ' The saved answer is now true and still within its time, so the install goes ahead
            ' and no AcknowledgementRequest ever reaches this client, even though it would answer
            ' No.
            Using Client As New PipeClient("-ack no", Server)
                RunInstall(Acknowledge:=True)
                Client.WaitFor("User accepted.")
                Assert.Empty(Client.Lines.Where(Function(Line) Line.Contains("AcknowledgementRequest")))
            End Using

            AnswerTime(Nothing)
            ' The time is cleared, so this client is asked, answers Yes, and the install
            ' continues.
            Using Client As New PipeClient("-ack yes", Server)
                RunInstall(Acknowledge:=True)
                Client.WaitFor("Answered Yes")
                Client.WaitFor("User accepted.")
                ' The install goes on past the acknowledgement (and stops here for want of a file).
                Client.WaitFor("Install is pending.")
            End Using
            Assert.Contains("<LastUserResponse>true</LastUserResponse>", File.ReadAllText(StateFile))

            ' Within 15 minutes the answer stands, with nobody asked; after them, it is asked again.
            Using Client As New PipeClient("-ack no", Server)
                ' The Yes saved just before is reused: the client would answer No, yet the install
                ' is accepted.
                RunInstall(Acknowledge:=True)
                Client.WaitFor("User accepted.")
                ' Moving the answer back by exactly 15 minutes, plus the time that has passed,
                ' puts it out of range, so the next install asks this client, gets No and fails.
                AnswerTime(Now.AddMinutes(-15))
                Assert.Equal(BackgroundWorker.OperationStatus.Failed, RunInstall(Acknowledge:=True).Status)
                ' Only the second install of this block asked, so one request in all.
                Assert.Single(Client.Lines.Where(Function(Line) Line.Contains("AcknowledgementRequest")))
            End Using
        End Sub

        <Fact>
        Public Sub ProgressAndNotificationsReachTheClientEachNotificationOnce()
            Dim ProcessId As String = Guid.NewGuid().ToString("N")
            ' Empty arguments: the client connects and only prints what it receives.
            Using Client As New PipeClient("", Server)
                RunInstall(Notify:=True, ProcessId:=ProcessId)
                ' The first progress line for the program carries Running at 5 percent.
                Assert.Contains("<Program>Jury</Program><Status>Running</Status><Percentage>5</Percentage>", Client.WaitFor("Install is pending."))
                Assert.Contains("<Title>Software Update Starting</Title>", Client.WaitFor("Type=""Notification"""))
                Client.WaitFor("<Status>Failed</Status>")
                ' The same ProcessId as before, so the notification already shown for it is not
                ' sent again; the single notification line proves this.
                RunInstall(Notify:=True, ProcessId:=ProcessId)
                Client.WaitFor("<Status>Failed</Status>")
                Assert.Single(Client.Lines.Where(Function(Line) Line.Contains("Type=""Notification""")))
            End Using
            ' While another process holds the lock file, no notification is shown.
            Dim LockFile As String = Path.Combine(XmlFolder, "notification.lock")
            ' Only the lock file's existence is at stake here, not its text.
            File.WriteAllText(LockFile, "Locked by another process")
            Try
                Assert.False(NotificationSynchronizer.ShouldShowNotification("Jury", NotificationSynchronizer.NotificationType.AfterUpdate, ProcessId))
            Finally
                File.Delete(LockFile)
            End Try
            ' Once the lock file is gone, the same call for the same program and id returns True.
            Assert.True(NotificationSynchronizer.ShouldShowNotification("Jury", NotificationSynchronizer.NotificationType.AfterUpdate, ProcessId))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Cancels the token passed to StartServer before StopServer, so both stopping paths
            ' are used.
            Stopping.Cancel()
            Server.StopServer()
        End Sub

    End Class

End Namespace
