' Helpers for an update service that manages a fixed set of desktop programs identified by the
' GALProgramOption enum. Program names given as text go through GetGalProgramOption to an enum
' value, then through GetProcessName to the process name used to find, wait on, close or kill the
' running instance. Installed versions come from FolderFunctions (is the program present, and
' where is its executable), then from the executable's ProductName, which is the key for a
' registry lookup that prefers the "VersionString.NET" value over "VersionString". The class also
' finds uninstall commands, runs installers with a time limit, compares version strings, checks
' file hashes and sizes, detects file locks (including through the Windows Restart Manager) and
' reads a version out of an installer file name.
Imports System.IO
Imports System.Text.RegularExpressions
Imports OBVOTIX.Services.Diagnostics

Namespace UpdateService
Public Class GalProgramUtilities

    ''' <summary>
    ''' GetUninstallString compares this against the Publisher value of each uninstall registry
    ''' entry, ignoring case.
    ''' </summary>
    Public Const GalPublisherRegistryValue As String = "Talrazo Associates, Ltd."

    ''' <summary>
    ''' Sequential layout mirrors the Restart Manager's native struct: a process id plus its start
    ''' time, which together tell apart two processes that reused the same id.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure RM_UNIQUE_PROCESS
        Public dwProcessId As Integer
        Public ProcessStartTime As System.Runtime.InteropServices.ComTypes.FILETIME
    End Structure

    ''' <summary>
    ''' Field order, the Unicode charset and the fixed string sizes (256 and 64 characters) must
    ''' match the native Restart Manager record, or RmGetList fills the array with misaligned data.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=256)>
        Public strAppName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=64)>
        Public strServiceShortName As String
        Public ApplicationType As Integer
        Public AppStatus As Integer
        Public TSSessionId As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)>
        Public bRestartable As Boolean
    End Structure

    ''' <summary>
    ''' Restart Manager entry points. Each returns 0 on success and a Win32 error code otherwise,
    ''' and GetLockingProcesses checks every result that way.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("rstrtmgr.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function RmStartSession(ByRef pSessionHandle As Integer, dwSessionFlags As Integer, strSessionKey As String) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("rstrtmgr.dll")>
    Private Shared Function RmEndSession(pSessionHandle As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("rstrtmgr.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function RmRegisterResources(pSessionHandle As Integer, nFiles As Integer, rgsFilenames As String(),
                                                nApplications As Integer, rgApplications As RM_UNIQUE_PROCESS(),
                                                nServices As Integer, rgsServiceNames As String()) As Integer
    End Function

    ''' <summary>
    ''' The array is marked In/Out so the native side's writes come back into the managed array;
    ''' passing Nothing asks only for the count needed.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("rstrtmgr.dll")>
    Private Shared Function RmGetList(dwSessionHandle As Integer, ByRef pnProcInfoNeeded As Integer,
                                      ByRef pnProcInfo As Integer,
                                      <System.Runtime.InteropServices.[In](), System.Runtime.InteropServices.Out()> rgAffectedApps As RM_PROCESS_INFO(),
                                      ByRef lpdwRebootReasons As Integer) As Integer
    End Function

