''' <summary>
''' A Windows Forms dialog that asks the user to pick an Illinois county and writes the chosen name
''' to the file named after "-file" on the command line. Load reads that path and fills the combo
''' box. The text and selection handlers enable Continue only while the combo text exactly matches a
''' listed county. Continue writes the file, sets CountyProvided and closes. FormClosing reads
''' CountyProvided to warn once, then ask for confirmation, before letting the user leave without a
''' choice.
''' </summary>
Public Class frmProvideCounty

    ''' <summary>
    ''' Set only after the file write succeeds; FormClosing reads it to decide whether to prompt.
    ''' </summary>
    Private CountyProvided As Boolean
    Private OutputFilePath As String = String.Empty

    Private Sub frmProvideCounty_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Parse command line for -file argument
        Dim args As String() = Environment.GetCommandLineArgs()
        For i As Integer = 0 To args.Length - 1
            ' The flag match ignores case, and its value is the next argument. For example,
            ' "app.exe -FILE out.txt" yields out.txt. A trailing "-file" with no value is ignored,
            ' so the path stays empty.
            If args(i).ToLower() = "-file" AndAlso (i + 1) < args.Length Then
                OutputFilePath = args(i + 1)
                Exit For
            End If
        Next
        If String.IsNullOrWhiteSpace(OutputFilePath) Then
            MessageBox.Show("No output file specified. Please use -file argument.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            ' Application.Exit returns to this method, so without Exit Sub the rest of Load would
            ' still fill the list.
            Exit Sub
        End If

        ' Load a listing of Illinois counties into the cboCounties combo box
        Dim counties() As String = {"Adams", "Alexander", "Bond", "Boone", "Brown", "Bureau", "Calhoun", "Carroll", "Cass", "Champaign", "Christian", "Clark", "Clay", "Clinton", "Coles", "Cook", "Crawford", "Cumberland", "DeKalb", "DeWitt", "Douglas", "DuPage", "Edgar", "Edwards", "Effingham", "Fayette", "Ford", "Franklin", "Fulton", "Gallatin", "Greene", "Grundy", "Hamilton", "Hancock", "Hardin", "Henderson", "Henry", "Iroquois", "Jackson", "Jasper", "Jefferson", "Jersey", "Jo Daviess", "Johnson", "Kane", "Kankakee", "Kendall", "Knox", "Lake", "LaSalle", "Lawrence", "Lee", "Livingston", "Logan", "Macon", "Macoupin", "Madison", "Marion", "Marshall", "Mason", "Massac", "McDonough", "McHenry", "McLean", "Menard", "Mercer", "Monroe", "Montgomery", "Morgan", "Moultrie", "Ogle", "Peoria", "Perry", "Piatt", "Pike", "Pope", "Pulaski", "Putnam", "Randolph", "Richland", "Rock Island", "Saline", "Sangamon", "Schuyler", "Scott", "Shelby", "St. Clair", "Stark", "Stephenson", "Tazewell", "Union", "Vermilion", "Wabash", "Warren", "Washington", "Wayne", "White", "Whiteside", "Will", "Williamson", "Winnebago", "Woodford"}
        For Each county As String In counties
            cboCounties.Items.Add(county)
        Next

    End Sub

    Private Sub frmProvideCounty_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Static keeps its value across calls. The first user close shows the warning and cancels;
        ' a later user close falls through to the Yes/No confirmation.
        Static AlreadyAsked As Boolean
        ' Handle form closing event
        If CountyProvided = False And e.CloseReason = CloseReason.UserClosing And AlreadyAsked = False Then
            MessageBox.Show("Please provide county name before exiting.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            AlreadyAsked = True
            e.Cancel = True
        ElseIf CountyProvided = False And e.CloseReason <> CloseReason.ApplicationExitCall Then
            ' Not asked when Load exits for want of an output file: nothing could be chosen.
            If MessageBox.Show("Do you wish to continue without providing a county name?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub btnContinue_Click(sender As Object, e As EventArgs) Handles btnContinue.Click
        Cursor = Cursors.WaitCursor
        Try
            ' Contains compares the whole text with each item, so a partial entry such as "Coo"
            ' does not pass.
            If cboCounties.Items.Contains(cboCounties.Text) Then
                Dim selectedCounty As String = cboCounties.Text.Trim()
                ' Write to file specified in OutputFilePath
                Try
                    ' Replaces any existing content of the file with just the county name.
                    System.IO.File.WriteAllText(OutputFilePath, selectedCounty)

                    CountyProvided = True
                    ' CountyProvided is set before Close so FormClosing lets the form close
                    ' without prompting.
                    Me.Close()
                Catch ex As Exception
                    ' On failure the flag stays False and the form stays open, so the user can try
                    ' again.
                    MessageBox.Show($"Error saving county to file: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        Catch ex As Exception

        End Try
        ' Runs after both Try blocks, including after a successful Close.
        Cursor = Cursors.Default
    End Sub


    Private Sub cboCounties_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboCounties.SelectedValueChanged
        If cboCounties.Items.Contains(cboCounties.Text) = True Then
            btnContinue.Enabled = True
        Else
            btnContinue.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Covers typed text, while SelectedValueChanged covers picks from the list; both apply the
    ''' same exact-match rule to Continue.
    ''' </summary>
    Private Sub cboCounties_TextChanged(sender As Object, e As EventArgs) Handles cboCounties.TextChanged
        If cboCounties.Items.Contains(cboCounties.Text) = True Then
            btnContinue.Enabled = True
        Else
            btnContinue.Enabled = False
        End If
    End Sub


End Class
