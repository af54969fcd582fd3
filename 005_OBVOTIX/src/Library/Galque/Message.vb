Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Xml.Linq

Namespace Galque

    ''' <summary>
    ''' A message of the update server's queue (Galque). Its text (MSGTXT) holds Key=Value pairs
    ''' joined by "##"; enums go by name, dates as yyyy-MM-ddTHH:mm:ss.
    ''' SendPostRequest posts the message as XML to https://HOST:8443/updateService/sendMessage:
    ''' &lt;Message&gt;&lt;MSGTYP/&gt;&lt;MSGSND/&gt;&lt;MSGRCP/&gt;&lt;MSGCTM/&gt;&lt;MSGRID/&gt;&lt;MSGTXT/&gt;&lt;/Message&gt;,
    ''' and the server answers with the stored message's &lt;MSGID&gt;.
    ''' </summary>
    Public Class Message

        Private Const PairSeparator As String = "##"
        Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss"

        Private ReadOnly GalPcDns As String
        Private ReadOnly MsgTxt As New List(Of KeyValuePair(Of String, String))

        Public Property MessageID As String
        Public Property MessageType As MessageTypes
        Public Property MessageSender As String
        Public Property MessageRecipient As String
        Public Property MessageCreationTime As Date = Now
        Public Property MessageResponseID As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A message to send to the update server at GalPcDns.
        ''' </summary>
        Public Sub New(GalPcDns As String)
            Me.GalPcDns = GalPcDns
        End Sub

        ''' <summary>
        ''' The message text as it goes on the wire.
        ''' </summary>
        Public ReadOnly Property MessageText As String
            Get
                Return String.Join(PairSeparator, MsgTxt.Select(Function(Pair) $"{Pair.Key}={Pair.Value}"))
            End Get
        End Property

        Public Overridable ReadOnly Property IsExpired As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub AddMsgTxt(Key As Object, Value As Object)
            MsgTxt.Add(New KeyValuePair(Of String, String)(ToWire(Key), ToWire(Value)))
        End Sub

        Private Shared Function ToWire(Value As Object) As String
            If Value Is Nothing Then Return ""
            If TypeOf Value Is Date Then Return CDate(Value).ToString(DateFormat, CultureInfo.InvariantCulture)
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The value of the first pair with this key, or "" when there is none.
        ''' </summary>
        Public Function GetMsgTxt(Key As String) As String
            For Each Pair In MsgTxt
                If String.Equals(Pair.Key, Key, StringComparison.OrdinalIgnoreCase) Then Return Pair.Value
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Takes the pairs of a message text; a pair without "=" is skipped.
        ''' </summary>
        Public Overridable Sub ParseMessageText(Text As String)
            MsgTxt.Clear()
            If String.IsNullOrEmpty(Text) Then Return
            For Each Part As String In Text.Split(New String() {PairSeparator}, StringSplitOptions.RemoveEmptyEntries)
                Dim Equal As Integer = Part.IndexOf("="c)
                If Equal > 0 Then MsgTxt.Add(New KeyValuePair(Of String, String)(Part.Substring(0, Equal).Trim(), Part.Substring(Equal + 1).Trim()))
            Next
        End Sub

        Private Shared Function ServiceUrl(GalPcDns As String, Action As String) As String
            Return $"https://{GalPcDns}:8443/updateService/{Action}"
        End Function

        ''' <summary>
        ''' Posts the message to the update server; MessageID is then the id the server gave it.
        ''' Returns the server's HTTP status.
        ''' </summary>
        Public Function SendPostRequest() As HttpStatusCode
            Dim Body As New XElement("Message",
                                     New XElement("MSGTYP", MessageType.ToString()),
                                     New XElement("MSGSND", If(MessageSender, "")),
                                     New XElement("MSGRCP", If(MessageRecipient, "")),
                                     New XElement("MSGCTM", MessageCreationTime.ToString(DateFormat, CultureInfo.InvariantCulture)),
                                     New XElement("MSGRID", If(MessageResponseID, "")),
                                     New XElement("MSGTXT", MessageText))
            Dim Request As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(GalPcDns, "sendMessage")), HttpWebRequest)
            Request.Method = "POST"
            Request.ContentType = "application/xml"
            Dim Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Body.ToString(SaveOptions.DisableFormatting))
            Using RequestStream As Stream = Request.GetRequestStream()
                RequestStream.Write(Bytes, 0, Bytes.Length)
            End Using
            Try
                Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                    Using Reader As New StreamReader(Response.GetResponseStream())
                        Dim Answer As String = Reader.ReadToEnd()
                        If Not String.IsNullOrWhiteSpace(Answer) Then
                            Dim Id As XElement = XElement.Parse(Answer).DescendantsAndSelf("MSGID").FirstOrDefault()
                            If Id IsNot Nothing Then MessageID = Id.Value.Trim()
                        End If
                    End Using
                    Return Response.StatusCode
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Return CType(ex.Response, HttpWebResponse).StatusCode
            End Try
        End Function

        ''' <summary>
        ''' Deletes the message with this id from the update server at GalPcDns.
        ''' </summary>
        Public Shared Function SendDeleteRequest(MessageId As String, GalPcDns As String) As HttpStatusCode
            Dim Request As HttpWebRequest = CType(WebRequest.Create($"{ServiceUrl(GalPcDns, "deleteMessage")}?msgId={Uri.EscapeDataString(MessageId)}"), HttpWebRequest)
            Request.Method = "DELETE"
            Try
                Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                    Return Response.StatusCode
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Return CType(ex.Response, HttpWebResponse).StatusCode
            End Try
        End Function

    End Class

End Namespace