#Region "Process Programs"
    ''' <summary>
    ''' Maps an option to the name Process.ProcessName reports for it, which has no ".exe"
    ''' extension. Any other option, such as PC_JIMS or -1 from a failed parse, returns an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetProcessName(ProgramOption As GALProgramOption) As String
        Select Case ProgramOption
            Case GALProgramOption.Pretrial
                Return "OBVOTIXMain"
            Case GALProgramOption.Prosecutor_Online
                Return "PCJIMSProsecutor"
            Case GALProgramOption.Probation
                Return "OBVOTIXProbation"
            Case GALProgramOption.Public_Defender
                Return "OBVOTIXPublicDefender"
            Case GALProgramOption.Imaging
                Return "OBVOTIX Imaging"
            Case GALProgramOption.Jury
                Return "OBVOTIXJury"
            Case GALProgramOption.Drop_Box
                Return "PCJIMS Drop Box"
            Case GALProgramOption.Bailiff
                Return "OBVOTIXBailiff"
            Case GALProgramOption.EPay
                Return "JIMASEPay"
            Case GALProgramOption.SQL400Editor
                Return "SQL400Editor"
            Case GALProgramOption.GALAppPublisher
                Return "GALAppPublisher"
            Case GALProgramOption.GALSupportDashboard
                Return "GALSupportDashboard"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the first matching process in the order GetProcesses lists them, so only one of
    ''' several instances is seen. Returns Nothing when none matches or when enumeration throws.
    ''' </summary>
    Public Shared Function GetRunningGalProgramAsProcess(ProgramName As String) As System.Diagnostics.Process
        Try
            ' A name that does not parse becomes -1, which maps to an empty process name.
            Dim ProcessName As String = GetProcessName(GetGalProgramOption(ProgramName))
            Dim ProcessList As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()
            For Each p As Process In ProcessList
                If String.Equals(p.ProcessName, ProcessName, StringComparison.OrdinalIgnoreCase) Then
                    Return p
                End If
            Next
        Catch ex As Exception
            'do nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as GetRunningGalProgramAsProcess, but only reports whether a match exists;
    ''' exceptions give False.
    ''' </summary>
    Public Shared Function IsGalProgramRunning(ProgramName As String) As Boolean
        Try
            Dim ProcessName As String = GetProcessName(GetGalProgramOption(ProgramName))
            Dim ProcessList As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()
            For Each p As Process In ProcessList
                If String.Equals(p.ProcessName, ProcessName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            'do nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Overload for callers that already hold the enum value, skipping the text parse.
    ''' </summary>
    Public Shared Function IsGalProgramRunning(ProgramName As GALProgramOption) As Boolean
        Try
            Dim ProcessName As String = GetProcessName(ProgramName)
            Dim ProcessList As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcesses()
            For Each p As Process In ProcessList
                If String.Equals(p.ProcessName, ProcessName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            'do nothing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when no instance is running or it has already exited. With an expiry, the wait
    ''' is limited to the time left: for example, 90 seconds left gives a 90,000 ms wait, and the
    ''' result is False if the process is still running then.
    ''' </summary>
    Public Shared Function WaitForGalProcessExit(ByVal GalProgramName As String, UpdateCanExpire As Boolean, UpdateExpiration As DateTime) As Boolean
        Dim timeoutMilliseconds As Integer = 0
        If UpdateCanExpire Then
            Dim timeRemaining As TimeSpan = UpdateExpiration - Now
            ' An expiry already reached throws before any process lookup, so the caller sees an
            ' exception rather than False.
            If timeRemaining <= TimeSpan.Zero Then
                Throw New Exception("Update expired")
            End If
            ' TotalMilliseconds is clamped so an expiry more than about 24.8 days away still fits
            ' in an Integer.
            timeoutMilliseconds = CInt(Math.Min(timeRemaining.TotalMilliseconds, Integer.MaxValue))
        End If

        Dim process As System.Diagnostics.Process = GetRunningGalProgramAsProcess(GalProgramName)

        If process IsNot Nothing AndAlso Not process.HasExited Then
            If UpdateCanExpire Then
                Return process.WaitForExit(timeoutMilliseconds)
            Else
                ' Without an expiry the wait has no limit and blocks until the process ends.
                process.WaitForExit()
                Return process.HasExited
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when nothing matching is running, otherwise whether the killed process ended
    ''' within the wait.
    ''' </summary>
    Public Shared Function KillGalProgram(GalProgramName As String) As Boolean
        Dim process As System.Diagnostics.Process = GetRunningGalProgramAsProcess(GalProgramName)
        If process IsNot Nothing Then
            ' Kill does not wait for the process to end, so it is given up to 5 seconds to end.
            ' Only the first matching process is killed. Exceptions from Kill reach the caller.
            process.Kill()
            process.WaitForExit(5000)
            Return process.HasExited
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Tries a soft shutdown: every window the viewer finds for the process name is closed, then
    ''' the main window if the process is still alive. Each step's outcome goes into
    ''' ClosedLogicList.
    ''' </summary>
    Public Shared Function CloseApplicationsGracefully(GalProgramName As String) As Boolean
        Try
            Dim process As System.Diagnostics.Process = GetRunningGalProgramAsProcess(GalProgramName)
            Dim ClosedLogicList As New List(Of Boolean)

            If process IsNot Nothing Then
                Dim ProgramWindowManager = New ProcessWindowViewer(process.ProcessName)
                ProgramWindowManager.RefreshWindows()

                For Each Window In ProgramWindowManager.Windows
                    ClosedLogicList.Add(ProgramWindowManager.CloseWindow(Window))
                Next

                If Not process.HasExited Then
                    ' CloseMainWindow only asks the process to close, so it is given up to 5 seconds
                    ' to end. Windows found by the viewer are closed first.
                    process.CloseMainWindow()
                    process.WaitForExit(5000)
                End If
                ' The final entry records whether the process really ended, so closing windows
                ' alone does not count as success.
                ClosedLogicList.Add(process.HasExited)
            End If

            ' And binds tighter than Or, so the result is True when no process was found, or when
            ' at least one result was recorded and none of them is False. Any exception gives
            ' False.
            Return (ClosedLogicList.Count > 0) And ClosedLogicList.FindAll(Function(n) Not n).Count = 0 Or process Is Nothing
        Catch ex As Exception
            'do nothing
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Parses the text first; an unknown name becomes -1 and falls through to Nothing.
    ''' </summary>
    Public Shared Function GetGalProgramDisplayName(ProgramName As String) As String
        Return GetGalProgramDisplayName(GetGalProgramOption(ProgramName))
    End Function

    ''' <summary>
    ''' Options that are not listed return Nothing, while PC_JIMS returns an empty string, so
    ''' callers can tell those two cases apart.
    ''' </summary>
    Public Shared Function GetGalProgramDisplayName(GalProgramOption As GALProgramOption) As String
        Select Case GalProgramOption
            Case GALProgramOption.Pretrial
                Return "PC JIMS"
            Case GALProgramOption.Imaging
                Return "PC JIMS Imaging"
            Case GALProgramOption.Probation
                Return "PC JIMS Probation"
            Case GALProgramOption.Jury
                Return "PC JIMS Jury"
            Case GALProgramOption.PC_JIMS
                Return ""
            Case GALProgramOption.Prosecutor_Online
                Return "PC JIMS Prosecutor"
            Case GALProgramOption.EPay
                Return "PC JIMS EPay"
            Case GALProgramOption.Bailiff
                Return "PC JIMS Bailiff"
            Case GALProgramOption.Public_Defender
                Return "OBVOTIX Public Defender"
            Case GALProgramOption.Drop_Box
                Return "PCJIMS Drop Box"
            Case GALProgramOption.Employee_Management
                Return "PC JIMS Employee Management"
            Case GALProgramOption.SQL400Editor
                Return "SQL400 Editor"
            Case GALProgramOption.GALSupportDashboard
                Return "GAL Support Dashboard"
            Case GALProgramOption.GALAppPublisher
                Return "GAL App Publisher"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Ignores case and surrounding spaces. Enum.TryParse also accepts numeric text, so "3" parses
    ''' as the member with value 3. Empty, whitespace or unparsed input returns -1, which other
    ''' methods here treat as "no program".
    ''' </summary>
    Public Shared Function GetGalProgramOption(Program As String) As GALProgramOption
        If String.IsNullOrWhiteSpace(Program) Then Return -1

        Dim GalProgramOption As GALProgramOption
        If [Enum].TryParse(Program.Trim, True, GalProgramOption) Then
            Return GalProgramOption
        End If

        Return -1
    End Function

#End Region

    ''' <summary>
    ''' Returns True only when both hashes are non-empty and equal; the comparison is an exact
    ''' string match, so both sides must use the same letter case. An empty hash on either side
    ''' returns False without logging.
    ''' </summary>
    Public Shared Function CheckMD5(ProgramMD5 As String, FilenameFullPath As String) As Boolean
        Dim EventLogger As OBVOTIX.Services.Diagnostics.EventLog = Nothing
        Try
            EventLogger = New OBVOTIX.Services.Diagnostics.EventLog(EventLogs.UpdateService)
            Dim FileMD5 As String = MD5.GetMd5HashForFile(FilenameFullPath)
            If Not String.IsNullOrEmpty(FileMD5) And Not String.IsNullOrEmpty(ProgramMD5) Then
                If ProgramMD5 = FileMD5 Then
                    EventLogger.WriteEntry($"MD5s match {FilenameFullPath}")
                    Return True
                Else
                    EventLogger.WriteEntry($"MD5s DOES NOT match {FilenameFullPath} 1:{ProgramMD5} 2:{FileMD5}")
                    Return False
                End If
            End If
        Catch ex As Exception
            ' The logger may not have been created when the exception happened, so calls use ?.
            ' and any failure while logging is ignored.
            Try
                EventLogger?.WriteEntry(ex.StackTrace)
                EventLogger?.WriteEntry(ex.Message)
            Catch
                'Do nothing
            End Try
        End Try
        Return False
    End Function

    ''' <summary>
    ''' No error handling here: a missing file makes FileInfo.Length throw to the caller.
    ''' </summary>
    Public Shared Function CheckFileSize(ByVal FilePath As String, ByVal ExpectedSize As Long) As Boolean
        Return New FileInfo(FilePath).Length = ExpectedSize
    End Function

    ''' <summary>
    ''' The executable path comes from FolderFunctions; IsProgramAvailable may fill it in, otherwise
    ''' GetProgramPath supplies it. The exe's ProductName keys the registry lookup.
    ''' </summary>
    Public Shared Function GetInstalledGalProgramVersion(Program As String) As String
        Dim GalProgram As GALProgramOption = GetGalProgramOption(Program)
        If GalProgram <> -1 Then
            'check if program is installed in this location
            Dim programFilePath As String = String.Empty
            If FolderFunctions.IsProgramAvailable(GalProgram, programFilePath) Then
                If String.IsNullOrEmpty(programFilePath) Then programFilePath = FolderFunctions.GetProgramPath(GalProgram)

                If IO.File.Exists(programFilePath) Then
                    Try
                        Dim VersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(programFilePath)
                        'get myversion number 
                        Dim myversionNumber As String = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString.NET")
                        ' Falls back to the plain "VersionString" value. If both values are empty
                        ' the method ends at Nothing, the same result as "not installed".
                        If String.IsNullOrEmpty(myversionNumber) Then
                            myversionNumber = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString")
                            If String.IsNullOrEmpty(myversionNumber) Then
                                'empty version installed
                            Else
                                Return myversionNumber
                            End If
                        Else
                            Return myversionNumber
                        End If
                    Catch ex As Exception
                        Return Nothing
                    End Try
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' All and PC_JIMS return Nothing at once; every other value, including -1, goes through the
    ''' same path lookup and registry steps as the text overload.
    ''' </summary>
    Public Shared Function GetInstalledGalProgramVersion(Program As GALProgramOption) As String
        Select Case Program
            Case GALProgramOption.All
            Case GALProgramOption.PC_JIMS
            Case Else
                'check if program is installed in this location
                Dim programFilePath As String = String.Empty
                If FolderFunctions.IsProgramAvailable(Program, programFilePath) Then
                    'now get the program version
                    If String.IsNullOrEmpty(programFilePath) Then programFilePath = FolderFunctions.GetProgramPath(Program)

                    If IO.File.Exists(programFilePath) Then
                        Try
                            Dim VersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(programFilePath)
                            'get myversion number 
                            Dim myversionNumber As String = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString.NET")
                            If String.IsNullOrEmpty(myversionNumber) Then
                                myversionNumber = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString")
                                If String.IsNullOrEmpty(myversionNumber) Then
                                    'empty version installed
                                Else
                                    Return myversionNumber
                                End If
                            Else
                                Return myversionNumber
                            End If
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    End If
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the HKLM uninstall lists in both the native and the WOW6432Node (32-bit) views.
    ''' Returns the UninstallString of the first entry that matches, or Nothing.
    ''' </summary>
    Public Shared Function GetUninstallString(DisplayVersion As String) As String

        Dim UninstallRegistryLocations() As String = {
            "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall",
            "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
        }

        Try
            For Each _RegistryName As String In UninstallRegistryLocations
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(_RegistryName)
                If key IsNot Nothing Then
                    For Each subkeyname In key.GetSubKeyNames()
                        Try
                            Using subkey = key.OpenSubKey(subkeyname)
                                If subkey IsNot Nothing Then
                                    ' Values that are missing or not strings become Nothing
                                    ' through TryCast, and such entries are skipped by the check
                                    ' that follows.
                                    Dim RegistryHelpString As String = TryCast(subkey.GetValue("URLInfoAbout"), String)
                                    Dim RegistryPublisher As String = TryCast(subkey.GetValue("Publisher"), String)
                                    Dim RegistryDisplayVersion As String = TryCast(subkey.GetValue("DisplayVersion"), String)
                                    If Not String.IsNullOrEmpty(RegistryHelpString) AndAlso Not String.IsNullOrEmpty(RegistryPublisher) AndAlso Not String.IsNullOrEmpty(RegistryDisplayVersion) Then
                                        ' An entry matches only when the publisher equals the
                                        ' class constant, the display version equals the one
                                        ' requested (both ignoring case) and the about link
                                        ' contains a fixed lowercase marker.
                                        If RegistryPublisher.Equals(GalPublisherRegistryValue, StringComparison.OrdinalIgnoreCase) AndAlso RegistryDisplayVersion.Equals(DisplayVersion, StringComparison.OrdinalIgnoreCase) AndAlso RegistryHelpString.ToLower.Contains("talrazo") Then
                                            Return TryCast(subkey.GetValue("UninstallString"), String)
                                        End If
                                    End If
                                End If
                            End Using
                        Catch ex As Exception
                            'do nothing
                        End Try
                    Next
                    key.Close()
                End If
                End Using
            Next
        Catch ex As Exception
            'do nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the executable path only when the file exists on disk; otherwise returns Nothing.
    ''' </summary>
    Public Shared Function GetInstalledGalProgramExe(GalProgram As GALProgramOption) As String
        'check if program is installed in this location
        Dim programFilePath As String = String.Empty
        If FolderFunctions.IsProgramAvailable(GalProgram, programFilePath) Then
            If String.IsNullOrEmpty(programFilePath) Then programFilePath = FolderFunctions.GetProgramPath(GalProgram)
            If IO.File.Exists(programFilePath) Then
                Return programFilePath
            End If
        End If
        Return Nothing
    End Function

    'Return a dictionary of installed programs with their versions. If a program is not installed, it will not be in the dictionary.
    Public Shared Function GetInstalledGalPrograms() As Dictionary(Of GALProgramOption, String)
        ' Entries are set through the indexer, so a repeated option overwrites its value instead
        ' of throwing. Programs with no version in the registry are left out, like programs that
        ' are not installed.
        Dim InstalledPrograms As New Dictionary(Of GALProgramOption, String)
        Dim programPath As String
        Dim versionString As String

        Try
            'check each program and see if the exe exists
            Dim GALProgramOptions() As GALProgramOption = {
            GALProgramOption.Pretrial,
            GALProgramOption.Imaging,
            GALProgramOption.Probation,
            GALProgramOption.Jury,
            GALProgramOption.PC_JIMS,
            GALProgramOption.Prosecutor_Online,
            GALProgramOption.EPay,
            GALProgramOption.Bailiff,
            GALProgramOption.Public_Defender,
            GALProgramOption.Drop_Box,
            GALProgramOption.Employee_Management,
            GALProgramOption.OnBase_Security,
            GALProgramOption.SQL400Editor,
            GALProgramOption.GALAppPublisher,
            GALProgramOption.GALSupportDashboard
        }
            For Each GalProgram In GALProgramOptions
                'check if program is installed in this location
                programPath = String.Empty
                If FolderFunctions.IsProgramAvailable(GalProgram, programPath) Then
                    If String.IsNullOrEmpty(programPath) Then
                        programPath = FolderFunctions.GetProgramPath(GalProgram)
                    End If

                    ' A failure while reading one program's version is caught inside the loop, so
                    ' the remaining programs are still checked.
                    If IO.File.Exists(programPath) Then
                        Try
                            Dim VersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(programPath)
                            'get my version number 
                            versionString = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString.NET")
                            If String.IsNullOrEmpty(versionString) Then
                                versionString = Registry.GetGALSetting(VersionInfo.ProductName, "", "VersionString")
                                If Not String.IsNullOrEmpty(versionString) Then
                                    InstalledPrograms(GalProgram) = versionString
                                End If
                            Else
                                InstalledPrograms(GalProgram) = versionString
                            End If
                        Catch ex As Exception
                            'do Nothing
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            'Do nothing
        End Try

        Return InstalledPrograms
    End Function

    ''' <summary>
    ''' Runs a program with no window and captures its output. Returns True only when it exits
    ''' within 10 minutes with exit code 0; a start failure or any exception returns False.
    ''' </summary>
    Public Shared Function RunExecutable(executablePath As String, arguments As String, Optional ByRef Output As String = Nothing, Optional ByRef Errors As String = Nothing) As Boolean
        Dim ExecuteInstallProcess As Process = Nothing

        Try
            ExecuteInstallProcess = Process.Start(New ProcessStartInfo() With {
            .FileName = executablePath,
            .Arguments = arguments,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        })
            ' Both pipes are drained while the process runs, so a full pipe never blocks it.
            Dim OutputRead As Task(Of String) = ExecuteInstallProcess.StandardOutput.ReadToEndAsync()
            Dim ErrorsRead As Task(Of String) = ExecuteInstallProcess.StandardError.ReadToEndAsync()
            Dim maxWaitMinutes As Integer = 10
            ' 10 minutes is 600,000 ms. Output and Errors are handed back after exit, and only when
            ' the caller passes a non-Nothing variable.
            If ExecuteInstallProcess.WaitForExit(maxWaitMinutes * 60 * 1000) Then
                If Output IsNot Nothing Then
                    Output = OutputRead.Result
                End If
                If Errors IsNot Nothing Then
                    Errors = ErrorsRead.Result
                End If

                If ExecuteInstallProcess.ExitCode = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' After a timeout the process is killed and given 5 seconds to end; its output is
                ' discarded.
                If Not ExecuteInstallProcess.HasExited Then
                    ExecuteInstallProcess.Kill()
                    ExecuteInstallProcess.WaitForExit(5000)
                End If
                If Errors IsNot Nothing Then
                    Errors = $"Process timed out after {maxWaitMinutes} minutes and was terminated."
                End If
                Return False
            End If

        Catch ex As Exception
            ' Kill can throw if the process ended in the meantime, so that error is ignored and
            ' the original outcome, False, stands.
            Try
                If ExecuteInstallProcess IsNot Nothing AndAlso Not ExecuteInstallProcess.HasExited Then
                    ExecuteInstallProcess.Kill()
                End If
            Catch
                ' Ignore errors when attempting to kill the process
            End Try
            Return False
        Finally
            ' Dispose runs on every path, including early returns.
            ExecuteInstallProcess?.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Both strings must be in System.Version format ("major.minor[.build[.revision]]"); bad or
    ''' empty input gives False. Missing parts count as lower than zero, so "1.2.0" is newer than
    ''' "1.2".
    ''' </summary>
    Public Shared Function IsNewerVersion(OldVersion As String, NewVersion As String) As Boolean
        If String.IsNullOrEmpty(OldVersion) OrElse String.IsNullOrEmpty(NewVersion) Then
            Return False
        End If
        Try
            Dim oldVer As New Version(OldVersion)
            Dim newVer As New Version(NewVersion)
            Return newVer > oldVer
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parts are compared exactly, so "1.2" and "1.2.0" are not the same: the first has no build
    ''' number.
    ''' </summary>
    Public Shared Function AreVersionsSame(version1 As String, version2 As String) As Boolean
        If String.IsNullOrEmpty(version1) OrElse String.IsNullOrEmpty(version2) Then
            Return False
        End If
        Try
            Dim v1 As Version = Version.Parse(version1)
            Dim v2 As Version = Version.Parse(version2)
            Return v1.Equals(v2)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the same answer as IsNewerVersion(installedVersion, newVersion), but uses
    ''' Version.Parse.
    ''' </summary>
    Public Shared Function IsOlderVersionInstalled(installedVersion As String, newVersion As String) As Boolean
        If String.IsNullOrEmpty(installedVersion) OrElse String.IsNullOrEmpty(newVersion) Then
            Return False
        End If
        Try
            Dim v1 As Version = Version.Parse(installedVersion)
            Dim v2 As Version = Version.Parse(newVersion)
            Return v1 < v2
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An exclusive read/write open fails with an IOException, such as a sharing violation, while
    ''' another handle holds the file, and that case reports True. Other errors, such as access
    ''' denied, report False, as does a missing file.
    ''' </summary>
    Public Shared Function IsFileInUse(filePath As String) As Boolean
        If Not File.Exists(filePath) Then
            Return False
        End If

        Try
            Using fs = File.Open(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                Return False
            End Using
        Catch ex As IOException
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Instance method, unlike the rest of the class. Uses a Restart Manager session to list
    ''' (process id, application name) pairs holding the file; every failure returns an empty or
    ''' partial list instead of throwing.
    ''' </summary>
    Public Function GetLockingProcesses(filePath As String) As List(Of KeyValuePair(Of Integer, String))
        Dim handle As Integer = -1
        ' Each call uses a fresh GUID as the session key, so concurrent calls do not share a
        ' session.
        Dim key As String = Guid.NewGuid().ToString()
        Dim resources As String()
        Dim pnProcInfoNeeded As Integer = 0
        Dim pnProcInfo As Integer = 0
        Dim lpdwRebootReasons As Integer = 0
        Dim processInfos As RM_PROCESS_INFO() = Nothing
        Dim results As New List(Of KeyValuePair(Of Integer, String))

        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return results
        End If

        Try
            If RmStartSession(handle, 0, key) <> 0 Then
                Return results
            End If

            resources = New String() {filePath}
            ' Only the one file is registered; no process or service filters are passed.
            If RmRegisterResources(handle, resources.Length, resources, 0, Nothing, 0, Nothing) <> 0 Then
                Return results
            End If

            ' Get required array size
            Dim res = RmGetList(handle, pnProcInfoNeeded, pnProcInfo, Nothing, lpdwRebootReasons)
            ' With an empty buffer, any result other than 234 (for example 0 when nothing holds
            ' the file) ends with the empty list.
            If res <> 234 Then ' ERROR_MORE_DATA
                Return results
            End If
            If pnProcInfoNeeded <= 0 Then
                Return results
            End If

            pnProcInfo = pnProcInfoNeeded
            ' ReDim takes the upper bound, so a needed count of 2 gives elements 0 and 1.
            ReDim processInfos(pnProcInfoNeeded - 1)
            ' A nonzero result, including another 234 if more lockers appeared between the two
            ' calls, returns the empty list.
            If RmGetList(handle, pnProcInfoNeeded, pnProcInfo, processInfos, lpdwRebootReasons) <> 0 Then
                Return results
            End If

            ' pnProcInfo now holds the number of records actually filled, which is the loop limit.
            For i As Integer = 0 To pnProcInfo - 1
                Dim pid As Integer = processInfos(i).Process.dwProcessId
                Dim appName As String = processInfos(i).strAppName
                ' Records with a zero process id are dropped; an empty application name becomes
                ' "Unknown".
                If pid > 0 Then
                    If String.IsNullOrEmpty(appName) Then appName = "Unknown"
                    results.Add(New KeyValuePair(Of Integer, String)(pid, appName))
                End If
            Next
        Catch ex As Exception
            ' Swallow errors, just return what we have (probably empty)
        Finally
            ' The handle starts at -1, so the session is ended only if RmStartSession set a
            ' handle, on every exit path.
            If handle <> -1 Then
                Try
                    RmEndSession(handle)
                Catch
                    ' Ignore
                End Try
            End If
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Returns the version in the installer's name, or an empty string when there is no match or
    ''' the input is Nothing.
    ''' </summary>
    Public Shared Function GetVersionFromFilename(Filename As String) As String
        ' Needs three numbers of 1 to 3 digits, each after an underscore, right before a lowercase
        ' ".exe" that ends the name.
        Dim pattern As String = "_(\d{1,3})_(\d{1,3})_(\d{1,3})(?=\.exe$)"

        Try
            Dim match As Match = Regex.Match(Filename, pattern)
            If match.Success Then
                ' Parsing each group drops leading zeros: "Setup_04_2_010.exe" gives "4.2.10".
                Return $"{Integer.Parse(match.Groups(1).Value)}.{Integer.Parse(match.Groups(2).Value)}.{Integer.Parse(match.Groups(3).Value)}"
            End If
        Catch
            'do nothing
        End Try

        Return ""
    End Function

End Class
End Namespace
