Imports System.IO
Imports System.Xml.Serialization
Imports OBVOTIX.UpdateService

Namespace Services.Core

    ''' <summary>
    ''' An object kept as an XML file in the service's xml folder (optionally in a subfolder of it),
    ''' written and read with the XmlSerializer.
    ''' </summary>
    Public MustInherit Class XmlSerializableBase

        <XmlIgnore> Public Property XmlFileName As String
        Private ReadOnly Subfolder As String

        Protected Sub New()
        End Sub

        Protected Sub New(XmlFileName As String, Optional XmlSubfolder As String = Nothing)
            Me.XmlFileName = XmlFileName
            Subfolder = XmlSubfolder
        End Sub

        <XmlIgnore> Public ReadOnly Property XmlFilePath As String
            Get
                Return ResolvePath(XmlFileName, Subfolder)
            End Get
        End Property

        Private Shared Function ResolvePath(FileName As String, Subfolder As String) As String
            If Path.IsPathRooted(FileName) Then Return FileName
            If Not FileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then FileName &= ".xml"
            Return Path.Combine(WorkingDirectory.CommonXmlFilesDirectory, If(Subfolder, ""), FileName)
        End Function

        Public Overridable Sub WriteToFile()
            Dim FilePath As String = XmlFilePath
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            Using Writer As New StreamWriter(FilePath, False)
                Call New XmlSerializer(Me.GetType()).Serialize(Writer, Me)
            End Using
        End Sub

        Public Sub DeleteFile()
            If File.Exists(XmlFilePath) Then File.Delete(XmlFilePath)
        End Sub

        ''' <summary>
        ''' The object in the file (a full path, or a name in the xml folder), or Nothing when the
        ''' file is missing or does not hold a T.
        ''' </summary>
        Public Shared Function ReadFromFile(Of T As XmlSerializableBase)(FileName As String) As T
            Try
                Dim FilePath As String = ResolvePath(FileName, Nothing)
                If Not File.Exists(FilePath) Then Return Nothing
                Using Reader As New StreamReader(FilePath)
                    Dim Result As T = CType(New XmlSerializer(GetType(T)).Deserialize(Reader), T)
                    Result.XmlFileName = FileName
                    Return Result
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
