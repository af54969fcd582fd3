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
            ' Startup errors are swallowed below.
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)

            ' Show tray application
            System.Windows.Forms.Application.Run(New TrayServiceHost())

        Catch ex As System.Exception
            ' Silently handle startup errors
        End Try
    End Sub

End Module
