' Carries the metadata for one file in an update: section, name, version text with its major and
' minor parts, size, source paths, local install path and destination kind. The constructor sets
' all six string properties to empty and the destination to Unknown.
Namespace UpdateService

''' <summary>Metadata for one file from the uploaded .nsi.</summary>
Public Class UpdateFileEntry

    Public Sub New()
        Section = String.Empty
        FileName = String.Empty
        Version = String.Empty
        UncSourcePath = String.Empty
        NsiSourcePath = String.Empty
        LocalInstallPath = String.Empty
        Destination = InstallDestination.Unknown
    End Sub

    Public Property Section As String
    Public Property FileName As String
    Public Property Version As String
    Public Property FileSizeBytes As Long
    Public Property UncSourcePath As String
    Public Property NsiSourcePath As String
    Public Property MajorVersion As Integer
    Public Property MinorVersion As Integer
    Public Property LocalInstallPath As String
    Public Property Destination As InstallDestination

    ''' <summary>
    ''' For example, FileName app.exe, Version 1.2, Section Main and LocalInstallPath C:\App give
    ''' "app.exe v1.2 [Main] -&gt; C:\App".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{FileName} v{Version} [{Section}] -> {LocalInstallPath}"
    End Function

End Class

End Namespace
