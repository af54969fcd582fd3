Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Xml
Imports OBVOTIX.EventLog
Imports OBVOTIX.Galque

Public Class UpdateServiceApiClient
    Inherits GalPcDnsAddressProvider

    ''' <summary>
    ''' Gets the all messages addressed to the OBVOTIX Update Service. This includes Update and Notification.
    ''' </summary>
    ''' <param name="AddressedTo">BelviZo</param>
    ''' <param name="ClientID">GAL PC DNS</param>
    ''' <param name="MessageTracker">The message tracker retains the Message IDs locally so that Gal-Robot-Server will
    ''' continue to send the same messages until OBVOTIX Update Service has successfully processed them,
    ''' at which time we acknowledge processingt
    ''' them and they will either be acknowledged and canceled or they will be canceled automatically.
    ''' In both cases, we will no longer receive those same messages.</param>
    ''' <returns></returns>
    Public Shared Function GetMessagesAddressedTo(ByVal AddressedTo As String, ClientID As String, MessageTracker As ReceivedMessagesTracker) As List(Of Galque.Message)
        Dim strUrl As String = $"https://{GalPcDnsAddressProvider.GalPcDns}:8443/updateService?command=getMessagesAddressedTo&addressedTo={AddressedTo}"

        Dim xmlDoc As New XmlDocument()
        Dim messages As New List(Of Galque.Message)()
        Dim XmlString As String
        Dim logger As New EventLog.OBVOTIXEventLogger()

        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(strUrl), HttpWebRequest)
            request.Method = "GET"
            request.ContentType = "application/xml"

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                If response.StatusCode = HttpStatusCode.OK Then
                    Using responseStream As Stream = response.GetResponseStream()
                        Using readerResponse As New StreamReader(responseStream)
                            XmlString = readerResponse.ReadToEnd()

                            ' Check if the response string is empty
                            If String.IsNullOrEmpty(XmlString) Then
                                Return messages ' Return empty queue if no data
                            End If

                            ' Initialize XmlDocument and load the string
                            xmlDoc.XmlResolver = Nothing
                            xmlDoc.LoadXml(XmlString)

                            ' Parse XML and extract message details
                            Dim messageNodes As XmlNodeList = xmlDoc.SelectNodes("//Messages/Message")

                            For Each MessageNode As XmlNode In messageNodes
                                Try
                                    Dim messageParsedSuccessfully As Boolean = False
                                    Dim MessageID As String = MessageNode.SelectSingleNode("MSGID").InnerText.Trim()

                                    If MessageTracker.HasMessageAlreadyBeenRead(MessageID) Then
                                        Continue For
                                    End If

                                    Dim messageType As MessageTypes

                                    If [Enum].TryParse(MessageNode.SelectSingleNode("MSGTYP").InnerText.Trim(), messageType) Then
                                        ' Handle known message types
                                        Select Case messageType
                                            Case MessageTypes.Notification
                                                Dim NotificationMessage As New NotificationMessage With {
                                                    .MessageID = MessageID,
                                                    .MessageType = messageType,
                                                    .MessageCreationTime = CDate(MessageNode.SelectSingleNode("MSGCTM").InnerText.Trim()),
                                                    .MessageRecipient = MessageNode.SelectSingleNode("MSGRCP").InnerText.Trim(),
                                                    .MessageSender = MessageNode.SelectSingleNode("MSGSND")?.InnerText.Trim()
                                                }
                                                ' Parse message text into components
                                                NotificationMessage.ParseMessageText(MessageNode.SelectSingleNode("MSGTXT").InnerText.Trim())
                                                ' Add message to queue only once it parsed
                                                messages.Add(NotificationMessage)
                                                messageParsedSuccessfully = True
                                            Case MessageTypes.Update

                                                Dim UpdateMessage As New UpdateMessage With {
                                                    .MessageID = MessageID,
                                                    .MessageType = messageType,
                                                    .MessageCreationTime = CDate(MessageNode.SelectSingleNode("MSGCTM").InnerText.Trim()),
                                                    .MessageRecipient = MessageNode.SelectSingleNode("MSGRCP").InnerText.Trim(),
                                                    .MessageSender = MessageNode.SelectSingleNode("MSGSND")?.InnerText.Trim()
                                                }
                                                ' Parse message text into components
                                                UpdateMessage.ParseMessageText(MessageNode.SelectSingleNode("MSGTXT").InnerText.Trim())
                                                ' Add message to queue only once it parsed
                                                messages.Add(UpdateMessage)

                                                messageParsedSuccessfully = True
                                            Case Else
                                                ' For other known message types, create a basic message object
                                                Dim Message As New Message With {
                                                    .MessageID = MessageID,
                                                    .MessageType = messageType,
                                                    .MessageCreationTime = CDate(MessageNode.SelectSingleNode("MSGCTM").InnerText.Trim()),
                                                    .MessageRecipient = MessageNode.SelectSingleNode("MSGRCP").InnerText.Trim(),
                                                    .MessageSender = MessageNode.SelectSingleNode("MSGSND")?.InnerText.Trim()
                                                }
                                                ' Parse message text into components
                                                Message.ParseMessageText(MessageNode.SelectSingleNode("MSGTXT").InnerText.Trim())
                                                ' Add message to queue only once it parsed
                                                messages.Add(Message)
                                                messageParsedSuccessfully = True
                                        End Select
                                        If messageParsedSuccessfully Then
                                            GalqueMsgqueApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Processed, ClientID, MessageID, "")
                                        Else
                                            GalqueMsgqueApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Failed, ClientID, MessageID, "")
                                        End If
                                    Else
                                        GalqueMsgqueApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Failed, ClientID, MessageID, "")
                                    End If
                                Catch ex As Exception
                                    Try
                                        If Not MessageTracker.HasMessageAlreadyBeenRead(MessageNode.SelectSingleNode("MSGID").InnerText.Trim()) Then
                                            GalqueMsgqueApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Failed, ClientID, MessageNode.SelectSingleNode("MSGID").InnerText.Trim(), "")
                                        End If
                                    Catch ex2 As Exception
                                        Try
                                            logger.WriteEntry(ex.StackTrace)
                                            logger.WriteEntry(ex.Message)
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
                logger.WriteEntry(ex.StackTrace)
                logger.WriteEntry(ex.Message)
            Catch ex2 As Exception

            End Try
        End Try

        Return messages
    End Function

    ''' <summary>
    ''' This will download the executable to the UpdateService program's startup folder 
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function DownloadExecutable(ExecutableName As String, SavePath As String, ResponseMessageId As String,
                                               GalProgram As GALProgramOption, ClientID As String, OperationType As String,
                                               OperationProgressPercent As Integer, ByRef CancellationPending As Boolean,
                                               ByRef IsCancelled As Boolean, Optional RetryDownloadCount As Integer = 1) As Boolean

        Dim strDownloadExecutableUrl As String = $"https://{GalPcDnsAddressProvider.GalPcDns}:8443/updateService?command=fileDownload&filename={ExecutableName}"
        Dim response As HttpResponseMessage
        ' Byte list to store the file bytes
        Dim fileBytes As List(Of Byte)
        Dim DownloadIsSuccess As Boolean
        ' Define resBuffer size
        Dim resBuffer(4096) As Byte
        Dim DownloadTotalBytes As Long
        Dim totalBytesRead As Integer
        Dim bytesRead As Integer
        Dim DownloadTimeWasEstimated As Boolean

        ' Variables to store timing information
        Dim timeStart As Stopwatch
        Dim firstMbDownloadTime As Double
        Dim firstMbDownloadSpeedBytesPerSecond As Double
        Dim firstMbDownloadSpeedMbPerSecond As Double
        Dim DownloadCumulativeByteCount As Integer

        ' Loop until DownloadIsSuccess is True or failure attempts are met
        Dim attempts As Integer = 0
        Dim maxAttempts As Integer = Math.Max(RetryDownloadCount, 1)
        Dim logger As OBVOTIXEventLogger = Nothing

        ' Resolve the target file and keep it inside the save folder
        Dim targetFilePath As String = Nothing
        Try
            targetFilePath = ResolvePathInFolder(SavePath, ExecutableName)
        Catch ex As Exception
            targetFilePath = Nothing
        End Try
        If targetFilePath Is Nothing Then
            Return False
        End If

        Do
            attempts += 1
            response = Nothing
            fileBytes = New List(Of Byte)()
            DownloadIsSuccess = False
            DownloadTotalBytes = 0
            totalBytesRead = 0
            bytesRead = 0
            DownloadTimeWasEstimated = False
            firstMbDownloadTime = 0
            firstMbDownloadSpeedBytesPerSecond = 0
            firstMbDownloadSpeedMbPerSecond = 0
            DownloadCumulativeByteCount = 0
            timeStart = Nothing

            Try
                logger = New OBVOTIXEventLogger()
                Using client As New HttpClient()
                    response = client.GetAsync(strDownloadExecutableUrl, HttpCompletionOption.ResponseHeadersRead).Result
                    response.EnsureSuccessStatusCode()

                    ' Get the total content length, if available
                    If response.Content.Headers.ContentLength.HasValue Then
                        DownloadTotalBytes = response.Content.Headers.ContentLength.Value
                    End If

                    ' Start the stopwatch
                    timeStart = Stopwatch.StartNew()

                    Using downloadStream As Stream = response.Content.ReadAsStreamAsync().Result
                        Do
                            ' Check if Galque_Update is requested to stop
                            If CancellationPending Then
                                ' Check if Galque_Update is canceled
                                If IsCancelled Then
                                    ' Close the stream and skip updating
                                    downloadStream.Close()
                                    Return False
                                End If
                            End If
                            bytesRead = downloadStream.Read(resBuffer, 0, resBuffer.Length)
                            totalBytesRead += bytesRead
                            fileBytes.AddRange(resBuffer.Take(bytesRead))
                            DownloadCumulativeByteCount += bytesRead

                            ' If first download chunk is completed
                            If totalBytesRead >= 1024 * 1024 And Not DownloadTimeWasEstimated Then
                                ' Record the end time
                                timeStart.Stop()

                                ' Calculate the time taken to download the first MB
                                firstMbDownloadTime = timeStart.Elapsed.TotalSeconds

                                ' Convert the time taken to bytes per second
                                If firstMbDownloadTime > 0 Then
                                    firstMbDownloadSpeedBytesPerSecond = totalBytesRead / firstMbDownloadTime
                                    ' Also convert to megabits per second
                                    firstMbDownloadSpeedMbPerSecond = (firstMbDownloadSpeedBytesPerSecond * 8) / (1000 * 1000)
                                End If
                                ' Estimate the download time
                                If firstMbDownloadSpeedMbPerSecond > 0 Then
                                    ' Convert firstMbDownloadSpeedMbPerSecond back to bytes per second
                                    firstMbDownloadSpeedBytesPerSecond = (firstMbDownloadSpeedMbPerSecond * 1000 * 1000) / 8

                                    ' Calculate the download time in seconds
                                    firstMbDownloadTime = DownloadTotalBytes / firstMbDownloadSpeedBytesPerSecond

                                    ' At this point, firstMbDownloadTime represents the estimated time to download the file
                                    GalqueMsgqueApiClient.SendProgressStatus($"Estimate file download time {Now().Add(TimeSpan.FromSeconds(firstMbDownloadTime)):MM/dd/yyyy HHmm}", ClientID, GalProgram, OperationType, ResponseMessageId, 0)
                                    logger.WriteEntry($"Estimate file download time {Now().Add(TimeSpan.FromSeconds(firstMbDownloadTime)):MM/dd/yyyy HHmm}")
                                End If

                                DownloadTimeWasEstimated = True
                            End If

                            'Send status every mb downloaded
                            If DownloadCumulativeByteCount >= 1024 * 1024 Then 'At most every MB
                                GalqueMsgqueApiClient.SendDownloadProgressStatus(ClientID, totalBytesRead, OperationProgressPercent, GalProgram, DownloadTotalBytes, ResponseMessageId)
                                DownloadCumulativeByteCount = 0
                            End If
                        Loop While bytesRead <> 0

                        If totalBytesRead = DownloadTotalBytes Then
                            GalqueMsgqueApiClient.SendDownloadProgressStatus(ClientID, 1, OperationProgressPercent + 2, GalProgram, 1L, ResponseMessageId)
                            logger.WriteEntry("download finished")
                        End If
                    End Using

                    ' Save the bytes to the specified path in the startup folder; fewer bytes than
                    ' the announced length fail this attempt
                    If totalBytesRead > 0 AndAlso (DownloadTotalBytes = 0 OrElse totalBytesRead = DownloadTotalBytes) Then
                        File.WriteAllBytes(targetFilePath, fileBytes.ToArray())
                        DownloadIsSuccess = File.Exists(targetFilePath)
                    End If
                End Using
            Catch ex As Exception
                Try
                    logger.WriteEntry(ex.StackTrace)
                    logger.WriteEntry(ex.Message)
                Catch ex2 As Exception

                End Try
                DownloadIsSuccess = False
            End Try
        Loop While Not DownloadIsSuccess AndAlso attempts < maxAttempts

        Return DownloadIsSuccess
    End Function

    Private Shared Function ResolvePathInFolder(baseFolder As String, fileName As String) As String
        Dim basePath As String = If(String.IsNullOrEmpty(baseFolder), Directory.GetCurrentDirectory(), Path.GetFullPath(baseFolder))
        Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, fileName))
        Dim prefix As String = basePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        If fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Return fullPath
        End If
        Return Nothing
    End Function


End Class
