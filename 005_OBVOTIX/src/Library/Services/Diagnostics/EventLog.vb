Namespace Services.Diagnostics

    ''' <summary>
    ''' Where an entry goes: ConsoleOnly writes to the console, every other value is a source of the
    ''' product's event log, the log the Service Assistant reads.
    ''' </summary>
    Public Enum EventLogs
        ConsoleOnly
        UpdateService
        Application
        System
        SystemLogs
    End Enum

    ''' <summary>
    ''' The product's event log ("OBVOTIX"), written under the source that an EventLogs value names;
    ''' the service writes as "BelviZo", its service name.
    ''' </summary>
    Public Class EventLog
        Inherits System.Diagnostics.EventLog

        Public Const ProductLogName As String = "OBVOTIX"

        Private ReadOnly Target As EventLogs

        Public Sub New(Target As EventLogs)
            MyBase.New(ProductLogName)
            Me.Target = Target
            If Target <> EventLogs.ConsoleOnly Then
                Source = SourceName(Target)
                If Not SourceExists(Source) Then CreateEventSource(Source, ProductLogName)
            End If
        End Sub

        Private Shared Function SourceName(Target As EventLogs) As String
            If Target = EventLogs.UpdateService Then Return "BelviZo"
            Return $"BelviZo{Target}"
        End Function

        Public Overloads Sub WriteEntry(Message As String)
            If Target = EventLogs.ConsoleOnly Then
                Console.WriteLine(Message)
            Else
                MyBase.WriteEntry(Message)
            End If
        End Sub

        Public Overloads Shared Sub WriteEntry(Message As String, Target As EventLogs)
            Using Log As New EventLog(Target)
                Log.WriteEntry(Message)
            End Using
        End Sub

    End Class

End Namespace
