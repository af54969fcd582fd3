Namespace EventLog

    ''' <summary>
    ''' The sources that write to the product's event log. They are sources of one log, so what
    ''' one of them writes is read by every logger.
    ''' </summary>
    Public Enum ServiceLogs
        OBVOTIXServiceAssistant
        ServiceLog
        OBVOTIXService
        ServiceAssistant
    End Enum

    Public Enum EventIDs As UInteger
        ''' <summary>Progress, notification and acknowledgement messages.</summary>
        UPDATE_MESSAGE = 12982
        PASSWORD_RESET_REQUEST = 24213
    End Enum

    ''' <summary>
    ''' The product's event log, written under the source named by a <see cref="ServiceLogs" />
    ''' member. Entries holds the entries of all sources.
    ''' </summary>
    Public Class OBVOTIXEventLogger
        Inherits System.Diagnostics.EventLog

        Public Const ProductLogName As String = "OBVOTIX"

        Public Sub New(Log As ServiceLogs, EnableRaisingEvents As Boolean)
            MyBase.New(ProductLogName, ".", Log.ToString())
            Me.EnableRaisingEvents = EnableRaisingEvents
        End Sub

        Public Sub SendEventMessage(EventID As EventIDs, Message As String)
            WriteEntry(Message, EventLogEntryType.Information, CInt(EventID))
        End Sub

        Public Shared Sub SendEventMessage(Log As ServiceLogs, EventID As UInteger, Message As String)
            Using Logger As New OBVOTIXEventLogger(Log, False)
                Logger.SendEventMessage(CType(EventID, EventIDs), Message)
            End Using
        End Sub

    End Class

End Namespace
