' Stand-in for the suite's silent (NSIS-style) program installers that the update service downloads
' and runs with " /S", and for the uninstallers they leave behind.
' As an installer, named <Program>_<a>_<b>_<c>.exe (program and version in the file name, as the
' service's GetVersionFromFilename reads them), it puts <Program>.exe (product name <Program>) into
' <programs folder>\<Program>\, writes the version as the GAL setting VersionString of that product,
' copies itself there as Uninstall.exe and registers that uninstaller in the Uninstall key.
' As Uninstall.exe it removes all of that again. The programs folder is the environment variable
' GalProgramsFolder, else ProgramFiles\GAL (the service's FolderFunctions reads the same appSetting).
' Exit code 0 on success, 1 on failure, 2 when not run with /S.
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module Installer

    Private Const Publisher As String = "Talrazo Associates, Ltd."
    Private Const UninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
    Private Const UninstallerName As String = "Uninstall.exe"

    Function Main(Args As String()) As Integer
        If Not Args.Any(Function(Arg) Arg.Trim().Equals("/S", StringComparison.OrdinalIgnoreCase)) Then Return 2
        Dim Self As String = Assembly.GetEntryAssembly().Location
        Try
            If Path.GetFileName(Self).Equals(UninstallerName, StringComparison.OrdinalIgnoreCase) Then
                Uninstall(Path.GetDirectoryName(Self))
            Else
                Install(Self)
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Sub Install(Self As String)
        Dim Name As Match = Regex.Match(Path.GetFileName(Self), "^(.+)_(\d{1,3})_(\d{1,3})_(\d{1,3})\.exe$")
        If Not Name.Success Then Throw New ArgumentException($"{Path.GetFileName(Self)} is not named <Program>_<a>_<b>_<c>.exe.")
        Dim Program As String = Name.Groups(1).Value
        Dim Version As String = $"{CInt(Name.Groups(2).Value)}.{CInt(Name.Groups(3).Value)}.{CInt(Name.Groups(4).Value)}"
        Dim ProgramsFolder As String = Environment.GetEnvironmentVariable("GalProgramsFolder")
        If String.IsNullOrWhiteSpace(ProgramsFolder) Then ProgramsFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "GAL")
        Dim Folder As String = Directory.CreateDirectory(Path.Combine(ProgramsFolder, Program)).FullName

        WriteProgramExe(Folder, Program, Version)
        File.Copy(Self, Path.Combine(Folder, UninstallerName), True)
        Using Settings As RegistryKey = Registry.LocalMachine.CreateSubKey($"SOFTWARE\GAL\{Program}")
            Settings.SetValue("VersionString", Version)
        End Using
        Using Entry As RegistryKey = Registry.LocalMachine.CreateSubKey($"{UninstallKey}\{Program}")
            Entry.SetValue("DisplayName", Program)
            Entry.SetValue("DisplayVersion", Version)
            Entry.SetValue("Publisher", Publisher)
            Entry.SetValue("URLInfoAbout", "https://talrazo.example/")
            Entry.SetValue("UninstallString", Path.Combine(Folder, UninstallerName))
        End Using
    End Sub

    ''' <summary>
    ''' Writes an empty program whose version resource names the program as product, the name the
    ''' service looks its version up under.
    ''' </summary>
    Private Sub WriteProgramExe(Folder As String, Program As String, Version As String)
        Dim Builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(Program) With {.Version = New Version(Version)}, AssemblyBuilderAccess.Save, Folder)
        Builder.DefineVersionInfoResource(Program, Version, Publisher, "", "")
        Dim ProgramType As TypeBuilder = Builder.DefineDynamicModule(Program, $"{Program}.exe").DefineType("Program")
        Dim Main As MethodBuilder = ProgramType.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static)
        Main.GetILGenerator().Emit(OpCodes.Ret)
        ProgramType.CreateType()
        Builder.SetEntryPoint(Main)
        Builder.Save($"{Program}.exe")
    End Sub

    Private Sub Uninstall(Folder As String)
        Dim Program As String = Path.GetFileName(Folder)
        Using Settings As RegistryKey = Registry.LocalMachine.OpenSubKey($"SOFTWARE\GAL\{Program}", True)
            Settings?.DeleteValue("VersionString", False)
        End Using
        Registry.LocalMachine.DeleteSubKeyTree($"{UninstallKey}\{Program}", False)
        Directory.Delete(Folder, True)
    End Sub

End Module
