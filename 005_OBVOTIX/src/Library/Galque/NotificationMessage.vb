Namespace Galque

    ''' <summary>
    ''' A notification from the update server (MSGTYP NotificationMessage).
    ''' </summary>
    Public Class NotificationMessage
        Inherits Message
    End Class

End Namespace
