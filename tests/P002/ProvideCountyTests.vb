Imports System.IO
Imports Xunit

Namespace P002

    ''' <summary>The county picker (LanneTo.exe) driven as a user drives it.</summary>
    <Collection("Desktop")>
    Public Class ProvideCountyTests
        Implements IDisposable

        ''' <summary>
        ''' PartExe builds the picker's path from its part folder and exe name. xUnit makes a new
        ''' instance of the class for each test, so each test gets its own copies of these fields.
        ''' </summary>
        Private ReadOnly Exe As String = PartExe("002_LanneTo", "LanneTo.exe")
        ''' <summary>
        ''' A new GUID for each instance keeps one test's output file apart from every other test's
        ''' file. Dispose deletes it afterwards.
        ''' </summary>
        Private ReadOnly OutFile As String = Path.Combine(Path.GetTempPath(), $"county-{Guid.NewGuid():N}.txt")
        ''' <summary>
        ''' Holds the running picker so a test can wait for it to exit and Dispose can kill it if it
        ''' is still running.
        ''' </summary>
        Private Picker As Process

        ''' <summary>
        ''' Starts the picker and waits for its main window. It returns that window's id, which
        ''' CloseWindow takes later.
        ''' </summary>
        Private Function StartPicker(Arguments As String) As String
            Picker = Start(Exe, Arguments)
            Return WaitForWindow("Provide County Name")
        End Function

        <Fact>
        Public Sub ContinueWritesTheTypedCountyAndCloses()
            StartPicker($"-file ""{OutFile}""")
            ' Types with 50 ms between keys. Tab then moves focus to the next control and space
            ' presses it, after which the process must exit and the file must hold exactly the
            ' typed text.
            XDoTool("type --delay 50 Cook")
            XDoTool("key Tab space")
            Assert.True(Picker.WaitForExit(15000))
            Assert.Equal("Cook", File.ReadAllText(OutFile))
        End Sub

        <Fact>
        Public Sub ClosingWithoutCountyWarnsOnceThenAsks()
            Dim Window As String = StartPicker($"-file ""{OutFile}""")
            CloseWindow(Window)
            WaitForWindow("Warning")
            XDoTool("key Return")
            ' After the first warning is dismissed the picker must still be running: a 2 s wait
            ' that runs out shows it did not exit.
            Assert.False(Picker.WaitForExit(2000))
            ' Closing a second time warns again, but this time dismissing the warning ends the
            ' picker without writing the output file.
            CloseWindow(Window)
            WaitForWindow("Warning")
            XDoTool("key Return")
            Assert.True(Picker.WaitForExit(15000))
            Assert.False(File.Exists(OutFile))
        End Sub

        <Fact>
        Public Sub NoFileArgumentShowsErrorAndExits()
            ' Without a -file argument the picker shows an Error window, and dismissing it must
            ' end the process.
            Picker = Start(Exe, "")
            WaitForWindow("Error")
            XDoTool("key Return")
            Assert.True(Picker.WaitForExit(15000))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kills a picker left running by a failed assertion before its output file is removed.
            If Not Picker.HasExited Then Picker.Kill()
            File.Delete(OutFile)
        End Sub

    End Class

    ''' <summary>The picker's form in the tests' process, for what a user's keys cannot reach.</summary>
    Public Class ProvideCountyFormTests
        Inherits TrayTest

        <Fact>
        Public Sub NameNotOnTheListWritesNothing()
            ' Elsewhere reruns this test in an application domain of its own and returns True
            ' here, so the body below runs only in that domain.
            If Elsewhere() Then Return
            Dim OutFile As String = Path.Combine(Path.GetTempPath(), $"county-{Guid.NewGuid():N}.txt")
            RunUi(Sub()
                      Dim Picker As New LanneTo.frmProvideCounty
                      ' OutputFilePath is a private instance field, so it is set by reflection
                      ' because the form is built in this process rather than started with -file.
                      Picker.GetType().GetField("OutputFilePath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Picker, OutFile)
                      Picker.Show()
                      ' "Cooks" is not one of the list's entries, so Continue stays disabled.
                      ' Raising its click handler directly checks that the handler itself also
                      ' writes nothing.
                      Picker.cboCounties.Text = "Cooks"
                      Assert.False(Picker.btnContinue.Enabled)
                      Raise(Picker, "btnContinue_Click")
                  End Sub)
            ' Checked after RunUi returns, when the UI thread has ended and its forms have been
            ' disposed.
            Assert.False(File.Exists(OutFile))
        End Sub

    End Class

End Namespace
