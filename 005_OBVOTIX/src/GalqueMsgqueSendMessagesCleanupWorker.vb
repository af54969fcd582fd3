' Deletes messages on a remote update service over HTTPS from a BackgroundWorker thread, in one of
' two modes chosen by the RunWorkerAsync argument. With an argument (one ID, a list of IDs, or a
' list of Message objects), each message is deleted once in order. With no argument,
' StartContinuousMode must first set the sender; then the loop fetches that sender's read
' messages, keeps those created before DeletionCutoffDate, deletes them, and sleeps PollInterval
' until StopContinuousMode cancels its token. One HttpClient serves every request, and network
' errors are swallowed rather than thrown.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Threading
Imports OBVOTIX.Galque

Public Class GalqueMsgqueSendMessagesCleanupWorker
	Inherits System.ComponentModel.BackgroundWorker

	''' <summary>
	''' Milliseconds passed to Thread.Sleep, so the default 10000 means ten seconds between polling
	''' rounds.
	''' </summary>
	Public Property PollInterval As Integer = 10000
	Private HttpClient As New HttpClient()
	Private CancellationTokenSource As System.Threading.CancellationTokenSource
	Private ContinuousMessageSender As String
	''' <summary>
	''' Messages qualify only if created strictly before this; left at its default Date (the minimum
	''' value), no message passes the filter.
	''' </summary>
	Public Property DeletionCutoffDate As Date

	''' <summary>
	''' Shadows only hides the base member, so reading through this type gives True; the constructor
	''' sets the real base flags that BackgroundWorker acts on.
	''' </summary>
	Public Shadows ReadOnly Property WorkerReportsProgress As Boolean
		Get
			Return True
		End Get
	End Property

	Public Shadows ReadOnly Property WorkerSupportsCancellation As Boolean
		Get
			Return True
		End Get
	End Property

	Public Sub New()
		MyBase.WorkerReportsProgress = True
		MyBase.WorkerSupportsCancellation = True
	End Sub

	''' <summary>
	''' A new token source is made on each start, so a stopped loop can be started again; calls
	''' while busy are ignored. MessageSender names whose read messages are deleted.
	''' </summary>
	Public Sub StartContinuousMode(MessageSender As String)
		If Not IsBusy Then
			ContinuousMessageSender = MessageSender
			CancellationTokenSource = New System.Threading.CancellationTokenSource()
			RunWorkerAsync()
		End If
	End Sub

	''' <summary>
	''' Cancels only the continuous loop's token; argument runs instead watch CancellationPending,
	''' which CancelAsync sets. Does nothing before the first start.
	''' </summary>
	Public Sub StopContinuousMode()
		If CancellationTokenSource IsNot Nothing Then
			CancellationTokenSource.Cancel()
		End If
	End Sub

	Private Function FilterMessagesByDeletionDate(Messages As List(Of Galque.Message)) As List(Of Galque.Message)
		Return Messages.Where(Function(m) m.MessageCreationTime < DeletionCutoffDate).ToList()
	End Function

	''' <summary>
	''' The base call runs any DoWork handlers before the deletions start.
	''' </summary>
	Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
		Dim Messages As New List(Of Galque.Message)

		MyBase.OnDoWork(e)

		If e.Argument IsNot Nothing Then
			' Select Case True takes the first Case whose TypeOf test holds.
			Select Case True
				Case TypeOf e.Argument Is List(Of String)
					' Assume a list of message IDs
					Messages = CType(e.Argument, List(Of String)).Select(Function(id) New Message With {.MessageID = id}).ToList()

				Case TypeOf e.Argument Is String
					' Single message ID
					Messages.Add(New Message With {.MessageID = CType(e.Argument, String)})

				Case TypeOf e.Argument Is List(Of Message)
					' Assume a list of Message objects
					Messages = CType(e.Argument, List(Of Message))

				Case Else
					Throw New ArgumentException("Unsupported argument type.")
			End Select

			For Each message In Messages
				' Checked before each delete, so cancelling stops between deletions, never during
				' one; e.Cancel flags the run as cancelled to RunWorkerCompleted.
				If CancellationPending Then
					e.Cancel = True
					Exit For
				End If

				' Blocks the worker thread until the request ends; the Boolean result is not
				' looked at, so a failed delete moves on to the next ID.
				DeleteMessageAsync(message.MessageID).Wait()
			Next
		Else
			If ContinuousMessageSender Is Nothing Then Throw New ArgumentException("For continuous mode provide the message sender.")

			While Not CancellationTokenSource.Token.IsCancellationRequested
				' Fetch read messages
				Dim Response = FetchReadMessagesToDeleteAsync(ContinuousMessageSender).Result

				' Delete messages based on the criteria
				For Each message In Response
					' Leaves the whole loop mid-batch, skipping the sleep.
					If CancellationTokenSource.Token.IsCancellationRequested Then Exit While

					DeleteMessageAsync(message.MessageID).Wait()
				Next

				' Sleeps without watching the token, so a stop request can take up to PollInterval
				' to be noticed.
				Thread.Sleep(PollInterval)
			End While
		End If
	End Sub

	''' <summary>
	''' True only for a 2xx status; any exception, such as an unreachable host, gives False.
	''' </summary>
	Private Async Function DeleteMessageAsync(MessageID As String) As Task(Of Boolean)
		Try
			Dim Response As HttpResponseMessage = Await HttpClient.DeleteAsync(String.Format("https://{0}:8443/updateService/deleteMessage?msgId={1}", GalPcDnsAddressProvider.GalPcDns, MessageID))
			Return Response.IsSuccessStatusCode
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' A non-success status or an exception returns an empty list, so that round deletes nothing
	''' and the loop polls again after sleeping.
	''' </summary>
	Private Async Function FetchReadMessagesToDeleteAsync(MessageSender As String) As Task(Of List(Of Message))
		Try
			Dim Response As HttpResponseMessage = Await HttpClient.GetAsync($"https://{GalPcDnsAddressProvider.GalPcDns}:8443/updateService?command=getMessagesSentFrom&messageSender={MessageSender}&&messageRead=Y")

			If Response.IsSuccessStatusCode Then
				Dim ResponseFromServer As String = Await Response.Content.ReadAsStringAsync()
				Dim ReadMessages As List(Of Message) = Message.ProcessWebXmlResponse(ResponseFromServer)
				Return FilterMessagesByDeletionDate(ReadMessages)
			Else
				Return New List(Of Message)
			End If

		Catch ex As Exception
			Return New List(Of Message)
		End Try
	End Function
End Class
