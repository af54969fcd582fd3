''' <summary>
''' The progress window of the scan: one step for each county entry probed. It closes itself when
''' the bar is full.
''' </summary>
Public Class frmProgressFindDns
    Inherits Form

    Private ReadOnly pbProgress As New ProgressBar With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(360, 23)}

    Sub New(maxValue As Integer)
        Text = "Finding the update server"
        ClientSize = New Drawing.Size(384, 47)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ControlBox = False
        pbProgress.Maximum = maxValue
        Controls.Add(pbProgress)
        ' With its handle made here on its own thread, progress from other threads always comes
        ' through Invoke, so the bar never fills and closes the form before ShowDialog shows it.
        CreateHandle()
    End Sub

    Public ReadOnly Property MaximumProgress As Integer
        Get
            Return pbProgress.Maximum
        End Get
    End Property

    ''' <summary>
    ''' When full, the window closes and its handle goes at once: Mono never fails an Invoke that lands
    ''' after the form's thread stops, so a later Invoke must find no handle and fail at once.
    ''' </summary>
    Public Sub AddProgress(value As Integer)
        pbProgress.Value = Math.Min(pbProgress.Value + value, pbProgress.Maximum)
        If pbProgress.Value = pbProgress.Maximum Then
            Close()
            If IsHandleCreated Then DestroyHandle()
        End If
    End Sub
End Class
