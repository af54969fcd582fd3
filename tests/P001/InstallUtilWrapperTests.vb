Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports Xunit

Namespace P001

    ''' <summary>
    ''' Installed by the InstallUtil wrapper's test: records that InstallUtil ran it, in the working
    ''' directory.
    ''' </summary>
    <RunInstaller(True)>
    Public Class RecordingInstaller
        Inherits Installer

        Public Overrides Sub Install(stateSaver As IDictionary)
            MyBase.Install(stateSaver)
            File.WriteAllText("installed.txt", [GetType].Assembly.Location)
        End Sub

    End Class

    ''' <summary>The InstallUtil wrapper (OBVOTIX.exe) with the InstallUtil stand-in at its fixed path.</summary>
    <Collection("Desktop")>
    Public Class InstallUtilWrapperTests
        Implements IDisposable

        Private ReadOnly Exe As String = PartExe("001_OBVOTIX", "OBVOTIX.exe")
        Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"wrapper {Guid.NewGuid():N}")).FullName

        Private Sub PlaceInstallUtil()
            Dim Placing As Process = Process.Start("sh", $"""{Path.GetFullPath(Path.Combine(Exe, "..", "..", "..", "..", "..", "..", "stubs", "InstallUtil", "place.sh"))}"" ""{WorkDir}""")
            Placing.WaitForExit()
        End Sub

        Private Function RunWrapper(Arguments As String) As Integer
            Using Wrapper As Process = Start(Exe, Arguments, WorkDir)
                Assert.True(Wrapper.WaitForExit(60000))
                Return Wrapper.ExitCode
            End Using
        End Function

        <Fact>
        Public Sub InstallsTheGivenAssemblyThroughInstallUtil()
            PlaceInstallUtil()
            ' A path with a space stays one argument.
            Dim Assembly As String = Path.Combine(WorkDir, "Tests.dll")
            For Each Dll As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
                File.Copy(Dll, Path.Combine(WorkDir, Path.GetFileName(Dll)))
            Next
            Assert.Equal(0, RunWrapper($"/i ""{Assembly}"""))
            Assert.Equal(Assembly, File.ReadAllText(Path.Combine(WorkDir, "installed.txt")))
        End Sub

        <Fact>
        Public Sub WithoutArgumentsNothingRunsAndExitsZeroWithoutInstallUtilMinusOne()
            Assert.Equal(0, RunWrapper(""))
            Assert.Equal(255, RunWrapper("/i missing.exe"))
            Assert.Empty(Directory.GetFileSystemEntries(WorkDir))
        End Sub

        <Fact>
        Public Sub InstallUtilThatFailsExitsMinusOne()
            PlaceInstallUtil()
            ' A file that is not an assembly: the tool ends with a nonzero code.
            Dim NotAnAssembly As String = Path.Combine(WorkDir, "some.exe")
            File.WriteAllText(NotAnAssembly, "")
            Assert.Equal(255, RunWrapper($"/i ""{NotAnAssembly}"""))
        End Sub

        <Fact>
        Public Sub InstallUtilThatCannotStartExitsMinusOne()
            ' The literal-name file is there for File.Exists, but nothing can be started at the path.
            File.WriteAllText(Path.Combine(WorkDir, "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"), "")
            Assert.Equal(255, RunWrapper("/i x.exe"))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(WorkDir, True)
        End Sub

    End Class

End Namespace
