Imports System.Net
Imports System.Threading
Imports OBVOTIX.Galque

''' <summary>
''' The service's heartbeat: while running, posts the client's status to the update server every
''' interval (an UpdateServiceHealthReport to GALAppPublisher) and deletes the one before it, so
''' the server holds the latest heartbeat only.
''' </summary>
Public Class UpdateServiceStatusBeacon

    Private ReadOnly ClientID As String
    Private ReadOnly IntervalMilliseconds As Integer
    Private ReadOnly Status As New List(Of KeyValuePair(Of String, String))
    Private ReadOnly BeaconLock As New Object()
    Private HeartbeatTimer As Timer
    Private LastHeartbeatId As String

    Public Sub New(ClientID As String, IntervalMilliseconds As Integer, Version As String, OSName As String, OSVersion As String, OSArchitecture As String, ClientName As String, LoggedInUser As String, LocalIp As String, ComputerName As String)
        Me.ClientID = ClientID
        Me.IntervalMilliseconds = IntervalMilliseconds
        For Each Pair In {("VERSION", Version), ("OSNM", OSName), ("OSVER", OSVersion), ("OSARC", OSArchitecture), ("CLNM", ClientName), ("LOGUSR", LoggedInUser), ("IP", LocalIp), ("PCNM", ComputerName)}
            Status.Add(New KeyValuePair(Of String, String)(Pair.Item1, Pair.Item2))
        Next
    End Sub

    Public ReadOnly Property IsBeaconRunning As Boolean
        Get
            SyncLock BeaconLock
                Return HeartbeatTimer IsNot Nothing
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Sends a heartbeat now and then every interval, until StopHeartbeat.
    ''' </summary>
    Public Sub StartHeartbeat()
        SyncLock BeaconLock
            If HeartbeatTimer Is Nothing Then HeartbeatTimer = New Timer(AddressOf SendHeartbeat, Nothing, 0, IntervalMilliseconds)
        End SyncLock
    End Sub

    Public Sub StopHeartbeat()
        SyncLock BeaconLock
            HeartbeatTimer?.Dispose()
            HeartbeatTimer = Nothing
        End SyncLock
    End Sub

    Private Sub SendHeartbeat(State As Object)
        SyncLock BeaconLock
            If HeartbeatTimer Is Nothing Then Return
            Try
                Dim Msg As New Message(GalPCDomainNameProvider.GalPcDns) With {.MessageType = MessageTypes.UpdateServiceHealthReport, .MessageSender = ClientID, .MessageRecipient = MessageRecipients.GALAppPublisher}
                Msg.AddMsgTxt("Heartbeat", Now)
                For Each Pair In Status
                    Msg.AddMsgTxt(Pair.Key, Pair.Value)
                Next
                Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()
                If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created Then
                    If Not String.IsNullOrEmpty(LastHeartbeatId) Then Message.SendDeleteRequest(LastHeartbeatId, GalPCDomainNameProvider.GalPcDns)
                    LastHeartbeatId = Msg.MessageID
                End If
            Catch ex As Exception
                ' An unreachable server misses this heartbeat; the next one tries again.
            End Try
        End SyncLock
    End Sub

End Class
