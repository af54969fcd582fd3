Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Management
Imports System.Net.Http
Imports System.Threading
Imports OBVOTIX.Galque
Imports System.ServiceProcess
Imports OBVOTIX.Services.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports OBVOTIX.App
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Timers

Namespace UpdateService

    ''' <summary>
    ''' Windows service host that keeps one machine in step with a remote update API. OnStart builds
    ''' the shared state: the worker dictionaries, the read-message tracker, the beacon, the pipe
    ''' server and five timers. Each timer handler then works on that state. tmrListenForMessages
    ''' pulls messages and hands them to install, update or uninstall workers, or answers info
    ''' requests. tmrCheckForFailedMustUpdates resumes encrypted must-update files, and the other
    ''' timers keep the API address and the notification-area monitor alive. A self-update stops
    ''' most of this, launches the new installer and leaves a registry record that the next start
    ''' reports back.
    ''' </summary>
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Public Class UpdateService : Inherits System.ServiceProcess.ServiceBase

#Region "SERVICE STATUS"

        ''' <summary>
        ''' The values match the Win32 service state codes, because ChangeServiceStatus passes them
        ''' straight into dwCurrentState of the native status record.
        ''' </summary>
        Private Enum ServiceState
            SERVICE_STOPPED = 1
            SERVICE_START_PENDING = 2
            SERVICE_STOP_PENDING = 3
            SERVICE_RUNNING = 4
            SERVICE_CONTINUE_PENDING = 5
            SERVICE_PAUSE_PENDING = 6
            SERVICE_PAUSED = 7
        End Enum

        ''' <summary>
        ''' Sequential layout keeps the seven 32-bit fields in the order of the native
        ''' SERVICE_STATUS record, so SetServiceStatus reads them in place. ChangeServiceStatus
        ''' fills only the state and the wait hint and leaves the rest at zero.
        ''' </summary>
        <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
        Private Structure ServiceStatus
            Public dwServiceType As Integer
            Public dwCurrentState As ServiceState
            Public dwControlsAccepted As Integer
            Public dwWin32ExitCode As Integer
            Public dwServiceSpecificExitCode As Integer
            Public dwCheckPoint As Integer
            Public dwWaitHint As Integer
        End Structure

        ''' <summary>
        ''' SetLastError lets a failure be read with Marshal.GetLastWin32Error. ByRef passes the
        ''' structure by pointer, as the native call expects.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("advapi32.dll", EntryPoint:="SetServiceStatus", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
        Private Shared Function SetServiceStatus(ByVal handle As IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean
        End Function

#End Region

        Private MessageIDsRead As List(Of String)


        ''' <summary>
        ''' Most timer handlers stop their own timer on entry and start it again in Finally, so a
        ''' slow run is not overlapped by the next tick. See tmrListenForMessages_Elapsed for the
        ''' cases where that handler does not follow this pattern.
        ''' </summary>
        Private WithEvents tmrListenForMessages As System.Timers.Timer
        Private WithEvents tmrCheckTimers As System.Timers.Timer


        Private WithEvents tmrRetrieveGalPCIpAddress As System.Timers.Timer

        Private WithEvents tmrServiceAssistantMonitor As System.Timers.Timer

        Private WithEvents tmrCheckForFailedMustUpdates As System.Timers.Timer

        Private Const AssemblyVersionFilename As String = "version.gal"

        Private Const SqliteDatabaseName As String = "galupd.sqlite"
        Private Const ProgramsVersionFile As String = "prggalversions.xml"
        Private Const ProgramsUpdateStatusFile As String = "updhist.xml"
        Private Const TimersScheduleFile As String = "tmrval.xml"

        ''' <summary>
        ''' Registry section and key that hold the self-update record "&lt;previous
        ''' version&gt;#&lt;message ID&gt;". RunSelfUpdate writes it just before the installer
        ''' starts, and ReportBackSelfUpdateIfAny reads and deletes it on the next start.
        ''' </summary>
        Private Const jmSectionServiceUpdate As String = "UPDATESERVICE"
        Private Const jmKeyServiceUpdate As String = "UPDATESERVICEINF"

        Private Const jmMaximumLogEntries As Integer = 300
        ''' <summary>
        ''' Progress key under which every self-update progress message is sent, both from
        ''' RunSelfUpdate and from the post-update report.
        ''' </summary>
        Private Const jmKeyServiceSelfUpdate As String = "UPDSERVSELFUPDATE"

        ''' <summary>
        ''' Timer periods in milliseconds: 15000 is 15 s for the assistant monitor and the timer
        ''' watchdog, 300000 is 5 min for the API address check, 5000 is 5 s for message polling and
        ''' 180000 is 3 min for the must-update scan.
        ''' </summary>
        Private Const jmTimerServiceAssistantMonitorIntervalMs As Double = 15000
        Private Const jmTimerRetrieveGalPCIpAddressIntervalMs As Double = 300000
        Private Const jmTimerCheckTimersIntervalMs As Double = 15000
        Private Const jmTimerListenForMessagesIntervalMs As Double = 5000
        Private Const jmTimerCheckForFailedMustUpdatesIntervalMs As Double = 180000

        Private Structure UpdateScheduleStatus
            Public Shared Active As String = "ACTIVE"
            Public Shared Disabled As String = "DISABLED"
        End Structure

#Region "Galque - GAL Message Queue Service Variables"

        ''' <summary>
        ''' Workers are keyed by GetThreadWorkerID(message or process ID, program), so a stop
        ''' request or the purge can find one again from the same two values. The install side is
        ''' concurrent because both the message timer and the must-update timer add to it from
        ''' thread-pool threads. The uninstall side is touched only by the message handler and by
        ''' RunSelfUpdate, which that handler calls.
        ''' </summary>
        Private GalInstallWorkers As ConcurrentDictionary(Of String, InstallWorker)
        Private GalUninstallWorkers As Dictionary(Of String, UninstallWorker)

#End Region

        ''' <summary>
        ''' Remembers which message IDs were already taken, so a message returned again by the API
        ''' on a later poll is filtered out rather than handled twice.
        ''' </summary>
        Private ReceivedMessagesTracker As ReceivedMessagesTracker

        ''' <summary>
        ''' Started by tmrServiceAssistantMonitor whenever it is idle, and stopped by RunSelfUpdate,
        ''' OnStop, OnPause and OnShutdown.
        ''' </summary>
        Private ServiceAssistantMonitor As NotificationAreaMonitorWorker

        ''' <summary>
        ''' Read once in OnStart ("NA" when no version is returned). It is then reused in status
        ''' messages, in the beacon and in the self-update success report.
        ''' </summary>
        Private UpdateServiceCurrentVersionInstalled As String

        ''' <summary>
        ''' Heartbeat sender built in OnStart with a snapshot of the client ID, version and OS
        ''' details. It is stopped on stop, pause and shutdown and started again on continue.
        ''' </summary>
        Private Beacon As UpdateServiceStatusBeacon

        ''' <summary>
        ''' A new CancellationTokenSource is made each time the pipe server starts. OnStop, OnPause
        ''' and OnShutdown cancel the old one, and a cancelled source cannot be reset.
        ''' </summary>
        Private PipeServer As UpdateServicePipeServer
        Private PipeServerCancelToken As CancellationTokenSource

        ''' <summary>
        ''' InitializeComponent sets the service name and turns AutoLog off, so ServiceBase writes
        ''' no start or stop entries of its own and all logging goes through
        ''' Services.Diagnostics.EventLog. It also enables pause and continue, which OnPause and
        ''' OnContinue need.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub

        Private ReadOnly Property ClientComputerName As String
            Get
                Return ClientMachineInfo.GetComputerName()
            End Get
        End Property

        Private ReadOnly Property ClientLocalIp As String
            Get
                Return ClientMachineInfo.GetLocalMachineIPAddress()
            End Get
        End Property

        Private PropertyVarClientID As String

        ''' <summary>
        ''' Computed on first read and cached for the life of the process.
        ''' GetMachineUniqueIdentifier can fall back to random bytes, so this cache is what keeps
        ''' one ID across all calls within a run. A restart may produce a different ID on those
        ''' fallback paths.
        ''' </summary>
        Private ReadOnly Property ClientID As String
            Get
                If String.IsNullOrEmpty(PropertyVarClientID) Then PropertyVarClientID = GetMachineUniqueIdentifier()
                Return PropertyVarClientID
            End Get
        End Property

        Private PropertyVarOSName As String

        ''' <summary>
        ''' Returns "UNKNOWN" until GetOperatingSystemInformation has filled the backing field, and
        ''' keeps returning it if the WMI query fails. OSVersion and OSArchitecture follow the same
        ''' rule.
        ''' </summary>
        Private ReadOnly Property OSName As String
            Get
                If Not String.IsNullOrEmpty(PropertyVarOSName) Then
                    Return PropertyVarOSName
                Else
                    Return "UNKNOWN"
                End If
            End Get
        End Property

        Private PropertyVarOSVersion As String

        Private ReadOnly Property OSVersion As String
            Get
                If Not String.IsNullOrEmpty(PropertyVarOSVersion) Then
                    Return PropertyVarOSVersion
                Else
                    Return "UNKNOWN"
                End If
            End Get
        End Property

        Private PropertyVarOSArchitecture As String
        Private ReadOnly Property OSArchitecture As String
            Get
                If Not String.IsNullOrEmpty(PropertyVarOSArchitecture) Then
                    Return PropertyVarOSArchitecture
                Else
                    Return "UNKNOWN"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Clears any stored client identifier, meaning the "clid" registry value and cuid.txt in
        ''' the working directory, before ClientID is first read in OnStart. The result reflects
        ''' only the file: True when cuid.txt is gone afterwards, False if it is still there or
        ''' anything threw. The registry delete is not checked.
        ''' </summary>
        Private Function CleanMUID() As Boolean
            Try
                Registry.DeleteGALSetting(App.App.ProductName, jmSectionServiceUpdate, "clid")
                ' Clean file if existed.
                If IO.File.Exists(Path.Combine(WorkingDirectory.GetWorkingDirectory(), "cuid.txt")) Then
                    IO.File.Delete(Path.Combine(WorkingDirectory.GetWorkingDirectory(), "cuid.txt"))
                End If

                ' Checking if file exists, then the deleting it failed.
                If IO.File.Exists(Path.Combine(WorkingDirectory.GetWorkingDirectory(), "cuid.txt")) Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds the client ID in three tiers. When the registry MachineGuid is readable, the ID
        ''' is a 16-hex-character hash of that GUID plus a network adapter's MAC. When the GUID is
        ''' not readable, or anything throws, the ID is 32 random hex characters. Only if even the
        ''' random fallback fails is "&lt;local IP&gt;_&lt;computer name&gt;" returned. defaultId is
        ''' built before the Try, so an exception while reading the IP or computer name leaves this
        ''' method instead of reaching the fallbacks.
        ''' </summary>
        Private Function GetMachineUniqueIdentifier() As String
            Dim defaultId As String = $"{ClientLocalIp.Trim()}_{ClientComputerName.Trim()}"
            Try
                Dim machineGuid As String = String.Empty
                Dim uniqueCombinedId As String = String.Empty

                ' Try to get the machine GUID from the registry
                Dim regKey As Microsoft.Win32.RegistryKey =
                Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine,
                Microsoft.Win32.RegistryView.Registry64).
                OpenSubKey("SOFTWARE\Microsoft\Cryptography")

                If regKey IsNot Nothing Then
                    ' GetValue with a default of Nothing returns Nothing when the value is absent.
                    ' That leaves machineGuid empty and selects the random branch below.
                    Dim guidValue = regKey.GetValue("MachineGuid", Nothing)
                    If guidValue IsNot Nothing Then
                        machineGuid = guidValue.ToString().Trim()
                    End If
                    regKey.Close()
                End If

                ' If we successfully got a machine GUID
                If Not String.IsNullOrEmpty(machineGuid) Then
                    ' Now we need to create a combined identifier with the MAC address
                    ' Get the first physical network adapter's MAC address
                    Dim macAddress As String = String.Empty

                    ' Get network interfaces and find the first physical one
                    Dim networkInterfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

                    ' Find the first operational physical interface (not loopback or tunnel)
                    Dim physicalNIC = networkInterfaces.
                    Where(Function(N) N.OperationalStatus = OperationalStatus.Up AndAlso
                          N.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
                          N.NetworkInterfaceType <> NetworkInterfaceType.Tunnel).
                    OrderByDescending(Function(N) N.Speed).
                    FirstOrDefault()

                    ' When no adapter qualifies, macAddress stays empty, and the next check treats
                    ' that the same as an adapter without a MAC.
                    If physicalNIC IsNot Nothing Then
                        Dim addressBytes As Byte() = physicalNIC.GetPhysicalAddress().GetAddressBytes()
                        If addressBytes IsNot Nothing AndAlso addressBytes.Length > 0 Then
                            ' BitConverter gives "00-1A-2B-3C-4D-5E" for six bytes, and dropping
                            ' the dashes leaves the 12 hex characters "001A2B3C4D5E". An adapter
                            ' with an empty address gives no bytes and falls through to the random
                            ' branch.
                            macAddress = BitConverter.ToString(addressBytes).Replace("-", "")
                        End If
                    End If

                    ' If we couldn't get a MAC address, add some randomness
                    If String.IsNullOrEmpty(macAddress) Then
                        ' Use a cryptographically secure random value if no MAC address is found
                        Using rng = RandomNumberGenerator.Create()
                            Dim randomBytes As Byte() = New Byte(7) {} ' Get 8 random bytes
                            rng.GetBytes(randomBytes)
                            macAddress = BitConverter.ToString(randomBytes).Replace("-", "")
                        End Using
                    End If

                    ' Combine machine GUID with MAC address and hash it for a stable ID
                    ' We hash this to ensure it's consistently the same length and format
                    Using hasher = SHA256.Create()
                        Dim combinedBytes = Encoding.UTF8.GetBytes(machineGuid & "_" & macAddress)
                        Dim hashBytes = hasher.ComputeHash(combinedBytes)

                        ' Use first 8 bytes to create a shorter ID
                        Dim sb As New StringBuilder()
                        For i = 0 To 7
                            sb.Append(hashBytes(i).ToString("X2"))
                        Next

                        uniqueCombinedId = sb.ToString()

                        Return uniqueCombinedId
                    End Using
                Else
                    ' Generate a unique ID
                    Using rng = RandomNumberGenerator.Create()
                        Dim randomBytes As Byte() = New Byte(15) {}
                        rng.GetBytes(randomBytes)
                        uniqueCombinedId = BitConverter.ToString(randomBytes).Replace("-", "")
                    End Using
                    Return uniqueCombinedId
                End If

            Catch ex As Exception
                ' If anything fails, don't try to return the original MUID
                ' Generate a truly unique ID to ensure we don't conflict with existing installs
                Try
                    Dim uniqueCombinedId As String
                    Using rng = RandomNumberGenerator.Create()
                        Dim randomBytes As Byte() = New Byte(15) {}
                        rng.GetBytes(randomBytes)
                        uniqueCombinedId = BitConverter.ToString(randomBytes).Replace("-", "")
                    End Using
                    Return uniqueCombinedId
                Catch
                    ' Nothing.
                End Try
            End Try

            Return defaultId
        End Function

        ''' <summary>
        ''' Queries WMI Win32_OperatingSystem and copies Caption, Version and OSArchitecture into
        ''' the backing fields, using late-bound conversions from Object. If several instances come
        ''' back, the last one wins. Any failure is swallowed, which leaves the properties at
        ''' "UNKNOWN". OnStart calls this before building the beacon, which copies the values once.
        ''' </summary>
        Private Sub GetOperatingSystemInformation()
            Try
                Dim operatingSystemSearcher As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
                For Each operatingSystemObject As ManagementObject In operatingSystemSearcher.Get()
                    PropertyVarOSName = operatingSystemObject("Caption")

                    PropertyVarOSVersion = operatingSystemObject("Version")

                    PropertyVarOSArchitecture = operatingSystemObject("OSArchitecture")

                Next
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' An omitted WaitTimeInMilliseconds is Nothing, which for Long is 0, so only a non-zero
        ''' value sets dwWaitHint. OnStart and OnStop pass 1000 * 100, a hint of 100000 ms (100 s)
        ''' for how long the service control manager should wait for the next status. Errors are
        ''' swallowed.
        ''' </summary>
        Private Sub ChangeServiceStatus(ServiceState As ServiceState, Optional WaitTimeInMilliseconds As Long = Nothing)

            Try

                Dim serviceStatus = New ServiceStatus
                serviceStatus.dwCurrentState = ServiceState
                If WaitTimeInMilliseconds <> Nothing Then serviceStatus.dwWaitHint = WaitTimeInMilliseconds
                SetServiceStatus(ServiceHandle, serviceStatus)

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Deletes every file in the working directory whose lower-cased name contains
        ''' "fullinstall" and whose extension is exactly ".exe". The extension test is
        ''' case-sensitive, so a file ending in ".EXE" is kept. One exception ends the whole pass,
        ''' and later files stay until the next start.
        ''' </summary>
        Private Sub CleanupDownloadedFiles()
            Try
                Dim downloadsDirectory As New DirectoryInfo(WorkingDirectory.GetWorkingDirectory())
                Dim allGalInstallers As System.IO.FileInfo() = downloadsDirectory.GetFiles()

                For Each galInstaller As System.IO.FileInfo In allGalInstallers
                    If Path.GetFileName(galInstaller.FullName).ToLower.Contains("fullinstall") AndAlso
                        galInstaller.Extension = ".exe" AndAlso File.Exists(galInstaller.FullName) Then

                        System.IO.File.Delete(galInstaller.FullName)
                    End If
                Next

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Updates this service itself and reports each step to the API under
        ''' jmKeyServiceSelfUpdate: download (35), MD5 (50), file size (70), stopping the
        ''' notification-area assistant (80), releasing resources (85) and launch (90). A failed
        ''' check sends progress 100 with the reason and returns False, with timers and workers
        ''' still untouched. True means only that the installer process was started; the caller then
        ''' leaves tmrListenForMessages stopped.
        ''' </summary>
        Private Function RunSelfUpdate(ByVal Update As UpdateMessage) As Boolean
            Try

                Dim existingVersionInstalled As String
                Dim messageText As String

                Dim cancellationPending As Boolean = False
                Dim isCancelled As Boolean = False
                ' cancellationPending and isCancelled are fresh locals that start False, and
                ' nothing else in this class holds them.
                Dim downloadSucceeded = UpdateServiceApiClient.DownloadExecutable(Update.FilenameForUpdate,
                                                    WorkingDirectory.GetWorkingDirectory(),
                                                    Update.MessageID,
                                                    GALProgramOption.UpdateService,
                                                    ClientID,
                                                    jmKeyServiceSelfUpdate,
                                                    25, cancellationPending, isCancelled, 1)

                If Not downloadSucceeded Then
                    UpdateServiceApiClient.SendProgressStatus(
                        $"Update Failed. Downloaded file is missing. " &
                        $"Version: {Update.InstallVersion}",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate,
                                    Update.MessageID, 100)

                    Services.Diagnostics.EventLog.WriteEntry($"Failed to download the file: {Update.FilenameForUpdate}", EventLogs.UpdateService)
                    Return False
                End If

                UpdateServiceApiClient.SendProgressStatus(
                    $"Downloaded the file.",
                                ClientID,
                                GALProgramOption.UpdateService,
                                jmKeyServiceSelfUpdate,
                                Update.MessageID, 35)

                ' The MD5 check comes before the size check. Both read the file at the working
                ' directory plus FilenameForUpdate, the same path the installer is later started
                ' from.
                If Not GalProgramUtilities.CheckMD5(Update.MD5, IO.Path.Combine(WorkingDirectory.GetWorkingDirectory, Update.FilenameForUpdate)
                                                    ) Then
                    UpdateServiceApiClient.SendProgressStatus(
                        $"Update Failed. MD5 is not correct.",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate,
                                    Update.MessageID, 100)
                    Services.Diagnostics.EventLog.WriteEntry($"Update Failed. MD5 is not correct.", EventLogs.UpdateService)

                    Return False
                End If

                UpdateServiceApiClient.SendProgressStatus(
                    $"MD5 is correct.",
                                ClientID,
                                GALProgramOption.UpdateService,
                                jmKeyServiceSelfUpdate, Update.MessageID, 50)

                If (Not GalProgramUtilities.CheckFileSize(Path.Combine(WorkingDirectory.GetWorkingDirectory, Update.FilenameForUpdate), Update.Filesize)
                   ) Then
                    UpdateServiceApiClient.SendProgressStatus($"Update Failed. Filesize is incorrect. " &
                                                    $"Version: {Update.InstallVersion}",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate,
                                    Update.MessageID, 100)

                    Return False
                End If

                UpdateServiceApiClient.SendProgressStatus($"Filesize is correct.",
                               ClientID,
                               GALProgramOption.UpdateService,
                               jmKeyServiceSelfUpdate,
                               Update.MessageID, 70)


                'Next, Kill the service assistant if it's running
                'First, tell the monitor to stop monitoring the notification area!
                ServiceAssistantMonitor.StopMonitoring()

                If (ServiceAssistantUtilities.IsOBVOTIXNotificationAreaRunning()) Then
                    If Not ServiceAssistantUtilities.StopServiceAssistant() Then
                        UpdateServiceApiClient.SendProgressStatus(
                    $"Update Failed. OBVOTIXNotificationArea is still running.",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate,
                                    Update.MessageID, 100)

                        Return False
                    End If
                    UpdateServiceApiClient.SendProgressStatus(
                                $"OBVOTIXNotificationArea is NOT running. Update will continue.",
                                            ClientID,
                                            GALProgramOption.UpdateService,
                                            jmKeyServiceSelfUpdate,
                                            Update.MessageID, 80)
                End If

                ' MUST SAVE THIS FILE TO USE THE COUNTY THE NEXT TIME - BEFORE UPDATING AS THIS FILE WILL BE DELETED
                messageText = Update.GetMsgTxt("BLGCNTY")
                If Not String.IsNullOrEmpty(messageText) Then
                    File.WriteAllText(Path.Combine(WorkingDirectory.GetWorkingDirectory, "county.txt"), messageText)
                End If

                ' *** STOP ALL TIMERS / CLEANUP / CLOSE ALL OPEN STUFF ---
                UpdateServiceApiClient.SendProgressStatus($"Releasing resources...",
                                   ClientID,
                                   GALProgramOption.UpdateService,
                                   jmKeyServiceSelfUpdate,
                                   Update.MessageID, 85)
                ' Only the message, address and assistant-monitor timers are stopped here.
                ' tmrCheckTimers recreates only timers that are Nothing, so it does not start
                ' these again.
                tmrListenForMessages.Stop()
                tmrListenForMessages.Enabled = False
                tmrRetrieveGalPCIpAddress.Stop()
                tmrRetrieveGalPCIpAddress.Enabled = False
                tmrServiceAssistantMonitor.Stop()
                tmrRetrieveGalPCIpAddress.Enabled = False
                ' Cancel all running gal installers
                For Each GalWorker As InstallWorker In GalInstallWorkers.Values
                    Try
                        If GalWorker.IsBusy Then
                            GalWorker.CancelUpdate()
                        End If
                    Catch ex As Exception

                    End Try
                Next
                For Each GalWorker As UninstallWorker In GalUninstallWorkers.Values
                    If GalWorker.IsBusy Then
                        Try
                            GalWorker.CancelUninstall()
                        Catch ex As Exception

                        End Try

                    End If
                Next
                ' *** STOP ALL TIMERS / CLEANUP / CLOSE ALL OPEN STUFF ---
                UpdateServiceApiClient.SendProgressStatus(
                    $"{ServiceName} is UPDATING. " &
                    $"Self-update initiated at {Now:G}. " &
                    $"Version: {Update.InstallVersion}",
                                    ClientID, GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate, Update.MessageID, 90)

                ' UseShellExecute must be False for the output redirection to be allowed. The
                ' installer is started with the " /S" argument and no window.
                Dim psi = New ProcessStartInfo()
                psi.FileName = Path.Combine(WorkingDirectory.GetWorkingDirectory, Update.FilenameForUpdate)
                psi.Arguments = " /S"
                psi.UseShellExecute = False
                psi.RedirectStandardOutput = True
                psi.RedirectStandardError = True
                psi.CreateNoWindow = True

                existingVersionInstalled = GalProgramUtilities.GetInstalledGalProgramVersion(GALProgramOption.UpdateService)
                Registry.SaveGALSetting(App.App.ProductName, jmSectionServiceUpdate, jmKeyServiceUpdate, $"{If(String.IsNullOrEmpty(existingVersionInstalled), "", existingVersionInstalled) & "#"}{Update.MessageID}")
                ' Process.Start returns without waiting, so True here means the installer was
                ' launched, not that it succeeded.
                Process.Start(psi)
                Return True

            Catch ex As Exception
                Try
                    Services.Diagnostics.EventLog.WriteEntry($"RunSelfUpdate: Critical error during self-update process: {ex}. Failed.", EventLogs.UpdateService)
                    Services.Diagnostics.EventLog.WriteEntry($"RunSelfUpdate: Stack trace: {ex.StackTrace}. Failed.", EventLogs.UpdateService)

                    UpdateServiceApiClient.SendProgressStatus(
                    $"RunSelfUpdate: Stack trace: {ex.StackTrace}" & ControlChars.NewLine &
                    $"Failed. Version: {Update.InstallVersion}",
                                    ClientID, GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate, Update.MessageID, 100)
                    Using sc As New ServiceController(New UpdateServiceInstaller().OBVOTIXServiceInstall.ServiceName)
                        Try
                            sc.Stop()
                            sc.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 15))
                            sc.Start()
                        Catch ex1 As Exception
                        End Try
                    End Using
                Catch ex2 As Exception
                End Try
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Runs once per start, after UpdateServiceCurrentVersionInstalled is known. When the
        ''' record from RunSelfUpdate splits into exactly two parts, it logs success and sends
        ''' progress 100 against the original message ID. It then deletes the record so the report
        ''' goes out once. Success is reported from the record's presence alone; the versions are
        ''' not compared. A record with any other number of parts stays in the registry.
        ''' </summary>
        Private Sub ReportBackSelfUpdateIfAny()
            Dim existingVersion As String
            Dim previousMessageId As String
            Try
                ' Check for self-update and report back if success.
                Dim existingVersionInstalledAndPreviousMessageId As String = Registry.GetGALSetting(App.App.ProductName,
                                                                                jmSectionServiceUpdate,
                                                                                jmKeyServiceUpdate, "")
                If Not String.IsNullOrEmpty(existingVersionInstalledAndPreviousMessageId) Then
                    Dim parts() As String = existingVersionInstalledAndPreviousMessageId.Split(New Char() {"#"c})
                    If parts.Length = 2 Then
                        existingVersion = parts(0)
                        previousMessageId = parts(1)

                        Services.Diagnostics.EventLog.WriteEntry($"{ServiceName} update SUCCESS. " &
                          $"Self-update COMPLETED at {Now:G}. " &
                          $"Current Version:{UpdateServiceCurrentVersionInstalled}. " &
                          $"Previous version:{existingVersion}.", EventLogs.UpdateService)

                        UpdateServiceApiClient.SendProgressStatus(
                    $"{ServiceName} update SUCCESS. " &
                    $"Self-update COMPLETED at {Now:G}. " &
                    $"Current Version:{UpdateServiceCurrentVersionInstalled}. " &
                    $"Previous version:{existingVersion}.",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    jmKeyServiceSelfUpdate,
                                    previousMessageId, 100)

                        Registry.DeleteGALSetting(App.App.ProductName, jmSectionServiceUpdate, jmKeyServiceUpdate)
                    End If

                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The key is the trimmed ID followed directly by the trimmed program name, so (" M42 ",
        ''' "Editor") gives "M42Editor". A Nothing argument throws inside the Try, and the method
        ''' then returns "".
        ''' </summary>
        Private Function GetThreadWorkerID(ByVal Id As String, ByVal GalProgram As String) As String
            Try
                Return $"{Id.Trim()}{GalProgram.Trim()}"
            Catch ex As Exception
            End Try
            Return ""
        End Function
        ''' <summary>
        ''' Uses the enum member name, so a key built from an enum value equals one built from the
        ''' same name as a string.
        ''' </summary>
        Private Function GetThreadWorkerID(ByVal Id As String, ByVal GalProgram As GalProgramOption) As String
            Return GetThreadWorkerID(Id, GalProgram.ToString())
        End Function

        ''' <summary>
        ''' If Beacon is Nothing because OnStart failed before creating it, this throws at once. The
        ''' error is logged and this method does not send SERVICE_STOPPED. Otherwise the order is:
        ''' stop pending with a 100 s hint, heartbeat off, status message, timers and monitor off,
        ''' pipe server cancelled and stopped, then stopped.
        ''' </summary>
        Protected Overrides Sub OnStop()
            Try

                ChangeServiceStatus(ServiceState.SERVICE_STOP_PENDING, 1000 * 100)

                Beacon.StopHeartbeat()
                Services.Diagnostics.EventLog.WriteEntry($"BelviZo STOPPED running. Date {Now:D} time {Now:t}.", EventLogs.UpdateService)
                UpdateServiceApiClient.SendServiceStatus($"{ServiceName} is NOT RUNNING. Service stopped {Now:G}",
                                                         ClientID, "")

                tmrListenForMessages.Stop()

                tmrRetrieveGalPCIpAddress.Stop()

                tmrServiceAssistantMonitor.Stop()

                If ServiceAssistantMonitor IsNot Nothing AndAlso ServiceAssistantMonitor.IsBusy Then
                    ServiceAssistantMonitor.StopMonitoring()
                End If

                PipeServerCancelToken?.Cancel()
                PipeServer?.StopServer()
                ChangeServiceStatus(ServiceState.SERVICE_STOPPED)

            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            End Try
        End Sub

        ''' <summary>
        ''' As an Async Sub, OnStart returns to ServiceBase at the first Await that does not
        ''' complete at once, and ServiceBase then reports the service as running. Everything after
        ''' that Await runs later on a thread-pool thread. The logging text collects one marker per
        ''' step and is written to the event log at the end, or with the exception in the Catch, to
        ''' show how far start-up got.
        ''' </summary>
        Protected Overrides Async Sub OnStart(args() As String)
            Dim logging As String = String.Empty
            Try
                PipeServer = New UpdateServicePipeServer()
                PipeServerCancelToken = New CancellationTokenSource()
                Dim isRunning As Boolean = PipeServer.StartServer(PipeServerCancelToken.Token)
                logging &= $"Log - IPC_Server {If(isRunning, "Running", "NOT RUNNING")}" & vbCrLf

                ' Deleting the MUID (Machine Unique Identifier) and logging whether it is gone.
                Dim muidDeleted As Boolean = CleanMUID()
                logging &= $"Log - MUID Del {If(muidDeleted, "OK", "EXISTS")}" & vbCrLf

                ' If(x, "NA") replaces only Nothing; an empty string stays empty.
                UpdateServiceCurrentVersionInstalled = If(GalProgramUtilities.GetInstalledGalProgramVersion(GALProgramOption.UpdateService), "NA")
                logging &= $"Log - UpdateService Version {UpdateServiceCurrentVersionInstalled}" & vbCrLf

                ' Must come before the beacon is constructed, because the beacon copies OSName,
                ' OSVersion and OSArchitecture once.
                GetOperatingSystemInformation()
                Dim log As New EventLog(EventLogs.UpdateService)
                log.Close()

                ChangeServiceStatus(ServiceState.SERVICE_START_PENDING, 1000 * 100)

                ' The tracker and the worker dictionaries exist before any timer starts, because
                ' every handler uses them.
                ReceivedMessagesTracker = New ReceivedMessagesTracker()

                logging &= $"Log - GALQUE_MsgTracking OK" & vbCrLf

                GalUninstallWorkers = New Dictionary(Of String, UninstallWorker)

                logging &= $"Log - GalUninstallWorkers OK" & vbCrLf


                GalInstallWorkers = New ConcurrentDictionary(Of String, InstallWorker)()

                logging &= $"Log - GalInstallWorkers OK" & vbCrLf

                Beacon = New UpdateServiceStatusBeacon(ClientID, 60000, UpdateServiceCurrentVersionInstalled, OSName, OSVersion, OSArchitecture, ClientMachineInfo.GetClientName(), ClientMachineInfo.GetLoggedInUser(), ClientLocalIp, ClientComputerName)
                logging &= $"Log - Beacon_INI OK" & vbCrLf

                ' The timer fields are WithEvents, so assigning a new Timer attaches its Elapsed
                ' handler through the Handles clause. That is also why tmrCheckTimers_Elapsed can
                ' create a replacement timer and have it fire the same handler.
                ' System.Timers.Timer repeats by default, so the stop and start in each handler
                ' are what space the runs apart.
                tmrCheckTimers = New Timers.Timer()
                tmrListenForMessages = New Timers.Timer()
                tmrRetrieveGalPCIpAddress = New Timers.Timer()
                tmrServiceAssistantMonitor = New Timers.Timer()
                tmrCheckForFailedMustUpdates = New Timers.Timer()
                ServiceAssistantMonitor = New NotificationAreaMonitorWorker()

                tmrListenForMessages.Interval = jmTimerListenForMessagesIntervalMs
                tmrRetrieveGalPCIpAddress.Interval = jmTimerRetrieveGalPCIpAddressIntervalMs
                tmrServiceAssistantMonitor.Interval = jmTimerServiceAssistantMonitorIntervalMs
                tmrCheckForFailedMustUpdates.Interval = jmTimerCheckForFailedMustUpdatesIntervalMs
                tmrCheckTimers.Interval = jmTimerCheckTimersIntervalMs
                logging &= $"Log - Timers_INI OK" & vbCrLf
                ' -------------------- CRITICAL UPDATE SERVICE API DNS ------------------ 
                Await GalPCDomainNameProvider.EstablishGalPcDns()
                If (Await GalPCDomainNameProvider.IsUpdateServiceAPIAvailable()) Then
                    logging &= $"Log - UpdateServiceAPI CONNECTED" & vbCrLf
                    logging &= $"Log - API_DN {GalPCDomainNameProvider.GalPcDns}" & vbCrLf
                Else
                    logging &= $"Log - UpdateServiceAPI NOT CONNECTED" & vbCrLf
                    logging &= $"Log - API_DN {GalPCDomainNameProvider.GalPcDns}" & vbCrLf

                End If
                ' ----------------------------------------------------------------------- 
                UpdateServiceApiClient.SendServiceStatus(
                    $"{ServiceName} is STARTING. " &
                            $"Version: {UpdateServiceCurrentVersionInstalled} " &
                    $"TIME {Now:G}",
                    ClientID, "")


                ' ------------------ STARTING TIMERS  ----------------------------------
                UpdateAcknowledgementSynchronizer.SetPipeServer(PipeServer)
                tmrListenForMessages.Start()
                tmrRetrieveGalPCIpAddress.Start()
                tmrServiceAssistantMonitor.Start()
                tmrCheckForFailedMustUpdates.Start()
                tmrCheckTimers.Start()
                logging &= $"Log - TMRListenForMessages {tmrListenForMessages.Enabled}" & vbCrLf
                logging &= $"Log - TMRRetrieveGalPCIpAddress {tmrRetrieveGalPCIpAddress.Enabled}" & vbCrLf
                logging &= $"Log - TMRServiceAssistantMonitor {tmrServiceAssistantMonitor.Enabled}" & vbCrLf
                logging &= $"Log - TMRCheckForFailedMustUpdates {tmrCheckForFailedMustUpdates.Enabled}" & vbCrLf
                logging &= $"Log - TMRCheckTimers {tmrCheckTimers.Enabled}" & vbCrLf
                ' ------------------ END STARTING TIMERS  ----------------------------------                    
                UpdateServiceApiClient.SendServiceStatus(
                    $"{ServiceName} is RUNNING. " &
                    $"Version: {UpdateServiceCurrentVersionInstalled} " &
                    $"Service running since {Now:G}",
                    ClientID, "")

                CleanupDownloadedFiles()

                ReportBackSelfUpdateIfAny()

                ' When the earlier Awaits yielded, this status follows the running status that
                ' ServiceBase already reported when OnStart first returned.
                ChangeServiceStatus(ServiceState.SERVICE_RUNNING)
                Beacon.StartHeartbeat()
                logging &= $"Log - BeaconStart {If(Beacon.IsBeaconRunning, "OK", "NOT_RUNNING")}" & vbCrLf

                Services.Diagnostics.EventLog.WriteEntry($"BelviZo STARTED running. " & $"Date {Now:D} time {Now:t} {vbCrLf} {logging}. VERSION {UpdateServiceCurrentVersionInstalled}", EventLogs.UpdateService)
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry(ex.Message & vbCrLf & ex.StackTrace & vbCrLf & logging, EventLogs.UpdateService)
            End Try

        End Sub

        ''' <summary>
        ''' The timer stays stopped across both Awaits, and Finally runs only after they complete,
        ''' so the next check starts 5 minutes after this one ends. DNS is re-established only when
        ''' the API is not reachable.
        ''' </summary>
        Private Async Sub tmrRetrieveGalPCIpAddress_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrRetrieveGalPCIpAddress.Elapsed
            Try
                tmrRetrieveGalPCIpAddress.Stop()
                If Not Await GalPCDomainNameProvider.IsUpdateServiceAPIAvailable() Then
                    Await GalPCDomainNameProvider.EstablishGalPcDns()
                End If

            Catch ex As Exception
                Try
                    Services.Diagnostics.EventLog.WriteEntry($"Error tmrRetrieveGalPCIpAddress: {ex}", EventLogs.UpdateService)
                Catch
                End Try
            Finally
                tmrRetrieveGalPCIpAddress.Start()
            End Try
        End Sub

        ''' <summary>
        ''' Polls the API every 5 s and handles each new message in order. When the API is
        ''' unavailable, the handler returns before stopping the timer and before reaching the
        ''' Finally below, so polling continues at the normal rate. After a fetch failure, the purge
        ''' and the loop still run on whatever messagesToProcess holds. Finally restarts the timer
        ''' unless RunSelfUpdate launched an installer, which ends polling in this process.
        ''' </summary>
        Private Async Sub tmrListenForMessages_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrListenForMessages.Elapsed

            Dim SelfUpdateMessage As UpdateMessage = Nothing
            Dim messagesToProcess As New List(Of Message)
            Dim proceedWithAcknowledgement As Boolean
            Dim selfUpdateStarted As Boolean

            Try
                If Not Await GalPCDomainNameProvider.IsUpdateServiceAPIAvailable() Then Return

                tmrListenForMessages.Stop()


                Dim socketIds As New Dictionary(Of String, Tuple(Of String, String)) ' MessageID, <ThreadID, MessageType>
                ' Messages for the broadcast recipient and for this client ID are merged and
                ' filtered against the tracker. They are recorded in the tracker before any of
                ' them is handled, so a message that fails later in this run is already marked as
                ' read.
                messagesToProcess = UpdateServiceApiClient.GetMessagesAddressedTo(MessageRecipients.BelviZo, ClientID, ReceivedMessagesTracker)
                messagesToProcess.AddRange(UpdateServiceApiClient.GetMessagesAddressedTo(ClientID, ClientID, ReceivedMessagesTracker))
                messagesToProcess = ReceivedMessagesTracker.FilterUnreadMessages(messagesToProcess)

                ' Update MessageIDs to keep track of which messages have been read.
                ReceivedMessagesTracker.AddMessageIDs(messagesToProcess)
            Catch ex As Exception
                Try
                    Services.Diagnostics.EventLog.WriteEntry(ex.Message, EventLogs.UpdateService)
                    Services.Diagnostics.EventLog.WriteEntry(ex.StackTrace, EventLogs.UpdateService)
                Catch
                End Try
            End Try

            Try
                ' PURGE OBSOLETE WORKERS THAT ARE NO LONGER RUNNING  ------------------------------------------------
                Dim InstallWorkersOpList As Dictionary(Of String, InstallWorker) =
                    New Dictionary(Of String, InstallWorker)(GalInstallWorkers)

                For Each GalWorker As InstallWorker In InstallWorkersOpList.Values
                    Try
                        ' A worker is purged only when it is not busy and its status is Cancelled,
                        ' Completed or Failed. Its key is rebuilt from ProcessId and the program,
                        ' which hold the same values used when it was added.
                        If (Not GalWorker.IsBusy) AndAlso (GalWorker.Status = BackgroundWorker.OperationStatus.Cancelled Or
                            GalWorker.Status = BackgroundWorker.OperationStatus.Completed Or
                            GalWorker.Status = BackgroundWorker.OperationStatus.Failed) Then
                            ' Purge
                            If GalInstallWorkers.ContainsKey(GetThreadWorkerID(GalWorker.ProcessId,
                                                             GalWorker.GalProgram)) Then
                                GalInstallWorkers.TryRemove(GetThreadWorkerID(GalWorker.ProcessId, GalWorker.GalProgram), Nothing)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

            Catch
            End Try
            Try
                ' The same purge for uninstall workers, whose key uses GalProgramToUninstall.
                Dim UninstallWorkersOpList As Dictionary(Of String, UninstallWorker) = New Dictionary(Of String, UninstallWorker)(GalUninstallWorkers)

                For Each GalWorker As UninstallWorker In UninstallWorkersOpList.Values
                    Try
                        If (Not GalWorker.IsBusy) AndAlso (GalWorker.Status = BackgroundWorker.OperationStatus.Cancelled Or
                            GalWorker.Status = BackgroundWorker.OperationStatus.Completed Or
                            GalWorker.Status = BackgroundWorker.OperationStatus.Failed) Then
                            ' Purge
                            If GalUninstallWorkers.ContainsKey(GetThreadWorkerID(GalWorker.ProcessId,
                                                             GalWorker.GalProgramToUninstall)) Then
                                GalUninstallWorkers.Remove(GetThreadWorkerID(GalWorker.ProcessId, GalWorker.GalProgramToUninstall))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next

            Catch
            End Try
            ' PURGE OBSOLETE WORKERS THAT ARE NO LONGER RUNNING  ------------------------------------------------

            Try

                ' Each message has its own Try, so a failure is logged and the loop moves on to
                ' the next message.
                For Each GalMessage As Message In messagesToProcess


                    Dim updateSuccessful As Boolean = False

                    Try

                        ' An expired message is answered Read, then gets a progress note at 0
                        ' under "EXPIREDMSG", then Consumed, and nothing else is done with it.
                        If GalMessage.IsExpired Then

                            UpdateServiceApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Read, ClientID, GalMessage.MessageID, "")

                            ' Update with current client status
                            UpdateServiceApiClient.SendProgressStatus(
                        $"{GalMessage.MessageID} is expired. No action will be taken.",
                                    ClientID,
                                    GALProgramOption.UpdateService,
                                    "EXPIREDMSG",
                                    GalMessage.MessageID, 0)

                            UpdateServiceApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Consumed, ClientID, GalMessage.MessageID, "")
                        Else
                            ' Read is sent before dispatch. After the Select, Consumed is sent
                            ' when updateSuccessful was set. Unknown is sent when the type matched
                            ' no case or its handler threw before setting the flag.
                            UpdateServiceApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Read, ClientID, GalMessage.MessageID, "")
                            Select Case GalMessage.MessageType

                                ' updateSuccessful is set first, so the message counts as consumed
                                ' even when no matching worker is found. UpdateID takes precedence
                                ' over UninstallID. Together with PRG it must rebuild the key the
                                ' worker was stored under, which uses the message ID of the
                                ' request that created that worker.
                                Case MessageTypes.Must_Stop_Install

                                    Try

                                        updateSuccessful = True

                                        Dim isInstallThreadAvailable As Boolean = False
                                        Dim isUninstallThreadAvailable As Boolean = False

                                        Dim galProgramId As String = ""
                                        If Not String.IsNullOrEmpty(GalMessage.GetMsgTxt("UpdateID")) Then
                                            galProgramId = GetThreadWorkerID(GalMessage.GetMsgTxt("UpdateID"), GalMessage.GetMsgTxt("PRG"))
                                            isInstallThreadAvailable = True
                                        ElseIf Not String.IsNullOrEmpty(GalMessage.GetMsgTxt("UninstallID")) Then
                                            galProgramId = GetThreadWorkerID(GalMessage.GetMsgTxt("UninstallID"), GalMessage.GetMsgTxt("PRG"))
                                            isUninstallThreadAvailable = True
                                        End If

                                        If isInstallThreadAvailable Then
                                            If GalInstallWorkers.ContainsKey(galProgramId) Then GalInstallWorkers(galProgramId).CancelUpdate()
                                        ElseIf isUninstallThreadAvailable Then
                                            If GalUninstallWorkers.ContainsKey(galProgramId) Then GalUninstallWorkers(galProgramId).CancelUninstall()
                                        End If

                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try


                                ' The parsed GalProgram must name a GalProgramOption member. This
                                ' Enum.TryParse overload is case-sensitive and also accepts a
                                ' numeric string. If parsing fails nothing runs and the message
                                ' ends as Unknown. A request for UpdateService itself only sets
                                ' proceedWithAcknowledgement; the self-update runs after the
                                ' status below is sent.
                                Case MessageTypes.ServUpdateCode
                                    Try


                                        ' Keep Existing Update Code.
                                        SelfUpdateMessage = GalMessage
                                        ' Parsing fills the UpdateMessage fields that the branches
                                        ' below read, such as GalProgram, FilenameForUpdate, MD5
                                        ' and the option flags.
                                        SelfUpdateMessage.ParseMessageText(GalMessage.MessageText)

                                        Dim galPrg As GalProgramOption
                                        If [Enum].TryParse(SelfUpdateMessage.GalProgram, galPrg) Then

                                            If galPrg = GALProgramOption.UpdateService Then
                                                ' Perform Self Update
                                                updateSuccessful = True
                                                proceedWithAcknowledgement = True
                                            Else
                                                ' Perform Normal Update for Other GAL Program
                                                ' Perform Action
                                                Dim galUpdateWorker As UpdateWorker = New UpdateWorker()

                                                galUpdateWorker.PipeServer = PipeServer

                                                galUpdateWorker.ClientId = ClientID
                                                galUpdateWorker.ProcessId = SelfUpdateMessage.MessageID
                                                galUpdateWorker.ResponseMessageId = SelfUpdateMessage.MessageID

                                                galUpdateWorker.GalProgram = SelfUpdateMessage.GalProgram
                                                galUpdateWorker.Filename = SelfUpdateMessage.FilenameForUpdate
                                                galUpdateWorker.FilenameMD5 = SelfUpdateMessage.MD5
                                                galUpdateWorker.ExecuteDate = SelfUpdateMessage.ScheduledUpdateDatetime
                                                galUpdateWorker.InstallVersion = SelfUpdateMessage.InstallVersion
                                                galUpdateWorker.RequireInternetConnection =
                                                    SelfUpdateMessage.RequireInternetConnection


                                                galUpdateWorker.RetryUpdateOnFail = SelfUpdateMessage.RetryUpdateOnFail
                                                galUpdateWorker.AllowUserToDefer = SelfUpdateMessage.AllowUserToDefer
                                                galUpdateWorker.MaxDeferDays = SelfUpdateMessage.MaxDeferDays
                                                galUpdateWorker.BlockUpdateDuringWorkHours = SelfUpdateMessage.BlockUpdateDuringWorkHours
                                                galUpdateWorker.ForceUpdateAfterDeadline = SelfUpdateMessage.ForceUpdateAfterDeadline
                                                galUpdateWorker.EnableLogging = SelfUpdateMessage.EnableLogging
                                                galUpdateWorker.IncludeDebugInfo = SelfUpdateMessage.IncludeDebugInfo
                                                galUpdateWorker.AllowUserCancel = SelfUpdateMessage.AllowUserCancel
                                                galUpdateWorker.ShowProgressToUser = SelfUpdateMessage.ShowProgress
                                                galUpdateWorker.RetryDownloadCount = SelfUpdateMessage.RetryDownloadCount
                                                galUpdateWorker.RequireAcknowledgementToProceed = SelfUpdateMessage.RequireAcknowledgementToProceed
                                                galUpdateWorker.VerifyChecksumBeforeInstall = SelfUpdateMessage.VerifyChecksumBeforeInstall
                                                galUpdateWorker.VerifyUpdateFileSize = SelfUpdateMessage.VerifyUpdateFileSize
                                                galUpdateWorker.Filesize = SelfUpdateMessage.Filesize
                                                galUpdateWorker.UseTempDownloadDirectory = SelfUpdateMessage.UseTempDownloadDirectory
                                                galUpdateWorker.CleanTempFilesAfterUpdate =
                                                    SelfUpdateMessage.CleanTempFilesAfterUpdate
                                                galUpdateWorker.UpdateCanExpire = SelfUpdateMessage.UpdateCanExpire
                                                galUpdateWorker.LogToEventViewer = SelfUpdateMessage.LogToEventViewer
                                                galUpdateWorker.AllowSameVersionReinstall =
                                                    SelfUpdateMessage.AllowSameVersionReinstall
                                                galUpdateWorker.CloseApplicationsGracefully =
                                                    SelfUpdateMessage.CloseApplicationsGracefully
                                                galUpdateWorker.AutoRestartGalProgramIfNeeded =
                                                    SelfUpdateMessage.AutoRestartGalProgramIfNeeded
                                                galUpdateWorker.KillGalProgramBeforeUpdate =
                                                    SelfUpdateMessage.KillGalProgramBeforeUpdate
                                                ' An update that cannot expire gets an expiry 20
                                                ' years ahead, so the field still holds a date far
                                                ' in the future.
                                                galUpdateWorker.UpdateExpiration = If(SelfUpdateMessage.UpdateCanExpire,
                                                    SelfUpdateMessage.UpdateExpiration, Now.AddYears(20))
                                                galUpdateWorker.WaitForGALProcessExit = SelfUpdateMessage.WaitForGALProcessExit
                                                galUpdateWorker.ShowNotificationBeforeUpdate = SelfUpdateMessage.ShowNotificationBeforeUpdate
                                                galUpdateWorker.ShowNotificationAfterUpdate = SelfUpdateMessage.ShowNotificationAfterUpdate
                                                galUpdateWorker.RequireRebootAfterUpdate = SelfUpdateMessage.RequireRebootAfterUpdate
                                                galUpdateWorker.SendProgressMessagesToMsgQue = SelfUpdateMessage.SendProgressMessagesToMsgQue

                                                ' Added 20250120
                                                galUpdateWorker.UpdateMustSucceed = SelfUpdateMessage.UpdateMustSucceed

                                                ' The worker is stored before it is started, so the
                                                ' purge and Must_Stop_Install can find it while it
                                                ' runs.
                                                GalInstallWorkers.TryAdd(GetThreadWorkerID(SelfUpdateMessage.MessageID, SelfUpdateMessage.GalProgram), galUpdateWorker)
                                                updateSuccessful = True
                                                galUpdateWorker.RunWorkerAsync()
                                            End If

                                        End If

                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try
                                ' Dictionary.Add throws on a duplicate key, as happens with a
                                ' second uninstall for the same message ID and program while the
                                ' first is still tracked. The Catch logs it, the worker never
                                ' starts and the message ends as Unknown.
                                Case MessageTypes.UninstallStart
                                    Try


                                        Dim galUninstaller As UninstallWorker = New UninstallWorker()
                                        galUninstaller.ClientId = ClientID
                                        galUninstaller.ProcessId = GalMessage.MessageID
                                        galUninstaller.ResponseMessageId = GalMessage.MessageID

                                        galUninstaller.Version = GalMessage.GetMsgTxt("VERSION")
                                        galUninstaller.GalProgramToUninstall = GalMessage.GetMsgTxt("GALPRG")


                                        GalUninstallWorkers.Add(GetThreadWorkerID(galUninstaller.ProcessId, galUninstaller.GalProgramToUninstall), galUninstaller)
                                        updateSuccessful = True
                                        galUninstaller.RunWorkerAsync()
                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try
                                ' The setup matches the non-self branch above, but uses an
                                ' InstallWorker and leaves UpdateMustSucceed and
                                ' SendProgressMessagesToMsgQue at the worker's defaults.
                                ' SelfUpdateMessage is reused here, but proceedWithAcknowledgement
                                ' is not set, so no self-update follows.
                                Case MessageTypes.UpdateCode

                                    Try
                                        SelfUpdateMessage = GalMessage
                                        SelfUpdateMessage.ParseMessageText(GalMessage.MessageText)
                                        Dim galInstallWorker As InstallWorker = New InstallWorker()
                                        galInstallWorker.PipeServer = PipeServer

                                        galInstallWorker.ClientId = ClientID
                                        galInstallWorker.ProcessId = SelfUpdateMessage.MessageID
                                        galInstallWorker.ResponseMessageId = SelfUpdateMessage.MessageID

                                        galInstallWorker.GalProgram = SelfUpdateMessage.GalProgram
                                        galInstallWorker.Filename = SelfUpdateMessage.FilenameForUpdate
                                        galInstallWorker.FilenameMD5 = SelfUpdateMessage.MD5
                                        galInstallWorker.ExecuteDate = SelfUpdateMessage.ScheduledUpdateDatetime
                                        galInstallWorker.InstallVersion = SelfUpdateMessage.InstallVersion
                                        galInstallWorker.RequireInternetConnection =
                                            SelfUpdateMessage.RequireInternetConnection


                                        galInstallWorker.RetryUpdateOnFail = SelfUpdateMessage.RetryUpdateOnFail
                                        galInstallWorker.AllowUserToDefer = SelfUpdateMessage.AllowUserToDefer
                                        galInstallWorker.MaxDeferDays = SelfUpdateMessage.MaxDeferDays
                                        galInstallWorker.BlockUpdateDuringWorkHours = SelfUpdateMessage.BlockUpdateDuringWorkHours
                                        galInstallWorker.ForceUpdateAfterDeadline = SelfUpdateMessage.ForceUpdateAfterDeadline
                                        galInstallWorker.EnableLogging = SelfUpdateMessage.EnableLogging
                                        galInstallWorker.IncludeDebugInfo = SelfUpdateMessage.IncludeDebugInfo
                                        galInstallWorker.AllowUserCancel = SelfUpdateMessage.AllowUserCancel
                                        galInstallWorker.ShowProgressToUser = SelfUpdateMessage.ShowProgress
                                        galInstallWorker.RetryDownloadCount = SelfUpdateMessage.RetryDownloadCount
                                        galInstallWorker.RequireAcknowledgementToProceed = SelfUpdateMessage.RequireAcknowledgementToProceed
                                        galInstallWorker.VerifyChecksumBeforeInstall = SelfUpdateMessage.VerifyChecksumBeforeInstall
                                        galInstallWorker.VerifyUpdateFileSize = SelfUpdateMessage.VerifyUpdateFileSize
                                        galInstallWorker.Filesize = SelfUpdateMessage.Filesize
                                        galInstallWorker.UseTempDownloadDirectory = SelfUpdateMessage.UseTempDownloadDirectory
                                        galInstallWorker.CleanTempFilesAfterUpdate =
                                            SelfUpdateMessage.CleanTempFilesAfterUpdate
                                        galInstallWorker.UpdateCanExpire = SelfUpdateMessage.UpdateCanExpire
                                        galInstallWorker.LogToEventViewer = SelfUpdateMessage.LogToEventViewer
                                        galInstallWorker.AllowSameVersionReinstall =
                                            SelfUpdateMessage.AllowSameVersionReinstall
                                        galInstallWorker.CloseApplicationsGracefully =
                                            SelfUpdateMessage.CloseApplicationsGracefully
                                        galInstallWorker.AutoRestartGalProgramIfNeeded =
                                            SelfUpdateMessage.AutoRestartGalProgramIfNeeded
                                        galInstallWorker.KillGalProgramBeforeUpdate =
                                            SelfUpdateMessage.KillGalProgramBeforeUpdate
                                        galInstallWorker.UpdateExpiration = If(SelfUpdateMessage.UpdateCanExpire,
                                            SelfUpdateMessage.UpdateExpiration, Now.AddYears(20))
                                        galInstallWorker.WaitForGALProcessExit = SelfUpdateMessage.WaitForGALProcessExit
                                        galInstallWorker.ShowNotificationBeforeUpdate = SelfUpdateMessage.ShowNotificationBeforeUpdate
                                        galInstallWorker.ShowNotificationAfterUpdate = SelfUpdateMessage.ShowNotificationAfterUpdate
                                        galInstallWorker.RequireRebootAfterUpdate = SelfUpdateMessage.RequireRebootAfterUpdate

                                        GalInstallWorkers.TryAdd(GetThreadWorkerID(SelfUpdateMessage.MessageID, SelfUpdateMessage.GalProgram), galInstallWorker)
                                        updateSuccessful = True
                                        galInstallWorker.RunWorkerAsync()

                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try
                                Case MessageTypes.GalProgramsInfoRequest
                                    Try
                                        UpdateServiceApiClient.SendGalProgramsInformation(GalMessage.MessageID, ClientID)
                                        updateSuccessful = True

                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try
                                ' Sends every non-empty entry of the service's event log as a
                                ' separate API call, cut to its first 900 characters. Count on a
                                ' String counts its characters, the same as Length.
                                Case MessageTypes.HealthInfoRequest
                                    Try
                                        Using serviceEventLog As New EventLog(EventLogs.UpdateService)

                                        For Each logEntry As System.Diagnostics.EventLogEntry In serviceEventLog.Entries
                                            If Not String.IsNullOrEmpty(logEntry.Message) Then
                                                If logEntry.Message.Count > 900 Then
                                                    UpdateServiceApiClient.SendHealthInformation(logEntry.Message.Substring(0, 900), logEntry.TimeWritten, ClientID, GalMessage.MessageID)
                                                Else
                                                    UpdateServiceApiClient.SendHealthInformation(logEntry.Message, logEntry.TimeWritten, ClientID, GalMessage.MessageID)
                                                End If
                                            End If
                                        Next
                                        End Using

                                        updateSuccessful = True

                                    Catch ex As Exception
                                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                                    End Try

                                ' This case has no Try of its own. A failure here skips the
                                ' Consumed or Unknown status and is logged by the per-message
                                ' Catch.
                                Case MessageTypes.MachineInfoRequest
                                    UpdateServiceApiClient.SendClientMachineInformation(GalMessage.MessageID, OSName, OSVersion, OSArchitecture, ClientID, ClientMachineInfo.GetClientName(), ClientMachineInfo.GetLoggedInUser())
                                    updateSuccessful = True

                            End Select

                            If updateSuccessful Then
                                UpdateServiceApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Consumed, ClientID, GalMessage.MessageID, "")
                            Else
                                UpdateServiceApiClient.SendReceivedMessageStatus(MessageProcessingStatus.Unknown, ClientID, GalMessage.MessageID, "")
                            End If


                            ' The self-update starts only after Consumed has been sent for its
                            ' message. The flag is reset first, so a False result lets the loop go
                            ' on to later messages. A True result leaves the loop at once, and any
                            ' later messages in this batch are left unhandled although they are
                            ' already recorded in the tracker.
                            If proceedWithAcknowledgement AndAlso
                           Not (SelfUpdateMessage Is Nothing) Then

                                proceedWithAcknowledgement = False

                                ' No need to wait for user to acknowledge this
                                UpdateServiceApiClient.SendProgressStatus($"Starting self update.", ClientID, GALProgramOption.UpdateService, jmKeyServiceSelfUpdate, SelfUpdateMessage.MessageID, 0)

                                If RunSelfUpdate(SelfUpdateMessage) Then
                                    selfUpdateStarted = True
                                    Exit For
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        Services.Diagnostics.EventLog.WriteEntry($"{ex}", EventLogs.UpdateService)
                    End Try

                Next
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            Finally
                ' *** TIMER ---------------- NOTE: tmrListenForMessages Is STOPPED and STARTED AGAIN outside Loop, unless a self-update began
                If Not selfUpdateStarted Then tmrListenForMessages.Start()
            End Try
        End Sub

        ''' <summary>
        ''' Every 3 minutes, scans the must-update folder for encrypted XML deployment files and
        ''' restarts an install for each one that is still needed. A file is deleted when it
        ''' deserializes to Nothing, has expired, or its target version is already installed. It is
        ''' kept when its worker is already running, when it is resumed, or when processing throws,
        ''' so it is looked at again on the next scan. The early Returns still pass through Finally,
        ''' which starts the timer again.
        ''' </summary>
        Private Sub tmrCheckForFailedMustUpdates_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrCheckForFailedMustUpdates.Elapsed
            Try
                tmrCheckForFailedMustUpdates.Stop()

                ' Check for mustupdate files in mupd folder
                Dim mupdDirectory As String = IO.Path.Combine(WorkingDirectory.GetWorkingDirectory(), WorkingDirectory.CommonXmlFilesDirectory, DeploymentInstructionsDto.XmlSubfolder)

                ' A missing folder is created, and the scan ends for this tick.
                If Not IO.Directory.Exists(mupdDirectory) Then
                    IO.Directory.CreateDirectory((mupdDirectory))
                    tmrCheckForFailedMustUpdates.Start()
                    Return
                End If

                ' Get all XML files in mupd folder
                Dim mupdFiles() As String = IO.Directory.GetFiles(mupdDirectory, "*.xml")

                If mupdFiles.Length = 0 Then
                    ' No mustupdate files found, continue with normal update listener timer
                    tmrCheckForFailedMustUpdates.Start()
                    Return
                End If
                ' Process each mustupdate file
                For Each mupdFile As String In mupdFiles
                    Try
                        ' Create temp decrypted file
                        Dim tempDecryptedFile As String = IO.Path.Combine(IO.Path.GetTempPath(), $"temp_{Guid.NewGuid()}.xml")

                        Try
                            ' Decrypt the mustupdate file
                            WorkingDirectory.DecryptFile(mupdFile, tempDecryptedFile, System.Configuration.ConfigurationManager.AppSettings("enc"))

                            ' Read the deployment instructions
                            Dim deploymentInstructions As DeploymentInstructionsDto = XmlSerializableBase.ReadFromFile(Of DeploymentInstructionsDto)(tempDecryptedFile)

                            ' Delete temp file
                            If IO.File.Exists(tempDecryptedFile) Then
                                IO.File.Delete(tempDecryptedFile)
                            End If

                            ' A file that deserializes to Nothing is removed at once, so it is not
                            ' decrypted again on every scan.
                            If deploymentInstructions Is Nothing Then
                                ' Invalid file, delete and skip
                                IO.File.Delete(mupdFile)
                                Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. Failed to deserialize file: {IO.Path.GetFileName(mupdFile)}", EventLogs.UpdateService)
                                Continue For
                            End If

                            ' Check if this update is already running
                            If GalInstallWorkers.ContainsKey(GetThreadWorkerID(deploymentInstructions.ProcessId, deploymentInstructions.GalProgram)) Then
                                ' Already running, skip this file
                                Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. Update {deploymentInstructions.ProcessId} is already running. Skipping file.", EventLogs.UpdateService)
                                Continue For
                            End If

                            ' Check if update has expired
                            If deploymentInstructions.UpdateCanExpire AndAlso deploymentInstructions.UpdateExpiration < Now Then
                                ' Update has expired, delete file and skip
                                Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. Update {deploymentInstructions.ProcessId} has expired. Deleting file.", EventLogs.UpdateService)
                                IO.File.Delete(mupdFile)
                                Continue For
                            End If

                            ' Check if update to that version was already executed
                            Dim installedVersion As String = GalProgramUtilities.GetInstalledGalProgramVersion(deploymentInstructions.GalProgram)
                            ' System.Version needs two to four numeric parts, and missing parts
                            ' compare as lower than zero. Installed "2.1.0" against target "2.0.5"
                            ' gives 2.1.0 >= 2.0.5, so the file is deleted. Installed "2.0"
                            ' against "2.0.0" gives 2.0 < 2.0.0, so the update runs. Text such as
                            ' "2.0-beta" throws, is logged, and the update runs. When either
                            ' version is empty, no comparison is made.
                            If Not String.IsNullOrEmpty(installedVersion) AndAlso Not String.IsNullOrEmpty(deploymentInstructions.InstallVersion) Then
                                Try
                                    Dim installedVer As Version = New Version(installedVersion)
                                    Dim targetVer As Version = New Version(deploymentInstructions.InstallVersion)

                                    If installedVer >= targetVer Then
                                        ' Already at or above target version, delete file and skip
                                        Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. {deploymentInstructions.GalProgram} version {installedVersion} is already installed (target: {deploymentInstructions.InstallVersion}). Deleting update file.", EventLogs.UpdateService)
                                        IO.File.Delete(mupdFile)
                                        Continue For
                                    End If
                                Catch ex As Exception
                                    ' Version comparison failed, proceed with update
                                    Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. Version comparison failed: {ex.Message}. Proceeding with update.", EventLogs.UpdateService)
                                End Try
                            End If

                            ' Update doesn't match exceptions, resume it
                            ' NOTE: UPDATING
                            Dim galInstallWorker As InstallWorker = New InstallWorker()
                            galInstallWorker.PipeServer = PipeServer

                            galInstallWorker.ProcessId = deploymentInstructions.ProcessId
                            galInstallWorker.ResponseMessageId = deploymentInstructions.ResponseMessageId
                            galInstallWorker.ClientId = deploymentInstructions.ClientId

                            galInstallWorker.GalProgram = deploymentInstructions.GalProgram
                            galInstallWorker.Filename = deploymentInstructions.Filename
                            galInstallWorker.FilenameMD5 = deploymentInstructions.FilenameMD5
                            galInstallWorker.ExecuteDate = deploymentInstructions.ExecuteDate
                            galInstallWorker.InstallVersion = deploymentInstructions.InstallVersion

                            ' Configuration Options
                            galInstallWorker.RequireInternetConnection = deploymentInstructions.RequireInternetConnection
                            galInstallWorker.RetryUpdateOnFail = deploymentInstructions.RetryUpdateOnFail
                            galInstallWorker.AllowUserToDefer = deploymentInstructions.AllowUserToDefer
                            galInstallWorker.MaxDeferDays = deploymentInstructions.MaxDeferDays
                            galInstallWorker.BlockUpdateDuringWorkHours = deploymentInstructions.BlockUpdateDuringWorkHours
                            galInstallWorker.ForceUpdateAfterDeadline = deploymentInstructions.ForceUpdateAfterDeadline
                            galInstallWorker.EnableLogging = True ' True.
                            galInstallWorker.IncludeDebugInfo = True
                            galInstallWorker.AllowUserCancel = deploymentInstructions.AllowUserCancel
                            galInstallWorker.ShowProgressToUser = True
                            galInstallWorker.RetryDownloadCount = deploymentInstructions.RetryDownloadCount
                            galInstallWorker.RequireAcknowledgementToProceed = False ' New field
                            galInstallWorker.VerifyChecksumBeforeInstall = deploymentInstructions.VerifyChecksumBeforeInstall
                            galInstallWorker.VerifyUpdateFileSize = deploymentInstructions.VerifyUpdateFileSize
                            galInstallWorker.Filesize = deploymentInstructions.Filesize
                            galInstallWorker.UpdateMustSucceed = deploymentInstructions.UpdateMustSucceed
                            galInstallWorker.UseTempDownloadDirectory = deploymentInstructions.UseTempDownloadDirectory
                            galInstallWorker.CleanTempFilesAfterUpdate = True ' True
                            galInstallWorker.UpdateCanExpire = deploymentInstructions.UpdateCanExpire
                            galInstallWorker.LogToEventViewer = True ' True
                            galInstallWorker.AllowSameVersionReinstall = True
                            galInstallWorker.CloseApplicationsGracefully = False
                            galInstallWorker.AutoRestartGalProgramIfNeeded = False
                            galInstallWorker.KillGalProgramBeforeUpdate = False
                            galInstallWorker.UpdateExpiration = deploymentInstructions.UpdateExpiration
                            galInstallWorker.WaitForGALProcessExit = False
                            galInstallWorker.ShowNotificationBeforeUpdate = False
                            galInstallWorker.ShowNotificationAfterUpdate = False
                            galInstallWorker.RequireRebootAfterUpdate = False
                            galInstallWorker.SendProgressMessagesToMsgQue = True

                            ' Add to running workers
                            If Not GalInstallWorkers.TryAdd(GetThreadWorkerID(galInstallWorker.ProcessId, galInstallWorker.GalProgram), galInstallWorker) Then Continue For

                            ' Start the update
                            Services.Diagnostics.EventLog.WriteEntry($"MUST UPDATE LOG. Resuming update {deploymentInstructions.ProcessId} for {deploymentInstructions.GalProgram} version {deploymentInstructions.InstallVersion}", EventLogs.UpdateService)

                            ' The worker is started only after it is in the dictionary, so the
                            ' message-timer purge and a stop request can find it.
                            galInstallWorker.RunWorkerAsync()

                        Catch ex As Exception
                            ' If we had an error processing this file, log it but continue with other files
                            Services.Diagnostics.EventLog.WriteEntry($"Error processing file {ex.Message}", EventLogs.UpdateService)
                            If Not String.IsNullOrEmpty(tempDecryptedFile) AndAlso IO.File.Exists(tempDecryptedFile) Then
                                Try
                                    IO.File.Delete(tempDecryptedFile)
                                Catch
                                    ' Ignore cleanup errors
                                End Try
                            End If
                        End Try

                    Catch ex As Exception
                        ' Error accessing this file, log and continue
                        Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
                    End Try
                Next

            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            Finally
                ' *** TIMER restart ----------------
                tmrCheckForFailedMustUpdates.Start()

            End Try
        End Sub

        Private Sub tmrCheckTimers_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmrCheckTimers.Elapsed
            Try

                ' If a timer is missing, make and start it. A stopped timer is left alone: its handler
                ' stops it while at work and starts it again, and a self-update stops them for good.

                tmrCheckTimers.Stop()


                ' Assigning the WithEvents field reattaches the Elapsed handler, so the new timer
                ' behaves like the one created in OnStart.
                If tmrServiceAssistantMonitor Is Nothing Then
                    tmrServiceAssistantMonitor = New System.Timers.Timer()
                    tmrServiceAssistantMonitor.Interval = jmTimerServiceAssistantMonitorIntervalMs
                    tmrServiceAssistantMonitor.Start()

                End If


                If tmrRetrieveGalPCIpAddress Is Nothing Then
                    tmrRetrieveGalPCIpAddress = New System.Timers.Timer()
                    tmrRetrieveGalPCIpAddress.Interval = jmTimerRetrieveGalPCIpAddressIntervalMs
                    tmrRetrieveGalPCIpAddress.Start()

                End If

                If tmrListenForMessages Is Nothing Then
                    tmrListenForMessages = New System.Timers.Timer()
                    tmrListenForMessages.Interval = jmTimerListenForMessagesIntervalMs
                    tmrListenForMessages.Start()

                End If

                If tmrCheckForFailedMustUpdates Is Nothing Then
                    tmrCheckForFailedMustUpdates = New System.Timers.Timer()
                    tmrCheckForFailedMustUpdates.Interval = jmTimerCheckForFailedMustUpdatesIntervalMs
                    tmrCheckForFailedMustUpdates.Start()

                End If



            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            Finally
                tmrCheckTimers.Start()
            End Try
        End Sub

        ''' <summary>
        ''' Every 15 s, starts the notification-area monitor if it is idle. The monitor therefore
        ''' comes back after anything stopped it, as long as this timer keeps running.
        ''' </summary>
        Private Sub tmrServiceAssistantMonitor_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles tmrServiceAssistantMonitor.Elapsed
            Try
                tmrServiceAssistantMonitor.Stop()

                If ServiceAssistantMonitor IsNot Nothing AndAlso Not ServiceAssistantMonitor.IsBusy Then
                    ServiceAssistantMonitor.StartMonitoring()
                End If
            Catch ex As Exception
                Try
                    Services.Diagnostics.EventLog.WriteEntry($"Error starting ServiceAssistantMonitor: {ex} {ex.StackTrace} {ex.Message}", EventLogs.UpdateService)
                Catch
                End Try
            Finally
                tmrServiceAssistantMonitor.Start()
            End Try
        End Sub

        ''' <summary>
        ''' Restarts what OnPause stopped: the heartbeat, the message, address, assistant-monitor
        ''' and watchdog timers, and the pipe server. The pipe server needs a fresh token because
        ''' OnPause cancelled the old one. tmrCheckForFailedMustUpdates is not touched because
        ''' OnPause does not stop it, so must-update scans go on while the service is paused.
        ''' </summary>
        Protected Overrides Sub OnContinue()
            Try
                Beacon.StartHeartbeat()
                Services.Diagnostics.EventLog.WriteEntry($"{ServiceName} is RESUMING. " &
                 $"Service resuming time {Now:G}" & " ClientID", EventLogs.UpdateService)

                'In case an update command was not received yet, start listening and check for new updates to get.

                tmrListenForMessages.Start()

                tmrRetrieveGalPCIpAddress.Start()
                tmrServiceAssistantMonitor.Start()
                tmrCheckTimers.Start()
                PipeServerCancelToken = New CancellationTokenSource()
                PipeServer.StartServer(PipeServerCancelToken.Token)
                UpdateServiceApiClient.SendServiceStatus(
                $"{ServiceName} is RESUMING. " &
                $"Service resuming time {Now:G}",
                                     ClientID, "")

                Services.Diagnostics.EventLog.WriteEntry($"BelviZo resuming normal operations.", EventLogs.UpdateService)
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            End Try
        End Sub

        ''' <summary>
        ''' Stops the heartbeat, four timers, the pipe server and the monitor, then reports the
        ''' pause. Workers already running are not cancelled.
        ''' </summary>
        Protected Overrides Sub OnPause()
            Try
                Beacon.StopHeartbeat()


                Services.Diagnostics.EventLog.WriteEntry($"BelviZo is paused.", EventLogs.UpdateService)
                tmrListenForMessages.Stop()

                tmrRetrieveGalPCIpAddress.Stop()

                tmrServiceAssistantMonitor.Stop()
                tmrCheckTimers.Stop()
                PipeServerCancelToken?.Cancel()
                PipeServer?.StopServer()

                If ServiceAssistantMonitor IsNot Nothing AndAlso ServiceAssistantMonitor.IsBusy Then
                    ServiceAssistantMonitor.StopMonitoring()
                End If


                UpdateServiceApiClient.SendServiceStatus(
                    $"{ServiceName} is PAUSED. Service paused time {Now:G}",
                    ClientID, "")
                Services.Diagnostics.EventLog.WriteEntry($"BelviZo resuming normal operations.", EventLogs.UpdateService)
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            End Try
        End Sub

        ''' <summary>
        ''' The same teardown as OnStop without the service state calls, followed by
        ''' ServiceBase.OnShutdown. An exception before that point skips the base call.
        ''' </summary>
        Protected Overrides Sub OnShutdown()
            Try
                Beacon.StopHeartbeat()


                Services.Diagnostics.EventLog.WriteEntry($"BelviZo is shutdown.", EventLogs.UpdateService)

                tmrListenForMessages.Stop()

                tmrRetrieveGalPCIpAddress.Stop()

                tmrServiceAssistantMonitor.Stop()
                PipeServerCancelToken?.Cancel()
                PipeServer?.StopServer()

                If ServiceAssistantMonitor IsNot Nothing AndAlso ServiceAssistantMonitor.IsBusy Then
                    ServiceAssistantMonitor.StopMonitoring()
                End If

                UpdateServiceApiClient.SendServiceStatus(
                    $"System is SHUTTING DOWN. {ServiceName} is going to shut down with the system. " &
                    $"Service resuming time {Now:G}",
                    ClientID, "")

                Services.Diagnostics.EventLog.WriteEntry($"BelviZo. System shutdown.", EventLogs.UpdateService)
                MyBase.OnShutdown()
            Catch ex As Exception
                Services.Diagnostics.EventLog.WriteEntry($"{ex} {ex.StackTrace}", EventLogs.UpdateService)
            End Try
        End Sub


        ''' <summary>
        ''' Disposes the designer container if there is one, and the Finally makes sure the base
        ''' class is disposed in every case.
        ''' </summary>
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        ''' <summary>
        ''' ServiceBase.Run blocks until the service stops, and meanwhile dispatches start, stop,
        ''' pause, continue and shutdown requests to the overrides above.
        ''' </summary>
        <MTAThread()>
        <System.Diagnostics.DebuggerNonUserCode()>
        Public Shared Sub Main()
            System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New UpdateService()})
        End Sub

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            '
            'UpdateService
            '
            Me.AutoLog = False
            Me.CanHandlePowerEvent = True
            Me.CanHandleSessionChangeEvent = True
            Me.CanPauseAndContinue = True
            Me.CanShutdown = True
            Me.ServiceName = "BelviZo"
        End Sub

    End Class
End Namespace
