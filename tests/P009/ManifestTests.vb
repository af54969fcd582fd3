Imports System.IO
Imports Microsoft.Win32
Imports OBVOTIX.UpdateService
Imports Xunit

Namespace P009

    ''' <summary>
    ''' The update service's manifest classes as the README's example joins them: ManifestGenerator
    ''' (VersionListParser, NsiParser) writes the manifest, ManifestXmlReader reads it back and
    ''' PostUpdateVerifier checks the installed program against it.
    ''' </summary>
    Public Class ManifestTests
        Implements IDisposable

        Private ReadOnly WorkDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"manifest-{Guid.NewGuid():N}")).FullName
        ''' <summary>
        ''' Upper-cased here; the manifest reader returns it lower-cased, as asserted below.
        ''' </summary>
        Private ReadOnly AppGuid As String = Guid.NewGuid().ToString().ToUpperInvariant()
        ''' <summary>
        ''' Doubled braces in the interpolated string produce literal braces, giving a key name such
        ''' as Uninstall\{GUID}.
        ''' </summary>
        Private ReadOnly UninstallKey As String = $"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{{{AppGuid}}}"
        Private ReadOnly SettingsKey As String = $"SOFTWARE\GALTest\{AppGuid}"
        Private ReadOnly InstallDir As String = Directory.CreateDirectory(Path.Combine(WorkDir, "App")).FullName

        Public Sub New()
            ' Data rows: Demo.exe with a UNC source (versions one column further right), Lib.dll
            ' with a local one; the un. section's file and the comment line are left out.
            File.WriteAllText(Path.Combine(WorkDir, "Demo.txt"), String.Join(vbCrLf, {
                "' IS: AppName Demo",
                $"' IS: AppGUID {{{AppGuid}}}",
                "' IS: VersionString 1.2.3",
                "' a comment",
                $"Program Files{vbTab}Demo.exe{vbTab}1.2.3{vbTab}5{vbTab}\\server\share\Demo.exe{vbTab}x{vbTab}1{vbTab}2",
                $"OBVOTIX Assemblies{vbTab}Lib.dll{vbTab}4.0{vbTab}3{vbTab}build{vbTab}4{vbTab}0"}))
            ' The NSI lines are joined with LF while the version list uses CRLF. InstallDir sets
            ' the folder the entries resolve to; the un.Main section's output path and file must
            ' not appear in the manifest.
            File.WriteAllText(Path.Combine(WorkDir, "Demo.nsi"), String.Join(vbLf, {
                "!define EXENAME ""Demo.exe""",
                $"InstallDir ""{InstallDir}"" ; the program's folder",
                "Section ""Main""",
                "  SetOutPath ""$INSTDIR""",
                "  File ""Demo.exe""",
                "SectionEnd",
                "Section ""-Post""",
                $"  WriteRegStr HKLM ""{SettingsKey}"" ""Version"" ""1.2.3""",
                "SectionEnd",
                "Section ""un.Main""",
                "  SetOutPath ""/elsewhere""",
                "  File ""Lib.dll""",
                "SectionEnd"}))
        End Sub

        ''' <summary>
        ''' Verification runs on the manifest as read back from disk, not on the generated object,
        ''' so anything the write loses shows up as a failure.
        ''' </summary>
        Private Function GenerateReadVerify(ByRef Generated As UpdateManifest, ByRef Read As UpdateManifest) As VerificationReport
            Dim ManifestPath As String = Path.Combine(WorkDir, "out", "manifest.xml")
            Generated = New ManifestGenerator().Generate(Path.Combine(WorkDir, "Demo.nsi"), Path.Combine(WorkDir, "Demo.txt"), ManifestPath)
            Read = New ManifestXmlReader().Read(ManifestPath)
            Return New PostUpdateVerifier().Verify(Read)
        End Function

        Private Sub Install(DemoBytes As Integer, Version As String)
            ' New Byte(n - 1) has n elements, so Demo.exe is DemoBytes bytes long and Lib.dll 3
            ' bytes, to match the sizes 5 and 3 in Demo.txt.
            File.WriteAllBytes(Path.Combine(InstallDir, "Demo.exe"), New Byte(DemoBytes - 1) {})
            File.WriteAllBytes(Path.Combine(InstallDir, "Lib.dll"), New Byte(2) {})
            ' The uninstall key only needs to exist; it is created empty.
            Registry.LocalMachine.CreateSubKey(UninstallKey).Dispose()
            Using Settings As RegistryKey = Registry.LocalMachine.CreateSubKey(SettingsKey)
                Settings.SetValue("Version", Version)
            End Using
        End Sub

        <Fact>
        Public Sub GeneratedManifestReadsBackAndTheInstalledProgramPasses()
            ' Five bytes and version 1.2.3 match the manifest exactly.
            Install(5, "1.2.3")
            Dim Generated As UpdateManifest = Nothing, Read As UpdateManifest = Nothing
            Dim Report As VerificationReport = GenerateReadVerify(Generated, Read)

            ' Compared to the second, since the time read back from the XML is checked only at
            ' that precision.
            Assert.Equal(Generated.ManifestGeneratedUtc.ToString("yyyy-MM-ddTHH:mm:ss"), Read.ManifestGeneratedUtc.ToString("yyyy-MM-ddTHH:mm:ss"))
            Assert.Equal({"Demo", "Demo.exe", AppGuid.ToLower(), "1.2.3", InstallDir}, {Read.AppName, Read.AppExeName, Read.AppGuid, Read.VersionString, Read.InstallDir})
            Assert.Equal({"Demo.exe v1.2.3 [Program Files] -> " & Path.Combine(InstallDir, "Demo.exe"), "Lib.dll v4.0 [OBVOTIX Assemblies] -> " & Path.Combine(InstallDir, "Lib.dll")}, Read.Files.Select(Function(Entry) Entry.ToString()))
            Assert.Equal({1, 2, 4, 0}, {Read.Files(0).MajorVersion, Read.Files(0).MinorVersion, Read.Files(1).MajorVersion, Read.Files(1).MinorVersion})
            Assert.Equal({"\\server\share\Demo.exe", "Demo.exe"}, {Read.Files(0).UncSourcePath, Read.Files(0).NsiSourcePath})
            Assert.Equal({$"HKLM\{UninstallKey} (key exists)", $"HKLM\{SettingsKey} | Version = 1.2.3"}, Read.RegistryExpectations.Select(Function(Expectation) Expectation.ToString()))
            Assert.Equal(VerificationStatus.Pass, Report.OverallStatus)
            ' Four checks: two files and two registry expectations.
            Assert.Equal(4, Report.PassCount)
        End Sub

        <Fact>
        Public Sub WrongSizeMissingKeyAndOtherValueFail()
            ' Seven bytes against the expected 5, and version 1.0 against 1.2.3; the two deletions
            ' that follow add a missing file and a missing key.
            Install(7, "1.0")
            Registry.LocalMachine.DeleteSubKey(UninstallKey)
            File.Delete(Path.Combine(InstallDir, "Lib.dll"))
            ' Results come in manifest order, files first and then the registry expectations, as
            ' the expected details below show.
            Dim Report As VerificationReport = GenerateReadVerify(Nothing, Nothing)

            Assert.Equal(VerificationStatus.Fail, Report.OverallStatus)
            Assert.Equal({"Size mismatch: found 7 bytes, expected 5.", "File not found. Expected from section 'OBVOTIX Assemblies'.",
                          $"Registry key '{UninstallKey}' not found.", "Expected '1.2.3', found '1.0'."}, Report.Results.Select(Function(Result) Result.Detail))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' With False, a missing key does not throw; deleting the whole GALTest tree also
            ' removes any other test's settings key.
            Registry.LocalMachine.DeleteSubKeyTree(UninstallKey, False)
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\GALTest", False)
            Directory.Delete(WorkDir, True)
        End Sub

    End Class

End Namespace
