' Builds an update manifest from two inputs, a version list text file and an NSIS script, and
' saves it as indented UTF-8 XML. Generate creates one empty UpdateManifest and hands it to the
' version-list parser first and then to the NSIS parser, so both fill the same object. The order
' matters because NsiParser adds no file entries itself; it only attaches source and install paths
' to entries already in Manifest.Files. After both passes the generation time is stamped and
' WriteXml writes the layout that ManifestXmlReader reads back.
Imports System.IO
Imports System.Xml

Namespace UpdateService
Public Class ManifestGenerator
#Region "Declarations"

    ''' <summary>
    ''' Each generator creates its own pair of parsers in the constructor and reuses them for every
    ''' Generate call.
    ''' </summary>
    Private ReadOnly TxtParser As VersionListParser
        Private ReadOnly NsiParserInst As NsiParser

    ''' <summary> Initialises the generator with fresh parser instances. </summary>
    Public Sub New()
        TxtParser = New VersionListParser()
            NsiParserInst = New NsiParser()
    End Sub
#End Region

#Region "Public Interface"

        ''' <summary>
        ''' Runs the full two-source pipeline and persists the result.
        ''' </summary>
        ''' <param name="NsiPath">Absolute path to the project's .nsi file.</param>
        ''' <param name="TxtPath">Absolute path to the project's .txt version list.</param>
        ''' <param name="OutputXmlPath">Absolute output path for the generated manifest.xml.</param>
        ''' <returns>The fully populated UpdateManifest.</returns>
        Public Function Generate(NsiPath As String,
                                TxtPath As String,
                                OutputXmlPath As String) As UpdateManifest

            ' This single manifest is the shared state of the pipeline: each pass below writes
            ' into it rather than returning its own result.
            Dim Manifest = New UpdateManifest()

            ' --- Pass 1: version list (authoritative versions and sizes) -------
            TxtParser.Parse(TxtPath, Manifest)

            ' --- Pass 2: NSIS script (destinations, registry, source paths) ----
            NsiParserInst.Parse(NsiPath, Manifest)

            ' --- Stamp generation time and write out ---------------------------
            Manifest.ManifestGeneratedUtc = DateTime.UtcNow

            ' The write comes after the time stamp so that the GeneratedUtc attribute carries this
            ' run's time rather than the default value.
            WriteXml(Manifest, OutputXmlPath)

            ' The caller gets the same object that was serialised, so its contents match the file
            ' on disk.
            Return Manifest
        End Function

#End Region

