Imports System.Text.RegularExpressions

Public Class frmProgress

    ' Service and data management
    Private TrayHost As TrayServiceHost
    Private ProgramData As Dictionary(Of GALProgramOption, TrayServiceHost.ProgramInfo)
    ''' <summary>
    ''' This gates SetVisibleCore. It is set by a successful UpdateProgress and by Show.
    ''' </summary>
    Private IsInitialized As Boolean = False
    Private WithEvents tmrEventChecker As Timer

    ' UI control mappings
    Private ProgressBars As Dictionary(Of GALProgramOption, ProgressBar)
    Private StatusLabels As Dictionary(Of GALProgramOption, Label)
    Private VersionLabels As Dictionary(Of GALProgramOption, Label)
    Private InstalledLabels As Dictionary(Of GALProgramOption, Label)


    ' Event log monitoring
    Private ProcessedMessageIds As HashSet(Of String)
    ''' <summary>
    ''' -1 means the log has not been read yet; the first read seeds the position from the end of
    ''' the log.
    ''' </summary>
    Private LastEventLogIndex As Integer = -1
    Private ProcessedPrgMsgIds As HashSet(Of String)
    Private ProcessedPrgMsgFilePath As String = IO.Path.Combine(WorkingDirectory.GetWorkingDirectory(), "prgids.txt")

    Public Sub New()
        InitializeComponent()
        InitializeControlMappings()
        InitializeEventChecker()
    End Sub

    ''' <summary>
    ''' Initializes the mapping between GALProgramOption enum values and their corresponding UI controls.
    ''' </summary>
    Private Sub InitializeControlMappings()
        ' All four dictionaries map the same nine options. Updates skip any control whose key is
        ' missing, and an exception here leaves the later mappings unset without any message.
        Try
            ProgressBars = New Dictionary(Of GALProgramOption, ProgressBar)
            StatusLabels = New Dictionary(Of GALProgramOption, Label)
            VersionLabels = New Dictionary(Of GALProgramOption, Label)
            InstalledLabels = New Dictionary(Of GALProgramOption, Label)
            ProcessedMessageIds = New HashSet(Of String)
            ProcessedPrgMsgIds = New HashSet(Of String)

            ' Progress bars mapping
            ProgressBars.Add(GALProgramOption.PCJIMSMain, prgPCJIMS)
            ProgressBars.Add(GALProgramOption.PCJIMSProsecutor, prgPros)
            ProgressBars.Add(GALProgramOption.PCJIMSImaging, prgImg)
            ProgressBars.Add(GALProgramOption.PCJIMSPublicDefender, prgPD)
            ProgressBars.Add(GALProgramOption.PCJIMSJury, prgJury)
            ProgressBars.Add(GALProgramOption.PCJIMSProbation, prgProbation)
            ProgressBars.Add(GALProgramOption.PCJIMSDropBox, prgDropbox)
            ProgressBars.Add(GALProgramOption.PCJIMSBailiff, prgBailiff)
            ProgressBars.Add(GALProgramOption.PCJIMSEpay, prgEpay)

            ' Status labels mapping  
            StatusLabels.Add(GALProgramOption.PCJIMSMain, chkPCJIMSMain)
            StatusLabels.Add(GALProgramOption.PCJIMSProsecutor, chkPCJIMSProsec)
            StatusLabels.Add(GALProgramOption.PCJIMSImaging, chkPCJIMSImaging)
            StatusLabels.Add(GALProgramOption.PCJIMSPublicDefender, chkPCJIMSPubDef)
            StatusLabels.Add(GALProgramOption.PCJIMSJury, chkPCJIMSJury)
            StatusLabels.Add(GALProgramOption.PCJIMSProbation, chkPCJIMSProbation)
            StatusLabels.Add(GALProgramOption.PCJIMSDropBox, chkPCJIMSDropBox)
            StatusLabels.Add(GALProgramOption.PCJIMSBailiff, chkPCJIMSBailiff)
            StatusLabels.Add(GALProgramOption.PCJIMSEpay, chkPCJIMSEpay)

            ' Version labels mapping
            VersionLabels.Add(GALProgramOption.PCJIMSMain, lblVersionPCJIMSMain)
            VersionLabels.Add(GALProgramOption.PCJIMSProsecutor, lblVersionPCJIMSPros)
            VersionLabels.Add(GALProgramOption.PCJIMSImaging, lblVersionPCJIMSImaging)
            VersionLabels.Add(GALProgramOption.PCJIMSPublicDefender, lblVersionPCJIMSPubDef)
            VersionLabels.Add(GALProgramOption.PCJIMSJury, lblVersionPCJIMSJury)
            VersionLabels.Add(GALProgramOption.PCJIMSProbation, lblVersionPCJIMSProbation)
            VersionLabels.Add(GALProgramOption.PCJIMSDropBox, lblVersionPCJIMSDropBox)
            VersionLabels.Add(GALProgramOption.PCJIMSBailiff, lblVersionPCJIMSBailiff)
            VersionLabels.Add(GALProgramOption.PCJIMSEpay, lblVersionPCJIMSEpay)

            ' Installed labels mapping
            InstalledLabels.Add(GALProgramOption.PCJIMSMain, lblInstalledPCJIMSMain)
            InstalledLabels.Add(GALProgramOption.PCJIMSProsecutor, lblInstalledPCJIMSPros)
            InstalledLabels.Add(GALProgramOption.PCJIMSImaging, lblInstalledPCJIMSImaging)
            InstalledLabels.Add(GALProgramOption.PCJIMSPublicDefender, lblInstalledPCJIMSPubDef)
            InstalledLabels.Add(GALProgramOption.PCJIMSJury, lblInstalledPCJIMSJury)
            InstalledLabels.Add(GALProgramOption.PCJIMSProbation, lblInstalledPCJIMSProbation)
            InstalledLabels.Add(GALProgramOption.PCJIMSDropBox, lblInstalledPCJIMSDropBox)
            InstalledLabels.Add(GALProgramOption.PCJIMSBailiff, lblInstalledPCJIMSBailiff)
            InstalledLabels.Add(GALProgramOption.PCJIMSEpay, lblInstalledPCJIMSEpay)

        Catch ex As Exception
            ' Initialization errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the timer for checking event log messages.
    ''' </summary>
    Private Sub InitializeEventChecker()
        Try
            tmrEventChecker = New Timer()
            ' The timer is created disabled and runs only while the form is visible. Its Tick is
            ' handled on the UI thread, so the UI updates it triggers need no Invoke.
            tmrEventChecker.Interval = 1000 ' Check every second
            tmrEventChecker.Enabled = False
        Catch ex As Exception
            ' Initialization errors are ignored
        End Try
    End Sub


    ''' <summary>
    ''' Load all processed progress message ids from file once.
    ''' </summary>
    Private Sub LoadProcessedPrgMsgIds()
        ' Blank lines are skipped and ids are trimmed; the HashSet drops duplicates. Read errors
        ' propagate to the Load handler, which ignores them.
        If IO.File.Exists(ProcessedPrgMsgFilePath) Then
            Dim lines() As String = IO.File.ReadAllLines(ProcessedPrgMsgFilePath)
            For Each line In lines
                If Not String.IsNullOrWhiteSpace(line) Then
                    ProcessedPrgMsgIds.Add(line.Trim())
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Append once processed progress message ids into file.
    ''' </summary>
    Private Sub SaveProcessedPrgMsgIds()
        Try

            ' The file is created on the first save, and later saves append the set. Write errors
            ' are swallowed so that a failed save does not stop the polling.
            If IO.File.Exists(ProcessedPrgMsgFilePath) Then
                IO.File.AppendAllLines(ProcessedPrgMsgFilePath, ProcessedPrgMsgIds)
            Else
                IO.File.WriteAllLines(ProcessedPrgMsgFilePath, ProcessedPrgMsgIds)
            End If
        Catch ex As Exception
            ' Save errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Sets the TrayServiceHost reference for data coordination.
    ''' </summary>
    ''' <param name="trayHost">The TrayServiceHost instance</param>
    Friend Sub SetTrayHost(trayHost As TrayServiceHost)
        Me.TrayHost = trayHost
    End Sub

    ''' <summary>
    ''' Updates the progress display with current program status data.
    ''' </summary>
    ''' <param name="Data">Dictionary containing current program information</param>
    Friend Sub UpdateProgress(Data As Dictionary(Of GALProgramOption, TrayServiceHost.ProgramInfo))
        Try
            ' Invoke is synchronous, so a caller on a background thread waits until the UI has
            ' been updated.
            If Me.InvokeRequired Then
                ' Marshal call to UI thread
                Me.Invoke(New Action(Of Dictionary(Of GALProgramOption, TrayServiceHost.ProgramInfo))(AddressOf UpdateProgress), Data)
                Return
            End If

            ' Store data
            ProgramData = Data

            ' Update UI for each program
            For Each kvp In Data
                UpdateProgramUI(kvp.Key, kvp.Value)
            Next

            ' Update form title and status
            UpdateFormStatus()

            ' This is set only after the data has been applied without error. Until then,
            ' SetVisibleCore keeps the form hidden unless Show is called.
            IsInitialized = True

        Catch ex As Exception
            ' Errors are not shown to the user during updates
        End Try
    End Sub

    ''' <summary>
    ''' Shows a status summary popup for user-requested refresh.
    ''' </summary>
    Public Sub ShowStatusSummary()
        Try
            If ProgramData Is Nothing Then Return

            Dim summary As String = ""
            Dim installedCount As Integer = 0
            Dim updatingCount As Integer = 0
            Dim upToDateCount As Integer = 0

            For Each kvp In ProgramData
                Dim info = kvp.Value

                If info.IsInstalled Then
                    installedCount += 1

                    ' Only installed programs are counted here, so an install of a program not yet
                    ' marked installed is not listed as updating.
                    If info.IsUpdating OrElse info.IsInstalling OrElse info.IsUninstalling Then
                        updatingCount += 1
                    ElseIf info.ProgressPercentage = 100 Then
                        upToDateCount += 1
                    End If
                End If
            Next

            summary = $"Programs Installed: {installedCount}" & vbCrLf &
                     $"Currently Updating: {updatingCount}" & vbCrLf &
                     $"Up to Date: {upToDateCount}"


            MessageBox.Show(summary, "Status Summary", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the display with the latest data from the service host.
    ''' </summary>
    Public Sub RefreshData()
        Try
            If TrayHost IsNot Nothing Then
                Dim currentData = TrayHost.GetInstalledPrograms()
                If currentData IsNot Nothing Then
                    UpdateProgress(currentData)
                End If
            End If

        Catch ex As Exception
            ' Errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Checks if any program is currently being updated, installed, or uninstalled.
    ''' </summary>
    ''' <returns>True if operations are active, False otherwise</returns>
    Public Function HasActiveOperations() As Boolean
        Try
            If ProgramData Is Nothing Then Return False

            For Each kvp In ProgramData
                Dim info = kvp.Value
                ' Unlike the form status, this does not check IsInstalled, so an install in
                ' progress counts as active.
                If info.IsUpdating OrElse info.IsInstalling OrElse info.IsUninstalling Then
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets a summary string of all program statuses for tooltip display.
    ''' </summary>
    ''' <returns>Summary string for tooltip</returns>
    Public Function GetProgressSummary() As String
        Dim statusParts As New List(Of String)
        Try
            If ProgramData Is Nothing Then Return "No data available"

            For Each kvp In ProgramData
                Dim info = kvp.Value

                ' Installing is tested first, so a program with several flags set appears only
                ' once. With no active program the up-to-date text is returned, even when nothing
                ' is installed.
                If info.IsInstalling Then
                    statusParts.Add($"{info.Name}: Installing {info.ProgressPercentage}%")
                ElseIf info.IsUpdating Then
                    statusParts.Add($"{info.Name}: Updating {info.ProgressPercentage}%")
                ElseIf info.IsUninstalling Then
                    statusParts.Add($"{info.Name}: Uninstalling {info.ProgressPercentage}%")
                End If
            Next

            If statusParts.Count = 0 Then
                Return "All programs are up to date"
            End If

            Return String.Join(", ", statusParts)
        Catch ex As Exception
            Return "Error retrieving status"
        End Try
    End Function

    ''' <summary>
    ''' Shows the progress dialog and marks it as initialized.
    ''' </summary>
    Public Overloads Sub Show()
        IsInitialized = True
        ' SetVisibleCore is overridden to mask visibility with IsInitialized. The flag is set
        ' above so that this call and Show below actually display the form.
        MyBase.SetVisibleCore(True)
        MyBase.Show()
    End Sub

    ''' <summary>
    ''' Updates the UI for a specific program based on its current status.
    ''' </summary>
    ''' <param name="ProgramKey">The program option enum</param>
    ''' <param name="ProgramInfo">Current program information</param>
    Private Sub UpdateProgramUI(ProgramKey As GALProgramOption, ProgramInfo As TrayServiceHost.ProgramInfo)
        Try
            ' Update progress bar
            If ProgressBars.ContainsKey(ProgramKey) Then
                Dim prgBar = ProgressBars(ProgramKey)

                If ProgramInfo.IsInstalled Then
                    prgBar.Visible = True

                    If ProgramInfo.IsUpdating OrElse ProgramInfo.IsInstalling OrElse ProgramInfo.IsUninstalling Then
                        ' ProgressBar.Value throws ArgumentOutOfRangeException outside
                        ' Minimum..Maximum, which default to 0..100, so the reported percentage is
                        ' clamped first. For example, 120 becomes 100 and -5 becomes 0.
                        prgBar.Value = Math.Min(100, Math.Max(0, ProgramInfo.ProgressPercentage))
                    Else
                        ' Installed programs with no running operation show an empty bar, even if
                        ' the last percentage was 100.
                        prgBar.Value = 0
                    End If
                Else
                    prgBar.Visible = False
                    prgBar.Value = 0
                End If
            End If

            ' Update status label
            If StatusLabels.ContainsKey(ProgramKey) Then
                Dim statusLabel = StatusLabels(ProgramKey)
                statusLabel.Enabled = ProgramInfo.IsInstalled

                ' Installs and updates share the same "(Updating...)" text and blue colour.
                If ProgramInfo.IsUpdating OrElse ProgramInfo.IsInstalling Then
                    statusLabel.Text = $"{statusLabel.Tag} (Updating...)"
                    statusLabel.ForeColor = Color.Blue
                ElseIf ProgramInfo.IsUninstalling Then
                    statusLabel.Text = $"{statusLabel.Tag} (Uninstalling...)"
                    statusLabel.ForeColor = Color.Red
                Else
                    ' If progress bar shows 100%, show as up to date
                    If ProgramInfo.ProgressPercentage = 100 AndAlso
                   ProgramInfo.LastUpdateTime > DateTime.Now.AddMinutes(-5) Then ' Recent completion
                        ' The green "Up to date" state needs 100 percent and a LastUpdateTime
                        ' within the last five minutes. Once that window passes, the plain name
                        ' returns on the next UI update for this program.
                        statusLabel.Text = $"{statusLabel.Tag} (Up to date)"
                        statusLabel.ForeColor = Color.Green
                    Else
                        ' Tag holds the plain display name set in the designer. Text is always
                        ' rebuilt from Tag, so status suffixes never pile up.
                        statusLabel.Text = statusLabel.Tag.ToString()
                        statusLabel.ForeColor = Color.Black
                    End If
                End If
            End If

            ' Update version label
            If VersionLabels.ContainsKey(ProgramKey) Then
                Dim versionLabel = VersionLabels(ProgramKey)

                If ProgramInfo.IsInstalled Then
                    versionLabel.Enabled = True

                    ' Shows "old → new" only while updating or installing, when both versions are
                    ' known and differ. Otherwise the single version is shown, or "Unknown" when
                    ' it is empty.
                    If (ProgramInfo.IsUpdating OrElse ProgramInfo.IsInstalling) AndAlso
                       Not String.IsNullOrEmpty(ProgramInfo.Version) AndAlso
                       Not String.IsNullOrEmpty(ProgramInfo.CurrentVersion) AndAlso
                       ProgramInfo.Version <> ProgramInfo.CurrentVersion Then
                        versionLabel.Text = $"{ProgramInfo.CurrentVersion} → {ProgramInfo.Version}"
                        versionLabel.ForeColor = Color.Blue
                    Else
                        versionLabel.Text = If(Not String.IsNullOrEmpty(ProgramInfo.Version), ProgramInfo.Version, "Unknown")
                        versionLabel.ForeColor = If(Not String.IsNullOrEmpty(ProgramInfo.Version), Color.Black, Color.Gray)
                    End If
                Else
                    versionLabel.Enabled = False
                    versionLabel.Text = "Not installed"
                    versionLabel.ForeColor = Color.Gray
                End If
            End If

            ' Update installed label
            If InstalledLabels.ContainsKey(ProgramKey) Then
                Dim installedLabel = InstalledLabels(ProgramKey)

                installedLabel.Text = If(ProgramInfo.IsInstalled, "Installed", "Not Installed")
                installedLabel.Visible = True  ' Always show
                installedLabel.ForeColor = If(ProgramInfo.IsInstalled, Color.Green, Color.Gray)
            End If

        Catch ex As Exception
            ' UI update errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Updates the form title and overall status based on current operations.
    ''' </summary>
    Private Sub UpdateFormStatus()
        Try
            If ProgramData Is Nothing Then Return

            ' Only installed programs are counted. "All up to date" needs each idle installed
            ' program at exactly 100 percent and at least one program installed.
            Dim activeOperations As Boolean = False
            Dim allUpToDate As Boolean = True
            Dim installedCount As Integer = 0

            For Each kvp In ProgramData
                Dim info = kvp.Value

                If info.IsInstalled Then
                    installedCount += 1

                    If info.IsUpdating OrElse info.IsInstalling OrElse info.IsUninstalling Then
                        activeOperations = True
                        allUpToDate = False
                    ElseIf info.ProgressPercentage < 100 Then
                        allUpToDate = False
                    End If
                End If
            Next

            ' Update form visibility and status
            grpAdditionalSoftware.Visible = True

            If activeOperations Then
                grpAdditionalSoftware.Text = "Update Progress - Operations in Progress"
                ' While operations run, the button reads Hide. Both captions only hide the form,
                ' and hiding stops the polling timer.
                btnContinueInstall.Text = "Hide"
            ElseIf allUpToDate AndAlso installedCount > 0 Then
                grpAdditionalSoftware.Text = "Update Progress - All Programs Up to Date"
                btnContinueInstall.Text = "Close"
            Else
                grpAdditionalSoftware.Text = "Update Progress"
                btnContinueInstall.Text = "Close"
            End If
        Catch ex As Exception
            ' Status update errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Checks for new UpdateProgressEventMessage entries in the event log.
    ''' </summary>
    Private Sub CheckForNewProgressMessages()
        Try
            Dim newMessages As List(Of EventLog.UpdateProgressEventMessage) = ReadRecentProgressMessages()

            If newMessages.Count > 0 Then
                ProcessNewProgressMessages(newMessages)
            End If

        Catch ex As Exception
            ' Errors are not shown to the user during background monitoring
        End Try
    End Sub

    ''' <summary>
    ''' Reads recent UpdateProgressEventMessage entries from the Windows Event Log.
    ''' </summary>
    ''' <returns>List of new progress messages</returns>
    Private Function ReadRecentProgressMessages() As List(Of EventLog.UpdateProgressEventMessage)
        Dim newMessages As New List(Of EventLog.UpdateProgressEventMessage)()

        Try
            Using eventLogger As New EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.ServiceLog, False)
            Dim logEntries As EventLogEntryCollection = eventLogger.Entries
            ' Taken once per read, so the five-minute window is measured from the start of this
            ' poll.
            Dim cutoffTime As DateTime = DateTime.Now

            ' Start from where we left off, or go back enough messages to be safe
            If LastEventLogIndex < 0 Then
                ' On the first read there is no saved position, so only the newest 50 entries are
                ' considered. The position is the entry's record number (Index), which goes on
                ' rising when a full log overwrites its oldest entries and its count stays the
                ' same. An empty log has no entry to read here and is seeded on a later read.
                LastEventLogIndex = logEntries(Math.Max(0, logEntries.Count - 50)).Index ' Start with last 50 entries
            End If

            ' Check from last processed index to current; entry i has record number
            ' logEntries(0).Index + i.
            Dim startIndex As Integer = Math.Max(LastEventLogIndex - logEntries(0).Index, Math.Max(0, logEntries.Count - 100)) ' Don't go back more than 100 entries

            ' The start index is whichever is later: the last processed index or 100 entries back
            ' from the end. For example, on the first read with 500 entries, LastEventLogIndex is
            ' seeded to the record of entry 450, so entries 451..499 are examined. If the log then jumps to 800
            ' entries, reading starts at 700, and entries 500..699 are never looked at.
            For i As Integer = startIndex To logEntries.Count - 1
                Dim logEntry As EventLogEntry = logEntries(i)

                ' An entry is taken only if it lies strictly after the last processed entry, was
                ' logged within five minutes of this read, has instance id 12982 and carries the
                ' [PROGRESS_UPDATE] marker.
                If logEntry.Index > LastEventLogIndex AndAlso
               logEntry.TimeGenerated >= cutoffTime.AddMinutes(-5) AndAlso
               logEntry.InstanceId = EventLog.EventIDs.UPDATE_MESSAGE AndAlso
               logEntry.Message IsNot Nothing AndAlso
               logEntry.Message.Contains("[PROGRESS_UPDATE]") Then

                    Dim progressMessage As EventLog.UpdateProgressEventMessage = ParseProgressMessage(logEntry.Message, logEntry.TimeGenerated)

                    If progressMessage IsNot Nothing Then
                        ' Create a unique ID for this message
                        Dim messageId As String = $"{logEntry.TimeGenerated:yyyyMMddHHmmss}_{i}"

                        ' Ids are built from the entry time and its index and kept for the life of
                        ' the form. An entry seen again at the same index is therefore not
                        ' reported twice.
                        If Not ProcessedMessageIds.Contains(messageId) Then
                            newMessages.Add(progressMessage)
                            ProcessedMessageIds.Add(messageId)
                        End If
                    End If
                End If
            Next

            ' Update last processed index
            If logEntries.Count > 0 Then
                ' The position moves to the current end of the log even when earlier entries were
                ' skipped by the 100-entry limit or the filters.
                LastEventLogIndex = logEntries(logEntries.Count - 1).Index
            End If

            End Using

        Catch ex As Exception
            ' Event log read errors are ignored
        End Try

        ' Save once 
        SaveProcessedPrgMsgIds()

        Return newMessages
    End Function

    ''' <summary>
    ''' Parses a progress message from the event log message text.
    ''' </summary>
    ''' <param name="Message">Event log message text</param>
    ''' <param name="EventTime">When the event was logged</param>
    ''' <returns>Parsed UpdateProgressEventMessage or Nothing if parsing fails</returns>
    Private Function ParseProgressMessage(Message As String, EventTime As DateTime) As EventLog.UpdateProgressEventMessage
        Try
            ' Expected format: "[PROGRESS_UPDATE] ProgramName: Status Download 45% - Text"
            Dim cleanMessage As String = Message.Replace("[PROGRESS_UPDATE]", "").Trim()

            ' Find the colon that separates program name from the rest
            Dim colonIndex As Integer = cleanMessage.IndexOf(":"c)
            ' This rejects text with no colon or with nothing before the colon, since the program
            ' name would be empty. For example, "[PROGRESS_UPDATE] PC JIMS Jury: Downloading 45% -
            ' Text" gives the name "PC JIMS Jury" and the remainder "Downloading 45% - Text".
            If colonIndex <= 0 Then Return Nothing

            Dim programName As String = cleanMessage.Substring(0, colonIndex).Trim()
            Dim remainder As String = cleanMessage.Substring(colonIndex + 1).Trim()

            ' Extract percentage (e.g., "Download 45% - Text" -> 45)
            Dim percentageMatch As Match = Regex.Match(remainder, "(\d+)%")
            Dim progressPercentage As Integer = 0
            If percentageMatch.Success Then
                ' Only the first number followed by % is used. A value too large for Integer fails
                ' TryParse and leaves 0, as does text with no percentage.
                Integer.TryParse(percentageMatch.Groups(1).Value, progressPercentage)
            End If
            Dim versionMatch As Match

            ' Extract version if present (e.g., "Version 1.2.3" -> "1.2.3")
            Dim version As String = ""
            ' Takes the dotted number that follows the word Version. Without it, version stays
            ' empty and the stored version is left unchanged.
            versionMatch = Regex.Match(remainder, "Version\s+([0-9.]+)")
            If versionMatch.Success Then
                version = versionMatch.Groups(1).Value
            End If

            ' Determine status based on message content
            Dim status As EventLog.UpdateProgressEventMessage.ProgressStatus

            ' Contains is ordinal and case-sensitive, and the first test that matches wins.
            ' "Uninstalling" therefore does not match "Installing", while text holding both
            ' "Installing" and "Updating" counts as Installing.
            If remainder.Contains("Installing") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Installing
            ElseIf remainder.Contains("Updating") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Updating
            ElseIf remainder.Contains("Uninstalling") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Uninstalling
            ElseIf remainder.Contains("completed") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Completed
            ElseIf remainder.Contains("failed") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Failed
            ElseIf remainder.Contains("Preparing") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Preparing
            ElseIf remainder.Contains("Downloading") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Downloading
            ElseIf remainder.Contains("Verifying") Then
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Verifying
            Else
                ' Text matching no keyword is treated as an update, so the program is marked busy.
                status = EventLog.UpdateProgressEventMessage.ProgressStatus.Updating
            End If

            ' Create the progress message
            Dim progressMsg As New EventLog.UpdateProgressEventMessage(EventLog.ServiceLogs.ServiceLog) With {
            .ProgramName = programName,
            .ProgressPercentage = progressPercentage,
            .Status = status,
            .Version = version
        }
            ' The event time is kept rather than the parse time, so later age checks measure from
            ' when the entry was logged.
            progressMsg.CreatedTime = EventTime
            progressMsg.MessageText = remainder

            Return progressMsg

        Catch ex As Exception
            ' Unparsable messages are skipped
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Processes new progress messages and updates the UI accordingly.
    ''' Includes state management and version tracking.
    ''' </summary>
    ''' <param name="Messages">List of new progress messages to process</param>
    Private Sub ProcessNewProgressMessages(Messages As List(Of EventLog.UpdateProgressEventMessage))
        Try
            Dim hasUpdates As Boolean = False

            ' Process each message
            For Each message In Messages
                ' Update the corresponding program data
                If UpdateProgramDataFromMessage(message) Then
                    hasUpdates = True
                End If
            Next

            ' Update form status
            If hasUpdates Then
                ' Each matched program has already updated its own row; only the group title and
                ' button caption are refreshed here.
                UpdateFormStatus()
            End If

        Catch ex As Exception
            ' Processing errors are ignored
        End Try
    End Sub


    ''' <summary>
    ''' Updates program data and UI based on a new progress message with proper state management.
    ''' </summary>
    ''' <param name="ProgressMsg">The progress message to process</param>
    ''' <returns>True if the program was found and its data updated</returns>
    Private Function UpdateProgramDataFromMessage(ProgressMsg As EventLog.UpdateProgressEventMessage) As Boolean
        Try

            ' Initialize ProgramData if necessary
            If ProgramData Is Nothing Then
                ' Progress messages can arrive before any tray data. The empty dictionary keeps
                ' the lookups below from failing, and such messages then find no entry.
                ProgramData = New Dictionary(Of GALProgramOption, TrayServiceHost.ProgramInfo)()
            End If

            ' Find the program option that matches this message
            Dim programKey As GALProgramOption = CType(-1, GALProgramOption)

            ' First try direct enum parsing
            If [Enum].TryParse(Of GALProgramOption)(ProgressMsg.ProgramName.Replace(" ", ""), True, programKey) Then
                ' Success - programKey is now set
            Else
                ' Fallback: Search by name in ProgramData
                For Each kvp In ProgramData
                    ' The fallback compares the message name with the display name and with the
                    ' enum name with spaces removed, both ignoring case. The first match wins.
                    If String.Equals(kvp.Value.Name, ProgressMsg.ProgramName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(kvp.Key.ToString(), ProgressMsg.ProgramName.Replace(" ", ""), StringComparison.OrdinalIgnoreCase) Then
                        programKey = kvp.Key
                        Exit For
                    End If
                Next
            End If

            If programKey = -1 Then
                Return False
            End If

            ' Ensure the program exists in our data
            If ProgramData.ContainsKey(programKey) Then
                ' Changes to this value are stored back into ProgramData below, so they take
                ' effect whether ProgramInfo is a structure or a class.
                Dim programInfo As TrayServiceHost.ProgramInfo = ProgramData(programKey)

                ' Set current version before update
                If Not programInfo.IsUpdating AndAlso Not programInfo.IsInstalling Then
                    ' CurrentVersion is captured only when an operation starts, meaning no update
                    ' or install flag is set yet. Later messages that overwrite Version cannot
                    ' replace the pre-operation value, and Failed restores from it.
                    If ProgressMsg.Status = EventLog.UpdateProgressEventMessage.ProgressStatus.Updating OrElse
               ProgressMsg.Status = EventLog.UpdateProgressEventMessage.ProgressStatus.Installing OrElse
               ProgressMsg.Status = EventLog.UpdateProgressEventMessage.ProgressStatus.Preparing Then
                        If Not String.IsNullOrEmpty(programInfo.Version) Then
                            programInfo.CurrentVersion = programInfo.Version
                        End If
                    End If
                End If

                ' Update program info based on progress message
                Select Case ProgressMsg.Status
                    Case EventLog.UpdateProgressEventMessage.ProgressStatus.Installing
                        programInfo.IsInstalling = True
                        programInfo.IsUpdating = False
                        programInfo.IsUninstalling = False

                    ' Preparing, Downloading and Verifying all count as updating, so the UI shows
                    ' them the same way as Updating.
                    Case EventLog.UpdateProgressEventMessage.ProgressStatus.Updating,
             EventLog.UpdateProgressEventMessage.ProgressStatus.Preparing,
             EventLog.UpdateProgressEventMessage.ProgressStatus.Downloading,
             EventLog.UpdateProgressEventMessage.ProgressStatus.Verifying
                        programInfo.IsUpdating = True
                        programInfo.IsInstalling = False
                        programInfo.IsUninstalling = False

                    Case EventLog.UpdateProgressEventMessage.ProgressStatus.Uninstalling
                        programInfo.IsUpdating = False
                        programInfo.IsInstalling = False
                        programInfo.IsUninstalling = True

                    Case EventLog.UpdateProgressEventMessage.ProgressStatus.Completed
                        ' Operation completed - clear all states
                        programInfo.IsUpdating = False
                        programInfo.IsInstalling = False
                        programInfo.IsUninstalling = False
                        programInfo.ProgressPercentage = 100

                        ' Version information handling
                        If Not String.IsNullOrEmpty(ProgressMsg.Version) Then
                            programInfo.CurrentVersion = ProgressMsg.Version
                            programInfo.Version = ProgressMsg.Version
                        End If

                    Case EventLog.UpdateProgressEventMessage.ProgressStatus.Failed
                        ' Operation failed
                        programInfo.IsUpdating = False
                        programInfo.IsInstalling = False
                        programInfo.IsUninstalling = False
                        ' Restore the version from before the operation
                        If Not String.IsNullOrEmpty(programInfo.CurrentVersion) Then
                            ' Puts back the version recorded when the operation began. If none was
                            ' recorded, Version keeps whatever it holds.
                            programInfo.Version = programInfo.CurrentVersion
                        End If
                End Select

                ' Update progress percentage; a completed operation keeps the 100 set above
                If ProgressMsg.Status <> EventLog.UpdateProgressEventMessage.ProgressStatus.Completed Then programInfo.ProgressPercentage = ProgressMsg.ProgressPercentage
                ' The event time, not the time of reading, feeds the five-minute "Up to date"
                ' window in UpdateProgramUI.
                programInfo.LastUpdateTime = ProgressMsg.CreatedTime

                ' Update version information if provided
                If Not String.IsNullOrWhiteSpace(ProgressMsg.Version) Then
                    programInfo.Version = ProgressMsg.Version
                End If
                ' Store updated info back
                ProgramData(programKey) = programInfo

                ' Update UI for this program
                UpdateProgramUI(programKey, programInfo)

                Return True
            Else
                ' Messages for programs that are not already in ProgramData are dropped; no entry
                ' is created for them.
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Timer event handler to check for new progress messages from the event log.
    ''' </summary>
    Private Sub tmrEventChecker_Tick(sender As Object, e As EventArgs) Handles tmrEventChecker.Tick
        Try
            CheckForNewProgressMessages()
        Catch ex As Exception
            ' Errors during periodic checks are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Handles the VisibleChanged event to control monitoring when dialog shows/hides.
    ''' </summary>
    Private Sub frmProgress_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Try
            If Me.Visible Then
                ' Start monitoring when shown
                tmrEventChecker.Enabled = True
                ' Checks at once so the first display does not wait a full interval for progress.
                CheckForNewProgressMessages() ' Check immediately
            Else
                ' Stop monitoring when hidden
                tmrEventChecker.Enabled = False
            End If
        Catch ex As Exception
            ' Visibility change errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Form load event - initialize with current data.
    ''' </summary>
    Private Sub frmProgress_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Load previously processed progress message ids
            LoadProcessedPrgMsgIds()

            ' Initialize with current data if available
            If TrayHost IsNot Nothing Then
                ' If no TrayHost has been set before Load, the rows keep their designer text until
                ' UpdateProgress is called.
                Dim data = TrayHost.GetInstalledPrograms()
                If data IsNot Nothing Then
                    UpdateProgress(data)
                End If
            End If

        Catch ex As Exception
            ' Load errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Handles continue button click.
    ''' </summary>
    Private Sub btnContinueInstall_Click(sender As Object, e As EventArgs) Handles btnContinueInstall.Click
        Try
            ' Hiding keeps all state; VisibleChanged then stops the timer.
            Me.Hide()
        Catch ex As Exception
            ' Errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Form closing event to hide instead of close.
    ''' </summary>
    Private Sub frmProgress_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Hide instead of closing to preserve data
        Try
            ' Only the user's close of this window is turned into a hide; the application's exit
            ' closes it. The form stays alive, so ProgramData, the processed ids and the event log
            ' position carry over to the next time it is shown.
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Me.Hide()
            End If
        Catch ex As Exception
            ' Errors are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Override SetVisibleCore to control when the form can be shown.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        ' Only allow visibility if initialized
        MyBase.SetVisibleCore(value AndAlso IsInitialized)
    End Sub
End Class
