Module ServiceAssistantMain

    ''' <summary>
    ''' Application entry point for the OBVOTIX Service Assistant.
    ''' </summary>
    <STAThread>
    Public Sub Main()
        Try
            ' Enable visual styles for better UI appearance
            System.Windows.Forms.Application.EnableVisualStyles()
            ' Must run before any window is created, or it throws InvalidOperationException.
            ' Startup errors are logged below.
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)

            ' Show tray application
            System.Windows.Forms.Application.Run(New TrayServiceHost())

        Catch ex As System.Exception
            ' Startup errors go to the event log, as the tray host's own do
            Using Logger As New OBVOTIX.EventLog.OBVOTIXEventLogger(EventLog.ServiceLogs.OBVOTIXServiceAssistant, False)
                Logger.WriteEntry($"{ex}")
            End Using
        End Try
    End Sub

End Module
