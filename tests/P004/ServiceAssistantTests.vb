Imports System.IO
Imports System.Text.RegularExpressions
Imports OBVOTIX
Imports OBVOTIX.EventLog
Imports Progress = OBVOTIX.EventLog.UpdateProgressEventMessage

''' <summary>
''' The Service Assistant's jobs, driven through its tray's menu and timers, from entries written
''' with the library's own Send calls.
''' </summary>
Public Class ServiceAssistantTests
    Inherits TrayTest

    ''' <summary>
    ''' Each call writes one progress entry for PCJIMSJury with empty message text; the version
    ''' defaults to "2.0".
    ''' </summary>
    Private Shared Sub SendJury(Status As Progress.ProgressStatus, Percent As Integer, Optional Version As String = "2.0")
        Progress.SendProgress(ServiceLogs.OBVOTIXService, Program("PCJIMSJury"), Status, Percent, Version, "")
    End Sub

    <Fact>
    Public Sub Start_ShowsTheIconWithItsMenu()
        ' Elsewhere reruns this test in an application domain of its own and returns True here, so
        ' the body below runs only there, against a new tray.
        If Elsewhere() Then Return
        RunTray(Sub(Host)
                    ' NotificationIcon is not public, so Member reaches it by reflection. Only
                    ' ToolStripMenuItem entries are compared, so separators in the menu are
                    ' ignored.
                    Dim Icon As NotifyIcon = Member(Host, "NotificationIcon")
                    Assert.True(Icon.Visible)
                    Assert.NotNull(Icon.Icon)
                    Assert.Equal({"View most recent events", "View update progress", "View most recent updates", "Exit"},
                                 Icon.ContextMenuStrip.Items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text))
                End Sub)
    End Sub

    <Fact>
    Public Sub Start_AnIdFileThatCannotBeReadIsLogged()
        If Elsewhere() Then Return
        ' Held by another without sharing, ackids.txt cannot be read.
        Dim IdFile As String = Path.Combine(Path.GetDirectoryName(GetType(TrayServiceHost).Assembly.Location), "ackids.txt")
        ' FileShare.None keeps the lock until End Using, so the tray built inside cannot read the
        ' file. Construction must still succeed, and the failure must reach the log naming the
        ' file.
        Using Held As New FileStream(IdFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            RunUi(Sub() Assert.NotNull(New TrayServiceHost))
        End Using
        Assert.Contains(LogEntries(), Function(e) e.Message.Contains("ackids.txt"))
    End Sub

    <Fact>
    Public Sub RecentEvents_ListAllOrMajorOnesNewestFirst()
        If Elsewhere() Then Return
        ' Two entries: Updating at 40 and then Completed at 100. The all-events view lists both
        ' newest first, while the recent-updates view shows only the completed one.
        SendJury(Progress.ProgressStatus.Updating, 40)
        SendJury(Progress.ProgressStatus.Completed, 100)
        RunTray(Sub(Host)
                    Assert.Equal("Contoso Partners - Most Recent All Events (2 events): Operation completed for PCJIMSJury (Version 2.0) | Updating PCJIMSJury - 40% complete (Version 2.0)",
                                 ShownEvents(Host, "View most recent events"))
                    Assert.Equal("Contoso Partners - Most Recent Major Events (1 events): Operation completed for PCJIMSJury (Version 2.0)",
                                 ShownEvents(Host, "View most recent updates"))
                End Sub)
    End Sub

    Private Shared Function ShownEvents(Host As TrayServiceHost, Caption As String) As String
        Dim Shown As String = Nothing
        ' Registered before Click because WhenShown polls from the background. Matching on a title
        ' ending in " events)" waits until the form has put its count in the title.
        Dim Read As Task = WhenShown(Function(f) TypeOf f Is fmrMostRecentEvents AndAlso f.Text.EndsWith(" events)"),
                                     Sub(f)
                                         Dim Rows = CType(f, fmrMostRecentEvents).grd.Rows.Cast(Of DataGridViewRow)()
                                         Shown = $"{f.Text}: {String.Join(" | ", Rows.Select(Function(r) r.Cells(0).Value))}"
                                         ' Closing the form here leaves no window open for the
                                         ' next view or for the test's end.
                                         f.Close()
                                     End Sub)
        Click(Host, Caption)
        ' Rethrows any failure in the action, or a TimeoutException if no matching form appears
        ' within 20 s.
        Read.Wait()
        Return Shown
    End Function

    <Fact>
    Public Sub RecentEvents_NothingToShow_SaysSoAndCloses()
        If Elsewhere() Then Return
        RunTray(Sub(Host)
                    ' The answer is armed before the click. Once the box titled "No Events Found"
                    ' is answered OK, no visible recent-events form may remain.
                    Dim Said As Task = Answer("No Events Found", DialogResult.OK)
                    Click(Host, "View most recent events")
                    Said.Wait()
                    Assert.DoesNotContain(OpenForms(), Function(f) TypeOf f Is fmrMostRecentEvents AndAlso f.Visible)
                End Sub)
    End Sub

    <Fact>
    Public Sub Exit_Yes_EndsTheTrayAlsoAfterTheProgressWindowWasShown()
        If Elsewhere() Then Return
        RunTray(Sub(Host)
                    ' A Forms timer on this thread fires only once Application.Run pumps messages,
                    ' and it stops itself so the script runs once. Application.Run returns only
                    ' when the tray's context ends, so returning proves that answering Yes to Exit
                    ' ended it even after the progress window had been opened.
                    Dim Script As New Timer With {.Interval = 200, .Enabled = True}
                    AddHandler Script.Tick, Sub()
                                                Script.Stop()
                                                Click(Host, "View update progress")
                                                Answer("Exit ?", DialogResult.Yes)
                                                Click(Host, "Exit")
                                            End Sub
                    Application.Run(Host)
                    Assert.False(CType(Member(Host, "NotificationIcon"), NotifyIcon).Visible)
                End Sub)
    End Sub

    <Fact>
    Public Sub InstalledProgram_ShowsAsInstalledWithItsVersion()
        If Elsewhere() Then Return
        ' Install copies an exe to the program's folder and records version 1.0 in the registry.
        ' PCJIMSMain is not installed, so both of its labels report that.
        Install("PCJIMSJury", "1.0")
        RunTray(Sub(Host)
                    Click(Host, "View update progress")
                    Dim Form As frmProgress = Member(Host, "ProgressForm")
                    Assert.Equal("Installed 1.0", $"{Form.lblInstalledPCJIMSJury.Text} {Form.lblVersionPCJIMSJury.Text}")
                    Assert.Equal("Not Installed Not installed", $"{Form.lblInstalledPCJIMSMain.Text} {Form.lblVersionPCJIMSMain.Text}")
                End Sub)
    End Sub

    <Fact>
    Public Sub Progress_RowFollowsTheEntriesUntilUpToDate()
        If Elsewhere() Then Return
        Install("PCJIMSJury", "1.0")
        ' Preparing at 0 and then Updating at 40 with 1.0 installed: the row shows 1.0 → 2.0, the
        ' bar shows 40 and the button reads Hide while operations run.
        SendJury(Progress.ProgressStatus.Preparing, 0)
        SendJury(Progress.ProgressStatus.Updating, 40)
        RunTray(Sub(Host)
                    Click(Host, "View update progress")
                    Dim Form As frmProgress = Member(Host, "ProgressForm")
                    Dim Row = Function() $"{Form.chkPCJIMSJury.Text} | {Form.lblVersionPCJIMSJury.Text} | {Form.prgJury.Value} | {Form.grpAdditionalSoftware.Text} | {Form.btnContinueInstall.Text}"
                    Assert.Equal("PC JIMS Jury (Updating...) | 1.0 → 2.0 | 40 | Update Progress - Operations in Progress | Hide", Row())
                    ' Completion is sent while the form is open. PumpUntil pumps this thread's
                    ' messages so the form can pick up the entry; afterwards the bar reads 0, the
                    ' version 2.0 and the button Close.
                    SendJury(Progress.ProgressStatus.Completed, 100)
                    PumpUntil(Function() Form.chkPCJIMSJury.Text.Contains("Up to date"))
                    Assert.Equal("PC JIMS Jury (Up to date) | 2.0 | 0 | Update Progress - All Programs Up to Date | Close", Row())
                End Sub)
    End Sub

    <Fact>
    Public Sub Progress_CompletedWithoutAPercentageShowsUpToDate()
        If Elsewhere() Then Return
        SendJury(Progress.ProgressStatus.Preparing, 0)
        SendJury(Progress.ProgressStatus.Updating, 40)
        RunTray(Sub(Host)
                    Click(Host, "View update progress")
                    Dim Form As frmProgress = Member(Host, "ProgressForm")
                    ' Written raw rather than through SendProgress: lowercase "completed", no
                    ' percentage, and the version only in the text. The assertion's message shows
                    ' the checkbox text if the state never arrives.
                    Using Log As New OBVOTIXEventLogger(ServiceLogs.OBVOTIXService, False)
                        Log.WriteEntry("[PROGRESS_UPDATE] PCJIMSJury: completed Version 2.0", EventLogEntryType.Information, 12982)
                    End Using
                    Assert.True(PumpUntil(Function() Form.chkPCJIMSJury.Text.Contains("Up to date")), Form.chkPCJIMSJury.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub Progress_AnimatesTheMenuItemWhileEntriesAreUnderAMinuteOld()
        If Elsewhere() Then Return
        SendJury(Progress.ProgressStatus.Updating, 40)
        RunTray(Sub(Host)
                    ' The tick handler is raised directly rather than waiting for the timer's
                    ' interval.
                    Dim Animator As ToolStripItemAnimator = Member(Host, "ProgressAnimator")
                    Raise(Host, "tmrProgressCheck_Tick")
                    Assert.True(PumpUntil(Function() Animator.IsAnimating))
                    ' The entry is made two minutes older in the log's own file.
                    Dim Entry As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6), OBVOTIXEventLogger.ProductLogName, "1.log")
                    Dim Stamp As String = Regex.Match(File.ReadAllText(Entry), "TimeGenerated: (\d+)").Groups(1).Value
                    File.WriteAllText(Entry, File.ReadAllText(Entry).Replace(Stamp, Date.ParseExact(Stamp, "yyyyMMddHHmmssfff", Nothing).AddMinutes(-2).ToString("yyyyMMddHHmmssfff")))
                    ' On the next tick the entry is more than a minute old, so the animation must
                    ' stop.
                    Raise(Host, "tmrProgressCheck_Tick")
                    Assert.True(PumpUntil(Function() Not Animator.IsAnimating))
                End Sub)
    End Sub

    <Fact>
    Public Sub Notification_ShowsABalloonOncePerUniqueIdUnlessExpired()
        If Elsewhere() Then Return
        ' A timeout of 0 makes this notice expired by the time the tray reads it, so it shows no
        ' balloon and its id is not recorded.
        Dim Note As New UpdateNotificationEventMessage(ServiceLogs.OBVOTIXService) With {.Title = "Software Update Completed", .Message = "PC JIMS Jury was updated to 2.0.", .TimeoutSeconds = 10}
        Note.Send()
        Dim Expired As New UpdateNotificationEventMessage(ServiceLogs.OBVOTIXService) With {.Title = "Old", .Message = "Gone.", .TimeoutSeconds = 0}
        Expired.Send()
        RunTray(Sub(Host)
                    Dim Icon As NotifyIcon = Member(Host, "NotificationIcon")
                    Raise(Host, "tmrCheckForNotifications_Tick")
                    Assert.True(PumpUntil(Function() Icon.BalloonTipText = Note.Message))
                    Assert.Equal(Note.Title, Icon.BalloonTipTitle)
                    ' Mono keeps a balloon 10 to 30 s: at least 30 s asked for gives 30 s.
                    Dim Balloon As Form = OpenForms().First(Function(f) f.GetType().Name = "BalloonWindow" AndAlso Not f.InvokeRequired)
                    ' Of Mono's balloon windows, only the one owned by this thread, with
                    ' InvokeRequired False, is taken. Its private timer holds how long the balloon
                    ' stays.
                    Assert.Equal(30000, CType(Member(Balloon, "timer"), Timer).Interval)
                    Dim Seen As String() = File.ReadAllLines(Member(Host, "ProcessedNotificationsIdsFilePath"))
                    Assert.Contains(Note.UniqueId, Seen)
                    Assert.DoesNotContain(Expired.UniqueId, Seen)
                    ' The text is cleared so any second balloon would show as non-empty text. The
                    ' recorded id must keep the next tick from showing it again within 1.5 s.
                    Icon.BalloonTipText = ""
                    Raise(Host, "tmrCheckForNotifications_Tick")
                    Assert.False(PumpUntil(Function() Icon.BalloonTipText <> "", 1.5), "shown twice")
                End Sub)
    End Sub

    ''' <summary>
    ''' Sends a request, lets the tray open its form once, answers it with Reply, and returns the
    ''' response the tray wrote.
    ''' </summary>
    Private Shared Function Acknowledge(Reply As Action(Of frmAcknowledgement)) As UpdateAcknowledgementEventMessage
        ' A new random id on each call keeps responses from other requests in the log from
        ' matching this one.
        Dim Request As New UpdateAcknowledgementEventMessage(ServiceLogs.OBVOTIXService, Guid.NewGuid().ToString("N"), False, UpdateAcknowledgementEventMessage.AcknowledgementEventMessageTypes.ACKNOWLEDGEMENT_REQUEST)
        Request.Send()
        Dim Response As UpdateAcknowledgementEventMessage = Nothing
        RunTray(Sub(Host)
                    ' Reply runs on the form's own thread once the form is shown. Waiting on
                    ' Answered surfaces failures in Reply.
                    Dim Answered As Task = WhenShown(Function(f) TypeOf f Is frmAcknowledgement, Sub(f) Reply(f))
                    Raise(Host, "tmrCheckForAckRequests_Tick")
                    Answered.Wait()
                    ' Scans the whole log for a response of type ACKNOWLEDGEMENT_RESPONSE with the
                    ' request's id, for up to 10 s. Response is set inside the lambda, and
                    ' Assert.NotNull after RunTray checks it.
                    PumpUntil(Function()
                                  Response = LogEntries().Select(Function(e) UpdateAcknowledgementEventMessage.ParseFromEventMessage(ServiceLogs.OBVOTIXServiceAssistant, e.Message)).
                                      FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.MessageType = "ACKNOWLEDGEMENT_RESPONSE" AndAlso m.UniqueId = Request.UniqueId)
                                  Return Response IsNot Nothing
                              End Function)
                    ' The request's id must be recorded as processed, and a second tick must not
                    ' open the form again within 1.5 s.
                    Assert.Contains(Request.UniqueId, File.ReadAllLines(Member(Host, "ProcessedAckRequestIdsFilePath")))
                    Raise(Host, "tmrCheckForAckRequests_Tick")
                    Assert.False(PumpUntil(Function() OpenForms().Any(Function(f) TypeOf f Is frmAcknowledgement AndAlso f.Visible), 1.5), "asked twice")
                End Sub)
        Assert.NotNull(Response)
        Return Response
    End Function

    <Fact>
    Public Sub Acknowledgement_Yes_WritesAnAcceptingResponse()
        If Elsewhere() Then Return
        ' OK gives a response with UserAccepted True.
        Assert.True(Acknowledge(Sub(f) f.btnOK.PerformClick()).UserAccepted)
    End Sub

    <Fact>
    Public Sub Acknowledgement_Cancel_WritesADecliningResponse()
        If Elsewhere() Then Return
        ' Cancel gives a response with UserAccepted False.
        Assert.False(Acknowledge(Sub(f) f.btnCancel.PerformClick()).UserAccepted)
    End Sub

    <Fact>
    Public Sub Acknowledgement_CountdownRunOut_WritesADecliningResponse()
        If Elsewhere() Then Return
        ' SetTimeout(1) lets the form's countdown run out after one second with no button pressed,
        ' which must count as declining.
        Assert.False(Acknowledge(Sub(f) f.SetTimeout(1)).UserAccepted)
    End Sub

End Class
