Namespace Galque

    ''' <summary>
    ''' The kinds of message on the update server's queue; they go on the wire (MSGTYP) by name.
    ''' </summary>
    Public Enum MessageTypes
        NotificationMessage
        UpdateMessage
        UpdateCode
        ServUpdateCode
        UninstallStart
        Must_Stop_Install
        GalProgramsInfoRequest
        HealthInfoRequest
        MachineInfoRequest
        UpdateServiceHealthReport
        MessageProcessingStatus
        ProgressStatusMessage
        DetailedProgressStatusMessage
        ClientMachineInformation
        GalProgamInformation
    End Enum

    ''' <summary>
    ''' What the client reports about a message it received (MessageStatus, by name).
    ''' </summary>
    Public Enum MessageProcessingStatus
        Read
        Consumed
        Unknown
        UknownMessageType
    End Enum

    ''' <summary>
    ''' The queue's named recipients: the update service on every client, and the publisher that
    ''' reads what clients send.
    ''' </summary>
    Public NotInheritable Class MessageRecipients
        Public Const BelviZo As String = "BelviZo"
        Public Const GALAppPublisher As String = "GALAppPublisher"

        Private Sub New()
        End Sub
    End Class

End Namespace
