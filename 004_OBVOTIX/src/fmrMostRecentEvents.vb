' Shows a window listing install, update and uninstall activity from the last 30 days, read from
' the service's event log. Loading runs InitializeEventLogger, then LoadRecentEvents, then
' PopulateGrid and UpdateFormTitle. LoadRecentEvents turns each log entry into an EventDisplayItem
' through either the IsProgressEvent/ProcessProgressEvent pair or the
' IsNotificationEvent/ProcessNotificationEvent pair. Every stage shares the recentEvents list and
' currentViewMode, so the grid, title, count and export all reflect the last load under the last
' view mode. An empty result shows a message box and closes the form instead of filling the grid,
' and the logger is disposed when the form closes.
Option Strict On

Public Class fmrMostRecentEvents
    ''' <summary>
    ''' MajorEventsOnly keeps only items whose IsMajorEvent is True, while AllEvents keeps every
    ''' item with a non-empty description.
    ''' </summary>
    Public Enum ViewMode
        AllEvents = 0
        MajorEventsOnly = 1
    End Enum

    ''' <summary>
    ''' One row of the view, built from one log entry. EventTime and EventDescription are what the
    ''' grid and the export file show, and IsMajorEvent decides whether the item survives under
    ''' MajorEventsOnly.
    ''' </summary>
    Private Structure EventDisplayItem
        Public Property EventTime As Date
        Public Property EventDescription As String
        Public Property EventType As String
        Public Property ProgramName As String
        Public Property IsMajorEvent As Boolean
    End Structure

    ''' <summary>
    ''' Stays Nothing if construction fails or after the form has closed, and in either case
    ''' LoadRecentEvents yields an empty list.
    ''' </summary>
    Private eventLogger As OBVOTIX.EventLog.OBVOTIXEventLogger
    ''' <summary>
    ''' Rebuilt by every LoadRecentEvents call and holds at most 100 items, ordered newest first.
    ''' </summary>
    Private recentEvents As List(Of EventDisplayItem)
    Private currentViewMode As ViewMode

    Public Sub New()
        InitializeComponent()
        Me.recentEvents = New List(Of EventDisplayItem)
        Me.eventLogger = Nothing
        Me.currentViewMode = ViewMode.AllEvents
    End Sub

    ''' <summary>
    ''' Lets a caller pick the view before the form is shown. The Load handler reads
    ''' currentViewMode, so the chosen mode applies to the very first load.
    ''' </summary>
    Public Sub New(ByVal viewMode As ViewMode)
        InitializeComponent()
        Me.recentEvents = New List(Of EventDisplayItem)
        Me.eventLogger = Nothing
        Me.currentViewMode = viewMode
    End Sub

    Private Sub fmrMostRecentEvents_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            InitializeEventLogger()
            LoadRecentEvents()

            ' An empty list covers both a log with no matching entries and a logger that failed to
            ' open. ShowNoEventsMessage then closes the form, so the grid is never filled.
            If Me.recentEvents.Count = 0 Then
                ShowNoEventsMessage()
                Return
            End If

            PopulateGrid()
            UpdateFormTitle()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnContinueInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinueInstall.Click
        Try
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Releases the logger and clears the field, so a later RefreshEvents on this instance finds no
    ''' logger and reports no events.
    ''' </summary>
    Private Sub fmrMostRecentEvents_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If Me.eventLogger IsNot Nothing Then
                Me.eventLogger.Dispose()
                Me.eventLogger = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Before the window handle exists, only the mode is stored and the Load handler applies it.
    ''' Once the handle exists, the list is reloaded at once under the new mode. Unlike
    ''' RefreshEvents, this method does not catch exceptions.
    ''' </summary>
    Public Sub SetViewMode(ByVal viewMode As ViewMode)
        Me.currentViewMode = viewMode
        If Me.IsHandleCreated Then
            LoadRecentEvents()

            If Me.recentEvents.Count = 0 Then
                ShowNoEventsMessage()
                Return
            End If

            PopulateGrid()
            UpdateFormTitle()
        End If
    End Sub

    ''' <summary>
    ''' Re-reads the log under the current mode, so entries written since the last load are picked
    ''' up.
    ''' </summary>
    Public Sub RefreshEvents()
        Try
            LoadRecentEvents()

            If Me.recentEvents.Count = 0 Then
                ShowNoEventsMessage()
                Return
            End If

            PopulateGrid()
            UpdateFormTitle()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reports the size of the last loaded list, which is already filtered and capped, not the
    ''' number of entries in the log.
    ''' </summary>
    Public Function GetEventCount() As Integer
        Try
            Return Me.recentEvents.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the currently loaded list as plain text without re-reading the log. The file is
    ''' opened before the Try, so an invalid or unwritable path throws to the caller.
    ''' </summary>
    Public Sub ExportToFile(ByVal filePath As String)
        Dim writer As New System.IO.StreamWriter(filePath)

        Try
            Dim viewModeText As String = If(Me.currentViewMode = ViewMode.MajorEventsOnly, "Major Events", "All Events")
            writer.WriteLine($"OBVOTIX Recent Events Export ({viewModeText}) - Generated on {Now:yyyy-MM-dd HH:mm:ss}")
            writer.WriteLine(String.Empty)
            writer.WriteLine($"{"Date & Time",-20} | {"Event Description"}")
            writer.WriteLine(New String("-"c, 80))

            For Each eventItem As EventDisplayItem In Me.recentEvents
                ' The -20 alignment pads the 19-character timestamp to 20 characters, so the bar
                ' lines up under the header's Date & Time label, which is padded the same way.
                writer.WriteLine($"{eventItem.EventTime,-20:yyyy-MM-dd HH:mm:ss} | {eventItem.EventDescription}")
            Next

            writer.Close()
        Catch ex As Exception
            ' Closes the file when a write fails, and the exception is not passed on to the
            ' caller.
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' If the logger cannot be opened, the field stays Nothing and the form falls through to the
    ''' no-events message.
    ''' </summary>
    Private Sub InitializeEventLogger()
        Try
            Me.eventLogger = New OBVOTIX.EventLog.OBVOTIXEventLogger(OBVOTIX.EventLog.ServiceLogs.OBVOTIXService, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every PopulateGrid call, so these settings are simply reapplied each time. With
    ''' AutoGenerateColumns off, only the designer columns MREVN and DT appear, bound by
    ''' DataPropertyName to the property names of PopulateGrid's anonymous objects. Fill weights of
    ''' 70 and 30 give the description column 70 percent of the width.
    ''' </summary>
    Private Sub ConfigureGrid()
        Try
            Me.grd.AutoGenerateColumns = False
            Me.grd.AllowUserToAddRows = False
            Me.grd.AllowUserToDeleteRows = False
            Me.grd.ReadOnly = True
            Me.grd.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            Me.grd.MultiSelect = False

            Me.MREVN.HeaderText = "Event Description"
            Me.MREVN.DataPropertyName = "EventDescription"
            Me.MREVN.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.MREVN.FillWeight = 70

            Me.DT.HeaderText = "Date & Time"
            Me.DT.DataPropertyName = "EventTime"
            Me.DT.DefaultCellStyle.Format = "yyyy-MM-dd HH:mm:ss"
            Me.DT.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            Me.DT.FillWeight = 30
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ShowNoEventsMessage()
        Try
            ' The message names the active filter, so the user can tell an empty major-events view
            ' from an empty log.
            Dim eventTypeText As String = If(Me.currentViewMode = ViewMode.MajorEventsOnly, "major events (installations, updates, uninstallations)", "events")
            MessageBox.Show($"No {eventTypeText} found in the recent history.",
                            "No Events Found",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            ' Closing here ends the form whichever caller reached it: Load, SetViewMode or
            ' RefreshEvents.
            Me.Close()
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub

    Private Sub UpdateFormTitle()
        Try
            Dim viewModeText As String = If(Me.currentViewMode = ViewMode.MajorEventsOnly, "Major Events", "All Events")
            Me.Text = $"Contoso Partners - Most Recent {viewModeText} ({Me.recentEvents.Count} events)"
        Catch ex As Exception
            Me.Text = "Contoso Partners - Most Recent Events"
        End Try
    End Sub

    ''' <summary>
    ''' Scans entries from the highest index down, skips any older than 30 days, and routes each
    ''' remaining entry by kind. A progress or notification item is kept when its description is
    ''' non-empty and, under MajorEventsOnly, when IsMajorEvent is set. Entries of any other kind
    ''' are ignored.
    ''' </summary>
    Private Sub LoadRecentEvents()
        Try
            Me.recentEvents.Clear()

            If Me.eventLogger Is Nothing Then
                Return
            End If

            '// Get entries from the last 30 days
            Dim cutoffDate As Date = Now.AddDays(-30)
            Dim entries As System.Diagnostics.EventLogEntryCollection = Me.eventLogger.Entries

            '// Process entries from newest to oldest
            For i As Integer = entries.Count - 1 To 0 Step -1
                Try
                    Dim entry As System.Diagnostics.EventLogEntry = entries(i)

                    '// Skip entries older than cutoff date
                    If entry.TimeGenerated < cutoffDate Then
                        ' Uses Continue rather than Exit, so old entries are skipped but the scan
                        ' still goes on through the remaining indices.
                        Continue For
                    End If

                    '// Handle progress events from UpdateProgressEventMessage
                    If IsProgressEvent(entry) Then
                        Dim eventItem As EventDisplayItem = ProcessProgressEvent(entry)
                        If Not String.IsNullOrEmpty(eventItem.EventDescription) AndAlso
                           (Me.currentViewMode = ViewMode.AllEvents OrElse (Me.currentViewMode = ViewMode.MajorEventsOnly AndAlso eventItem.IsMajorEvent)) Then
                            Me.recentEvents.Add(eventItem)
                        End If
                    ElseIf IsNotificationEvent(entry) Then
                        '// Handle other informational events (non-progress)
                        Dim eventItem As EventDisplayItem = ProcessNotificationEvent(entry)
                        If Not String.IsNullOrEmpty(eventItem.EventDescription) Then
                            If Me.currentViewMode = ViewMode.AllEvents OrElse (Me.currentViewMode = ViewMode.MajorEventsOnly AndAlso eventItem.IsMajorEvent) Then
                                Me.recentEvents.Add(eventItem)
                            End If
                        End If
                    End If

                    '// Stop after collecting reasonable number of events
                    If Me.recentEvents.Count >= 100 Then
                        ' The cap counts kept items, not scanned entries. For example, if every
                        ' fifth recent entry is kept, the loop stops after 500 entries have been
                        ' scanned, once 100 items are kept.
                        Exit For
                    End If

                Catch ex As Exception
                    ' A failure while reading or converting one entry skips only that entry.
                    Continue For
                End Try
            Next

            '// Sort by date descending
            Me.recentEvents = Me.recentEvents.OrderByDescending(Function(e) e.EventTime).ToList()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Projects each item onto an anonymous object carrying only EventDescription and EventTime,
    ''' the two names the columns bind to. Row order follows the list, newest first.
    ''' </summary>
    Private Sub PopulateGrid()
        Try
            ConfigureGrid()

            '// Create a list of anonymous objects
            Dim gridData As New List(Of Object)

            For Each eventItem As EventDisplayItem In Me.recentEvents
                gridData.Add(New With {
                    .EventDescription = eventItem.EventDescription,
                    .EventTime = eventItem.EventTime
                })
            Next

            '// Use DataSource for binding
            Me.grd.DataSource = gridData

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True only for entries with the update-message event ID whose text contains the
    ''' [PROGRESS_UPDATE] marker, and the marker check is case-sensitive.
    ''' </summary>
    Private Function IsProgressEvent(ByVal entry As System.Diagnostics.EventLogEntry) As Boolean
        Try
            Return entry.InstanceId = OBVOTIX.EventLog.EventIDs.UPDATE_MESSAGE AndAlso
                   entry.Message IsNot Nothing AndAlso entry.Message.Contains("[PROGRESS_UPDATE]")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires the same event ID without the marker, and the lowercased text must contain install,
    ''' update, uninstall, completed or failed. ProcessNotificationEvent blanks descriptions using
    ''' those same words, so an entry that passes here keeps its description.
    ''' </summary>
    Private Function IsNotificationEvent(ByVal entry As System.Diagnostics.EventLogEntry) As Boolean
        Try
            Return entry.InstanceId = OBVOTIX.EventLog.EventIDs.UPDATE_MESSAGE AndAlso
                   entry.Message IsNot Nothing AndAlso
                   Not entry.Message.Contains("[PROGRESS_UPDATE]") AndAlso
                   (entry.Message.ToLower().Contains("install") OrElse entry.Message.ToLower().Contains("update") OrElse entry.Message.ToLower().Contains("uninstall") OrElse entry.Message.ToLower().Contains("completed") OrElse entry.Message.ToLower().Contains("failed"))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the display text from the parsed status. Installing, Updating and Uninstalling count
    ''' as major only at exactly 100 percent: Updating at 100 gives "Successfully updated X" and is
    ''' major, while 99 gives "Updating X - 99% complete" and is hidden under MajorEventsOnly.
    ''' Completed and Failed are always major, and the remaining statuses never are.
    ''' </summary>
    Private Function ProcessProgressEvent(ByVal entry As System.Diagnostics.EventLogEntry) As EventDisplayItem
        Dim eventItem As New EventDisplayItem()

        Try
            eventItem.EventTime = entry.TimeGenerated
            eventItem.EventType = "Progress"
            eventItem.IsMajorEvent = False

            '// Parse the UpdateProgressEventMessage
            Dim progressMsg As OBVOTIX.EventLog.UpdateProgressEventMessage = OBVOTIX.EventLog.UpdateProgressEventMessage.ParseProgressMessage(OBVOTIX.EventLog.ServiceLogs.OBVOTIXService, entry.Message, entry.TimeGenerated)

            If progressMsg IsNot Nothing Then
                With progressMsg
                    eventItem.ProgramName = .ProgramName

                    '// Set the description based on the status
                    Select Case .Status
                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Installing
                            If .ProgressPercentage = 100 Then
                                eventItem.EventDescription = $"Successfully installed {.ProgramName}"
                                eventItem.IsMajorEvent = True
                            Else
                                eventItem.EventDescription = $"Installing {.ProgramName} - {.ProgressPercentage}% complete"
                            End If

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Updating
                            If .ProgressPercentage = 100 Then
                                eventItem.EventDescription = $"Successfully updated {.ProgramName}"
                                eventItem.IsMajorEvent = True
                            Else
                                eventItem.EventDescription = $"Updating {.ProgramName} - {.ProgressPercentage}% complete"
                            End If

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Uninstalling
                            If .ProgressPercentage = 100 Then
                                eventItem.EventDescription = $"Successfully uninstalled {.ProgramName}"
                                eventItem.IsMajorEvent = True
                            Else
                                eventItem.EventDescription = $"Uninstalling {.ProgramName} - {.ProgressPercentage}% complete"
                            End If

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Completed
                            eventItem.EventDescription = $"Operation completed for {.ProgramName}"
                            eventItem.IsMajorEvent = True

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Failed
                            eventItem.EventDescription = $"Operation failed for {.ProgramName}"
                            eventItem.IsMajorEvent = True

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Preparing
                            eventItem.EventDescription = $"Preparing {.ProgramName}"

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Downloading
                            eventItem.EventDescription = $"Downloading {.ProgramName} - {.ProgressPercentage}% complete"

                        Case OBVOTIX.EventLog.UpdateProgressEventMessage.ProgressStatus.Verifying
                            eventItem.EventDescription = $"Verifying {.ProgramName} - {.ProgressPercentage}% complete"

                        Case Else
                            ' If MessageText is empty and there is no version, the description
                            ' stays empty and LoadRecentEvents drops the item.
                            eventItem.EventDescription = .MessageText
                    End Select

                    '// Add version info if available
                    If Not String.IsNullOrWhiteSpace(.Version) Then
                        ' The version is appended after the status text, for example "Successfully
                        ' installed X (Version 2.1)".
                        eventItem.EventDescription &= $" (Version {.Version})"
                    End If
                End With
            Else
                '// Fallback if parsing fails
                eventItem.EventDescription = entry.Message.Replace("[PROGRESS_UPDATE] ", "")
                ' When parsing returns Nothing, the raw message with the "[PROGRESS_UPDATE] "
                ' marker and its trailing space removed is shown instead. This fallback item is
                ' not major, so it appears only under AllEvents.
                eventItem.ProgramName = "Unknown"
            End If

        Catch ex As Exception
            '// Handle parsing errors
            eventItem.EventDescription = $"Error processing progress event: {ex.Message}"
            ' The error text is non-empty and the item is non-major, so a failed conversion still
            ' shows as a row under AllEvents.
            eventItem.EventType = "Error"
            eventItem.ProgramName = "Unknown"
            eventItem.IsMajorEvent = False
        End Try

        Return eventItem
    End Function

    ''' <summary>
    ''' Uses the whole log message as the description. Text before the first colon becomes
    ''' ProgramName, so "AppX: update completed" gives AppX, and a message without a colon gets
    ''' System.
    ''' </summary>
    Private Function ProcessNotificationEvent(ByVal entry As System.Diagnostics.EventLogEntry) As EventDisplayItem
        Dim eventItem As New EventDisplayItem()

        Try
            eventItem.EventTime = entry.TimeGenerated
            eventItem.EventType = "Notification"
            eventItem.IsMajorEvent = False

            '// For other informational events, show the full message
            Dim message As String = entry.Message

            '// Try to extract program name if the message follows a pattern
            If message.Contains(":") Then
                Dim parts As String() = message.Split(":"c)
                If parts.Length >= 2 Then
                    eventItem.ProgramName = parts(0).Trim()
                    eventItem.EventDescription = message
                Else
                    eventItem.ProgramName = "System"
                    eventItem.EventDescription = message
                End If
            Else
                eventItem.ProgramName = "System"
                eventItem.EventDescription = message
            End If

            '// Check if this is a major event
            If message.ToLower().Contains("completed") OrElse
               message.ToLower().Contains("installed") OrElse
               message.ToLower().Contains("updated") OrElse
               message.ToLower().Contains("uninstalled") OrElse
               message.ToLower().Contains("failed") Then
                ' Past-tense words make an item major: "update failed" counts as major, while
                ' "update started" appears only under AllEvents.
                eventItem.IsMajorEvent = True
            End If

            '// Check if this is install/update/uninstall related
            If Not message.ToLower().Contains("install") AndAlso
               Not message.ToLower().Contains("update") AndAlso
               Not message.ToLower().Contains("uninstall") AndAlso
               Not message.ToLower().Contains("completed") AndAlso
               Not message.ToLower().Contains("failed") Then
                '// Skip this event - don't add to list
                eventItem.EventDescription = ""
            End If

        Catch ex As Exception
            '// Handle processing errors
            eventItem.EventDescription = $"Error processing notification: {ex.Message}"
            ' As with progress entries, a conversion error becomes a visible non-major row rather
            ' than being dropped.
            eventItem.EventType = "Error"
            eventItem.ProgramName = "Unknown"
            eventItem.IsMajorEvent = False
        End Try

        Return eventItem
    End Function

End Class
