Imports System.Text.RegularExpressions
Imports OBVOTIX.EventLog

''' <summary>
''' Collects a reset request, keeps the send button enabled only while the input passes, and logs
''' the request once it is confirmed.
''' </summary>
Public Class frmRequestPasswordReset
    Private isFormValid As Boolean = False
    ''' <summary>
    ''' Stays Nothing if construction fails or Load stops early; logging then falls back to the
    ''' static call.
    ''' </summary>
    Private eventLogger As OBVOTIXEventLogger = Nothing

    Private Sub frmRequestPasswordReset_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            InitializeForm()
            ' Runs only if InitializeForm succeeded, because its rethrow jumps straight to the
            ' Catch below.
            InitializeEventLogger()
        Catch ex As Exception
            MessageBox.Show($"Error initializing form: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnSendRequest_Click(sender As Object, e As EventArgs) Handles btnSendRequest.Click
        Try
            If ValidateForm() Then
                SendPasswordResetRequest()
            End If
        Catch ex As Exception
            MessageBox.Show($"Error sending password reset request: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub frmRequestPasswordReset_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            If eventLogger IsNot Nothing Then
                ' Cleared after disposal so that a repeated FormClosing, such as after a cancelled
                ' close, skips it.
                eventLogger.Dispose()
                eventLogger = Nothing
            End If
        Catch ex As Exception
            ' Don't prevent closing
        End Try
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles txtFirstName.TextChanged, txtLastName.TextChanged, txtEmail.TextChanged
        Try
            UpdateFormValidation()
        Catch ex As Exception
            ' Silently handle validation update errors
        End Try
    End Sub

    Private Sub cboReason_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboReason.SelectedIndexChanged
        Try
            UpdateFormValidation()
        Catch ex As Exception
            ' Silently handle validation update errors
        End Try
    End Sub

    ''' <summary>
    ''' Assigning SelectedIndex raises its change handler. SelectedIndex 0 needs cboReason to hold
    ''' at least one item.
    ''' </summary>
    Private Sub InitializeForm()
        Try
            ' The boxes keep what PreFillUserInfo put in them before the form was shown.

            ' Set default selection for reason
            cboReason.SelectedIndex = 0

            ' Set focus to first name field
            txtFirstName.Focus()

            ' The send button starts disabled unless pre-filled information passes the checks
            UpdateFormValidation()

        Catch ex As Exception
            Throw New Exception($"Failed to initialize form: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub InitializeEventLogger()
        Try
            ' Initialize event logger for logging password reset requests
            eventLogger = New OBVOTIXEventLogger(ServiceLogs.ServiceAssistant, False)
        Catch ex As Exception
            ' Don't prevent form from functioning
        End Try
    End Sub

    ''' <summary>
    ''' Collects every failed rule into one message instead of stopping at the first. These rules
    ''' must stay in step with UpdateFormValidation.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Try
            Dim errorMessages As New List(Of String)

            ' Validate First Name
            If String.IsNullOrWhiteSpace(txtFirstName.Text) Then
                errorMessages.Add("First name is required")
            End If

            ' Validate Last Name
            If String.IsNullOrWhiteSpace(txtLastName.Text) Then
                errorMessages.Add("Last name is required")
            End If

            ' Validate Email Address
            If String.IsNullOrWhiteSpace(txtEmail.Text) Then
                errorMessages.Add("Email address is required")
            ElseIf Not IsValidEmail(txtEmail.Text) Then
                errorMessages.Add("Please enter a valid email address")
            End If

            ' Validate Reason Selection
            If cboReason.SelectedIndex < 0 Then
                errorMessages.Add("Please select a reason for the password reset")
            End If

            ' Show validation errors if any
            If errorMessages.Count > 0 Then
                MessageBox.Show($"Please correct the following errors:{vbCrLf}{vbCrLf}{String.Join(vbCrLf, errorMessages)}",
                              "Validation Error",
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Warning)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show($"Error validating form: {ex.Message}", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Silent twin of ValidateForm that drives the button; any exception leaves the button
    ''' disabled.
    ''' </summary>
    Private Sub UpdateFormValidation()
        Try
            ' Check all required fields
            isFormValid = Not String.IsNullOrWhiteSpace(txtFirstName.Text) AndAlso
                          Not String.IsNullOrWhiteSpace(txtLastName.Text) AndAlso
                          Not String.IsNullOrWhiteSpace(txtEmail.Text) AndAlso
                          IsValidEmail(txtEmail.Text) AndAlso
                          Not (cboReason.SelectedIndex < 0)

            ' Update button state
            btnSendRequest.Enabled = isFormValid

        Catch ex As Exception
            btnSendRequest.Enabled = False
            ' Silently handle validation update errors
        End Try
    End Sub

    Private Function IsValidEmail(email As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(email) Then
                Return False
            End If

            ' Simple email regex pattern
            Dim emailPattern As String = "^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,}$"
            Return Regex.IsMatch(email, emailPattern)

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The request text and its time stamp are built before the dialog, so the logged time is when
    ''' the dialog opened, not when Yes was pressed. Errors are rethrown to the click handler.
    ''' </summary>
    Private Sub SendPasswordResetRequest()
        Try
            ' Prepare the request details for logging
            Dim requestDetails As String = $"Password Reset Request:{vbCrLf}" &
                                         $"Name: {txtFirstName.Text.Trim()} {txtLastName.Text.Trim()}{vbCrLf}" &
                                         $"Email: {txtEmail.Text.Trim()}{vbCrLf}" &
                                         $"Reason: {cboReason.Text}{vbCrLf}" &
                                         $"Request Time: {DateTime.Now:yyyy-MM-dd HH:mm:ss}"

            ' Confirm the request before sending
            Dim confirmResult As DialogResult = MessageBox.Show(
                $"Please confirm your password reset request:{vbCrLf}{vbCrLf}" &
                $"Name: {txtFirstName.Text.Trim()} {txtLastName.Text.Trim()}{vbCrLf}" &
                $"Email: {txtEmail.Text.Trim()}{vbCrLf}" &
                $"Reason: {cboReason.Text}{vbCrLf}{vbCrLf}" &
                "Do you want to submit this request?",
                "Confirm Password Reset Request",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

            ' On No nothing is logged and the entries stay in place for editing.
            If confirmResult = DialogResult.Yes Then
                ' Log the password reset request
                LogPasswordResetRequest(requestDetails)

                ' Show success message
                MessageBox.Show(
                    "Your password reset request has been submitted successfully. " &
                    "The service desk will review your request and contact you at the provided email address.",
                    "Request Submitted",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

                ' Clear the form and close
                ClearForm()
                ' Must come after logging, because closing raises FormClosing, which disposes
                ' eventLogger.
                Me.Close()
            End If

        Catch ex As Exception
            Throw New Exception($"Failed to send password reset request: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub LogPasswordResetRequest(requestDetails As String)
        Try
            ' Use EventID 24213 - Password reset requests
            If eventLogger IsNot Nothing Then
                ' The fallback passes the same EventIDs member as here, so both
                ' paths record the same event. A failure goes up to the click handler's error
                ' message, so no success is shown for a request that was not recorded.
                eventLogger.SendEventMessage(EventIDs.PASSWORD_RESET_REQUEST, $"[PASSWORD_RESET_REQUEST] {requestDetails}")
            Else
                ' If eventLogger is not initialized, use the static method
                OBVOTIXEventLogger.SendEventMessage(ServiceLogs.ServiceAssistant, EventIDs.PASSWORD_RESET_REQUEST,
                                                $"[PASSWORD_RESET_REQUEST] {requestDetails}")
            End If
        Catch ex As Exception
            ' The entry is the request: without it nothing was sent
            Throw
        End Try
    End Sub

    Private Sub ClearForm()
        Try
            txtFirstName.Text = String.Empty
            txtLastName.Text = String.Empty
            txtEmail.Text = String.Empty
            cboReason.SelectedIndex = 0
            btnSendRequest.Enabled = False
        Catch ex As Exception
            ' Silently handle form clearing errors
        End Try
    End Sub

    ' Public method to check if form has valid data (can be called by other forms)
    Public Function GetFormValidationState() As Boolean
        ' Returns the last result of UpdateFormValidation, which stays False until a field or the
        ' reason changes.
        Return isFormValid
    End Function

    ' Public method to pre-fill user information (can be called by other forms)
    Public Sub PreFillUserInfo(firstName As String, lastName As String, email As String)
        ' Blank arguments leave the field as it is. The explicit update below covers the case
        ' where no text changed.
        Try
            If Not String.IsNullOrWhiteSpace(firstName) Then
                txtFirstName.Text = firstName.Trim()
            End If

            If Not String.IsNullOrWhiteSpace(lastName) Then
                txtLastName.Text = lastName.Trim()
            End If

            If Not String.IsNullOrWhiteSpace(email) Then
                txtEmail.Text = email.Trim()
            End If

            UpdateFormValidation()

        Catch ex As Exception
            ' Silently handle pre-fill errors
        End Try
    End Sub
End Class
