' Keeps a persistent record of read message IDs: an in-memory list mirrored to an XML file of the
' form Messages root with MessageID children in the common XML directory. The constructor makes
' sure the directory exists and loads the file, creating an empty one first if absent. Add and
' remove methods skip IDs already present or missing and rewrite the whole file only when the list
' changed. The filter methods split a message list by whether each ID is recorded. File errors are
' swallowed, leaving the in-memory list as it was.
Imports System.IO
Imports System.Xml.Linq

Public Class ReceivedMessagesTracker
	Public Shared ReadOnly Property MessagesIDFilename As String = "msgidsrd.xml"
	''' <summary>
	''' Computed once when the type is first used.
	''' </summary>
	Public Shared ReadOnly Property MessagesIDFilepath As String = Path.Combine(WorkingDirectory.CommonXmlFilesDirectory, MessagesIDFilename)
	Private PropertyVarMessagesIdRead As New List(Of String)
	''' <summary>
	''' Returns the live list, not a copy; edits made directly through it are not written to the
	''' file.
	''' </summary>
	Public ReadOnly Property MessagesIdRead() As List(Of String)
		Get
			Return PropertyVarMessagesIdRead
		End Get
	End Property

	Public Function HasMessageAlreadyBeenRead(messageID As String) As Boolean
		' Linear, case-sensitive string match.
		Return PropertyVarMessagesIdRead.Contains(messageID)
	End Function

	Public Sub RemoveMessageID(Message As OBVOTIX.Galque.Message)
		RemoveMessageID(Message.MessageID)
	End Sub

	Public Sub RemoveMessageID(MessageID As String)
		If PropertyVarMessagesIdRead.Contains(MessageID) Then
			PropertyVarMessagesIdRead.Remove(MessageID)
			SaveMessageIDsToFile()
		End If
	End Sub

	Public Sub RemoveMessageIDs(Messages As List(Of OBVOTIX.Galque.Message))
		' Matches are collected first so the list is not changed while being queried.
		Dim MessagesToBeRemoved As List(Of OBVOTIX.Galque.Message) = Messages.Where(
			Function(m)
				Return PropertyVarMessagesIdRead.Contains(m.MessageID)
			End Function).ToList()

		If MessagesToBeRemoved.Any() Then
			For Each Message In MessagesToBeRemoved
				MessagesIdRead.Remove(Message.MessageID)
			Next
			SaveMessageIDsToFile()
		End If
	End Sub


	Public Sub AddMessageID(messageID As String)
		If Not PropertyVarMessagesIdRead.Contains(messageID) Then
			PropertyVarMessagesIdRead.Add(messageID)
			SaveMessageIDsToFile()
		End If
	End Sub

	Public Sub AddMessageIDs(Messages As List(Of OBVOTIX.Galque.Message))
		Dim UnReadMessages = Messages.Where(
			Function(m)
				Return Not PropertyVarMessagesIdRead.Contains(m.MessageID)
			End Function).ToList

		If UnReadMessages.Any() Then
			PropertyVarMessagesIdRead.AddRange(UnReadMessages.Select(Function(m) m.MessageID).ToList)
			SaveMessageIDsToFile()
		End If
	End Sub

	Public Sub ClearAllMessageIDs()
		PropertyVarMessagesIdRead.Clear()
		' Writes an empty root even when the list was already empty.
		SaveMessageIDsToFile()
	End Sub

	Private Sub LoadMessageIDsFromFile()
		Try
			' Creating an empty root first lets the load below succeed on a first run.
			If Not File.Exists(MessagesIDFilepath) Then
				Dim xmlRoot As New XElement("Messages")
				xmlRoot.Save(MessagesIDFilepath)
			End If

			Dim doc = XDocument.Load(MessagesIDFilepath)
			' Clearing makes the file content replace, not extend, the list.
			PropertyVarMessagesIdRead.Clear()
			For Each element In doc.Root.Elements("MessageID")
				' Whitespace is trimmed and blank entries are skipped.
				Dim id As String = element.Value.Trim()
				If Not String.IsNullOrEmpty(id) Then
					PropertyVarMessagesIdRead.Add(id)
				End If
			Next
		Catch ex As Exception
		End Try
	End Sub

	Private Sub SaveMessageIDsToFile()

		Try
			Dim xmlRoot As New XElement("Messages",
				PropertyVarMessagesIdRead.Select(Function(id) New XElement("MessageID", id)))
			' Overwrites the whole file with the current list.
			xmlRoot.Save(MessagesIDFilepath)
		Catch ex As Exception
		End Try
	End Sub

	Public Function FilterUnreadMessages(messagesToCheck As List(Of OBVOTIX.Galque.Message)) As List(Of OBVOTIX.Galque.Message)
		Return messagesToCheck.Where(
			Function(m)
				Return Not PropertyVarMessagesIdRead.Contains(m.MessageID)
			End Function).ToList
	End Function

	Public Function FilterReadMessages(messagesToCheck As List(Of OBVOTIX.Galque.Message)) As List(Of OBVOTIX.Galque.Message)
		Return messagesToCheck.Where(
			Function(m)
				Return PropertyVarMessagesIdRead.Contains(m.MessageID)
			End Function).ToList
	End Function

	Public Sub New()
		If Not Directory.Exists(WorkingDirectory.CommonXmlFilesDirectory) Then
			Directory.CreateDirectory(WorkingDirectory.CommonXmlFilesDirectory)
		End If

		LoadMessageIDsFromFile()
	End Sub
End Class
