' Runs a named-pipe server that holds one authenticated client session at a time and exchanges
' DPAPI-encrypted XML messages with it. StartServer builds the pipe options and starts
' AcceptLoopAsync. That loop keeps AcceptConnectionsAsync running and waits
' RestartDelayMilliseconds after an unexpected failure. Each accepted pipe is published as
' CurrentClient until HandleSessionAsync returns. Incoming Command documents are answered through
' ProcessPipeMessage, and incoming Message documents resolve pending acknowledgements. Every
' outbound message, whether a reply or a push from the public send methods, goes through
' SendToClientAsync, which targets whatever client is current and serialises writes.
Imports System.Collections.Generic
Imports System.Runtime.Remoting.Contexts
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Xml
Imports OBVOTIX.IPC
Imports OBVOTIX.Services.Diagnostics
Imports OBVOTIXEncryption
Imports OBVOTIXSharedModules
Imports System.Xml.Linq
Imports System.ComponentModel

Namespace UpdateService

    ''' <summary>
    ''' Owns the named-pipe server used to deliver progress notifications and acknowledgement requests to a connected client.
    ''' </summary>
    Public Class UpdateServicePipeServer

#Region "Constants"

        Private Const PipeName As String = "BelviZoPipe"

#End Region

#Region "Fields - Private"

        ''' <summary>
        ''' Built once in StartServer and reused for every SecureServerPipe, so StartServer must run
        ''' before any connection can be accepted.
        ''' </summary>
        Private PipeServerOptions As PipeChannelOptions
        Private PipeServerListenerTask As Task
        ''' <summary>
        ''' Both loops check this flag only between iterations, so an await already in progress
        ''' keeps running until it completes or the token is cancelled.
        ''' </summary>
        Private IsPipeServerRunning As Boolean
        Private MaxServerInstances As Integer = 1
        Private RestartDelayMilliseconds As Integer = 3000
        ''' <summary>
        ''' How long SendAcknowledgementRequestAsync waits for a matching AcknowledgementResponse
        ''' before it gives up and returns False.
        ''' </summary>
        Private AcknowledgementTimeout As TimeSpan = TimeSpan.FromMinutes(2)
        ''' <summary>
        ''' Guarded by ClientLock. It is set only after authentication succeeds and is cleared when
        ''' that same session ends.
        ''' </summary>
        Private CurrentClient As SecureServerPipe
        Private ClientLock As New Object()
        ''' <summary>
        ''' A SemaphoreSlim is used instead of SyncLock because Visual Basic does not allow Await
        ''' inside SyncLock. It keeps session replies and pushed messages from writing to the pipe
        ''' at the same time.
        ''' </summary>
        Private ClientSendLock As New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' Keyed by UniqueId. An entry is added by SendAcknowledgementRequestAsync and removed
        ''' either by HandleClientMessage or by the request's own Finally block.
        ''' </summary>
        Private PendingAcknowledgements As New Dictionary(Of String, TaskCompletionSource(Of Boolean))()
        Private PendingAcknowledgementsLock As New Object()

#End Region

