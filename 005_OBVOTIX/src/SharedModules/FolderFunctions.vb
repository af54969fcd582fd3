Imports System.Configuration
Imports System.IO

Namespace Global.OBVOTIXSharedModules

    ''' <summary>
    ''' Where the suite's programs are installed: each program's exe is
    ''' &lt;programs folder&gt;\&lt;program&gt;\&lt;program&gt;.exe, the programs folder being the
    ''' appSettings value GalProgramsFolder of the running program's config.
    ''' </summary>
    Public NotInheritable Class FolderFunctions

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property ProgramsFolder As String
            Get
                Dim Folder As String = ConfigurationManager.AppSettings("GalProgramsFolder")
                If String.IsNullOrWhiteSpace(Folder) Then
                    Folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "GAL")
                End If
                Return Path.GetFullPath(Folder)
            End Get
        End Property

        ''' <summary>
        ''' The path of a file in the program's folder; with no file name, the program's exe.
        ''' </summary>
        Public Shared Function GetProgramPath(Program As GALProgramOption, Optional FileName As String = "") As String
            If String.IsNullOrEmpty(FileName) Then FileName = $"{Program}.exe"
            Return Path.Combine(ProgramsFolder, Program.ToString(), FileName)
        End Function

        ''' <summary>
        ''' True when the program's exe exists; ProgramPath is then set to it.
        ''' </summary>
        Public Shared Function IsProgramAvailable(Program As GALProgramOption, ByRef ProgramPath As String) As Boolean
            Dim ExePath As String = GetProgramPath(Program)
            If Not File.Exists(ExePath) Then Return False
            ProgramPath = ExePath
            Return True
        End Function

    End Class

End Namespace
