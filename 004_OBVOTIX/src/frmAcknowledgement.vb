''' <summary>
''' A confirmation dialog that counts down and closes itself as cancelled when the countdown runs
''' out. The constructor sets a 120-second count and a one-second timer. Load starts the timer, and
''' each Tick lowers the shared TimeoutSeconds and rewrites the title. OK, Cancel, Enter, Escape and
''' expiry all stop the timer and set DialogResult before Close. FormClosing then asks for
''' confirmation only when the user cancels with time left. SetTimeout should be called before the
''' form is shown; GetRemainingSeconds and HasTimedOut can be read after it closes.
''' </summary>
Public Class frmAcknowledgement
    Private CancelUpdate As Boolean
    Private WithEvents TimeoutTimer As Timer
    Private TimeoutSeconds As Integer
    Private OriginalTitle As String

    Public Sub New()
        InitializeComponent()
        InitializeTimeout()
    End Sub

    Private Sub InitializeTimeout()
        Try
            CancelUpdate = False
            TimeoutSeconds = 120  ' 2 minutes
            ' Captured after InitializeComponent so it holds the designer's title; StopTimeout
            ' restores it.
            OriginalTitle = Me.Text

            TimeoutTimer = New Timer()
            TimeoutTimer.Interval = 1000  ' 1 second
            TimeoutTimer.Enabled = False
        Catch ex As Exception
            ' Silent failure for initialization
        End Try
    End Sub

    Private Sub frmAcknowledgement_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Start the countdown
            TimeoutTimer.Enabled = True
            ' Shows the full count at once instead of waiting a second for the first tick; 120
            ' shows "02:00".
            UpdateTitleWithCountdown()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            StopTimeout()
            ' Cleared so FormClosing skips the cancel prompt.
            CancelUpdate = False
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' Silent failure on button click
        End Try

    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Try
            ' Set before Close so FormClosing sees a user cancel and asks for confirmation.
            CancelUpdate = True
            StopTimeout()
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch ex As Exception
            ' Silent failure on button click
        End Try

    End Sub

    Private Sub TimeoutTimer_Tick(sender As Object, e As EventArgs) Handles TimeoutTimer.Tick
        Try
            ' With the default 120, the count reaches 0 on the 120th tick and the form closes as
            ' Cancel.
            TimeoutSeconds -= 1

            If TimeoutSeconds <= 0 Then
                StopTimeout()
                CancelUpdate = True
                DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
            Else
                UpdateTitleWithCountdown()
            End If

        Catch ex As Exception
            ' Silent failure during timeout
        End Try
    End Sub

    Private Sub frmAcknowledgement_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            ' Stop timeout when form is closing
            StopTimeout()

            ' Expiry closes with TimeoutSeconds at 0 and OK clears CancelUpdate, so only a user
            ' cancel with time remaining reaches this prompt.
            If CancelUpdate AndAlso TimeoutSeconds > 0 Then
                e.Cancel = Not MessageBox.Show("Are you sure you want to cancel this update?",
                                               "Cancel?",
                                               MessageBoxButtons.YesNo,
                                               MessageBoxIcon.Question) =
                                               Windows.Forms.DialogResult.Yes
                If e.Cancel Then
                    ' StopTimeout already ran above, so declining the prompt must restart the
                    ' countdown; the title stays plain until the next tick rewrites it.
                    TimeoutTimer.Enabled = True
                End If
            End If

        Catch ex As Exception
            ' Silent failure - let the form close normally
        End Try
    End Sub

    Private Sub frmAcknowledgement_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                ' The handlers ignore their arguments, so Nothing is passed.
                OK_Button_Click(Nothing, Nothing)
            ElseIf e.KeyCode = Keys.Escape Then
                Cancel_Button_Click(Nothing, Nothing)
            End If
        Catch ex As Exception
            ' Silent failure for key handling
        End Try
    End Sub

    Private Sub UpdateTitleWithCountdown()
        Try
            ' Integer division and Mod split the seconds, e.g. 75 gives 1 and 15, shown as
            ' "01:15".
            Dim minutes As Integer = TimeoutSeconds \ 60
            Dim seconds As Integer = TimeoutSeconds Mod 60
            Dim timeRemaining As String = $"{minutes:00}:{seconds:00}"
            Me.Text = $"{OriginalTitle} - Timeout in {timeRemaining}"
        Catch ex As Exception
            ' Silent failure for title update
        End Try
    End Sub

    Private Sub StopTimeout()
        Try
            If TimeoutTimer IsNot Nothing Then
                TimeoutTimer.Enabled = False
            End If
            Me.Text = OriginalTitle
        Catch ex As Exception
            ' Silent failure for timeout stop
        End Try
    End Sub

    Public Sub SetTimeout(TimeoutInSeconds As Integer)
        Try
            ' Zero or negative values are ignored, leaving the current count (120 by default).
            If TimeoutInSeconds > 0 Then
                TimeoutSeconds = TimeoutInSeconds
                UpdateTitleWithCountdown()
            End If
        Catch ex As Exception
            ' Silent failure for timeout setting
        End Try
    End Sub

    Public Function GetRemainingSeconds() As Integer
        Return TimeoutSeconds
    End Function

    Public Function HasTimedOut() As Boolean
        ' A user cancel leaves the count above zero, so this is true only when expiry closed the
        ' form.
        Return TimeoutSeconds <= 0 AndAlso Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Function

End Class
