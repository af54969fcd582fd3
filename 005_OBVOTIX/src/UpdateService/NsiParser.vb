Imports System.IO
Imports System.Text.RegularExpressions

Namespace UpdateService
''' <summary>
''' Reads an NSIS script line by line with regexes. It fills program details, registry expectations,
''' and per-file source and install paths into a manifest whose Files list is already populated.
''' </summary>
Public Class NsiParser

#Region "Declarations"

    ' NSIS built-in variables and their Win10 x64 values (to match VirtualBox test environment).
    ' $SYSDIR uses SysWOW64 to match the actual deployed environment.
    Private Shared ReadOnly NsisVars As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"$PROGRAMFILES", "C:\Program Files (x86)"},
            {"$PROGRAMFILES32", "C:\Program Files (x86)"},
            {"$PROGRAMFILES64", "C:\Program Files"},
            {"$SYSDIR", "C:\Windows\SysWOW64"},
            {"$WINDIR", "C:\Windows"}
        }

    ''' <summary>
    ''' Matches "!define NAME" or "!define NAME value", with the value quoted or not. Example:
    ''' !define VERSION "1.2.3" gives NAME VERSION and value 1.2.3. Group 2 is empty when there is
    ''' no value.
    ''' </summary>
    Private Shared ReadOnly ReDefine As New Regex(
        "^\s*!define\s+(\w+)(?:\s+""?([^""]+?)""?)?\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly ReProductName As New Regex(
        "^\s*VIAddVersionKey\s+ProductName\s+""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The value stops before a quote, # or ;. Example: InstallDir "$PROGRAMFILES\App" gives
    ''' $PROGRAMFILES\App.
    ''' </summary>
    Private Shared ReadOnly ReInstallDir As New Regex(
        "^\s*InstallDir\s+""?([^""" & "#" & ";]+?)""?\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Takes a quoted name or a bare word (dots included, as in un.Main), dropping a leading "-".
    ''' Example: Section "-Post" gives Post.
    ''' </summary>
    Private Shared ReadOnly ReSection As New Regex(
        "^\s*Section\s+(?:""-?([^""]+)""|-?([\w.]+))",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly ReSetOutPath As New Regex(
        "^\s*SetOutPath\s+""?([^""" & "#" & ";]+?)""?\s*$",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Only a quoted source path is matched, after at most one word switch such as /r.
    ''' </summary>
    Private Shared ReadOnly ReFileLine As New Regex(
        "^\s*File\s+(?:/\w+\s+)?""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Skips three arguments, then takes the next two quoted arguments as source and destination.
    ''' </summary>
    Private Shared ReadOnly ReInstallLib As New Regex(
        "^\s*!insertmacro\s+InstallLib\s+\S+\s+\S+\s+\S+\s+""([^""]+)""\s+""([^""]+)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The value name must be quoted and non-empty. The data may be an empty quoted string.
    ''' </summary>
    Private Shared ReadOnly ReWriteRegStr As New Regex(
        "^\s*WriteRegStr\s+(\w+)\s+""([^""]+)""\s+""([^""]+)""\s+""([^""]*?)""",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' The data is the first unquoted token, kept as text.
    ''' </summary>
    Private Shared ReadOnly ReWriteRegDword As New Regex(
        "^\s*WriteRegDWORD\s+(\w+)\s+""([^""]+)""\s+""([^""]+)""\s+(\S+)",
        RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private Shared ReadOnly BraceChars As Char() = {"{"c, "}"c}

    Public Sub New()
    End Sub
#End Region

#Region "Public Interface"

    ''' <summary> Parses the NSIS script and merges findings into the manifest. </summary>
    ''' <param name="NsiPath">Absolute path to the .nsi file.</param>
    ''' <param name="Manifest">Manifest to populate.</param>
    ''' <exception cref="FileNotFoundException">NSI file not found.</exception>
    Public Sub Parse(NsiPath As String, Manifest As UpdateManifest)

        If Not File.Exists(NsiPath) Then
            Throw New FileNotFoundException($"NSIS script not found: {NsiPath}")
        End If

        ' The script is decoded as UTF-8.
        Dim Lines As String() = File.ReadAllLines(NsiPath, Text.Encoding.UTF8)
        ' Names are case-insensitive, and a later !define of the same name overwrites an earlier
        ' one.
        Dim Defines As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' First pass: program info, InstallDir, defines
        FirstPass(Lines, Defines, Manifest)

        ' Resolve $INSTDIR in InstallDir (may legitimately still be unresolved; fine).
        Manifest.InstallDir = ResolveNsisPath(Manifest.InstallDir, Manifest.InstallDir)

        ' Apply !define values to Manifest fields not yet populated by VIAddVersionKey/InstallDir.
        ApplyDefinesFallback(Defines, Manifest)

        ' Second pass: Section bodies - Files and RegistryExpectations
        Dim SourcePaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim DestPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' SecondPass needs InstallDir and AppGuid, including the !define fallbacks, to be settled
        ' by the steps above.
        SecondPass(Lines, Manifest, SourcePaths, DestPaths)

        ' Merge NSIS-discovered source paths and resolved SetOutPath dirs
        ApplySourcePaths(SourcePaths, Manifest)
        ' Every entry in Manifest.Files gets a LocalInstallPath here, whether or not the script
        ' mentions it.
        ResolveLocalInstallPaths(DestPaths, Manifest)
    End Sub

#End Region

#Region "Private Implementations"

    Private Sub FirstPass(Lines As String(), Defines As Dictionary(Of String, String), Manifest As UpdateManifest)

        For Each Line As String In Lines

            ' Comments are stripped before matching, so none of the regexes sees trailing comment
            ' text.
            Dim Trimmed As String = StripInlineComment(Line).Trim()
            If String.IsNullOrEmpty(Trimmed) Then Continue For

            ' Detect .NET installer flag
            If Trimmed.Equals("!define DOTNETINSTALLER", StringComparison.OrdinalIgnoreCase) Then
                Manifest.IsDotNet = True
                Continue For
            End If

            ' !define KEY VALUE
            Dim Mdef As Match = ReDefine.Match(Trimmed)
            If Mdef.Success Then
                ' A define without a value is stored as an empty string. Surrounding quotes are
                ' trimmed.
                Defines(Mdef.Groups(1).Value) = Mdef.Groups(2).Value.Trim(""""c)
                Continue For
            End If

            ' Version-info: ProductName -> AppName
            Dim MProd As Match = ReProductName.Match(Trimmed)
            ' Only the first ProductName is kept.
            If MProd.Success AndAlso String.IsNullOrEmpty(Manifest.AppName) Then
                Manifest.AppName = MProd.Groups(1).Value
                Continue For
            End If

            ' InstallDir
            Dim MInst As Match = ReInstallDir.Match(Trimmed)
            If MInst.Success Then
                ' Each InstallDir line overwrites the previous one, so the last one wins.
                Manifest.InstallDir = MInst.Groups(1).Value.Trim(""""c)
                Continue For
            End If

        Next

    End Sub

    Private Sub ApplyDefinesFallback(Defines As Dictionary(Of String, String), Manifest As UpdateManifest)

        ' Read !define values for AppName, VersionString, AppExeName and AppGuid in
        ' case VIAddVersionKey was not present in the NSI script.
        ' Only fill the Manifest field if it is still empty (don't overwrite FirstPass values).
        Dim VerStr As String = Nothing
        Dim ExeName As String = Nothing
        Dim GuidVal As String = Nothing

        ' TryGetValue writes its out argument even on a miss, so an empty AppName becomes Nothing
        ' when NAME is not defined.
        If String.IsNullOrEmpty(Manifest.AppName) Then Defines.TryGetValue("NAME", Manifest.AppName)
        If String.IsNullOrEmpty(Manifest.VersionString) AndAlso Defines.TryGetValue("VERSION", VerStr) Then Manifest.VersionString = VerStr
        If String.IsNullOrEmpty(Manifest.AppExeName) AndAlso Defines.TryGetValue("EXENAME", ExeName) Then Manifest.AppExeName = ExeName.Trim(""""c)
        ' Example: {ABC-12} is stored as abc-12. Braces are trimmed only at the ends.
        If String.IsNullOrEmpty(Manifest.AppGuid) AndAlso Defines.TryGetValue("GUID", GuidVal) Then Manifest.AppGuid = GuidVal.Trim(BraceChars).ToLower()

    End Sub

    Private Sub SecondPass(Lines As String(),
                               Manifest As UpdateManifest,
                               SourcePaths As Dictionary(Of String, String),
                               DestPaths As Dictionary(Of String, String))

        ' Output path and section kind are per-section state, updated at each Section line.
        Dim CurrentOutPath As String = String.Empty
        Dim InPostSection As Boolean = False
        Dim InUnSection As Boolean = False

        ' Track the current uninstall registry path for this program
        Dim UninstallGuidForm As String = $"{{{Manifest.AppGuid.ToUpperInvariant()}}}"
        ' UninstallGuidForm above restores the trimmed braces and upper-cases the stored GUID, so
        ' abc-12 becomes {ABC-12}. This key-existence entry is always the first one SecondPass
        ' adds.
        Dim UninstallRegPath As String = $"SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall\{UninstallGuidForm}"

        ' Add the key-existence entry (no named value = key must exist only)
        Manifest.RegistryExpectations.Add(
            New RegistryExpectation("HKLM", UninstallRegPath))

        ' Each line is tested in a fixed order: Section, SetOutPath, registry writes, InstallLib,
        ' File. A match ends processing of that line.
        For Each Line As String In Lines

            Dim Trimmed As String = StripInlineComment(Line).Trim()
            If String.IsNullOrEmpty(Trimmed) Then Continue For

            ' -- Section declaration --------------------------------------------
            Dim MSection As Match = ReSection.Match(Trimmed)
            If MSection.Success Then

                ' Example: Section "-Post Tasks" gives "Post Tasks".
                Dim sectionName As String = If(
                    MSection.Groups(1).Success,
                    MSection.Groups(1).Value,
                    MSection.Groups(2).Value).Trim().TrimStart("-"c).Trim()
                ' This is reset so that a File line before this section's own SetOutPath gets no
                ' destination from an earlier section.
                CurrentOutPath = String.Empty
                ' Uninstaller sections, whose names begin with "un.", are excluded from file and
                ' registry collection.
                InUnSection = sectionName.StartsWith("un.", StringComparison.OrdinalIgnoreCase)

                ' A Section is considered post-install if it is NOT an uninstall section AND its name is "Post" or begins with "Post " (case-insensitive).
                ' Sub Section are not checked.
                Dim SectionKey As String = sectionName.TrimStart("-"c).Trim()
                ' "Post" and "Post Tasks" count as post sections; "PostInstall" does not.
                InPostSection = Not InUnSection AndAlso
                (SectionKey.Equals("post", StringComparison.OrdinalIgnoreCase) OrElse
                 SectionKey.StartsWith("post ", StringComparison.OrdinalIgnoreCase))

                Continue For
            End If

            ' -- SetOutPath ------------------------------------------------------
            Dim MOutPath As Match = ReSetOutPath.Match(Trimmed)
            If MOutPath.Success Then
                ' The path is resolved immediately. Variables not listed in NsisVars stay as
                ' literal text.
                CurrentOutPath = ResolveNsisPath(MOutPath.Groups(1).Value.Trim(""""c), Manifest.InstallDir)
                Continue For
            End If

            ' -- WriteRegStr in Post section ------------------------------------
            If InPostSection AndAlso Not InUnSection Then
                Dim MRegStr As Match = ReWriteRegStr.Match(Trimmed)
                If MRegStr.Success Then
                    Dim valueName As String = MRegStr.Groups(3).Value
                    ' The last constructor flag is true only for a value named ForcePropagate. The
                    ' hive is upper-cased, so hklm and HKLM give the same text.
                    Dim isKeyExistence As Boolean = valueName.Equals("ForcePropagate", StringComparison.OrdinalIgnoreCase)
                    Manifest.RegistryExpectations.Add(
                        New RegistryExpectation(
                            MRegStr.Groups(1).Value.ToUpperInvariant(),
                            MRegStr.Groups(2).Value,
                            valueName,
                            MRegStr.Groups(4).Value,
                            isKeyExistence))
                    Continue For
                End If

                Dim MRegDword As Match = ReWriteRegDword.Match(Trimmed)
                If MRegDword.Success Then
                    ' DWORD data keeps its raw token. Example: 0x1 stays "0x1".
                    Manifest.RegistryExpectations.Add(
                        New RegistryExpectation(
                            MRegDword.Groups(1).Value.ToUpperInvariant(),
                            MRegDword.Groups(2).Value,
                            MRegDword.Groups(3).Value,
                            MRegDword.Groups(4).Value,
                            False))
                    Continue For
                End If
            End If

            ' -- InstallLib macro (gives both source and dest) ------------------
            If Not InUnSection Then
                Dim MLib As Match = ReInstallLib.Match(Trimmed)
                If MLib.Success Then
                    Dim srcRaw As String = MLib.Groups(1).Value.Trim()
                    Dim destRaw As String = ResolveNsisPath(MLib.Groups(2).Value.Trim(), Manifest.InstallDir)
                    ' The key is the lower-cased file name, and the first occurrence wins for both
                    ' source and destination. ApplySourcePaths and ResolveLocalInstallPaths look
                    ' entries up by the same lower-cased name.
                    Dim key As String = IO.Path.GetFileName(srcRaw).ToLower()
                    If Not SourcePaths.ContainsKey(key) Then SourcePaths(key) = srcRaw
                    If Not DestPaths.ContainsKey(key) Then DestPaths(key) = destRaw
                    Continue For
                End If
            End If

            ' -- File (source path; destination from the current SetOutPath) ---
            If Not InUnSection Then
                Dim MFile As Match = ReFileLine.Match(Trimmed)
                If MFile.Success Then
                    Dim srcRaw As String = MFile.Groups(1).Value.Trim()
                    Dim key As String = IO.Path.GetFileName(srcRaw).ToLower()
                    If Not SourcePaths.ContainsKey(key) Then SourcePaths(key) = srcRaw
                    ' A destination is recorded only after a SetOutPath in the same section.
                    ' Otherwise the file falls back to its Destination mapping.
                    If Not DestPaths.ContainsKey(key) AndAlso Not String.IsNullOrEmpty(CurrentOutPath) Then
                        DestPaths(key) = IO.Path.Combine(CurrentOutPath, IO.Path.GetFileName(srcRaw))
                    End If
                End If
            End If

        Next
    End Sub

    Private Sub ApplySourcePaths(SourcePaths As Dictionary(Of String, String),
                                     Manifest As UpdateManifest)
        For Each MyFile As UpdateFileEntry In Manifest.Files
            Dim src As String = Nothing
            ' Matching is by file name only. Two files with the same name share the first script
            ' path, and files absent from the script keep their NsiSourcePath.
            If SourcePaths.TryGetValue(MyFile.FileName.ToLower(), src) Then
                MyFile.NsiSourcePath = src
            End If
        Next
    End Sub

    Private Sub ResolveLocalInstallPaths(DestPaths As Dictionary(Of String, String),
                                             Manifest As UpdateManifest)

        ' Use compile-time constants for root values so that the resulting paths
        ' always reflect the Win10 x64 test environment regardless of the machine
        ' that runs the service.  $INSTDIR is runtime-only (no fixed value) and must
        ' go through Manifest.InstallDir instead.
        Dim ProgramFilesRoot As String = NsisVars("$PROGRAMFILES")
        Dim SystemDirRoot As String = NsisVars("$SYSDIR")
        ' GalRoot and the Common Files folders below it are fixed under the 32-bit Program Files
        ' root.
        Dim GalRoot As String = Path.Combine(ProgramFilesRoot, "Northwind Software Inc")


        For Each MyFile As UpdateFileEntry In Manifest.Files

            ' NSIS-resolved destination from SetOutPath or InstallLib call wins
            Dim dest As String = Nothing
            ' A script-derived destination takes precedence over the Destination mapping below.
            If DestPaths.TryGetValue(MyFile.FileName.ToLower(), dest) Then
                MyFile.LocalInstallPath = dest
                Continue For
            End If

            ' For files placed via SAFE_COPY/SAFE_FILE directly into $INSTDIR (or its known sub-folders)
            Dim ParentFolder As String = String.Empty
            Select Case MyFile.Destination
                Case InstallDestination.InstallDir : ParentFolder = Manifest.InstallDir
                Case InstallDestination.CommonOCXs : ParentFolder = Path.Combine(GalRoot, "Common Files", "OCXs")
                Case InstallDestination.CommonDLLs : ParentFolder = Path.Combine(GalRoot, "Common Files", "DLLs")
                Case InstallDestination.CommonOther : ParentFolder = Path.Combine(GalRoot, "Common Files", "Other")
                Case InstallDestination.SystemDir : ParentFolder = SystemDirRoot
                Case InstallDestination.GalRoot : ParentFolder = GalRoot
                Case InstallDestination.GalTablesGAL : ParentFolder = Path.Combine(GalRoot, "Common Files", "Tables", "GAL")
                Case InstallDestination.GalTablesClient : ParentFolder = Path.Combine(GalRoot, "Common Files", "Tables", "Client")
                ' Unmapped Destination values fall back to InstallDir.
                Case Else : ParentFolder = Manifest.InstallDir
            End Select

            ' With an empty InstallDir the result is the bare file name.
            MyFile.LocalInstallPath = Path.Combine(ParentFolder, MyFile.FileName)

        Next

    End Sub

    ''' <summary>
    ''' Replaces known NSIS variables with absolute paths.
    ''' $INSTDIR is replaced with <paramref name="InstDir"/> when supplied;
    ''' pass String.Empty (or the literal token) when the value is not yet known.
    ''' </summary>
    Private Function ResolveNsisPath(Path As String, InstDir As String) As String
        ' Nothing and empty input are returned unchanged.
        If String.IsNullOrEmpty(Path) Then Return Path

        Dim Result As String = Path.Trim(""""c)

        ' Well-known non-$INSTDIR variables first so $PROGRAMFILES64 is not
        ' partially consumed by the $PROGRAMFILES replacement below.
        Result = Result.Replace("$PROGRAMFILES64", NsisVars("$PROGRAMFILES64"))
        Result = Result.Replace("$PROGRAMFILES32", NsisVars("$PROGRAMFILES32"))
        ' String.Replace is case-sensitive, so a lower-case $programfiles is left unresolved.
        ' Example of why the order matters: $PROGRAMFILES64\App becomes C:\Program Files\App, but
        ' replacing $PROGRAMFILES first would give C:\Program Files (x86)64\App.
        Result = Result.Replace("$PROGRAMFILES", NsisVars("$PROGRAMFILES"))
        Result = Result.Replace("$SYSDIR", NsisVars("$SYSDIR"))
        Result = Result.Replace("$WINDIR", NsisVars("$WINDIR"))

        ' $INSTDIR is installer-root-relative
        If Not String.IsNullOrEmpty(InstDir) Then
            ' When InstDir is empty, $INSTDIR is left literal in the result.
            Result = Result.Replace("$INSTDIR", InstDir)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Strips inline NSIS comments (# or ; outside of quotes) from a line.
    ''' </summary>
    Private Function StripInlineComment(Line As String) As String
        ' Each quote toggles quoted state. Example: File "a;b.dll" ; note keeps File "a;b.dll" and
        ' a trailing space. After an unbalanced quote, nothing later on the line is treated as a
        ' comment.
        Dim InQuotes As Boolean = False
        For i As Integer = 0 To Line.Length - 1
            Dim c As Char = Line(i)
            If c = """"c Then
                InQuotes = Not InQuotes
            ElseIf Not InQuotes AndAlso (c = "#"c OrElse c = ";"c) Then
                Return Line.Substring(0, i)
            End If
        Next
        Return Line
    End Function

#End Region

End Class
End Namespace
