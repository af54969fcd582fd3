' Coordinates one shared user acknowledgement for updates among several processes through a small
' XML state file that each process reloads and saves. A caller asks RequestUserAcknowledgement,
' which reuses a recorded answer while it is under 15 minutes old, waits for another process
' already asking, or itself sends a request to the Windows Event Log and polls that log for the
' matching response. The shared singleton, guarded by one lock, is replaced by a fresh load from
' the file before each decision, and SaveState writes it back after each change.
' CleanupExpiredProcesses resets the process list and in-progress flag once the last answer has
' expired.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Diagnostics

Public Class UpdateAcknowledgementSynchronizer
    Inherits XmlSerializableBase

    ''' <summary>
    ''' Name of the state file given to the base class, which all processes use to share state.
    ''' </summary>
    Private Const SynchronizerFilename As String = "updack_sync.xml"
    ''' <summary>
    ''' Age limit of a recorded answer: an answer at 10:00 still counts at 10:14:59 (14.98 minutes)
    ''' but not at 10:15:00, since 15 is not under 15.
    ''' </summary>
    Private Const AcknowledgementValidityMinutes As Integer = 15

    ' Singleton instance and lock object
    Private Shared PropertyVarSyncLock As Object = New Object()
    ''' <summary>
    ''' Lazily created, and replaced wholesale whenever state is reloaded from the file, so unsaved
    ''' in-memory changes are dropped at that point.
    ''' </summary>
    Private Shared PropertyVarInstance As UpdateAcknowledgementSynchronizer

    ' Synchronized state
    Private PropertyVarLastAcknowledgementTime As DateTime?
    Private PropertyVarLastUserResponse As Boolean
    Private PropertyVarLastRequestMessageId As String
    ''' <summary>
    ''' Set and saved before the user is asked, so other processes that reload the file see a
    ''' request already running and wait for it.
    ''' </summary>
    Private PropertyVarIsAcknowledgementInProgress As Boolean
    ''' <summary>
    ''' Process ids held without duplicates; additions and removals reach the file only when a later
    ''' SaveState runs.
    ''' </summary>
    Private PropertyVarActiveProcessIds As List(Of String) = New List(Of String)

    Public Property LastAcknowledgementTime As DateTime?
        Get
            Return PropertyVarLastAcknowledgementTime
        End Get
        Set(value As DateTime?)
            PropertyVarLastAcknowledgementTime = value
        End Set
    End Property

    Public Property LastUserResponse As Boolean
        Get
            Return PropertyVarLastUserResponse
        End Get
        Set(value As Boolean)
            PropertyVarLastUserResponse = value
        End Set
    End Property

    Public Property LastRequestMessageId As String
        Get
            Return PropertyVarLastRequestMessageId
        End Get
        Set(value As String)
            PropertyVarLastRequestMessageId = value
        End Set
    End Property

    Public Property IsAcknowledgementInProgress As Boolean
        Get
            Return PropertyVarIsAcknowledgementInProgress
        End Get
        Set(value As Boolean)
            PropertyVarIsAcknowledgementInProgress = value
        End Set
    End Property

    Public Property ActiveProcessIds As List(Of String)
        Get
            Return PropertyVarActiveProcessIds
        End Get
        Set(value As List(Of String))
            PropertyVarActiveProcessIds = value
        End Set
    End Property

    Private Shared ReadOnly Property SyncLockObject As Object
        Get
            Return PropertyVarSyncLock
        End Get
    End Property

    Public Shared ReadOnly Property Instance() As UpdateAcknowledgementSynchronizer
        Get
            ' Loaded from the file on first use. RequestUserAcknowledgement and
            ' CleanupExpiredProcesses load it again, so state saved by other processes is seen.
            SyncLock SyncLockObject
                If PropertyVarInstance Is Nothing Then
                    PropertyVarInstance = LoadOrCreateInstance()
                End If
                Return PropertyVarInstance
            End SyncLock
        End Get
    End Property

    ' Private constructor for singleton
    Private Sub New()
        MyBase.New(SynchronizerFilename)
    End Sub

    ' Protected constructor for serialization
    Protected Sub New(fileName As String)
        MyBase.New(fileName)
    End Sub

    Private Shared Function LoadOrCreateInstance() As UpdateAcknowledgementSynchronizer
        ' A missing or unreadable file gives a default instance with no answer time, so the first
        ' check always asks the user.
        Dim instance As UpdateAcknowledgementSynchronizer = ReadFromFile(Of UpdateAcknowledgementSynchronizer)(SynchronizerFilename)
        If instance Is Nothing Then
            instance = New UpdateAcknowledgementSynchronizer()
        End If
        Return instance
    End Function

    ''' <summary>
    ''' Counts as required when no answer was ever recorded or the last one is 15 minutes old or
    ''' more; it also adds the caller's id to the in-memory list.
    ''' </summary>
    Public Shared Function IsAcknowledgementRequired(processId As String, operation As String) As Boolean
        SyncLock SyncLockObject
            With Instance
                .RegisterActiveProcess(processId)
                If Not .LastAcknowledgementTime.HasValue Then
                    Return True
                End If
                ' Example: last answer at 09:50, now 10:06, gives 16 minutes, which is at least
                ' 15, so a new acknowledgement is needed.
                Dim timeSinceLastAck As TimeSpan = Now - .LastAcknowledgementTime.Value
                If timeSinceLastAck.TotalMinutes >= AcknowledgementValidityMinutes Then
                    Return True
                End If
                Return False
            End With
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the user's answer, reused, awaited from another process, or newly requested; any
    ''' failure or timeout yields False.
    ''' </summary>
    Public Shared Function RequestUserAcknowledgement(processId As String, operation As String, galProgram As String, version As String) As Boolean
        SyncLock SyncLockObject
            ' Reloads so an answer or in-progress flag saved by another process since the last
            ' load is taken into account.
            PropertyVarInstance = LoadOrCreateInstance()
            With Instance
                If Not IsAcknowledgementRequired(processId, operation) Then
                    ' A still-valid answer is returned as is, whether it was acceptance or
                    ' refusal.
                    Return .LastUserResponse
                End If

                ' Wait when another process is already handling acknowledgement. A flag with no
                ' answer ever recorded may be left by a process killed while asking, which
                ' cleanup never clears, so this process asks instead.
                If .IsAcknowledgementInProgress AndAlso .LastAcknowledgementTime.HasValue Then
                    ' The lock is still held here; Monitor locks are reentrant, so the waiting
                    ' method's own SyncLock does not block this thread.
                    Return WaitForAcknowledgementResponse(processId)
                End If

                ' Start acknowledgement process
                .IsAcknowledgementInProgress = True
                ' Must be written before the request goes out, or another process could start a
                ' second request at the same time.
                .SaveState()

                Try
                    ' Request user acknowledgement
                    Dim requestMessageId As String = Guid.NewGuid().ToString()
                    Dim userResponse As Boolean = ShowAcknowledgementRequest(requestMessageId, operation, galProgram, version)

                    ' Save res to repository
                    .LastAcknowledgementTime = Now
                    .LastUserResponse = userResponse
                    .LastRequestMessageId = requestMessageId
                    .IsAcknowledgementInProgress = False
                    .SaveState()
                    Return userResponse
                Catch ex As Exception
                    ' Reset the in-progress flag on failure
                    .IsAcknowledgementInProgress = False
                    ' The answer time is left untouched, so the next call asks again instead of
                    ' reusing a failed result.
                    .SaveState()
                    Return False
                End Try
            End With
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls the shared file once a second for up to 180 seconds until the other process clears the
    ''' in-progress flag.
    ''' </summary>
    Private Shared Function WaitForAcknowledgementResponse(processId As String) As Boolean
        Dim waitTimeMs As Integer = 0
        Const maxWaitTimeMs As Integer = 180000 ' 3 min timeout

        ' Counts only the sleep time, so file reads make the real wait slightly longer than three
        ' minutes.
        While waitTimeMs < maxWaitTimeMs
            Threading.Thread.Sleep(1000)
            waitTimeMs += 1000

            ' Trong chế độ đồng bộ, tải lại trạng thái mới nhất từ file
            Dim syncUpdate As UpdateAcknowledgementSynchronizer
            SyncLock SyncLockObject
                syncUpdate = LoadOrCreateInstance()
                If Not syncUpdate.IsAcknowledgementInProgress Then
                    ' Response arrived; keep it as this process's state too
                    PropertyVarInstance = syncUpdate
                    Return syncUpdate.LastUserResponse
                End If
            End SyncLock
        End While

        ' Timeout occurred waiting for response
        Return False
    End Function

    ''' <summary>
    ''' Sends a request whose UniqueId is the given id, then reads the JUS log every 5 seconds for
    ''' about three minutes, looking for a response tied to that id.
    ''' </summary>
    Private Shared Function ShowAcknowledgementRequest(requestMessageId As String,
                                               operation As String,
                                               galProgram As String,
                                               version As String) As Boolean

        ' Entries older than this moment cannot belong to this request and end each scan.
        Dim startTime As DateTime = Now

        ' Put the acknowledgement request into the Windows Event Log
        Dim eventMsg As New OBVOTIX.EventLog.UpdateAcknowledgementEventMessage(OBVOTIX.EventLog.ServiceLogs.JUS, OBVOTIX.EventLog.UpdateAcknowledgementEventMessage.AcknowledgementEventMessageTypes.AcknowledgementRequest) With {
            .UniqueId = requestMessageId
        }
        eventMsg.Send()

        ' Wait for the response from counterpart
        Dim timeoutWatch As Stopwatch = Stopwatch.StartNew()
        ' With a 5-second pause between scans, this gives roughly 36 reads of the log before False
        ' is returned.
        While timeoutWatch.Elapsed.TotalMinutes < 3
            ' Poll Windows Event Log for response
            Using eventLogger As New OBVOTIX.EventLog.OBVOTIXEventLogger(OBVOTIX.EventLog.ServiceLogs.JUS, False)
                Dim entries As EventLogEntryCollection = eventLogger.Entries
                ' Walks from the newest entry backwards, so the scan can stop at the first entry
                ' written before the request.
                For i As Integer = entries.Count - 1 To 0 Step -1
                    Dim entry As EventLogEntry = entries(i)

                    ' Skip old entries
                    If entry.TimeGenerated < startTime Then
                        Exit For
                    End If

                    Dim message As OBVOTIX.EventLog.UpdateAcknowledgementEventMessage =
                        OBVOTIX.EventLog.UpdateAcknowledgementEventMessage.ParseFromEventMessage(OBVOTIX.EventLog.ServiceLogs.JUS, entry.Message)

                    ' A response counts only if it parses, is not expired, is an acknowledgement
                    ' response, and names this request's id; the answer is acceptance only when
                    ' the user accepted and no timeout was flagged.
                    If message IsNot Nothing AndAlso
                       Not message.IsExpired() AndAlso
                       message.MessageType = "ACKNOWLEDGEMENT_RESPONSE" AndAlso
                       message.RequestMessageID = eventMsg.UniqueId Then

                        ' Return the user's acknowledgement answer
                        Return message.UserAccepted AndAlso Not message.TimeoutOccurred
                    End If
                Next
            End Using

            ' Check every 5 seconds
            Threading.Thread.Sleep(5000)
        End While
        ' No response within the timeout
        Return False
    End Function

    ''' <summary>
    ''' Works on a fresh load and changes the file only when a recorded answer has reached 15
    ''' minutes; with no answer ever recorded it does nothing.
    ''' </summary>
    Public Shared Sub CleanupExpiredProcesses()
        SyncLock SyncLockObject
            PropertyVarInstance = LoadOrCreateInstance()
            With Instance
                If .LastAcknowledgementTime.HasValue Then
                    Dim timeSinceLastAck As TimeSpan = Now - .LastAcknowledgementTime.Value
                    ' Clearing the flag here lets the next requester ask the user instead of
                    ' waiting on a stale request.
                    If timeSinceLastAck.TotalMinutes >= AcknowledgementValidityMinutes Then
                        ' Xóa danh sách Process IDs
                        .ActiveProcessIds.Clear()
                        .IsAcknowledgementInProgress = False
                        .SaveState()
                    End If
                End If
            End With
        End SyncLock
    End Sub

    ''' <summary>
    ''' Contains check keeps each id at most once, so one Remove call fully unregisters it.
    ''' </summary>
    Public Sub RegisterActiveProcess(processId As String)
        If Not PropertyVarActiveProcessIds.Contains(processId) Then
            PropertyVarActiveProcessIds.Add(processId)
        End If
    End Sub

    Public Sub UnregisterActiveProcess(processId As String)
        ' Does nothing when the id is absent.
        PropertyVarActiveProcessIds.Remove(processId)
    End Sub

    Public Sub SaveState()
        ' Writes this instance's public properties to the shared file through the base class;
        ' callers must invoke it for other processes to see changes.
        WriteToFile()
    End Sub

    ''' <summary>
    ''' Same 15-minute rule as IsAcknowledgementRequired, inverted, but without registering a
    ''' process or reloading the file.
    ''' </summary>
    Public Function IsLastAcknowledgementValid() As Boolean
        If Not PropertyVarLastAcknowledgementTime.HasValue Then
            Return False
        End If

        Dim timeSinceLastAck As TimeSpan = Now - PropertyVarLastAcknowledgementTime.Value
        Return timeSinceLastAck.TotalMinutes < AcknowledgementValidityMinutes
    End Function
End Class
