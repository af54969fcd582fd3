' Holds the application-level fields together with the file and registry-expectation lists that
' make up one update. The constructor sets every string property to empty and creates both lists,
' so callers can add entries at once. The date fields and IsDotNet keep their type defaults.
Imports System.Collections.Generic

Namespace UpdateService

''' <summary>
''' Top-level container for everything parsed from the uploaded .nsi file.
''' </summary>
Public Class UpdateManifest

    Public Property AppName    As String
    Public Property AppExeName  As String
    Public Property AppGuid     As String
    Public Property VersionString As String
    Public Property IsDotNet    As Boolean
    Public Property InstallDir  As String
    Public Property ProjectPath As String
    Public Property PostDate    As DateTime

    Public Property ManifestGeneratedUtc As DateTime

    Public Property Files               As List(Of UpdateFileEntry)
    Public Property RegistryExpectations As List(Of RegistryExpectation)

    Public Overrides Function ToString() As String
        ' Files.Count is read directly, so Files must not be set to Nothing; the output looks like
        ' "App v1.0 | 3 files | IsDotNet=True".
        Return $"{AppName} v{VersionString} | {Files.Count} files | IsDotNet={IsDotNet}"
    End Function


    Public Sub New()
        AppName = String.Empty
        AppExeName = String.Empty
        AppGuid = String.Empty
        VersionString = String.Empty
        InstallDir = String.Empty
        ProjectPath = String.Empty
        Files = New List(Of UpdateFileEntry)()
        RegistryExpectations = New List(Of RegistryExpectation)()
    End Sub

End Class

End Namespace