#Region "Public Properties"

        Public ReadOnly Property IsRunning() As Boolean
            Get
                Return IsPipeServerRunning
            End Get
        End Property

        Public ReadOnly Property IsClientConnected() As Boolean
            Get
                SyncLock ClientLock
                    Return CurrentClient IsNot Nothing AndAlso CurrentClient.IsConnected
                End SyncLock
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Returns True once the listener task is scheduled, not when a client connects. Any error
        ''' while building the options is logged and gives False.
        ''' </summary>
        Public Function StartServer(CancellationToken As Threading.CancellationToken) As Boolean

            Try
                Dim PipeChannelBuilder As New PipeChannelOptionsBuilder
                PipeChannelBuilder = PipeChannelBuilder.WithPipeName(PipeName)
                PipeChannelBuilder = PipeChannelBuilder.WithConnectTimeout(TimeSpan.FromSeconds(15))
                PipeChannelBuilder = PipeChannelBuilder.WithMaxServerInstances(MaxServerInstances)

                PipeServerOptions = PipeChannelBuilder.Build()

                IsPipeServerRunning = True
                PipeServerListenerTask = Task.Run(Function() AcceptLoopAsync(CancellationToken), CancellationToken)
                Return True

            Catch ex As Exception
                EventLog.WriteEntry(ex.Message & ex.StackTrace, EventLogs.UpdateService)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' No cancellation is signalled here, so the listener may still be blocked in a wait when
        ''' the 5-second join expires. Exceptions from Wait are discarded.
        ''' </summary>
        Public Sub StopServer()
            Try
                IsPipeServerRunning = False

                If PipeServerListenerTask IsNot Nothing Then
                    Try : PipeServerListenerTask.Wait(5000) : Catch : End Try
                End If
            Catch ex As Exception
                EventLog.WriteEntry(ex.Message & ex.StackTrace, EventLogs.UpdateService)
            End Try
        End Sub

        ''' <summary>
        ''' Sends one Progress message, for example Program, Status, Percentage 40, Version and
        ''' Text. The percentage is not range-checked, and the call completes without sending
        ''' anything when no client is connected.
        ''' </summary>
        Public Function SendProgressAsync(ProgramName As String, Status As String, ProgressPercentage As Integer, Version As String, Optional MessageText As String = "") As Task
            Dim Element As New XElement("Message")

            Element.SetAttributeValue("Type", "Progress")
            ' "G" is the culture-dependent general date/time pattern, so the text of Time follows
            ' the service's locale.
            Element.SetAttributeValue("Time", Now.ToString("G"))
            Element.Add(New XElement("Program", ProgramName))
            Element.Add(New XElement("Status", Status))
            Element.Add(New XElement("Percentage", ProgressPercentage))
            Element.Add(New XElement("Version", Version))
            Element.Add(New XElement("Text", MessageText))

            Return SendToClientAsync(Element.ToString(SaveOptions.DisableFormatting))

        End Function

        ''' <summary>
        ''' A fresh UniqueId is generated here, but no pending entry is registered for it. An
        ''' AcknowledgementResponse carrying that id finds no match and is ignored.
        ''' </summary>
        Public Function SendNotificationAsync(Title As String, Body As String, Optional TimeoutSeconds As Integer = 30) As Task
            Dim Element As New XElement("Message")

            Element.SetAttributeValue("Type", "Notification")
            Element.SetAttributeValue("Time", Now.ToString("G"))
            Element.Add(New XElement("UniqueId", Guid.NewGuid().ToString("N")))
            Element.Add(New XElement("Title", Title))
            Element.Add(New XElement("Body", Body))
            Element.Add(New XElement("TimeoutSeconds", TimeoutSeconds))

            Return SendToClientAsync(Element.ToString(SaveOptions.DisableFormatting))

        End Function

        ''' <summary>
        ''' Only AcknowledgementResponse messages are handled. Accepted is read with
        ''' Boolean.TryParse, so any value other than "True" or "False" (case-insensitive) counts as
        ''' False.
        ''' </summary>
        Private Sub HandleClientMessage(Message As XElement)
            Dim Type As String = CStr(Message.Attribute("Type"))
            If Type <> "AcknowledgementResponse" Then
                Return
            End If

            Dim UniqueId As String = CStr(Message.Element("UniqueId"))
            Dim Accepted As Boolean
            Boolean.TryParse(CStr(Message.Element("Accepted")), Accepted)

            Dim Pending As TaskCompletionSource(Of Boolean) = Nothing
            ' The entry is removed inside the lock, so a duplicate response for the same id finds
            ' nothing and cannot complete the source twice.
            SyncLock PendingAcknowledgementsLock
                If PendingAcknowledgements.TryGetValue(UniqueId, Pending) Then
                    PendingAcknowledgements.Remove(UniqueId)
                End If
            End SyncLock

            ' Completion happens outside the lock because completing the source may run the
            ' waiting request's continuation inline, and that continuation takes this lock in its
            ' Finally block.
            If Pending IsNot Nothing Then
                Pending.TrySetResult(Accepted)
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the client answers with Accepted true in time. It returns False
        ''' when no client is connected or the timeout passes. Send failures propagate to the
        ''' caller.
        ''' </summary>
        Public Async Function SendAcknowledgementRequestAsync(Prompt As String) As Task(Of Boolean)
            Dim Pending As New TaskCompletionSource(Of Boolean)()

            Dim UniqueId As String

            ' If the client drops after this check, SendToClientAsync skips the write and this
            ' call waits out the full timeout before returning False.
            If Not IsClientConnected Then
                Return False
            End If

            Dim MessageElement As New XElement("Message")
            MessageElement.SetAttributeValue("Type", "AcknowledgementRequest")
            MessageElement.SetAttributeValue("Time", Now.ToString("G"))
            UniqueId = Guid.NewGuid().ToString("N")
            MessageElement.Add(New XElement("UniqueId", UniqueId))
            MessageElement.Add(New XElement("Prompt", Prompt))

            ' The entry is registered before sending so that a fast reply, handled on the session
            ' loop, always finds it.
            SyncLock PendingAcknowledgementsLock
                PendingAcknowledgements(UniqueId) = Pending
            End SyncLock

            Try
                Await SendToClientAsync(MessageElement.ToString(SaveOptions.DisableFormatting)).ConfigureAwait(False)

                ' Example: a reply after 30 seconds completes Pending.Task first and its value is
                ' returned. With no reply for 2 minutes the delay wins and the call returns False.
                Dim CompletedTask As Task = Await Task.WhenAny(Pending.Task, Task.Delay(AcknowledgementTimeout)).ConfigureAwait(False)
                If CompletedTask Is Pending.Task Then
                    Return Await Pending.Task.ConfigureAwait(False)
                End If

                Return False
            Finally
                ' Runs on success, timeout or exception, so a reply that arrives after the timeout
                ' finds no entry and is dropped.
                SyncLock PendingAcknowledgementsLock
                    PendingAcknowledgements.Remove(UniqueId)
                End SyncLock
            End Try
        End Function

        ''' <summary>
        ''' Supervises the accept loop. Exceptions reach here mainly from constructing a pipe, which
        ''' sits outside AcceptConnectionsAsync's Try. They are logged only while the server is
        ''' meant to run, and the next pass waits 3000 ms first. Cancellation, including
        ''' cancellation during that wait, ends the loop.
        ''' </summary>
        Private Async Function AcceptLoopAsync(CancellationToken As Threading.CancellationToken) As Task
            Dim RestartPending As Boolean

            Do While IsPipeServerRunning AndAlso Not CancellationToken.IsCancellationRequested
                Try

                    If RestartPending Then
                        RestartPending = False
                        Await Task.Delay(RestartDelayMilliseconds, CancellationToken).ConfigureAwait(False)
                    End If

                    Await AcceptConnectionsAsync(CancellationToken).ConfigureAwait(False)

                Catch ex As OperationCanceledException
                    Exit Do
                Catch ex As Exception
                    If IsPipeServerRunning Then
                        EventLog.WriteEntry(ex.Message & ex.StackTrace, EventLogs.UpdateService)
                        RestartPending = True
                    End If
                End Try
            Loop

        End Function

        ''' <summary>
        ''' Handles connections strictly one after another: a new pipe is created and awaited only
        ''' after the previous session has ended and its pipe has been disposed.
        ''' </summary>
        Private Async Function AcceptConnectionsAsync(CancellationToken As Threading.CancellationToken) As Task

            Do While IsPipeServerRunning AndAlso Not CancellationToken.IsCancellationRequested

                Dim Server As SecureServerPipe = New SecureServerPipe(PipeServerOptions)

                Try

                    Await Server.WaitForConnectionAsync(CancellationToken).ConfigureAwait(False)
                    Await Server.AuthenticateAsync(CancellationToken).ConfigureAwait(False)

                    SyncLock ClientLock
                        ' The client is published only after authentication, so no outbound
                        ' message goes to an unauthenticated pipe.
                        CurrentClient = Server
                    End SyncLock

                    Try
                        Using Server
                            Await HandleSessionAsync(Server, CancellationToken).ConfigureAwait(False)
                        End Using

                    Finally

                        SyncLock ClientLock
                            ' The identity check stops this cleanup from clearing a client that
                            ' has already replaced this one.
                            If CurrentClient Is Server Then
                                CurrentClient = Nothing
                            End If
                        End SyncLock

                    End Try

                Catch ex As OperationCanceledException
                    ' Cancellation is swallowed here rather than rethrown. The loop condition then
                    ' sees the cancelled token and exits.
                    If Server IsNot Nothing Then
                        Server.Dispose()
                    End If
                Catch ex As PipeAuthenticationFailedException
                    If Server IsNot Nothing Then
                        Server.Dispose()
                    End If

                    EventLog.WriteEntry(ex.Message & ex.StackTrace, EventLogs.UpdateService)
                Catch ex As Exception
                    If Server IsNot Nothing Then
                        Server.Dispose()
                    End If

                    EventLog.WriteEntry(ex.Message & ex.StackTrace, EventLogs.UpdateService)
                End Try
            Loop

        End Function

        ''' <summary>
        ''' Reads frames until the client closes the pipe (a Nothing result) or the token is
        ''' cancelled. Any exception, including a decryption failure, is logged and ends only this
        ''' session, so the caller still clears and disposes the pipe.
        ''' </summary>
        Private Async Function HandleSessionAsync(Server As SecureServerPipe, CancellationToken As Threading.CancellationToken) As Task

            Try

                Do While Not CancellationToken.IsCancellationRequested

                    Dim Encrypted As Byte() = Await Server.ReadMessageByteAsync(CancellationToken).ConfigureAwait(False)
                    If Encrypted Is Nothing Then
                        Exit Do
                    End If

                    Dim Decrypted As Byte() = Nothing
                    Dim RawText As String
                    Dim Message As XElement

                    Decrypted = DPAPI.DPAPIDecrypt(Encrypted, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
                    RawText = Encoding.UTF8.GetString(Decrypted)
                    ' The decrypted bytes are erased as soon as they are decoded. RawText keeps
                    ' the plaintext as an ordinary string.
                    DPAPI.SecureErase(Decrypted)

                    Try
                        Message = XElement.Parse(RawText)
                    Catch
                        ' Not XML — ignore
                        Continue Do
                    End Try

                    ' Root names other than Command and Message are ignored without a reply.
                    Select Case Message.Name.LocalName
                        Case "Command"
                            ' The reply goes through SendToClientAsync, which during a session
                            ' targets this same pipe because it is CurrentClient.
                            Dim Response As String = Await ProcessPipeMessage(RawText).ConfigureAwait(False)
                            Await SendToClientAsync(Response).ConfigureAwait(False)

                        Case "Message"
                            HandleClientMessage(Message)

                    End Select
                Loop

            Catch ex As Exception
                EventLog.WriteEntry(ex.Message & vbCrLf & ex.StackTrace, EventLogs.UpdateService)
            End Try

        End Function

        ''' <summary>
        ''' Takes a snapshot of CurrentClient, returns quietly if there is none, then encrypts and
        ''' writes while holding ClientSendLock. CancellationToken.None means server cancellation
        ''' does not abort a write already in progress.
        ''' </summary>
        Private Async Function SendToClientAsync(Xml As String) As Task

            Dim Encrypted As Byte() = Nothing
            Dim TargetClient As SecureServerPipe

            SyncLock ClientLock
                TargetClient = CurrentClient
            End SyncLock

            If TargetClient Is Nothing Then
                Return
            End If

            Await ClientSendLock.WaitAsync().ConfigureAwait(False)

            Try

                Encrypted = DPAPI.DPAPIEncrypt(System.Text.Encoding.UTF8.GetBytes(Xml), Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)

                Await TargetClient.SendMessageAsync(Encrypted, Threading.CancellationToken.None).ConfigureAwait(False)

            Finally
                ' The ciphertext buffer is erased and the semaphore released even when encryption
                ' or sending fails.
                DPAPI.SecureErase(Encrypted)
                ClientSendLock.Release()
            End Try
        End Function

        ''' <summary>
        ''' Builds a GETSTATUS payload such as Result Running, IsAPIRunning Running or Unreacheable,
        ''' and the installed Version. Reading Status of a service that does not exist throws
        ''' InvalidOperationException, which ProcessPipeMessage reports as an internal error.
        ''' </summary>
        Private Async Function ToStatusElement() As Task(Of XElement)

            Dim Result As String = String.Empty
            Using Service As New ServiceController("BelviZo")
                Result = Service.Status.ToString
                Debug.Print(Result)
            End Using

            Dim IsAPIRunning As String
            If Await GalPCDomainNameProvider.IsUpdateServiceAPIAvailable() Then
                IsAPIRunning = "Running"
            Else
                IsAPIRunning = "Unreacheable"
            End If

            Dim Version As String = GalProgramUtilities.GetInstalledGalProgramVersion(GALProgramOption.UpdateService)

            Return New XElement("Status",
                                              New XElement("Result", Result),
                                              New XElement("IsAPIRunning", IsAPIRunning),
                                              New XElement("Version", Version))

        End Function

        ''' <summary>
        ''' Always returns a Response document and never throws. The attribute lookup for "name" is
        ''' case-sensitive, but its value is trimmed and upper-cased, so " getStatus " matches
        ''' GETSTATUS.
        ''' </summary>
        Private Async Function ProcessPipeMessage(RawMessage As String) As Task(Of String)
            Try

                Dim Message As XElement = XElement.Parse(RawMessage)
                If Message.Name.LocalName <> "Command" Then
                    Return BuildErrorResponse("Invalid command XML.")
                End If

                Dim CommandName As String = Message.Attribute("name")?.Value
                If String.IsNullOrEmpty(CommandName) Then
                    Return BuildErrorResponse("Missing command name.")
                End If

                CommandName = CommandName.Trim.ToUpperInvariant

                Select Case CommandName
                    Case "GETSTATUS"

                        Dim StatusElement As XElement = Await ToStatusElement()

                        Return BuildSuccessResponse(StatusElement)

                    Case Else
                        Return BuildErrorResponse("Unknown command: " & CommandName)
                End Select
            Catch ex As XmlException

                ' Parse errors get a fixed message. Other errors include the exception text in the
                ' reply.
                EventLog.WriteEntry(ex.Message, EventLogs.UpdateService)
                Return BuildErrorResponse("Invalid command XML.")
            Catch ex As Exception

                EventLog.WriteEntry(ex.Message, EventLogs.UpdateService)
                Return BuildErrorResponse("Internal error: " & ex.Message)

            End Try
        End Function

        ''' <summary>
        ''' Example: Response with success="true" wrapping Data, which wraps the Status element,
        ''' written on a single line.
        ''' </summary>
        Private Function BuildSuccessResponse(Payload As XElement) As String
            Dim Response As New XElement("Response",
                                         New XAttribute("success", "true"),
                                         New XElement("Data", Payload))

            Return Response.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Example: BuildErrorResponse("Missing command name.") gives a Response with
        ''' success="false" and a single Error child holding that text.
        ''' </summary>
        Private Function BuildErrorResponse(Message As String) As String
            Dim Response As New XElement("Response",
                                         New XAttribute("success", "false"),
                                         New XElement("Error", Message))

            Return Response.ToString(SaveOptions.DisableFormatting)
        End Function

#End Region

    End Class

End Namespace
