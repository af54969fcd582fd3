Imports OBVOTIX.EventLog
Imports Ack = OBVOTIX.EventLog.UpdateAcknowledgementEventMessage
Imports Note = OBVOTIX.EventLog.UpdateNotificationEventMessage
Imports Progress = OBVOTIX.EventLog.UpdateProgressEventMessage

''' <summary>
''' The texts of the product's event log messages: what Send writes, Parse reads back, and Parse
''' takes nothing else.
''' </summary>
Public Class EventMessageTests
    Inherits TrayTest

    <Fact>
    Public Sub Send_ThenParse_GivesEachMessageBackAsItsOwnKindOnly()
        ' Three messages go to the log in this order, each written through the library's own Send
        ' call. The indexes of Texts below rely on LogEntries returning the entries in that order.
        Progress.SendProgress(ServiceLogs.OBVOTIXService, Program("PCJIMSEpay"), Progress.ProgressStatus.Failed, 100, "2.0.1", "Installer exit code 5: 20% done")
        Dim Notice As New Note(ServiceLogs.OBVOTIXService) With {.Title = "Update ahead", .Message = "Save your work." & vbCrLf & "PC JIMS closes at 5 pm.", .TimeoutSeconds = 45}
        Notice.Send()
        Dim Answer As New Ack(ServiceLogs.OBVOTIXServiceAssistant, "request-7", True, Ack.AcknowledgementEventMessageTypes.ACKNOWLEDGEMENT_RESPONSE)
        Answer.Send()
        Dim Texts As String() = LogEntries().Select(Function(e) e.Message).ToArray()
        ' One time is passed to the parsers that take one. The expiry test below shows this is the
        ' time a notice's timeout is counted from.
        Dim Time As Date = Now

        Dim Step1 As Progress = Progress.ParseProgressMessage(ServiceLogs.ServiceLog, Texts(0), Time)
        ' The message text holds a colon and a percent sign, and parsing must keep it whole, after
        ' the program name, status, percentage and version.
        Assert.Equal("PCJIMSEpay Failed 100 2.0.1 Installer exit code 5: 20% done", $"{Step1.ProgramName} {Step1.Status} {Step1.ProgressPercentage} {Step1.Version} {Step1.MessageText}")
        Dim Shown As Note = Note.ParseFromEventMessage(ServiceLogs.ServiceLog, Texts(1), Time)
        ' The two-line Message must survive the round trip. UniqueId is set when the notice is
        ' built and must come back unchanged.
        Assert.Equal($"{Notice.UniqueId} Update ahead {Notice.Message} 45 NOTIFICATION_MESSAGE", $"{Shown.UniqueId} {Shown.Title} {Shown.Message} {Shown.TimeoutSeconds} {Shown.MessageType}")
        Dim Answered As Ack = Ack.ParseFromEventMessage(ServiceLogs.ServiceLog, Texts(2))
        ' This parser takes no time argument, because CreatedTime travels inside the text. It is
        ' compared in round-trip "o" format so fractions of a second count too.
        Assert.Equal($"request-7 True ACKNOWLEDGEMENT_RESPONSE {Answer.CreatedTime:o}", $"{Answered.UniqueId} {Answered.UserAccepted} {Answered.MessageType} {Answered.CreatedTime:o}")

        ' Each parser must return Nothing for another kind's text rather than misread it.
        Assert.Null(Note.ParseFromEventMessage(ServiceLogs.ServiceLog, Texts(0), Time))
        Assert.Null(Ack.ParseFromEventMessage(ServiceLogs.ServiceLog, Texts(1)))
        Assert.Null(Progress.ParseProgressMessage(ServiceLogs.ServiceLog, Texts(2), Time))
    End Sub

    <Fact>
    Public Sub Parse_OtherText_GivesNothing()
        ' Nothing, empty and plain text, plus near misses: an unknown status, a missing colon
        ' after the program name, a non-numeric TimeoutSeconds and a UserAccepted that is not a
        ' boolean. Every parser must return Nothing for each of them rather than throw.
        For Each Other As String In {Nothing, "", "User closed the notification.", "[PROGRESS_UPDATE] PCJIMSJury: Sleeping 40%",
                          "[PROGRESS_UPDATE] PCJIMSJury Updating 40%", "Title" & vbCrLf & "Text" & vbCrLf & "[NOTIFICATION_MESSAGE] UniqueId: x; TimeoutSeconds: soon",
                          "[ACKNOWLEDGEMENT_REQUEST] UniqueId: x; UserAccepted: Maybe; Created: 2024-01-01T00:00:00"}
            Assert.Null(Progress.ParseProgressMessage(ServiceLogs.ServiceLog, Other, Now))
            Assert.Null(Note.ParseFromEventMessage(ServiceLogs.ServiceLog, Other, Now))
            Assert.Null(Ack.ParseFromEventMessage(ServiceLogs.ServiceLog, Other))
        Next
    End Sub

    <Fact>
    Public Sub IsExpired_AfterTheNoticesTimeoutOrTwoMinutesForAnAcknowledgement()
        ' The notice has a 45 s timeout counted from the time passed to the parser: 40 s ago is
        ' not expired, 50 s ago is.
        Dim Text As String = (New Note(ServiceLogs.OBVOTIXService) With {.TimeoutSeconds = 45}).ToString()
        Assert.False(Note.ParseFromEventMessage(ServiceLogs.ServiceLog, Text, Now.AddSeconds(-40)).IsExpired)
        Assert.True(Note.ParseFromEventMessage(ServiceLogs.ServiceLog, Text, Now.AddSeconds(-50)).IsExpired)
        Dim Request As New Ack(ServiceLogs.OBVOTIXService, "r", False, Ack.AcknowledgementEventMessageTypes.ACKNOWLEDGEMENT_REQUEST)
        ' An acknowledgement has no timeout of its own, so its CreatedTime from the text is
        ' compared with two minutes: 110 s old is not expired, 130 s old is.
        Request.CreatedTime = Now.AddSeconds(-110)
        Assert.False(Ack.ParseFromEventMessage(ServiceLogs.ServiceLog, Request.ToString()).IsExpired)
        Request.CreatedTime = Now.AddSeconds(-130)
        Assert.True(Ack.ParseFromEventMessage(ServiceLogs.ServiceLog, Request.ToString()).IsExpired)
    End Sub

End Class
