Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Xml
Imports OBVOTIX.Galque
Imports OBVOTIX.Services.Diagnostics


Namespace UpdateService
Public Class UpdateServiceApiClient
    Inherits GalPCDomainNameProvider

    ' File-level lock dictionary to prevent concurrent access to same XML file
    Private Shared ReadOnly FileLocks As New Dictionary(Of String, Object)()
    Private Shared ReadOnly FileLocksDictionaryLock As New Object()

    ''' <summary>
    ''' Returns the one lock object for a tracking file name, creating it on first use. Entries are
    ''' never removed, so the dictionary grows by one object per distinct name. Keys use the
    ''' dictionary's default ordinal comparison, so names differing only in letter case get separate
    ''' locks.
    ''' </summary>
    Private Shared Function GetFileLock(ByVal XmlFilename As String) As Object
        SyncLock FileLocksDictionaryLock
            If Not FileLocks.ContainsKey(XmlFilename) Then
                FileLocks(XmlFilename) = New Object()
            End If
            Return FileLocks(XmlFilename)
        End SyncLock
    End Function

    ''' <summary>
    ''' Thread-safe message tracking: reads existing message ID, deletes old message, creates new XML
    ''' This prevents race conditions and concurrent file access
    ''' </summary>
    Private Shared Sub ManageMessageTracking(ByVal XmlFilename As String, ByVal NewMessageId As String)
        ' Serializes the read, delete and write steps for one tracking file. Without this lock,
        ' two concurrent senders could both read the same old ID, and one new ID would be
        ' overwritten and never deleted on the server. Calls for different file names do not block
        ' each other.
        SyncLock GetFileLock(XmlFilename)
            ' The file holds only the ID of the most recently sent message of one kind. The
            ' previous message is deleted from the server before the new ID replaces it, so at
            ' most one tracked message of that kind stays queued. Any failure here is swallowed.
            Try
                ' Read existing message ID from XML file
                Dim ExistingMessageId As String = WorkingDirectory.GetMsgIdFromXmlFile(XmlFilename)

                ' Delete old message if it exists
                If Not String.IsNullOrEmpty(ExistingMessageId) Then
                    ' The status code returned by SendDeleteRequest is ignored. The new ID is
                    ' recorded even if the delete failed.
                    SendDeleteRequest(ExistingMessageId)
                End If

                ' Create new XML file with new message ID (overwrites existing file)
                WorkingDirectory.CreateXmlFile(XmlFilename, NewMessageId)

            Catch ex As Exception
                ' Don't throw - message tracking failure shouldn't break sending
                ' The message was already sent successfully if we get here
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the absolute path of FileName inside BaseFolder, or Nothing if the combined path
    ''' resolves outside it. An empty BaseFolder means the current directory. For example, with base
    ''' C:\Updates, "app.exe" gives C:\Updates\app.exe. "..\app.exe" becomes C:\app.exe and is
    ''' rejected. An absolute FileName such as D:\app.exe replaces the base in Path.Combine and is
    ''' also rejected.
    ''' </summary>
    Private Shared Function ResolvePathInsideFolder(ByVal BaseFolder As String, ByVal FileName As String) As String
        Dim BaseFullPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(BaseFolder), ".", BaseFolder))
        Dim TargetFullPath As String = Path.GetFullPath(Path.Combine(BaseFullPath, FileName))
        ' Adds exactly one trailing separator so the prefix test matches whole folder names only.
        ' For example, C:\Updates2\x.exe must not pass as being inside C:\Updates.
        Dim BasePrefix As String = BaseFullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' Compares case-insensitively, matching how Windows file paths are compared.
        If Not TargetFullPath.StartsWith(BasePrefix, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return TargetFullPath
    End Function

    ''' <summary>
    ''' Downloads ExecutableName from the update service into SavePath, retrying up to
    ''' RetryDownloadCount attempts. Returns True only when the file was written and exists
    ''' afterwards. Along the way it posts an estimated finish time, progress roughly every MiB, and
    ''' a final 100% status. It returns False at once on an unsafe file name or a cancellation.
    ''' </summary>
    Public Shared Function DownloadExecutable(ByVal ExecutableName As String, ByVal SavePath As String, ByVal ResponseMessageId As String, ByVal GalProgram As GALProgramOption, ByVal ClientID As String, ByVal OperationType As String, ByVal OperationProgressPercent As Integer, ByRef CancellationPending As Boolean, ByRef IsCancelled As Boolean, Optional ByVal RetryDownloadCount As Integer = 1) As Boolean
        Dim TargetFilePath As String = Nothing
        Try
            ' Path resolution can throw on names with invalid characters. Both a throw and an
            ' out-of-folder path end the download before any request is made.
            TargetFilePath = ResolvePathInsideFolder(SavePath, ExecutableName)
        Catch ex As Exception
            TargetFilePath = Nothing
        End Try
        If TargetFilePath Is Nothing Then
            Return False
        End If

        ' The raw executable name goes into the query string as-is. The server sees the same name
        ' that was checked against SavePath above.
        Dim UpdateServiceUrl As String = $"https://{GalPcDns}:8443/updateService?command=fileDownload&filename={ExecutableName}"
        Dim AttemptCount As Integer = 0
        ' A RetryDownloadCount of zero or below still gives one attempt.
        Dim MaxAttempts As Integer = Math.Max(RetryDownloadCount, 1)
        Dim Logger As EventLog = Nothing
        Dim ExecutableSavedToDisk As Boolean = False

        ' Each pass is one full download attempt. The loop repeats only while nothing has been
        ' saved and attempts remain. Exceptions are caught inside, so a failed attempt just moves
        ' on to the next.
        Do
            AttemptCount += 1
            Dim Response As HttpResponseMessage = Nothing
            Dim TotalBytesRead As Integer = 0
            Dim BytesRead As Integer = 0
            Dim DownloadStarted As Boolean = False
            Dim ElapsedTime As Double = 0.0
            Dim DownloadSpeedBytesPerSecond As Double = 0.0
            Dim DownloadSpeedMbps As Double = 0.0
            Dim BytesReadBeforeSendingProgress As Integer = 0
            Dim Buffer As Byte() = New Byte(4096) {}
            Dim SW As Stopwatch = Nothing
            ' Per-attempt state is reset here so bytes from a failed partial attempt never mix
            ' into the next one's buffer.
            ExecutableSavedToDisk = False
            Dim FileBin As List(Of Byte) = New List(Of Byte)

            Try
                Logger = New EventLog(EventLogs.ConsoleOnly)
                Using HTTPClient As New HttpClient
                    ' Headers-only completion lets the body be streamed in chunks instead of
                    ' buffered by HttpClient. Blocking on .Result wraps network failures in an
                    ' AggregateException, which the catch below treats like any other failure.
                    Response = HTTPClient.GetAsync(UpdateServiceUrl, HttpCompletionOption.ResponseHeadersRead).Result
                    ' A non-success status throws here, counting as a failed attempt and leading
                    ' to a retry.
                    Response.EnsureSuccessStatusCode()

                    ' Stays zero when the server sends no Content-Length. The estimate and the
                    ' completion checks below depend on this value.
                    Dim ContentLength As Long = 0
                    If Response.Content.Headers.ContentLength.HasValue Then
                        ContentLength = Response.Content.Headers.ContentLength.Value
                    End If

                    SW = Stopwatch.StartNew()

                    ' The whole file is collected in memory in FileBin and written in one step
                    ' after the stream ends. A partial download never leaves a partial file on
                    ' disk.
                    Using FStream As Stream = Response.Content.ReadAsStreamAsync().Result
                        Do
                            ' only honor cancellation if there is some sort of operation in place for the client to cancel
                            If CancellationPending Then
                                ' Cancellation happens only when both flags are set. It is checked
                                ' before every read, returns False without writing the file, and
                                ' skips any remaining retries.
                                If IsCancelled Then
                                    FStream.Close()
                                    Return False
                                End If
                            End If

                            ' Read returns 0 at end of stream. That last pass adds nothing, then
                            ' ends the loop.
                            BytesRead = FStream.Read(Buffer, 0, Buffer.Length)
                            TotalBytesRead += BytesRead
                            FileBin.AddRange(Buffer.Take(BytesRead))

                            BytesReadBeforeSendingProgress += BytesRead

                            ' Runs once per attempt, after the first MiB arrives, to estimate the
                            ' finish time from the speed measured so far. For example, 1,048,576
                            ' bytes in 2 s is 524,288 B/s, about 4.19 Mbps. A 10,485,760-byte file
                            ' then gives 20 s, added to the current time.
                            If TotalBytesRead >= 1024 * 1024 And Not DownloadStarted Then
                                SW.Stop()
                                ElapsedTime = SW.Elapsed.TotalSeconds
                                If ElapsedTime > 0 Then
                                    DownloadSpeedBytesPerSecond = TotalBytesRead / ElapsedTime
                                    DownloadSpeedMbps = (DownloadSpeedBytesPerSecond * 8) / 1000000
                                End If

                                ' Converting the Mbps figure back gives the same bytes-per-second
                                ' value. With no Content-Length the estimate is 0 seconds, so the
                                ' reported time is simply now.
                                If DownloadSpeedMbps > 0 Then
                                    DownloadSpeedBytesPerSecond = (DownloadSpeedMbps * 1000000) / 8
                                    ElapsedTime = ContentLength / DownloadSpeedBytesPerSecond

                                    ' The progress percent of 0 makes SendProgressStatus leave out
                                    ' its Progress field for this estimate message.
                                    SendProgressStatus($"Estimate file download time {Date.Now.Add(System.TimeSpan.FromSeconds(ElapsedTime)):MM/dd/yyyy HHmm}", ClientID, GalProgram, OperationType, ResponseMessageId, 0)
                                    Logger.WriteEntry($"Estimate file download time {Date.Now.Add(System.TimeSpan.FromSeconds(ElapsedTime)):MM/dd/yyyy HHmm}")
                                End If

                                DownloadStarted = True
                            End If

                            ' Throttles progress messages to one per accumulated MiB rather than
                            ' one per 4 KB read. The counter restarts after each send.
                            If BytesReadBeforeSendingProgress >= 1024 * 1024 Then
                                SendDownloadProgressStatus(ClientID, TotalBytesRead, OperationProgressPercent, GalProgram, ContentLength, ResponseMessageId)
                                BytesReadBeforeSendingProgress = 0
                            End If
                        Loop While BytesRead <> 0

                        If TotalBytesRead = ContentLength Then
                            ' Passing 1 for both bytes read and file size makes
                            ' SendDownloadProgressStatus report CompletedProgress "1.00". The step
                            ' is reported as two points past the caller's percent.
                            SendDownloadProgressStatus(ClientID, 1, OperationProgressPercent + 2, GalProgram, 1, ResponseMessageId)
                            Logger.WriteEntry("download finished")
                        End If
                    End Using

                    ' The file is kept only if some bytes arrived and either no length was
                    ' announced or the byte count matches it exactly. A short or empty body counts
                    ' as a failed attempt and is retried.
                    If TotalBytesRead > 0 AndAlso (ContentLength = 0 OrElse TotalBytesRead = ContentLength) Then
                        System.IO.File.WriteAllBytes(TargetFilePath, FileBin.ToArray)
                        ' Success is judged by the file being present after the write.
                        ExecutableSavedToDisk = System.IO.File.Exists(TargetFilePath)
                    End If

                End Using
            Catch ex As Exception
                Try
                    ' Logger can still be Nothing if creating the EventLog itself threw, so the
                    ' logging is wrapped to stop it from raising inside the catch.
                    Logger.WriteEntry(ex.StackTrace)
                    Logger.WriteEntry(ex.Message)
                Catch ex2 As Exception

                End Try
                ExecutableSavedToDisk = False
            End Try
        Loop While ExecutableSavedToDisk = False AndAlso AttemptCount < MaxAttempts

        Return ExecutableSavedToDisk
    End Function

    ''' <summary>
    ''' Fetches the server's queued messages for AddressedTo and turns each unread Message element
    ''' into a NotificationMessage, UpdateMessage or base Message. It posts a Read or unknown-type
    ''' status for each one. Failures are logged, and the messages parsed so far are still returned,
    ''' so the result can be partial or empty but is never Nothing.
    ''' </summary>
    Public Shared Function GetMessagesAddressedTo(ByVal AddressedTo As String, ByVal ClientID As String, MessageTracker As ReceivedMessagesTracker) As List(Of Message)
        Dim GalPcGetMessageUrl As String = $"https://{GalPcDns}:8443/updateService?command=getMessagesAddressedTo&addressedTo={AddressedTo}"
        Dim MessagesXmlDoc As New XmlDocument
        Dim LstMessages As List(Of OBVOTIX.Galque.Message) = New List(Of OBVOTIX.Galque.Message)
        Dim strResponse As String
        Dim BaseMsg As OBVOTIX.Galque.Message
        Dim NotMsg As OBVOTIX.Galque.NotificationMessage
        Dim UpdateMsg As OBVOTIX.Galque.UpdateMessage
        Dim MessageType As OBVOTIX.Galque.MessageTypes
        Dim MessageAdded As Boolean
        Dim MessageId As String
        Dim Logger As New EventLog(EventLogs.ConsoleOnly)

        Try
            ' GetResponse throws a WebException for non-success HTTP statuses. That is caught by
            ' the outer handler, and an empty list is returned.
            Dim Request As HttpWebRequest = HttpWebRequest.Create(GalPcGetMessageUrl)
            Request.Method = "GET"
            Request.ContentType = "application/xml"

            Using Response As HttpWebResponse = Request.GetResponse
                If Response.StatusCode = HttpStatusCode.OK Then
                    Using ResponseStream As Stream = Response.GetResponseStream()
                        Using StreamReader As New StreamReader(ResponseStream)
                            strResponse = StreamReader.ReadToEnd

                            ' An empty body means nothing is queued, so no XML parsing is tried.
                            If String.IsNullOrEmpty(strResponse) Then
                                Return LstMessages
                            End If

                            ' Clearing the resolver stops the parser from fetching any DTD or
                            ' external entity that the response references.
                            MessagesXmlDoc.XmlResolver = Nothing
                            MessagesXmlDoc.LoadXml(strResponse)
                            ' Only Message elements directly under a Messages element are read.
                            ' Other content in the response is ignored.
                            Dim MessageXmlNodes As XmlNodeList = MessagesXmlDoc.SelectNodes("//Messages/Message")
                            For Each MessageXmlNode As XmlNode In MessageXmlNodes
                                Try
                                    MessageAdded = False
                                    ' A missing MSGID element throws here, handled by the
                                    ' per-message catch below.
                                    MessageId = MessageXmlNode.SelectSingleNode("MSGID").InnerText.Trim()

                                    ' Messages the tracker already knows are skipped silently,
                                    ' with no status sent back. The tracker is only queried here,
                                    ' never updated.
                                    If MessageTracker.HasMessageAlreadyBeenRead(MessageId) Then
                                        Continue For
                                    End If

                                    ' Enum.TryParse also accepts numeric strings, even values with
                                    ' no named member. Those fall to Case Else, and only text that
                                    ' is neither a name nor a number reaches the unknown-type
                                    ' branch.
                                    If [Enum].TryParse(Of OBVOTIX.Galque.MessageTypes)(MessageXmlNode.SelectSingleNode("MSGTYP").InnerText.Trim(), MessageType) Then
                                        Select Case MessageType
                                            Case OBVOTIX.Galque.MessageTypes.NotificationMessage
                                                NotMsg = New OBVOTIX.Galque.NotificationMessage With {.MessageID = MessageId}
                                                [Enum].TryParse(Of OBVOTIX.Galque.MessageTypes)(MessageXmlNode.SelectSingleNode("MSGTYP").InnerText.Trim, NotMsg.MessageType)
                                                ' The type parsed at the top of the loop is what
                                                ' finally ends up in MessageType.
                                                NotMsg.MessageType = MessageType
                                                ' CDate uses the current culture. A date it cannot
                                                ' read throws, and the message is reported as
                                                ' unknown type by the catch below.
                                                NotMsg.MessageCreationTime = CDate(MessageXmlNode.SelectSingleNode("MSGCTM").InnerText.Trim)
                                                NotMsg.MessageRecipient = MessageXmlNode.SelectSingleNode("MSGRCP").InnerText.Trim
                                                ' MSGSND is the only optional element here. The
                                                ' null-conditional leaves MessageSender as Nothing
                                                ' when it is absent, while the other elements throw
                                                ' if missing.
                                                NotMsg.MessageSender = MessageXmlNode.SelectSingleNode("MSGSND")?.InnerText.Trim
                                                NotMsg.ParseMessageText(MessageXmlNode.SelectSingleNode("MSGTXT").InnerText.Trim)
                                                LstMessages.Add(NotMsg)
                                                MessageAdded = True
                                            Case OBVOTIX.Galque.MessageTypes.UpdateMessage, OBVOTIX.Galque.MessageTypes.UpdateCode, OBVOTIX.Galque.MessageTypes.ServUpdateCode
                                                UpdateMsg = New OBVOTIX.Galque.UpdateMessage With {.MessageID = MessageId}
                                                [Enum].TryParse(Of OBVOTIX.Galque.MessageTypes)(MessageXmlNode.SelectSingleNode("MSGTYP").InnerText.Trim, UpdateMsg.MessageType)
                                                UpdateMsg.MessageType = MessageType
                                                UpdateMsg.MessageCreationTime = CDate(MessageXmlNode.SelectSingleNode("MSGCTM").InnerText.Trim)
                                                UpdateMsg.MessageRecipient = MessageXmlNode.SelectSingleNode("MSGRCP").InnerText.Trim
                                                UpdateMsg.MessageSender = MessageXmlNode.SelectSingleNode("MSGSND")?.InnerText.Trim
                                                UpdateMsg.ParseMessageText(MessageXmlNode.SelectSingleNode("MSGTXT").InnerText.Trim)
                                                LstMessages.Add(UpdateMsg)
                                                MessageAdded = True
                                            Case Else
                                                BaseMsg = New OBVOTIX.Galque.Message With {.MessageID = MessageId}
                                                [Enum].TryParse(Of OBVOTIX.Galque.MessageTypes)(MessageXmlNode.SelectSingleNode("MSGTYP").InnerText.Trim, BaseMsg.MessageType)
                                                BaseMsg.MessageType = MessageType
                                                BaseMsg.MessageCreationTime = CDate(MessageXmlNode.SelectSingleNode("MSGCTM").InnerText.Trim)
                                                BaseMsg.MessageRecipient = MessageXmlNode.SelectSingleNode("MSGRCP").InnerText.Trim
                                                BaseMsg.MessageSender = MessageXmlNode.SelectSingleNode("MSGSND")?.InnerText.Trim
                                                BaseMsg.ParseMessageText(MessageXmlNode.SelectSingleNode("MSGTXT").InnerText.Trim)
                                                LstMessages.Add(BaseMsg)
                                                MessageAdded = True
                                        End Select

                                        If MessageAdded Then
                                            ' MessageAdded is set in every Case, so a successfully
                                            ' parsed message always gets a Read status, sent with
                                            ' ClientID as the sender.
                                            SendReceivedMessageStatus(MessageProcessingStatus.Read, ClientID, MessageId)
                                        Else
                                            SendReceivedMessageStatus(MessageProcessingStatus.UknownMessageType, ClientID, MessageId)
                                        End If

                                    Else
                                        SendReceivedMessageStatus(MessageProcessingStatus.UknownMessageType, ClientID, MessageId)
                                    End If
                                Catch ex As Exception
                                    Try
                                        ' After a parsing failure the node is reported as unknown
                                        ' type unless the tracker already has its ID. If MSGID
                                        ' itself is missing, this throws again and only the
                                        ' original exception is logged.
                                        If Not MessageTracker.HasMessageAlreadyBeenRead(MessageXmlNode.SelectSingleNode("MSGID").InnerText.Trim()) Then
                                            SendReceivedMessageStatus(MessageProcessingStatus.UknownMessageType, ClientID, MessageXmlNode.SelectSingleNode("MSGID").InnerText.Trim)
                                        End If
                                    Catch ex2 As Exception
                                        Try
                                            Logger.WriteEntry(ex.StackTrace)
                                            Logger.WriteEntry(ex.Message)
                                        Catch ex3 As Exception

                                        End Try
                                    End Try
                                End Try
                            Next
                        End Using
                    End Using
                End If
            End Using
        Catch ex As Exception
            Try
                Logger.WriteEntry(ex.StackTrace)
                Logger.WriteEntry(ex.Message)
            Catch ex2 As Exception

            End Try
        End Try

        Return LstMessages
    End Function

    ''' <summary>
    ''' Posts a health report to the publisher. Unlike the other senders, it does not track or
    ''' delete earlier messages. Any exception becomes InternalServerError, a code produced locally
    ''' rather than by the server.
    ''' </summary>
    Public Shared Function SendHealthInformation(EntryText As String, TimeCreated As Date, MessageSender As String, Optional ByVal RespondToMessageId As String = "") As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.UpdateServiceHealthReport, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            ' Every "##" and "=" in the entry text is replaced with a space, so the text sent
            ' never contains either sequence.
            Msg.AddMsgTxt("EntryText", EntryText.Replace("##", " ").Replace("=", " "))
            Msg.AddMsgTxt("TimeCreated", TimeCreated)
            Msg.MessageResponseID = RespondToMessageId

            Return Msg.SendPostRequest()
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts a service status report. On 200, 201 or 202 it records the message ID in
    ''' updservsta.xml, which deletes the previously recorded status message so only the newest
    ''' remains on the server.
    ''' </summary>
    Public Shared Function SendServiceStatus(ServiceStatus As String, MessageSender As String, Optional ByVal RespondToMessageId As String = "") As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.UpdateServiceHealthReport, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("ServiceStatus", ServiceStatus)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ' Tracking runs only after a successful post. A failed post leaves the earlier
                ' message and its recorded ID in place.
                ManageMessageTracking("updservsta.xml", Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts how a received message was processed, with RespondToMessageId naming the message
    ''' concerned. Tracking through recmsgsta.xml keeps a single status message of this kind queued.
    ''' A new one replaces the last even if it concerns a different message.
    ''' </summary>
    Public Shared Function SendReceivedMessageStatus(MessageStatus As MessageProcessingStatus, MessageSender As String, Optional ByVal RespondToMessageId As String = "", Optional ByVal ExtraInformation As String = "") As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.MessageProcessingStatus, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("MessageStatus", MessageStatus)
            Msg.AddMsgTxt("ExtraInformation", ExtraInformation)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking("recmsgsta.xml", Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts a text progress status for one program and operation. The Progress field is sent only
    ''' for a nonzero percent, so passing 0 sends the status text without a percentage.
    ''' </summary>
    Public Shared Function SendProgressStatus(ProgressStatus As String, MessageSender As String, GalProgram As GALProgramOption, OperationType As String, Optional ByVal RespondToMessageId As String = "", Optional OperationProgressPercent As Integer = 0) As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.ProgressStatusMessage, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("ProgressStatus", ProgressStatus)
            Msg.AddMsgTxt("OperationType", OperationType)
            If Not OperationProgressPercent = 0 Then
                Msg.AddMsgTxt("Progress", OperationProgressPercent)
            End If
            Msg.AddMsgTxt("GALPRG", GalProgram)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' CStr on the enum gives its numeric value, so each program has its own tracking file.
            ' Progress for one program therefore never deletes another program's latest progress
            ' message.
            Dim MessageFilename As String = "sndprgsta" & CStr(GalProgram) & ".xml"

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking(MessageFilename, Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts an update status using the same message type as SendReceivedMessageStatus, but under
    ''' the key UpdateStatus. It is tracked in its own file, updsta.xml.
    ''' </summary>
    Public Shared Function SendUpdateStatus(UpdateStatus As String, MessageSender As String, Optional ByVal RespondToMessageId As String = "") As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.MessageProcessingStatus, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("UpdateStatus", UpdateStatus)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking("updsta.xml", Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts byte-level download progress as a fraction formatted to two decimals. For example,
    ''' 5,242,880 of 10,485,760 bytes gives "0.50". A size of zero or less reports "0.00" instead of
    ''' dividing.
    ''' </summary>
    Public Shared Function SendDownloadProgressStatus(MessageSender As String, TotalBytesRead As Integer, OperationProgressPercent As Integer, GalProgram As GALProgramOption, FileSizeInBytes As Long, Optional ByVal RespondToMessageId As String = "") As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.DetailedProgressStatusMessage, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("CompletedProgress", If(FileSizeInBytes > 0, TotalBytesRead / FileSizeInBytes, 0).ToString("0.00"))
            Msg.AddMsgTxt("GALPRG", GalProgram)
            Msg.AddMsgTxt("Progress", OperationProgressPercent)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Like the text progress file, this tracking file is per program, keyed by the
            ' program's numeric value.
            Dim MessageFilename As String = "snddwprgst" & CStr(GalProgram) & ".xml"

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking(MessageFilename, Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts the client's operating system, machine name and logged-in user in reply to
    ''' RespondToMessageId. Tracking in simc.xml keeps only the latest report queued.
    ''' </summary>
    Public Shared Function SendClientMachineInformation(RespondToMessageId As String, OSName As String, OSVersion As String, OSArchitecture As String, MessageSender As String, ClientName As String, LoggedInUser As String) As HttpStatusCode
        Try
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.ClientMachineInformation, .MessageSender = MessageSender, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.AddMsgTxt("OSNM", OSName)
            Msg.AddMsgTxt("OSVER", OSVersion)
            Msg.AddMsgTxt("OSARC", OSArchitecture)
            Msg.AddMsgTxt("CLNM", ClientName)
            Msg.AddMsgTxt("LOGUSR", LoggedInUser)
            Msg.MessageResponseID = RespondToMessageId

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking("simc.xml", Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Posts one entry per installed program from GetInstalledGalPrograms, plus a running flag for
    ''' each program in the fixed list below that is currently running. Tracking in galprg.xml keeps
    ''' only the latest report queued.
    ''' </summary>
    Public Shared Function SendGalProgramsInformation(RespondToMessageId As String, ClientID As String) As HttpStatusCode
        Try
            Dim InstalledGalPrograms As Dictionary(Of GALProgramOption, String) = GalProgramUtilities.GetInstalledGalPrograms()
            Dim Msg As New OBVOTIX.Galque.Message(GalPcDns) With {.MessageType = MessageTypes.GalProgamInformation, .MessageSender = ClientID, .MessageRecipient = MessageRecipients.GALAppPublisher}
            Msg.MessageResponseID = RespondToMessageId
            For Each Ky As GALProgramOption In InstalledGalPrograms.Keys
                Msg.AddMsgTxt(Ky, InstalledGalPrograms.Item(Ky))
            Next

            ' Only programs in this list are checked for a running process. Running ones get a key
            ' of their numeric value followed by "R", with the value "True". Programs that are not
            ' running add no entry at all.
            For Each GProg As GALProgramOption In New GALProgramOption() {GALProgramOption.Unknown, GALProgramOption.UpdateService, GALProgramOption.LSM, GALProgramOption.NSM, GALProgramOption.PSM, GALProgramOption.PSC, GALProgramOption.ICS, GALProgramOption.PGM, GALProgramOption.DTN, GALProgramOption.PSVSM, GALProgramOption.JSONCONLOG, GALProgramOption.IMC, GALProgramOption.PHM, GALProgramOption.CSM, GALProgramOption.PLM}
                Dim IsGalProgramRunning As Boolean = GalProgramUtilities.IsGalProgramRunning(GProg)
                If IsGalProgramRunning Then
                    Msg.AddMsgTxt(CStr(GProg) & "R", IsGalProgramRunning.ToString)
                End If
            Next

            Dim StatusCode As HttpStatusCode = Msg.SendPostRequest()

            ' Use thread-safe method to track message ID and delete old messages
            If StatusCode = HttpStatusCode.OK OrElse StatusCode = HttpStatusCode.Created OrElse StatusCode = HttpStatusCode.Accepted Then
                ManageMessageTracking("galprg.xml", Msg.MessageID)
            End If

            Return StatusCode
        Catch ex As Exception
            Return HttpStatusCode.InternalServerError
        End Try
    End Function

    ''' <summary>
    ''' Removes one queued message from the server by ID. This is also how ManageMessageTracking
    ''' drops the previous message of a kind. Any exception is reported as BadRequest rather than
    ''' rethrown.
    ''' </summary>
    Public Shared Function SendDeleteRequest(MessageId As String) As HttpStatusCode
        Try
            Return OBVOTIX.Galque.Message.SendDeleteRequest(MessageId, GalPcDns)
        Catch ex As Exception
            Return HttpStatusCode.BadRequest
        End Try
    End Function

End Class
End Namespace
