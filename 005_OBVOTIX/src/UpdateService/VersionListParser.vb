' Reads a tab-delimited version list into an UpdateManifest that the caller supplies. Parse
' decodes the file bytes and splits them into lines. Header comment lines go to ParseHeaderLine,
' other comment lines are skipped, and the remaining lines go to ParseDataLine, whose entries are
' appended to Manifest.Files. Header values overwrite manifest properties directly, so a later
' header line with the same key wins. Each entry's install destination comes from its section name
' through a shared case-insensitive table.
Namespace UpdateService

    ''' <summary>
    ''' Parses a version-list.txt file into an UpdateManifest structure.
    ''' 
    ''' Header line comments (the ' IS: lines) carry app-level metadata.
    '''
    ''' Data lines are tab-delimited:
    '''   [0] Section   [1] ShortDirFileName   [2] Version
    '''   [3] FileSize  [4] LocalOrUnc         [5] MajorVer
    '''   [6] MinorVer
    ''' 
    ''' UNC-commented variant (col 4 starts with "\\"):
    '''   shift right — cols 6/7 = MajorVer/MinorVer
    ''' </summary>
    Public Class VersionListParser

        ' Maps section names to install destinations.
        Private Shared ReadOnly DestinationMap As New Dictionary(Of String, InstallDestination)(StringComparer.OrdinalIgnoreCase) From {
            {"OBVOTIX OCXs", InstallDestination.CommonOCXs},
            {"OBVOTIX DLLs", InstallDestination.CommonDLLs},
            {"OBVOTIX Other", InstallDestination.CommonOther},
            {"Program Files", InstallDestination.InstallDir},
            {"Program Self-reg Files", InstallDestination.InstallDir},
            {"Windows System Files", InstallDestination.SystemDir},
            {"Windows System Self-reg Files", InstallDestination.SystemDir},
            {"OBVOTIX Client INI Files", InstallDestination.GalTablesClient},
            {"OBVOTIX GAL INI Files", InstallDestination.GalTablesGAL},
            {"Supplemental Data", InstallDestination.InstallDir},
            {"Licensing", InstallDestination.SystemDir},
            {"OBVOTIX Assemblies", InstallDestination.InstallDir},
            {"Other Assemblies", InstallDestination.InstallDir},
            {"OBVOTIX ActiveX EXEs", InstallDestination.CommonOther},
            {"Related EXEs", InstallDestination.GalRoot}
        }

        ''' <summary>
        ''' Strips the surrounding braces from the AppGUID value so that it is stored bare and
        ''' lower-cased.
        ''' </summary>
        Private Shared ReadOnly BraceChars() As Char = {"{"c, "}"c}

        ''' <summary>
        ''' Entries are appended rather than replaced, so parsing two lists into one manifest
        ''' accumulates both; Manifest and its Files collection must already exist.
        ''' </summary>
        Public Sub Parse(TxtPath As String, Manifest As UpdateManifest)

            If Not System.IO.File.Exists(TxtPath) Then
                Throw New System.IO.FileNotFoundException($"Version list file not found: {TxtPath}")
            End If

            ' File is UTF-8 with BOM.
            ' Read as bytes, strip BOM if present, decode as UTF-8.
            Dim AllBytes() As Byte = System.IO.File.ReadAllBytes(TxtPath)
            Dim RawString As String

            ' The byte-order mark picks the decoder: FF FE means UTF-16 little-endian and EF BB BF
            ' means UTF-8. Decoding starts at offset 2 or 3 so the mark itself is not carried into
            ' the text.
            If AllBytes.Length >= 2 AndAlso AllBytes(0) = &HFF AndAlso AllBytes(1) = &HFE Then
                ' UTF-16 LE BOM (safety fallback)
                RawString = System.Text.Encoding.Unicode.GetString(AllBytes, 2, AllBytes.Length - 2)
            ElseIf AllBytes.Length >= 3 AndAlso AllBytes(0) = &HEF AndAlso AllBytes(1) = &HBB AndAlso AllBytes(2) = &HBF Then
                ' UTF-8 with BOM
                RawString = System.Text.Encoding.UTF8.GetString(AllBytes, 3, AllBytes.Length - 3)
            Else
                ' UTF-8 without BOM
                RawString = System.Text.Encoding.UTF8.GetString(AllBytes)
            End If

            ' CRLF is listed before LF and CR, so a Windows line ending splits once rather than
            ' leaving an extra piece; any empty pieces are dropped by the whitespace test below.
            Dim Lines() As String = RawString.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)

            For Each RawLine As String In Lines

                ' Strip trailing whitespace
                Dim Line As String = RawLine.TrimEnd(New Char() {})

                If String.IsNullOrWhiteSpace(Line) Then Continue For

                ' An empty array passed to TrimStart or TrimEnd trims whitespace, so indented
                ' header and comment lines are still recognised. The data line keeps its leading
                ' whitespace, but its columns are trimmed later.
                Dim Trimmed As String = Line.TrimStart(New Char() {})

                ' The header test must come before the plain apostrophe test, or every header line
                ' would be skipped as an ordinary comment.
                If Trimmed.StartsWith("' IS:") Then
                    ParseHeaderLine(Trimmed, Manifest)
                ElseIf Trimmed.StartsWith("'") Then
                    Continue For  ' unknown comment, skip
                Else
                    ' Rows with fewer than four columns come back as Nothing and are dropped
                    ' without any error.
                    Dim Entry As UpdateFileEntry = ParseDataLine(Line)
                    If Entry IsNot Nothing Then Manifest.Files.Add(Entry)
                End If

            Next

        End Sub

#Region "Header Parsing"

        Private Sub ParseHeaderLine(Line As String, Manifest As UpdateManifest)
            ' Substring(5) removes the five-character prefix, and the rest splits at its first
            ' space, e.g. "AppName My App" gives key AppName and value "My App".
            Dim Content As String = Line.Substring(5).Trim()
            Dim SpacePos As Integer = Content.IndexOf(" "c)
            ' A line that has a key but no space-separated value is ignored.
            If SpacePos < 1 Then Return

            Dim Key As String = Content.Substring(0, SpacePos).Trim()
            Dim Value As String = Content.Substring(SpacePos + 1).Trim()

            ' Keys are matched case-sensitively; unknown keys have no effect.
            Select Case Key

                Case "AppName" : Manifest.AppName = Value

                Case "AppEXEName" : Manifest.AppExeName = Value

                Case "AppGUID"
                    ' For example, "{ABC-12}" becomes "abc-12".
                    Manifest.AppGuid = Value.Trim(BraceChars).ToLower()

                Case "ProjectPath" : Manifest.ProjectPath = Value

                Case "VersionString" : Manifest.VersionString = Value

                Case "PostDate"
                    Dim dt As Date
                    ' A date that cannot be parsed leaves PostDate unchanged; parsing follows the
                    ' current culture.
                    If Date.TryParse(Value, dt) Then Manifest.PostDate = dt

            End Select

        End Sub

#End Region

#Region "Data Line Parsing"

        ' Parses one tab-delimited data row into an UpdateFileEntry.

        Private Function ParseDataLine(Line As String) As UpdateFileEntry
            Dim Entry As New UpdateFileEntry()
            ' Empty fields between tabs are kept, so column positions stay fixed even when a
            ' middle field is blank.
            Dim Cols() As String = Line.Split(New Char() {ControlChars.Tab})

            ' Need at least cols 0-3 (Section, File, Version, Size)
            If Cols.Length < 4 Then Return Nothing

            Entry.Section = Cols(0).Trim()
            Entry.FileName = Cols(1).Trim()
            Entry.Version = Cols(2).Trim()

            Dim Size As Long
            ' A non-numeric size leaves FileSizeBytes unset; the verifier skips the size check
            ' when the size is zero.
            If Long.TryParse(Cols(3).Trim(), Size) Then Entry.FileSizeBytes = Size

            ' Column 4 is optional; without it the row is handled as a local-path row.
            Dim LocalOrUncPath As String = If(Cols.Length > 4, Cols(4).Trim(), String.Empty)
            Dim Ver As Integer, MinVer As Integer

            ' A row whose column 4 is \\host\share\x.dll takes its major and minor versions from
            ' columns 6 and 7, and column 5 is not read. A local row takes them from columns 5 and
            ' 6. Missing or non-numeric columns leave the version fields unset.
            If LocalOrUncPath.StartsWith("\\") Then
                ' UNC-commented file: version metadata shifted right by one column
                Entry.UncSourcePath = LocalOrUncPath
                If Cols.Length > 6 AndAlso Integer.TryParse(Cols(6).Trim(), Ver) Then Entry.MajorVersion = Ver
                If Cols.Length > 7 AndAlso Integer.TryParse(Cols(7).Trim(), MinVer) Then Entry.MinorVersion = MinVer
            Else
                ' Local path: version metadata at cols 5/6
                If Cols.Length > 5 AndAlso Integer.TryParse(Cols(5).Trim(), Ver) Then Entry.MajorVersion = Ver
                If Cols.Length > 6 AndAlso Integer.TryParse(Cols(6).Trim(), MinVer) Then Entry.MinorVersion = MinVer
            End If

            Entry.Destination = ResolveDestination(Entry.Section)

            Return Entry

        End Function

        Private Function ResolveDestination(Section As String) As InstallDestination

            Dim Dest As InstallDestination
            ' The lookup ignores case, and unknown sections fall back to InstallDir rather than
            ' failing, so "program files" and an unlisted section both resolve to InstallDir.
            If DestinationMap.TryGetValue(Section, Dest) Then
                Return Dest
            Else
                Return InstallDestination.InstallDir
            End If

        End Function

#End Region

    End Class

End Namespace
