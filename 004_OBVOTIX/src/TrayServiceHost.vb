' Runs as a tray application: it builds a notification icon with a context menu, then three
' WinForms timers each start a matching BackgroundWorker whenever that worker is idle. The workers
' read the service's event log through OBVOTIXEventLogger. One looks for recent progress-tagged
' entries to animate the "View update progress" menu item. One turns notification messages into
' balloon tips, and one turns acknowledgement requests into a dialog on its own thread, whose
' answer is sent back as a response message. Ids of handled notifications and requests are kept in
' HashSets, written one per line to text files in the working directory, and reloaded at startup
' so a restart does not show them again. InstalledPrograms maps each program option to a
' ProgramInfo built from version lookups and changed in place by the progress parsing methods.
Imports System.IO

''' <summary>
''' As an ApplicationContext the message loop runs without a main form; it ends when
''' Application.Exit is called from the Exit menu item, which also raises ThreadExit.
''' </summary>
Friend Class TrayServiceHost
    Inherits ApplicationContext
    ''' <summary>
    ''' The notification icon shown in the notification tray.
    ''' </summary>
    Private WithEvents NotificationIcon As NotifyIcon
    ''' <summary>
    ''' Built in the constructor and attached to NotificationIcon; mnuShowRecentEvents chooses its
    ''' view mode from the item texts added here, so renaming an item changes which mode that
    ''' handler picks.
    ''' </summary>
    Private WithEvents ContextMenu As ContextMenuStrip
    ''' <summary>
    ''' An instance of <see cref="EventLog.OBVOTIXEventLogger" /> to log activity for this service.
    ''' </summary>
    Private WithEvents OBVOTIXEventLog As OBVOTIX.EventLog.OBVOTIXEventLogger

    ''' <summary>
    ''' Manages the background worker process that'll do more intensive and recurrent tasks.
    ''' </summary>
    Private WithEvents bckCheckProgress As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Started by tmrCheckForAckRequests; its DoWork opens acknowledgement dialogs on separate
    ''' threads.
    ''' </summary>
    Private WithEvents bckCheckForAckRequests As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Started by tmrCheckForNotifications; its DoWork hands each new notification to
    ''' ProgressChanged, which shows the balloon on the UI thread.
    ''' </summary>
    Private WithEvents bckCheckForUpdateNotifications As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' These timers raise Tick through the message loop, so the Tick handlers and the workers'
    ''' ProgressChanged handlers run on the UI thread, and no tick fires until the constructor has
    ''' returned and the loop is running.
    ''' </summary>
    Private WithEvents tmrProgressCheck As Timer
    Private WithEvents tmrCheckForAckRequests As Timer
    Private WithEvents tmrCheckForNotifications As Timer
    ''' <summary>
    ''' Cleared each time a balloon is shown and set by the first click or close, so at most one of
    ''' those two events is logged per balloon.
    ''' </summary>
    Private UserInteracted As Boolean
    Private ProgressForm As frmProgress
    ''' <summary>
    ''' One entry per program option, filled by InitializeInstalledPrograms and changed in place by
    ''' UpdateProgramProgress.
    ''' </summary>
    Private InstalledPrograms As Dictionary(Of GALProgramOption, ProgramInfo)
    Private UpdateProgressToolStripItem As ToolStripItem
    ''' <summary>
    ''' Flashes UpdateProgressToolStripItem green while bckCheckProgress reports recent activity.
    ''' </summary>
    Private ProgressAnimator As ToolStripItemAnimator
    ''' <summary>
    ''' Contains the history of acknowledgement request Ids that have been processed
    ''' or at least attempted to be processed.
    ''' </summary>
    Private ProcessedAckRequestIds As HashSet(Of String)
    ''' <summary>
    ''' Resolved once, when the instance is created; the file holds one acknowledgement request id
    ''' per line.
    ''' </summary>
    Private ProcessedAckRequestIdsFilePath As String = Path.Combine(WorkingDirectory.GetWorkingDirectory, "ackids.txt")
    ''' <summary>
    ''' Contains notifications that have been processed. The same notification could be
    ''' processed more than once if there are more than one update to the program it's for.
    ''' </summary>
    Private ProcessedNotifications As HashSet(Of String)
    ''' <summary>
    ''' The notification ids are written here in the same one-id-per-line layout as the
    ''' acknowledgement ids.
    ''' </summary>
    Private ProcessedNotificationsIdsFilePath As String = Path.Combine(WorkingDirectory.GetWorkingDirectory, "prnot.txt")

    ''' <summary>
    ''' Serves both as a row in InstalledPrograms and as the short-lived result of
    ''' ParseProgressMessage, whose fields UpdateProgramProgress copies into the matching row.
    ''' </summary>
    Public Class ProgramInfo
        Public Property Program As GALProgramOption = GALProgramOption.UNKNOWN
        Public Property Name As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property CurrentVersion As String = String.Empty
        Public Property IsInstalled As Boolean = False
        Public Property IsUpdating As Boolean = False
        Public Property IsInstalling As Boolean = False
        Public Property IsUninstalling As Boolean = False
        Public Property ProgressPercentage As Integer = 0
        ''' <summary>
        ''' Now() is evaluated for each new instance, so both times default to the moment the object
        ''' is created.
        ''' </summary>
        Public Property LastUpdateTime As Date = Now()
        Public Property EventTime As Date = Now()
    End Class
    ''' <summary>
    ''' Builds all state in a fixed order: the logger first, then the id sets loaded from disk, then
    ''' the workers and timers, then the program list, the menu and finally the visible icon.
    ''' </summary>
    Public Sub New()
        Try
            ' Made first: the Catch below writes to it, also for a failure in loading the ids.
            OBVOTIXEventLog = New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)
            UserInteracted = False
            InstalledPrograms = New Dictionary(Of GALProgramOption, ProgramInfo)
            ProcessedAckRequestIds = New HashSet(Of String)
            ' The ids are loaded before any tick can start a worker, so an entry handled in an
            ' earlier run that is still inside the two-minute scan window is not shown again.
            LoadProcessedAckRequestIds()
            ProcessedNotifications = New HashSet(Of String)
            LoadProcessedNotifications()
            bckCheckProgress = New ComponentModel.BackgroundWorker
            bckCheckProgress.WorkerReportsProgress = True
            bckCheckProgress.WorkerSupportsCancellation = True
            bckCheckForAckRequests = New ComponentModel.BackgroundWorker
            bckCheckForAckRequests.WorkerReportsProgress = True
            bckCheckForAckRequests.WorkerSupportsCancellation = True
            bckCheckForUpdateNotifications = New ComponentModel.BackgroundWorker
            bckCheckForUpdateNotifications.WorkerReportsProgress = True
            bckCheckForUpdateNotifications.WorkerSupportsCancellation = True
            tmrProgressCheck = New Timer()
            ' Progress is checked every 5 s, notifications every 1 s and acknowledgement requests
            ' every 5 s; a tick that finds its worker busy does nothing, so a slow pass only
            ' delays the next one.
            tmrProgressCheck.Interval = 5000
            tmrProgressCheck.Enabled = True
            tmrCheckForNotifications = New Timer()
            tmrCheckForNotifications.Interval = 1000
            tmrCheckForNotifications.Enabled = True
            tmrCheckForAckRequests = New Timer()
            tmrCheckForAckRequests.Interval = 5000
            tmrCheckForAckRequests.Enabled = True
            ' A single progress form is kept for the whole run and reused by mnuPopShowProgress.
            ProgressForm = New frmProgress()
            ProgressForm.SetTrayHost(Me)
            InitializeInstalledPrograms()
            ContextMenu = New ContextMenuStrip
            ' "most recent events" and "most recent updates" share this handler, which tells them
            ' apart by their text.
            ContextMenu.Items.Add("View most recent events", Nothing, AddressOf mnuShowRecentEvents)
            Dim separatorItem As New ToolStripSeparator()
            ContextMenu.Items.Add(separatorItem)
            UpdateProgressToolStripItem = ContextMenu.Items.Add("View update progress", Nothing, AddressOf mnuPopShowProgress)
            ' The animator is given the exact item returned by Items.Add, so it changes that menu
            ' entry.
            ProgressAnimator = New ToolStripItemAnimator(UpdateProgressToolStripItem, Color.Green)
            ContextMenu.Items.Add("View most recent updates", Nothing, AddressOf mnuShowRecentEvents)
            separatorItem = New ToolStripSeparator()
            ContextMenu.Items.Add(separatorItem)
            ContextMenu.Items.Add("Exit", Nothing, AddressOf contextMenuExit_Click)

            NotificationIcon = New NotifyIcon
            NotificationIcon.ContextMenuStrip = ContextMenu
            ' The icon is created from the resource bitmap's icon handle.
            NotificationIcon.Icon = System.Drawing.Icon.FromHandle(My.Resources.GalLogoMainScalesv6.GetHicon)
            NotificationIcon.Text = "Talrazo Associates, Ltd."
            NotificationIcon.Visible = True
        Catch ex As Exception
            ' A failure stops the setup at that step, so every field assigned after it stays
            ' Nothing and later handlers using it would fail into their own Catch blocks.
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the same dictionary instance, not a copy, so callers see the entries that
    ''' UpdateProgramProgress changes.
    ''' </summary>
    Public Function GetInstalledPrograms() As Dictionary(Of GALProgramOption, ProgramInfo)
        Return InstalledPrograms
    End Function
    Private Sub InitializeInstalledPrograms()
        Try
            ' Clearing first lets a repeat call rebuild the list instead of throwing on a
            ' duplicate key in Add.
            InstalledPrograms.Clear()

            Dim OBVOTIX As New ProgramInfo
            OBVOTIX.Program = GALProgramOption.OBVOTIX
            OBVOTIX.Name = OBVOTIX.Program.ToString
            OBVOTIX.Version = GetInstalledVersion(OBVOTIX.Program)
            ' IsInstalled depends only on whether a version string was found; for example, a
            ' program whose file exists but whose registry has no version string gets Version
            ' Nothing and IsInstalled False.
            OBVOTIX.IsInstalled = If(GetInstalledVersion(GALProgramOption.OBVOTIX) IsNot Nothing, True, False)
            OBVOTIX.IsUpdating = False
            OBVOTIX.IsUninstalling = False
            OBVOTIX.ProgressPercentage = 0
            OBVOTIX.LastUpdateTime = Now()
            ' Dictionary.Add throws on a duplicate key; an exception anywhere in this method jumps
            ' to the Catch and leaves out every program not yet added.
            InstalledPrograms.Add(GALProgramOption.OBVOTIX, OBVOTIX)

            Dim ServiceAssistant As New ProgramInfo
            ServiceAssistant.Program = GALProgramOption.JIMASSERVICEASSISTANT
            ServiceAssistant.Name = ServiceAssistant.Program.ToString
            ServiceAssistant.Version = GetInstalledVersion(ServiceAssistant.Program)
            ServiceAssistant.IsInstalled = If(GetInstalledVersion(GALProgramOption.JIMASSERVICEASSISTANT) IsNot Nothing, True, False)
            ServiceAssistant.IsUpdating = False
            ServiceAssistant.IsUninstalling = False
            ServiceAssistant.ProgressPercentage = 0
            ServiceAssistant.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.JIMASSERVICEASSISTANT, ServiceAssistant)

            Dim sql As New ProgramInfo
            sql.Program = GALProgramOption.SQL_UPDATE_MANAGER
            sql.Name = sql.Program.ToString
            sql.Version = GetInstalledVersion(sql.Program)
            sql.IsInstalled = If(GetInstalledVersion(GALProgramOption.SQL_UPDATE_MANAGER) IsNot Nothing, True, False)
            sql.IsUpdating = False
            sql.IsUninstalling = False
            sql.ProgressPercentage = 0
            sql.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.SQL_UPDATE_MANAGER, sql)

            Dim NetFrameWork As New ProgramInfo
            NetFrameWork.Program = GALProgramOption.NET_FRAMEWORK
            NetFrameWork.Name = NetFrameWork.Program.ToString
            NetFrameWork.Version = GetInstalledVersion(NetFrameWork.Program)
            NetFrameWork.IsInstalled = If(GetInstalledVersion(GALProgramOption.NET_FRAMEWORK) IsNot Nothing, True, False)
            NetFrameWork.IsUpdating = False
            NetFrameWork.IsUninstalling = False
            NetFrameWork.ProgressPercentage = 0
            NetFrameWork.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.NET_FRAMEWORK, NetFrameWork)

            Dim ElementsUpdater As New ProgramInfo
            ElementsUpdater.Program = GALProgramOption.ELEMENTSUPDATER
            ElementsUpdater.Name = ElementsUpdater.Program.ToString
            ElementsUpdater.Version = GetInstalledVersion(ElementsUpdater.Program)
            ElementsUpdater.IsInstalled = If(GetInstalledVersion(GALProgramOption.ELEMENTSUPDATER) IsNot Nothing, True, False)
            ElementsUpdater.IsUpdating = False
            ElementsUpdater.IsUninstalling = False
            ElementsUpdater.ProgressPercentage = 0
            ElementsUpdater.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.ELEMENTSUPDATER, ElementsUpdater)

            Dim CPSSquirrels As New ProgramInfo
            CPSSquirrels.Program = GALProgramOption.SQUIRRELS_UPDATER
            CPSSquirrels.Name = CPSSquirrels.Program.ToString
            CPSSquirrels.Version = GetInstalledVersion(CPSSquirrels.Program)
            CPSSquirrels.IsInstalled = If(GetInstalledVersion(GALProgramOption.SQUIRRELS_UPDATER) IsNot Nothing, True, False)
            CPSSquirrels.IsUpdating = False
            CPSSquirrels.IsUninstalling = False
            CPSSquirrels.ProgressPercentage = 0
            CPSSquirrels.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.SQUIRRELS_UPDATER, CPSSquirrels)

            Dim VCDist As New ProgramInfo
            VCDist.Program = GALProgramOption.VCDIST
            VCDist.Name = VCDist.Program.ToString
            VCDist.Version = GetInstalledVersion(VCDist.Program)
            VCDist.IsInstalled = If(GetInstalledVersion(GALProgramOption.VCDIST) IsNot Nothing, True, False)
            VCDist.IsUpdating = False
            VCDist.IsUninstalling = False
            VCDist.ProgressPercentage = 0
            VCDist.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.VCDIST, VCDist)

            Dim NewReportsManagement As New ProgramInfo
            NewReportsManagement.Program = GALProgramOption.NEWREPORTS
            NewReportsManagement.Name = NewReportsManagement.Program.ToString
            NewReportsManagement.Version = GetInstalledVersion(NewReportsManagement.Program)
            NewReportsManagement.IsInstalled = If(GetInstalledVersion(GALProgramOption.NEWREPORTS) IsNot Nothing, True, False)
            NewReportsManagement.IsUpdating = False
            NewReportsManagement.IsUninstalling = False
            NewReportsManagement.ProgressPercentage = 0
            NewReportsManagement.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.NEWREPORTS, NewReportsManagement)

            Dim MasterPortal As New ProgramInfo
            MasterPortal.Program = GALProgramOption.MASTER_PORTAL
            MasterPortal.Name = MasterPortal.Program.ToString
            MasterPortal.Version = GetInstalledVersion(MasterPortal.Program)
            MasterPortal.IsInstalled = If(GetInstalledVersion(GALProgramOption.MASTER_PORTAL) IsNot Nothing, True, False)
            MasterPortal.IsUpdating = False
            MasterPortal.IsUninstalling = False
            MasterPortal.ProgressPercentage = 0
            MasterPortal.LastUpdateTime = Now()
            InstalledPrograms.Add(GALProgramOption.MASTER_PORTAL, MasterPortal)

            ' The progress form has its rows for these programs.
            For Each Program In {GALProgramOption.PCJIMSMain, GALProgramOption.PCJIMSProsecutor, GALProgramOption.PCJIMSImaging, GALProgramOption.PCJIMSPublicDefender, GALProgramOption.PCJIMSJury, GALProgramOption.PCJIMSProbation, GALProgramOption.PCJIMSDropBox, GALProgramOption.PCJIMSBailiff, GALProgramOption.PCJIMSEpay}
                Dim Version As String = GetInstalledVersion(Program)
                ' These rows set only Program, Name, Version and IsInstalled; Status stays empty
                ' and the flags stay False.
                InstalledPrograms.Add(Program, New ProgramInfo With {.Program = Program, .Name = Program.ToString, .Version = Version, .IsInstalled = Version IsNot Nothing})
            Next

        Catch ex As Exception
            ' Logged and swallowed, so the constructor carries on with whatever entries were added
            ' before the failure.
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the version of the program already installed.
    ''' </summary>
    Private Function GetInstalledVersion(ByVal Program As GALProgramOption) As String

        Try
            ' UNKNOWN matches an empty case and falls through to the final Return Nothing without
            ' any lookup.
            Select Case Program
                Case GALProgramOption.UNKNOWN
                Case Else
                    Dim resultPath As String = String.Empty
                    ' resultPath is checked after this call; when it is still empty, the path
                    ' comes from GetProgramPath instead.
                    If FolderFunctions.IsProgramAvailable(Program, resultPath) Then
                        If String.IsNullOrEmpty(resultPath) Then
                            resultPath = FolderFunctions.GetProgramPath(Program, "")
                        End If
                        ' The version is looked up only for a file that exists; its ProductName is
                        ' used as the key for the registry settings.
                        If IO.File.Exists(resultPath) Then
                            Try
                                Dim MainAssembly As FileVersionInfo = FileVersionInfo.GetVersionInfo(resultPath)
                                ' The "VersionString.NET" setting wins when it is not empty;
                                ' otherwise "VersionString" is tried, and when both are empty the
                                ' result is Nothing.
                                Dim DotNETVersionString = Registry.GetGALSetting(MainAssembly.ProductName, "", "VersionString.NET", "")
                                If Not String.IsNullOrEmpty(DotNETVersionString) Then
                                    Return DotNETVersionString
                                Else
                                    Dim VBVersionString = Registry.GetGALSetting(MainAssembly.ProductName, "", "VersionString", "")
                                    If String.IsNullOrEmpty(VBVersionString) Then
                                        ' Exit Select skips the Return at the end of the Case and
                                        ' reaches the Return after the Try, which also gives
                                        ' Nothing.
                                        Exit Select
                                    Else
                                        Return VBVersionString
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure in reading the file's version info or the registry
                                ' gives Nothing here without being logged, unlike the outer Catch.
                                Return Nothing
                            End Try
                        End If
                    End If
                    Return Nothing
            End Select
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' timeout is in milliseconds and is passed unchanged to ShowBalloonTip.
    ''' </summary>
    Private Sub ShowNotificationBalloon(ByVal title As String, ByVal message As String, ByVal timeout As Integer)
        If NotificationIcon IsNot Nothing Then
            NotificationIcon.BalloonTipTitle = title
            NotificationIcon.BalloonTipText = message
            NotificationIcon.BalloonTipIcon = ToolTipIcon.Info
            ' Show the balloon tip.
            NotificationIcon.ShowBalloonTip(timeout)
            ' Reset so that the Shown, Clicked and Closed events of this new balloon are logged.
            UserInteracted = False
        End If
    End Sub
    Private Sub LoadProcessedNotifications()

        ' Blank lines are skipped and ids are trimmed; the HashSet drops repeats. Read errors are
        ' not caught here and go to the constructor's Catch.
        If File.Exists(ProcessedNotificationsIdsFilePath) Then
            Dim Ids As String() = File.ReadAllLines(ProcessedNotificationsIdsFilePath)
            For Each id As String In Ids
                If Not String.IsNullOrWhiteSpace(id) Then
                    ProcessedNotifications.Add(id.Trim())
                End If
            Next
        End If
    End Sub
    Private Sub SaveProcessedAckRequestIds()
        Try
            ' Rewrites the whole file with every id in the set; a write error is swallowed, so the
            ' id stays marked in memory for this run but is not kept for the next.
            File.WriteAllLines(ProcessedAckRequestIdsFilePath, ProcessedAckRequestIds)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub LoadProcessedAckRequestIds()

        ' Same rules as LoadProcessedNotifications: blank lines skipped, ids trimmed, duplicates
        ' dropped, errors left to the caller.
        If File.Exists(ProcessedAckRequestIdsFilePath) Then
            Dim Ids As String() = File.ReadAllLines(ProcessedAckRequestIdsFilePath)
            For Each id As String In Ids
                If Not String.IsNullOrWhiteSpace(id) Then
                    ProcessedAckRequestIds.Add(id.Trim())
                End If
            Next
        End If
    End Sub
    Private Sub SaveProcessedNotifications()
        Try
            ' Called after each new id is added; the file always holds the full set, and a failed
            ' write is ignored.
            File.WriteAllLines(ProcessedNotificationsIdsFilePath, ProcessedNotifications)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub tmrProgressCheck_Tick(sender As Object, e As EventArgs) Handles tmrProgressCheck.Tick
        Try
            ' RunWorkerAsync throws when the worker is already running, so the busy check skips
            ' the tick instead.
            If Not bckCheckProgress.IsBusy Then
                bckCheckProgress.RunWorkerAsync()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub tmrCheckForAckRequests_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCheckForAckRequests.Tick
        Try
            If Not bckCheckForAckRequests.IsBusy Then
                bckCheckForAckRequests.RunWorkerAsync()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub tmrCheckForNotifications_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCheckForNotifications.Tick
        Try
            If Not bckCheckForUpdateNotifications.IsBusy Then
                bckCheckForUpdateNotifications.RunWorkerAsync()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Scans the log entries from the last two minutes on each one-second pass. A matching entry is
    ''' seen by about 120 passes, but it is shown only on the first, because its UniqueId is stored
    ''' and saved before the balloon is requested.
    ''' </summary>
    Private Sub bckCheckForUpdateNotifications_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles bckCheckForUpdateNotifications.DoWork
        Try
            Using Logger As New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)

                ' The two-minute cutoff is taken once per pass, before the entries are read.
                Dim minutesAgo = Now.AddMinutes(-2)
                ' Get recent events from the EventLog
                Dim entries = Logger.Entries
                ' Cast lets LINQ filter the log's entry collection; ToList takes a snapshot of the
                ' matching entries before they are looped over.
                Dim recentEntries = entries.Cast(Of System.Diagnostics.EventLogEntry)().
                    Where(Function(ent) ent.TimeGenerated >= minutesAgo).
                    ToList()
                For Each ent In recentEntries
                    Dim Notification As EventLog.UpdateNotificationEventMessage = EventLog.UpdateNotificationEventMessage.ParseFromEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, ent.Message, ent.TimeGenerated)
                    ' An entry counts only when it parses, has not expired, is of type
                    ' NOTIFICATION_MESSAGE and its id is not in the persisted set; any other entry
                    ' in the window is ignored.
                    If Notification IsNot Nothing AndAlso Not Notification.IsExpired AndAlso Notification.MessageType = "NOTIFICATION_MESSAGE" AndAlso Not ProcessedNotifications.Contains(Notification.UniqueId) Then
                        ProcessedNotifications.Add(Notification.UniqueId)
                        SaveProcessedNotifications()
                        ' The balloon is shown from ProgressChanged, on the UI thread.
                        bckCheckForUpdateNotifications.ReportProgress(0, Notification)
                    End If
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub bckCheckForUpdateNotifications_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles bckCheckForUpdateNotifications.ProgressChanged
        ' UserState carries the notification object that the DoWork handler passed to
        ' ReportProgress.
        Dim Notification As EventLog.UpdateNotificationEventMessage = e.UserState
        ' The timeout never goes below 30 s. For example, 10 gives 30 and 60 gives 60;
        ' ShowBalloonTip takes milliseconds.
        ShowNotificationBalloon(Notification.Title, Notification.Message, Math.Max(30, Notification.TimeoutSeconds) * 1000)
    End Sub

    ''' <summary>
    ''' The work is done in CheckForOverallActivity, which reports ActivityDetected or NoActivity
    ''' back to the UI thread.
    ''' </summary>
    Private Sub bckCheckProgress_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles bckCheckProgress.DoWork
        Try
            CheckForOverallActivity()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same two-minute window and the same record-then-act rule as the notification
    ''' worker, but for ACKNOWLEDGEMENT_REQUEST messages.
    ''' </summary>
    Private Sub bckCheckForAckRequests_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles bckCheckForAckRequests.DoWork
        Try
            Using Logger As New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)
                Dim entries = Logger.Entries

                ' Filter recent events only (the last 2 minutes)
                Dim minutesAgo = Now.AddMinutes(-2)
                Dim recentEntries = entries.Cast(Of System.Diagnostics.EventLogEntry)().
                    Where(Function(ent) ent.TimeGenerated >= minutesAgo).
                    ToList()

                ' Check each recent event for a request message
                For Each ent In recentEntries
                    Dim msg = EventLog.UpdateAcknowledgementEventMessage.ParseFromEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, ent.Message)
                    Dim UniqueId As String
                    If msg IsNot Nothing AndAlso Not msg.IsExpired AndAlso msg.MessageType = "ACKNOWLEDGEMENT_REQUEST" Then
                        UniqueId = msg.UniqueId
                        If Not ProcessedAckRequestIds.Contains(UniqueId) Then
                            ' The id is recorded and saved before the dialog opens, so later
                            ' passes within the window do not open a second dialog while the first
                            ' is still waiting for the user.
                            ProcessedAckRequestIds.Add(UniqueId)
                            SaveProcessedAckRequestIds()
                            ' The dialog runs on its own thread with its own modal loop, so this
                            ' worker finishes its pass without waiting for the user; the message
                            ' is parsed again from the entry text inside the new thread.
                            Dim AckFormThread As New System.Threading.Thread(Sub() ShowAcknowledgementForm(EventLog.UpdateAcknowledgementEventMessage.ParseFromEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, ent.Message)))
                            AckFormThread.Start()
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal acknowledgement dialog and then sends one response carrying the request's
    ''' UniqueId; OK means accepted, and any other result, including closing the dialog, means
    ''' declined. The response is sent after the dialog closes, unless an exception occurs first.
    ''' </summary>
    Private Sub ShowAcknowledgementForm(Request As EventLog.UpdateAcknowledgementEventMessage)
        Try
            Dim AckForm As New frmAcknowledgement
            Dim msg As New EventLog.UpdateAcknowledgementEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, Request.UniqueId, True, EventLog.UpdateAcknowledgementEventMessage.AcknowledgementEventMessageTypes.ACKNOWLEDGEMENT_RESPONSE)
            ' ShowDialog blocks this dedicated thread until the user answers.
            If AckForm.ShowDialog() = DialogResult.OK Then
                msg.UserAccepted = True
            Else
                msg.UserAccepted = False
            End If
            msg.Send()
            AckForm.Dispose()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread; only "ActivityDetected" and "NoActivity" change the animation, so any
    ''' other state string, such as "UpdatesFound", leaves it as it is.
    ''' </summary>
    Private Sub bckCheckProgress_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles bckCheckProgress.ProgressChanged
        Try
            If e.UserState IsNot Nothing Then
                Select Case e.UserState.ToString()
                    Case "ActivityDetected"
                        ' Start animating the progress indicator only once
                        If Not ProgressAnimator.IsAnimating Then
                            ProgressAnimator.StartAnimation()
                        End If

                    Case "NoActivity"
                        ' Stop animating and reset to normal appearance
                        If ProgressAnimator.IsAnimating Then
                            ProgressAnimator.StopAnimation()
                        End If

                        'Other types of progress could be handled here if needed
                End Select
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Logs the click once, and by setting the flag keeps the Closed event for the same balloon
    ''' from being logged as well.
    ''' </summary>
    Private Sub NotificationIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles NotificationIcon.BalloonTipClicked
        If Not UserInteracted Then
            OBVOTIX.EventLog.OBVOTIXEventLogger.SendEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, 24213, "User clicked the balloon tip.")
            UserInteracted = True
        End If
    End Sub

    Private Sub NotificationIcon_BalloonTipClosed(ByVal sender As Object, ByVal e As EventArgs) Handles NotificationIcon.BalloonTipClosed
        If Not UserInteracted Then
            OBVOTIX.EventLog.OBVOTIXEventLogger.SendEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, 24213, "User closed the notification.")
            UserInteracted = True
        End If
    End Sub

    ''' <summary>
    ''' Logs without setting the flag, so a later click or close of the same balloon is still
    ''' logged.
    ''' </summary>
    Private Sub NotificationIcon_BalloonTipShown(ByVal sender As Object, ByVal e As EventArgs) Handles NotificationIcon.BalloonTipShown
        If Not UserInteracted Then
            OBVOTIX.EventLog.OBVOTIXEventLogger.SendEventMessage(EventLog.ServiceLogs.OBVOTIXServiceAssistant, 24213, "Notification was displayed")
        End If
    End Sub

    Private Sub Notification_ThreadExit(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.ThreadExit
        ' Hides the icon when the message loop ends, so it does not stay in the tray after the
        ' process exits.
        NotificationIcon.Visible = False
    End Sub
    Private Sub contextMenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The default button is Button2, so pressing Enter answers No and keeps the application
        ' running.
        If System.Windows.Forms.MessageBox.Show("Are you sure you want to exit this service?", "Exit ?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes Then
            ' Stop all timers
            tmrProgressCheck.Enabled = False
            ' Timers are stopped first so that no tick can start a worker after the cancellation
            ' requests below.
            tmrCheckForAckRequests.Enabled = False
            tmrCheckForNotifications.Enabled = False

            ' Stop all background workers
            If bckCheckProgress.IsBusy Then
                ' CancelAsync only sets CancellationPending; among the methods here, only
                ' ReadUpdateProgressEvents and ProcessUpdateProgressEvents check it, and other
                ' running work simply finishes its pass.
                bckCheckProgress.CancelAsync()
            End If
            If bckCheckForAckRequests.IsBusy Then
                bckCheckForAckRequests.CancelAsync()
            End If
            If bckCheckForUpdateNotifications.IsBusy Then
                bckCheckForUpdateNotifications.CancelAsync()
            End If

            ProgressAnimator.StopAnimation()
            NotificationIcon.Visible = False
            ' Ends the message loop, which raises ThreadExit and hides the icon again.
            System.Windows.Forms.Application.Exit()
        End If
    End Sub
    Private Sub mnuPopShowProgress(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If ProgressForm IsNot Nothing Then
                ' Show on the reused form makes it visible, and BringToFront raises it above other
                ' windows if it is already open.
                ProgressForm.Show()
                ProgressForm.BringToFront()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub mnuResetPasswordRequestForm(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim ResetForm As New frmRequestPasswordReset
            ResetForm.ShowDialog()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub mnuShowRecentEvents(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' TryCast gives Nothing for a sender that is not a menu item, and the form then opens
            ' in its own default view mode.
            Dim mnu As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            Dim FrmEvents As New fmrMostRecentEvents
            If mnu IsNot Nothing Then
                ' Each menu text is checked in this order; the events item must contain "most
                ' recent events" and the updates item "most recent updates" for the modes to
                ' match.
                If mnu.Text.Contains("most recent events") Then
                    FrmEvents.SetViewMode(fmrMostRecentEvents.ViewMode.AllEvents)
                ElseIf mnu.Text.Contains("most recent updates") Then
                    FrmEvents.SetViewMode(fmrMostRecentEvents.ViewMode.MajorEventsOnly)
                End If
            End If
            FrmEvents.ShowDialog()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Looks at no more than the ten newest log entries, newest first, and reports activity when
    ''' any of them is less than a minute old and contains "[PROGRESS_UPDATE]".
    ''' </summary>
    Private Sub CheckForOverallActivity()
        Try
            Using Logger As New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)
                Dim entries = Logger.Entries

                Dim foundActivity As Boolean = False

                ' Check the last 10 entries for recent activity
                ' (those that were logged in the last minute)
                Dim entryCount = entries.Count
                ' With 25 entries startIndex is 15 and indices 24 down to 15 are read; with 4
                ' entries it is 0 and indices 3 down to 0 are read.
                Dim startIndex = Math.Max(0, entryCount - 10)
                Dim recentCutoffTime = Now.AddMinutes(-1)

                ' With no entries the loop runs from -1 to 0 in steps of -1, so its body never
                ' runs and NoActivity is reported.
                For i As Integer = entryCount - 1 To startIndex Step -1
                    Dim entry = entries(i)

                    ' If this event is recent and looks like a progress update
                    If entry.TimeGenerated >= recentCutoffTime AndAlso entry.Message IsNot Nothing AndAlso entry.Message.Contains("[PROGRESS_UPDATE]") Then
                        foundActivity = True
                        ' One match is enough, so the scan stops at the first recent progress
                        ' entry.
                        Exit For
                    End If
                Next
                If foundActivity Then
                    ' Each pass always reports one of the two states, so the animation follows the
                    ' log within about one five-second tick.
                    bckCheckProgress.ReportProgress(0, "ActivityDetected")
                Else
                    bckCheckProgress.ReportProgress(0, "NoActivity")
                End If

            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads update progress events from the OBVOTIX Event Log and updates the program information.
    ''' </summary>
    Private Sub ReadUpdateProgressEvents()
        Try
            ' Collects the update-message entries logged in the last five minutes from the newest
            ' 100 entries, then passes them on only when at least one was found.
            Using Logger As New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)
                Dim entries = Logger.Entries

                ' Create a list to hold the most recent progress events
                Dim recentProgressEvents As New List(Of System.Diagnostics.EventLogEntry)

                ' Set time threshold (the last 5 minutes)
                Dim timeThreshold = Now.AddMinutes(-5)

                ' Start from the most recent entries and work backwards
                Dim entryCount = entries.Count
                ' For example, with 250 entries startIndex is 150, so indices 249 down to 150 are
                ' examined.
                Dim startIndex = Math.Max(0, entryCount - 100) ' Check last 100 entries

                For i As Integer = entryCount - 1 To startIndex Step -1
                    ' Check if cancellation is pending BEFORE processing each entry
                    If bckCheckProgress.CancellationPending Then
                        ' Stopping here drops the entries not yet scanned, and the ones already
                        ' collected are still processed below.
                        Exit For
                    End If

                    Dim entry = entries(i)

                    ' Only process Update Progress events (ID 12982) that are recent
                    If entry.InstanceId = EventLog.EventIDs.UPDATE_MESSAGE AndAlso entry.TimeGenerated >= timeThreshold Then
                        ' The list is filled newest first, because the loop walks backward through
                        ' the entries.
                        recentProgressEvents.Add(entry)
                    End If
                Next

                ' Process the events found
                If recentProgressEvents.Count > 0 Then
                    ProcessUpdateProgressEvents(recentProgressEvents)
                End If

            End Using
        Catch ex As System.UnauthorizedAccessException
            OBVOTIXEventLog.WriteEntry($"{ex}")
        Catch ex As System.ArgumentException
            OBVOTIXEventLog.WriteEntry($"{ex}")
        Catch ex As Exception
            ' All three Catch branches write the same full exception text to the service log.
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Processes update progress events and updates the program information.
    ''' </summary>
    Private Sub ProcessUpdateProgressEvents(ByVal Events As List(Of System.Diagnostics.EventLogEntry))
        ' Parses each entry in list order and merges every result that parses into
        ' InstalledPrograms.
        Try
            Dim hasUpdates As Boolean = False

            For Each entry In Events
                ' Check cancellation before processing each event
                If bckCheckProgress.CancellationPending Then
                    Exit For
                End If

                ' Parse the progress message to extract program info
                Dim progressInfo As ProgramInfo = ParseProgressMessage(entry.Message, entry.TimeGenerated)

                If progressInfo IsNot Nothing Then
                    UpdateProgramProgress(progressInfo)
                    hasUpdates = True
                End If
            Next

            ' If we processed updates, let the UI know there's been activity
            If hasUpdates Then
                ' ProgressChanged acts only on "ActivityDetected" and "NoActivity", so this report
                ' leaves the animation unchanged.
                bckCheckProgress.ReportProgress(0, "UpdatesFound")
            End If
        Catch ex As Exception
            OBVOTIXEventLog.WriteEntry($"{ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Parses an update progress message and returns program information
    ''' </summary>
    Private Function ParseProgressMessage(ByVal Message As String, ByVal EventTime As DateTime) As ProgramInfo
        Try
            ' EventTime carries the entry's timestamp, which UpdateProgramProgress copies into
            ' LastUpdateTime.
            Dim programInfo As New ProgramInfo With {.EventTime = EventTime}

            ' Extract program name from message (everything before the first colon)
            Dim colonIndex As Integer = Message.IndexOf(":"c)
            ' A message with no colon or one that begins with a colon gives colonIndex -1 or 0,
            ' and the method returns Nothing.
            If colonIndex > 0 Then
                Dim programName As String = Message.Substring(0, colonIndex).Trim()

                ' Try to match with GALProgramOption enum
                If [Enum].TryParse(Of GALProgramOption)(programName, True, programInfo.Program) Then
                    ' Extract status based on what stage of the update we're in.
                    Dim remainingMessage As String = Message.Substring(colonIndex + 1).Trim()

                    ' Determine the status based on message content
                    If remainingMessage.Contains("Installing") Then
                        programInfo.Status = "Installing"
                        programInfo.IsUpdating = True
                    ElseIf remainingMessage.Contains("Updating") Then
                        programInfo.Status = "Updating"
                        programInfo.IsUpdating = True
                    ElseIf remainingMessage.Contains("Uninstalling") Then
                        programInfo.Status = "Uninstalling"
                        programInfo.IsUninstalling = True
                    ElseIf remainingMessage.Contains("completed") Then
                        programInfo.Status = "Completed"
                        programInfo.IsUpdating = False
                        programInfo.IsUninstalling = False
                    Else
                        programInfo.Status = "Unknown"
                    End If

                    ' Try to extract progress percentage if available
                    Dim percentMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(remainingMessage, "(\d+)%")
                    If percentMatch.Success Then
                        ' A number too large for Integer makes TryParse fail and leaves the
                        ' percentage at 0.
                        Integer.TryParse(percentMatch.Groups(1).Value, programInfo.ProgressPercentage)
                    End If

                    ' Try to extract version if available.  
                    Dim versionMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(remainingMessage, "Version\s+([0-9.]+)")
                    If versionMatch.Success Then
                        programInfo.Version = versionMatch.Groups(1).Value
                    End If

                    Return programInfo
                End If
            End If

            Return Nothing
        Catch ex As Exception
            ' Any exception, such as a Nothing message failing at IndexOf, is turned into a
            ' Nothing result.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates the program information with progress information
    ''' </summary>
    Private Sub UpdateProgramProgress(ByVal ProgressInfo As ProgramInfo)
        ' Only programs already in InstalledPrograms are updated; a parsed program with no entry
        ' is dropped.
        Try
            ' Update the InstalledPrograms dictionary.
            If InstalledPrograms.ContainsKey(ProgressInfo.Program) Then
                Dim existingInfo = InstalledPrograms(ProgressInfo.Program)
                ' The flags, the percentage and the event time are copied over, but Status and
                ' IsInstalling are not.
                existingInfo.IsUpdating = ProgressInfo.IsUpdating
                existingInfo.IsUninstalling = ProgressInfo.IsUninstalling
                existingInfo.ProgressPercentage = ProgressInfo.ProgressPercentage
                existingInfo.LastUpdateTime = ProgressInfo.EventTime
                ' An empty parsed version keeps the version found at startup.
                If Not String.IsNullOrEmpty(ProgressInfo.Version) Then
                    existingInfo.Version = ProgressInfo.Version
                End If
                ' existingInfo is the object already stored under this key, so this assignment
                ' puts back the same reference, and the changes above were already visible through
                ' it.
                InstalledPrograms(ProgressInfo.Program) = existingInfo
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
