' Rebuilds an UpdateManifest from the XML written by ManifestGenerator using a forward-only
' XmlReader. Start tags set the current element name and two flags, InProgram and InFile, and each
' text node is routed to a program field or to the file entry being built according to those
' flags. A File element's attributes start a new UpdateFileEntry, whose child text fills it in,
' and the entry is added to the manifest at its end tag. Key elements are turned into registry
' expectations straight away from their attributes alone. Missing attributes become empty strings,
' and numbers or dates that fail to parse leave the default values in place.
Imports System.IO
Imports System.Xml

Namespace UpdateService
Public Class ManifestXmlReader
    ''' <summary>
    ''' Returns a new manifest on every call; nothing is kept between calls.
    ''' </summary>
    Public Function Read(XmlPath As String) As UpdateManifest
        Dim Manifest = New UpdateManifest()

        Dim Settings As New XmlReaderSettings()

        ' The existence check runs before the reader is opened, so a missing path fails with the
        ' path in the message instead of an error from XmlReader.Create.
        If Not File.Exists(XmlPath) Then
            Throw New FileNotFoundException($"Manifest XML not found: {XmlPath}")
        End If

        ' With whitespace ignored, the indentation the generator writes between elements never
        ' reaches the Text branch and cannot overwrite a field with blank text.
        Settings.IgnoreWhitespace = True
        Settings.IgnoreComments = True

        ' CurrentElement names the innermost open element, so a text node knows which field it
        ' belongs to; CurrentFile holds the entry under construction until its end tag.
        Dim CurrentElement As String = String.Empty
        Dim CurrentFile As UpdateFileEntry = Nothing
        Dim InProgram As Boolean = False
        Dim InFile As Boolean = False

        Using Reader = XmlReader.Create(XmlPath, Settings)
            While Reader.Read()
                Select Case Reader.NodeType

                    Case XmlNodeType.Element
                        CurrentElement = Reader.LocalName

                        Select Case CurrentElement
                            Case "UpdateManifest"
                                Dim GeneratedUtc As Date
                                ' If the attribute is missing, GetAttribute gives Nothing,
                                ' TryParse fails and ManifestGeneratedUtc keeps its default value.
                                If Date.TryParse(Reader.GetAttribute("GeneratedUtc"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, GeneratedUtc) Then Manifest.ManifestGeneratedUtc = GeneratedUtc
                            ' Entering Program clears InFile so that program fields such as
                            ' Version-like names are never routed into a file entry.
                            Case "Program" : InProgram = True : InFile = False
                            Case "Files" : InProgram = False
                            Case "File" : InFile = True
                                ' A fresh entry per File element, so values from the previous file
                                ' cannot carry over.
                                CurrentFile = New UpdateFileEntry()
                                Dim Name As String = Reader.GetAttribute("name")
                                Dim Section As String = Reader.GetAttribute("section")
                                Dim Dest As String = Reader.GetAttribute("destination")
                                If Name Is Nothing Then Name = String.Empty
                                If Section Is Nothing Then Section = String.Empty
                                If Dest Is Nothing Then Dest = String.Empty
                                CurrentFile.FileName = Name
                                CurrentFile.Section = Section
                                Dim ParsedDest As InstallDestination
                                ' An empty or unrecognised destination name fails TryParse and
                                ' leaves the entry's Destination as the new UpdateFileEntry set
                                ' it.
                                If [Enum].TryParse(Dest, True, ParsedDest) Then
                                    CurrentFile.Destination = ParsedDest
                                End If
                            ' Clearing InFile here stops any stray text after the file list from
                            ' being written into a file entry.
                            Case "RegistryExpectations" : InFile = False
                            Case "Key"
                                Dim Hive As String = Reader.GetAttribute("hive")
                                Dim KeyPath As String = Reader.GetAttribute("path")
                                Dim ValueName As String = Reader.GetAttribute("name")
                                Dim ExpData As String = Reader.GetAttribute("expectedData")
                                Dim ExistenceOnlyStr As String = Reader.GetAttribute("existenceOnly")
                                Dim KeyExistenceOnlyStr As String = Reader.GetAttribute("keyExistenceOnly")
                                If Hive Is Nothing Then Hive = String.Empty
                                If KeyPath Is Nothing Then KeyPath = String.Empty
                                If ValueName Is Nothing Then ValueName = String.Empty
                                If ExpData Is Nothing Then ExpData = String.Empty
                                If ExistenceOnlyStr Is Nothing Then ExistenceOnlyStr = String.Empty
                                If KeyExistenceOnlyStr Is Nothing Then KeyExistenceOnlyStr = String.Empty
                                Dim ExistenceOnlyVal As Boolean = ExistenceOnlyStr.Equals("true", StringComparison.OrdinalIgnoreCase)
                                ' Only "true" in any letter case counts; an absent attribute
                                ' becomes the empty string and gives a value expectation instead.
                                If KeyExistenceOnlyStr.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                                    ' Key-existence entry: does not carry a specific value
                                    Manifest.RegistryExpectations.Add(
                                        New RegistryExpectation(Hive, KeyPath))
                                Else
                                    ' Value expectation entry
                                    Manifest.RegistryExpectations.Add(
                                        New RegistryExpectation(Hive, KeyPath, ValueName, ExpData, ExistenceOnlyVal))
                                End If
                        End Select

                    Case XmlNodeType.Text
                        ' Text is trimmed, so surrounding spaces inside an element do not end up
                        ' in paths or version strings.
                        Dim Text As String = Reader.Value.Trim()

                        ' InFile is tested before InProgram, so inside a File element the file
                        ' fields always take the text.
                        If InFile AndAlso CurrentFile IsNot Nothing Then

                            Select Case CurrentElement
                                Case "LocalInstallPath" : CurrentFile.LocalInstallPath = Text
                                Case "Version" : CurrentFile.Version = Text
                                Case "FileSizeBytes"
                                    Dim Sz As Long
                                    ' A size that is not a whole number, for example "12 KB",
                                    ' fails TryParse and leaves FileSizeBytes unchanged.
                                    If Long.TryParse(Text, Sz) Then CurrentFile.FileSizeBytes = Sz
                                Case "UncSourcePath" : CurrentFile.UncSourcePath = Text
                                Case "NsiSourcePath" : CurrentFile.NsiSourcePath = Text
                                Case "MajorVersion"
                                    Dim MajorVer As Integer
                                    If Integer.TryParse(Text, MajorVer) Then CurrentFile.MajorVersion = MajorVer
                                Case "MinorVersion"
                                    Dim MinorVer As Integer
                                    If Integer.TryParse(Text, MinorVer) Then CurrentFile.MinorVersion = MinorVer
                            End Select

                        ElseIf InProgram Then

                            Select Case CurrentElement
                                Case "AppName" : Manifest.AppName = Text
                                Case "AppExeName" : Manifest.AppExeName = Text
                                Case "AppGuid" : Manifest.AppGuid = Text
                                Case "VersionString" : Manifest.VersionString = Text
                                Case "IsDotNet"
                                    Manifest.IsDotNet = Text.Equals("true", StringComparison.OrdinalIgnoreCase)
                                Case "InstallDir" : Manifest.InstallDir = Text
                                Case "ProjectPath" : Manifest.ProjectPath = Text
                                Case "PostDate"
                                    Dim PostDateVal As Date
                                    ' Date.TryParse here uses the current culture; text that fails
                                    ' to parse leaves PostDate at its default.
                                    If Date.TryParse(Text, PostDateVal) Then Manifest.PostDate = PostDateVal
                                Case "ManifestGeneratedUtc"
                                    Dim UtcDt As Date
                                    If Date.TryParse(Text, UtcDt) Then Manifest.ManifestGeneratedUtc = UtcDt
                            End Select

                        End If

                    Case XmlNodeType.EndElement
                        Select Case Reader.LocalName
                            Case "File"
                                ' The entry is added only at the end tag, once all its child
                                ' values are filled in, and CurrentFile is cleared so later text
                                ' cannot change it.
                                If CurrentFile IsNot Nothing Then
                                    Manifest.Files.Add(CurrentFile)
                                    CurrentFile = Nothing
                                End If
                                InFile = False
                            Case "Program" : InProgram = False
                        End Select

                        ' Resetting after every end tag means text that follows a closing tag is
                        ' not assigned to the element that just closed.
                        CurrentElement = String.Empty
                End Select
            End While
        End Using

        ' Files appear in document order; registry expectations appear in the order of their Key
        ' elements.
        Return Manifest
    End Function
End Class
End Namespace
