Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace EventLog

    ''' <summary>
    ''' A request for the desktop user's consent to an update, or the user's answer to one, logged
    ''' as "[type] UniqueId: ...; UserAccepted: ...; Created: ...". A response carries the
    ''' request's UniqueId. Either expires two minutes after it was created.
    ''' </summary>
    Public Class UpdateAcknowledgementEventMessage

        Public Enum AcknowledgementEventMessageTypes
            ACKNOWLEDGEMENT_REQUEST
            ACKNOWLEDGEMENT_RESPONSE
        End Enum

        ''' <summary>
        ''' Two minutes from CreatedTime: a request created at 10:00:00 still counts as live at
        ''' exactly 10:02:00 and expires just after, because IsExpired compares with a strict
        ''' greater-than.
        ''' </summary>
        Private Const ExpirySeconds As Integer = 120
        ''' <summary>
        ''' The pattern mirrors ToString piece for piece. The id runs up to the first ';'.
        ''' UserAccepted must be exactly True or False, as Boolean.ToString writes it. Created is
        ''' one run of non-space characters, which is the "o" round-trip form.
        ''' </summary>
        Private Shared ReadOnly Format As New Regex("^\[(?<type>ACKNOWLEDGEMENT_REQUEST|ACKNOWLEDGEMENT_RESPONSE)\] UniqueId: (?<id>[^;]+); UserAccepted: (?<accepted>True|False); Created: (?<created>\S+)$")

        Public Property Log As ServiceLogs
        Public Property UniqueId As String
        Public Property UserAccepted As Boolean
        Public Property Type As AcknowledgementEventMessageTypes
        ''' <summary>
        ''' Starts at construction time; ParseFromEventMessage overwrites it with the logged Created
        ''' value, so expiry counts from when the request was made, not from when it was read.
        ''' </summary>
        Public Property CreatedTime As Date = Now

        Public Sub New(Log As ServiceLogs, UniqueId As String, UserAccepted As Boolean, Type As AcknowledgementEventMessageTypes)
            Me.Log = Log
            Me.UniqueId = UniqueId
            Me.UserAccepted = UserAccepted
            Me.Type = Type
        End Sub

        Public ReadOnly Property MessageType As String
            Get
                Return Type.ToString()
            End Get
        End Property

        Public ReadOnly Property IsExpired As Boolean
            Get
                Return Now > CreatedTime.AddSeconds(ExpirySeconds)
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' The "o" format with the invariant culture keeps fractional seconds and the date's
            ' Kind, so parsing with RoundtripKind gives back the same instant.
            Return $"[{MessageType}] UniqueId: {UniqueId}; UserAccepted: {UserAccepted}; Created: {CreatedTime.ToString("o", CultureInfo.InvariantCulture)}"
        End Function

        Public Sub Send()
            ' Written as an UPDATE_MESSAGE entry under Log's source. All sources share one log, so
            ' a logger under another source reads it too.
            OBVOTIXEventLogger.SendEventMessage(Log, EventIDs.UPDATE_MESSAGE, ToString())
        End Sub

        ''' <summary>
        ''' Returns Nothing for any text that is not an acknowledgement request or response.
        ''' </summary>
        Public Shared Function ParseFromEventMessage(Log As ServiceLogs, EventMessage As String) As UpdateAcknowledgementEventMessage
            If EventMessage Is Nothing Then Return Nothing
            Dim Found As Match = Format.Match(EventMessage)
            Dim Created As Date
            ' Both the pattern and the date must hold; a malformed Created field yields Nothing
            ' instead of an exception.
            If Not Found.Success OrElse Not Date.TryParseExact(Found.Groups("created").Value, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, Created) Then Return Nothing
            ' Boolean.Parse and Enum.Parse cannot throw here, because the regex admits only their
            ' exact names. The caller's Log becomes the message's Log, not the source that wrote
            ' the entry.
            Return New UpdateAcknowledgementEventMessage(Log, Found.Groups("id").Value, Boolean.Parse(Found.Groups("accepted").Value),
                                                         CType([Enum].Parse(GetType(AcknowledgementEventMessageTypes), Found.Groups("type").Value), AcknowledgementEventMessageTypes)) With {
                .CreatedTime = Created
            }
        End Function

    End Class

End Namespace
