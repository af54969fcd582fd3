Imports System.Text.RegularExpressions

Namespace EventLog

    ''' <summary>
    ''' A notice for the desktop user, shown by the Service Assistant as a balloon. It is logged
    ''' as the title, the message and a closing "[NOTIFICATION_MESSAGE] UniqueId: ...;
    ''' TimeoutSeconds: ..." line, and expires TimeoutSeconds after it was logged.
    ''' </summary>
    Public Class UpdateNotificationEventMessage

        Private Shared ReadOnly Format As New Regex("^(?<title>[^\r\n]*)\r?\n(?<message>.*?)\r?\n\[NOTIFICATION_MESSAGE\] UniqueId: (?<id>[^;\r\n]+); TimeoutSeconds: (?<timeout>\d{1,9})$", RegexOptions.Singleline)

        Public Property Log As ServiceLogs
        Public Property UniqueId As String = Guid.NewGuid().ToString("N")
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property TimeoutSeconds As Integer = 30
        Public Property CreatedTime As Date = Now

        Public Sub New(Log As ServiceLogs)
            Me.Log = Log
        End Sub

        Public ReadOnly Property MessageType As String
            Get
                Return "NOTIFICATION_MESSAGE"
            End Get
        End Property

        Public ReadOnly Property IsExpired As Boolean
            Get
                Return Now > CreatedTime.AddSeconds(TimeoutSeconds)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return $"{Title}{vbCrLf}{Message}{vbCrLf}[{MessageType}] UniqueId: {UniqueId}; TimeoutSeconds: {TimeoutSeconds}"
        End Function

        Public Sub Send()
            OBVOTIXEventLogger.SendEventMessage(Log, EventIDs.UPDATE_MESSAGE, ToString())
        End Sub

        ''' <summary>
        ''' Returns Nothing for any text that is not a notification; EventTime is when it was logged.
        ''' </summary>
        Public Shared Function ParseFromEventMessage(Log As ServiceLogs, EventMessage As String, EventTime As Date) As UpdateNotificationEventMessage
            If EventMessage Is Nothing Then Return Nothing
            Dim Found As Match = Format.Match(EventMessage)
            If Not Found.Success Then Return Nothing
            Return New UpdateNotificationEventMessage(Log) With {
                .UniqueId = Found.Groups("id").Value,
                .Title = Found.Groups("title").Value,
                .Message = Found.Groups("message").Value,
                .TimeoutSeconds = CInt(Found.Groups("timeout").Value),
                .CreatedTime = EventTime
            }
        End Function

    End Class

End Namespace