#Region "Private Implementations"

        ''' <summary>
        ''' The element and attribute names written here are the exact strings ManifestXmlReader
        ''' matches, so renaming one on this side only makes the reader silently skip that value.
        ''' </summary>
        Private Sub WriteXml(Manifest As UpdateManifest, OutputPath As String)

            Dim Settings As New XmlWriterSettings()

            ' Ensure the output directory exists
            Dim Dir As String = IO.Path.GetDirectoryName(OutputPath)
            ' GetDirectoryName gives an empty string for a bare file name, which means the current
            ' directory, so no folder is created in that case.
            If Not String.IsNullOrEmpty(Dir) AndAlso Not IO.Directory.Exists(Dir) Then
                IO.Directory.CreateDirectory(Dir)
            End If

            Settings.Indent = True
            Settings.IndentChars = "    "
            ' Passing True makes the encoding emit a byte order mark at the start of the file.
            Settings.Encoding = New Text.UTF8Encoding(True)
            Settings.NewLineHandling = NewLineHandling.Replace

            ' XmlWriter.Create with a path creates the file, replacing any existing manifest at
            ' OutputPath.
            Dim Writer As XmlWriter = Xml.XmlWriter.Create(OutputPath, Settings)

            Try

                Writer.WriteStartDocument()
                Writer.WriteStartElement("UpdateManifest")
                Writer.WriteAttributeString("SchemaVersion", "1.0")
                ' The trailing Z is written as a literal, and the reader parses this attribute
                ' with AdjustToUniversal so the value is kept as UTC.
                Writer.WriteAttributeString("GeneratedUtc",
                                       Manifest.ManifestGeneratedUtc.ToString("yyyy-MM-ddTHH:mm:ssZ"))

                ' -- Program ------------------------------------------------------
                Writer.WriteStartElement("Program")
                Writer.WriteElementString("AppName", Manifest.AppName)
                Writer.WriteElementString("AppExeName", Manifest.AppExeName)
                Writer.WriteElementString("AppGuid", Manifest.AppGuid)
                Writer.WriteElementString("VersionString", Manifest.VersionString)
                ' Booleans are lowercased to "true"/"false"; the reader compares
                ' case-insensitively against "true", so any other text reads back as False.
                Writer.WriteElementString("IsDotNet", Manifest.IsDotNet.ToString().ToLower())
                Writer.WriteElementString("InstallDir", Manifest.InstallDir)
                Writer.WriteElementString("ProjectPath", Manifest.ProjectPath)
                ' An unset PostDate (DateTime.MinValue) is written as an empty element; the reader
                ' then sees no text node and leaves PostDate at its default.
                Writer.WriteElementString("PostDate",
                                     If(Manifest.PostDate = DateTime.MinValue,
                                        String.Empty,
                                        Manifest.PostDate.ToString("yyyy-MM-ddTHH:mm:ss")))
                Writer.WriteEndElement() ' Program

                ' -- Files --------------------------------------------------------
                Writer.WriteStartElement("Files")
                ' The Count attribute is not read back; the reader rebuilds the list from the File
                ' elements it finds.
                Writer.WriteAttributeString("Count", Manifest.Files.Count.ToString())

                Dim MyFile As UpdateFileEntry
                For Each MyFile In Manifest.Files
                    Writer.WriteStartElement("File")

                    Writer.WriteAttributeString("name", MyFile.FileName)
                    Writer.WriteAttributeString("section", MyFile.Section)
                    ' The enum is written by name, and the reader converts it back with a
                    ' case-insensitive Enum.TryParse.
                    Writer.WriteAttributeString("destination", MyFile.Destination.ToString())
                    Writer.WriteElementString("LocalInstallPath", MyFile.LocalInstallPath)
                    Writer.WriteElementString("Version", MyFile.Version)
                    Writer.WriteElementString("FileSizeBytes", MyFile.FileSizeBytes.ToString())
                    Writer.WriteElementString("UncSourcePath", MyFile.UncSourcePath)
                    Writer.WriteElementString("NsiSourcePath", MyFile.NsiSourcePath)
                    Writer.WriteElementString("MajorVersion", MyFile.MajorVersion.ToString())
                    Writer.WriteElementString("MinorVersion", MyFile.MinorVersion.ToString())

                    Writer.WriteEndElement() ' File
                Next

                Writer.WriteEndElement() ' Files

                ' -- RegistryExpectations -----------------------------------------
                Writer.WriteStartElement("RegistryExpectations")
                Writer.WriteAttributeString("Count", Manifest.RegistryExpectations.Count.ToString())

                Dim MyKey As RegistryExpectation
                For Each MyKey In Manifest.RegistryExpectations
                    Writer.WriteStartElement("Key")

                    Writer.WriteAttributeString("hive", MyKey.Hive)
                    Writer.WriteAttributeString("path", MyKey.KeyPath)
                    Writer.WriteAttributeString("name", MyKey.ValueName)
                    Writer.WriteAttributeString("expectedData", MyKey.ExpectedData)
                    ' When keyExistenceOnly is "true" the reader rebuilds the entry from hive and
                    ' path alone and ignores name, expectedData and existenceOnly.
                    Writer.WriteAttributeString("existenceOnly", MyKey.ExistenceOnly.ToString().ToLower())
                    Writer.WriteAttributeString("keyExistenceOnly", MyKey.KeyExistenceOnly.ToString().ToLower())


                    Writer.WriteEndElement() ' Key
                Next

                Writer.WriteEndElement() ' RegistryExpectations

                Writer.WriteEndElement() ' UpdateManifest
                Writer.WriteEndDocument()
            Finally
                ' Disposing in Finally flushes and closes the file handle even when a write throws
                ' partway through.
                Writer.Dispose()
            End Try

        End Sub

#End Region

End Class
End Namespace
