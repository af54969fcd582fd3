Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports Xunit

Namespace P003

    ''' <summary>
    ''' The server finder (OBVOTIXEstablishConnGalPC.exe) run as a setup runs it, against the stand-in:
    ''' "localhost" answers; 127.0.0.2 and 127.0.0.3 on port 8443 do not (refused, or a listener that
    ''' never answers).
    ''' </summary>
    <Collection("UpdateServer")>
    Public Class ServerFinderTests
        Implements IDisposable

        ''' <summary>
        ''' Path to the Release build under the repository root. StartFinder runs it through mono
        ''' rather than directly.
        ''' </summary>
        Private ReadOnly Exe As String = Path.Combine(UpdateServerFixture.RepoRoot, "003_OBVOTIXEstablishConnGalPC", "src", "bin", "Release", "net48", "OBVOTIXEstablishConnGalPC.exe")
        ''' <summary>
        ''' Each test gets its own temporary work directory, created when this field is initialised.
        ''' It becomes the finder's working directory, and Dispose deletes it with all its contents.
        ''' </summary>
        Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"finder-{Guid.NewGuid():N}")).FullName
        Private ReadOnly ConfigFile As String = Path.Combine(WorkDir, "BelviZo.exe.config")
        Private ReadOnly CountyFile As String = Path.Combine(WorkDir, "county.txt")

        Private Sub WriteConfig(ParamArray Entries() As String)
            File.WriteAllText(ConfigFile, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings /><CountyList>" &
                String.Concat(Entries.Select(Function(e) $"<add key=""{e.Split("="c)(0)}"" value=""{e.Split("="c)(1)}"" />")) &
                "</CountyList></configuration>")
        End Sub

        ''' <summary>
        ''' Reads the add elements back in document order, in the same "key=value" form that
        ''' WriteConfig takes, so assertions can compare them directly with the entries written.
        ''' </summary>
        Private Function CountyList() As String()
            Dim Config As New XmlDocument
            Config.Load(ConfigFile)
            Return Config.SelectNodes("/configuration/CountyList/add").Cast(Of XmlElement).Select(Function(e) $"{e.GetAttribute("key")}={e.GetAttribute("value")}").ToArray()
        End Function

        Private Function StartFinder(Arguments As String) As Process
            ' UseShellExecute must be False to start mono directly. The exe path is quoted so a
            ' path with spaces stays one argument.
            Return Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" {Arguments}") With {.UseShellExecute = False, .WorkingDirectory = WorkDir})
        End Function

        Private Function RunFinder(Arguments As String) As Integer
            Using Finder As Process = StartFinder(Arguments)
                ' Waits up to 60 s. A finder still running at that point is killed before the
                ' assertion fails, so a hung process does not outlive the test.
                Dim Exited As Boolean = Finder.WaitForExit(60000)
                If Not Exited Then Finder.Kill()
                Assert.True(Exited)
                Return Finder.ExitCode
            End Using
        End Function

        Private Function ProgressWindowShown(Finder As Process) As Boolean
            Do Until Finder.HasExited
                ' Asks xdotool for a window whose name matches the anchored pattern exactly; any
                ' output (a window id) means it is shown. It polls every 200 ms and returns False
                ' only once the finder has exited without the window ever appearing.
                Using Search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name ""^Finding the update server$""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                    If Search.StandardOutput.ReadToEnd().Trim() <> "" Then Return True
                End Using
                Thread.Sleep(200)
            Loop
            Return False
        End Function

        <Fact>
        Public Sub CountyNameKeepsItsRespondingEntriesElseFallsThroughToTheScan()
            WriteConfig("Adams=localhost", "Cook=127.0.0.2", "Cook1=localhost")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -county_name Cook"))
            Assert.Equal({"Cook1=localhost"}, CountyList())

            ' With no responding Cook entry the finder falls through to the scan, which here
            ' leaves only Adams.
            WriteConfig("Adams=localhost", "Cook=127.0.0.2")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -county_name Cook -silent"))
            Assert.Equal({"Adams=localhost"}, CountyList())
        End Sub

        <Fact>
        Public Sub CountyFileIsLookedUpThenDeleted()
            WriteConfig("Adams=localhost", "Cook=localhost", "Cook1=127.0.0.2")
            File.WriteAllText(CountyFile, "Cook")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -county ""{CountyFile}"""))
            Assert.Equal({"Cook=localhost"}, CountyList())
            Assert.False(File.Exists(CountyFile))
        End Sub

        <Fact>
        Public Sub ScanShowsTheProgressWindowUnlessSilent()
            ' A listener that never answers keeps the scan going for the probe's 5 s timeout.
            Dim Silent As New TcpListener(IPAddress.Parse("127.0.0.3"), 8443)
            ' Started before the config is written and stopped in Finally, so the port is released
            ' even when an assertion fails.
            Silent.Start()
            Try
                WriteConfig("Adams=127.0.0.2", "Bond=127.0.0.3", "Cook=localhost")
                Using Finder As Process = StartFinder($"""{ConfigFile}""")
                    ' Without -silent the progress window must appear while the scan runs, and the
                    ' finder must then exit within 60 s.
                    Assert.True(ProgressWindowShown(Finder))
                    Assert.True(Finder.WaitForExit(60000))
                End Using
                Assert.Equal({"Cook=localhost"}, CountyList())

                WriteConfig("Adams=127.0.0.2", "Bond=127.0.0.3", "Cook=localhost")
                Using Finder As Process = StartFinder($"""{ConfigFile}"" -silent")
                    ' With -silent, ProgressWindowShown returns only after the process has exited,
                    ' so ExitCode can be read straight away.
                    Assert.False(ProgressWindowShown(Finder))
                    Assert.Equal(0, Finder.ExitCode)
                End Using
                Assert.Equal({"Cook=localhost"}, CountyList())
            Finally
                Silent.Stop()
            End Try
        End Sub

        <Fact>
        Public Sub ScanKeepsGalOutrightElseAtMostTwo()
            ' A responding entry keyed GAL is kept on its own, even though Adams responds too.
            WriteConfig("Adams=localhost", "GAL=localhost", "Will=127.0.0.2")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -silent"))
            Assert.Equal({"GAL=localhost"}, CountyList())

            ' Without GAL, three responding entries are cut to two. Which two is not fixed, so the
            ' test checks only that both kept entries are among the three.
            WriteConfig("Adams=localhost", "Bond=localhost", "Cook=localhost", "Will=127.0.0.2")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -silent"))
            Dim Kept As String() = CountyList()
            Assert.Equal(2, Kept.Length)
            Assert.Subset(New HashSet(Of String) From {"Adams=localhost", "Bond=localhost", "Cook=localhost"}, Kept.ToHashSet())
        End Sub

        <Fact>
        Public Sub NothingRespondingLeavesTheConfigUnchanged()
            ' Neither Cook entry answers. The config must match its earlier text exactly, yet the
            ' county file is still deleted and the exit code is still 0.
            WriteConfig("Cook=127.0.0.2", "Cook1=127.0.0.3")
            Dim Before As String = File.ReadAllText(ConfigFile)
            File.WriteAllText(CountyFile, "Cook")
            Assert.Equal(0, RunFinder($"""{ConfigFile}"" -county_name Cook -county ""{CountyFile}"" -silent"))
            Assert.Equal(Before, File.ReadAllText(ConfigFile))
            Assert.False(File.Exists(CountyFile))
        End Sub

        <Fact>
        Public Sub MissingConfigOrCountyListExitsOne()
            ' No config has been written yet in this test. The finder exits with 1 and must not
            ' create the file.
            Assert.Equal(1, RunFinder($"""{ConfigFile}"" -silent"))
            Assert.False(File.Exists(ConfigFile))

            ' A config without CountyList also exits with 1 and is left exactly as written.
            File.WriteAllText(ConfigFile, "<configuration><appSettings /></configuration>")
            Assert.Equal(1, RunFinder($"""{ConfigFile}"" -silent"))
            Assert.Equal("<configuration><appSettings /></configuration>", File.ReadAllText(ConfigFile))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The recursive delete removes the config, the county file and anything else the
            ' finder left in the work directory.
            Directory.Delete(WorkDir, True)
        End Sub

    End Class

End Namespace
