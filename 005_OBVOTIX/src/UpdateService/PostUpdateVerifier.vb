Imports Microsoft.Win32

Namespace UpdateService

    ''' <summary>
    ''' Verifies that files and registry entries referenced in an UpdateManifest
    ''' are present after a fast-forward apply.
    ''' 
    ''' Files are checked by existence at LocalInstallPath (exact DirFullPath
    ''' destination, no path search needed). Size mismatches are reported as
    ''' failed checks.
    ''' 
    ''' Registry entries are read from their specific hive, key, and value name.
    ''' 
    ''' Returns a VerificationReport containing one CheckResult per expectation.
    ''' Does not throw for registry reads, exceptions there are captured as failed CheckResults.
    ''' </summary>
    Public Class PostUpdateVerifier

        Private Const SysWow64Path As String = "C:\Windows\SysWOW64"

        ''' <summary>
        ''' File checks come first, in manifest order, then registry checks, and each entry yields
        ''' exactly one result. Only the registry reads are wrapped in a Try.
        ''' </summary>
        Public Function Verify(Manifest As UpdateManifest) As VerificationReport

            Dim Report As New VerificationReport()
            Report.AppName = Manifest.AppName
            Report.VersionString = Manifest.VersionString

            ' ── File checks ──────────────────────────────────────────────────

            For Each File As UpdateFileEntry In Manifest.Files

                Dim TargetPath As String = File.LocalInstallPath
                Dim IsSysDir As Boolean = (File.Destination = InstallDestination.SystemDir)

                ' A missing file gets a single failure and no size check.
                If Not System.IO.File.Exists(TargetPath) Then
                    Report.Results.Add(CheckResult.Fail(TargetPath,
                        $"File not found. Expected from section '{File.Section}'."))
                    Continue For
                End If

                ' Size check — SysDir files are excluded from size
                ' checks because they may already have been updated before this
                ' run.

                If Not IsSysDir Then

                    Dim FI As New System.IO.FileInfo(TargetPath)

                    ' A FileSizeBytes of zero or less, as left by an unparsable size column,
                    ' disables the size check, so existence alone passes.
                    If File.FileSizeBytes > 0 AndAlso FI.Length <> File.FileSizeBytes Then
                        Report.Results.Add(CheckResult.Fail(TargetPath,
                            $"Size mismatch: found {FI.Length:N0} bytes, expected {File.FileSizeBytes:N0}."))
                        Continue For
                    End If

                End If

                Report.Results.Add(CheckResult.Pass(TargetPath))

            Next

            ' ── Registry checks ───────────────────────────────────────────────

            For Each Reg As RegistryExpectation In Manifest.RegistryExpectations

                Report.Results.Add(VerifyRegistryValue(Reg))

            Next

            Return Report

        End Function

#Region "Registry Verification"

        Private Function VerifyRegistryValue(Reg As RegistryExpectation) As CheckResult

            ' DisplayPath is built before the Try so the Catch block can report under the same
            ' label.
            Dim DisplayPath As String

            ' KeyExistenceOnly takes precedence over ExistenceOnly when both are set.
            If Reg.KeyExistenceOnly Then
                DisplayPath = $"{Reg.Hive}\{Reg.KeyPath} (key exists)"
            ElseIf Reg.ExistenceOnly Then
                DisplayPath = $"{Reg.Hive}\{Reg.KeyPath} | {Reg.ValueName} (exists)"
            Else
                DisplayPath = $"{Reg.Hive}\{Reg.KeyPath} | {Reg.ValueName} = {Reg.ExpectedData}"
            End If

            Try

                ' This call is inside the Try, so a null hive name failing in ToUpperInvariant is
                ' also reported as a failed check.
                Dim HiveKey As RegistryKey = GetHive(Reg.Hive)

                If HiveKey Is Nothing Then
                    Return CheckResult.Fail(DisplayPath, $"Unknown registry hive '{Reg.Hive}'.")
                End If

                ' The key is opened read-only. Disposing the subkey leaves the shared hive key
                ' open.
                Using Key As RegistryKey = HiveKey.OpenSubKey(Reg.KeyPath, False)

                    If Key Is Nothing Then
                        Return CheckResult.Fail(DisplayPath, $"Registry key '{Reg.KeyPath}' not found.")
                    End If

                    ' ── Key existence only ────────────────────────────────────────────
                    If Reg.KeyExistenceOnly Then Return CheckResult.Pass(DisplayPath)

                    ' An empty ValueName reads the key's default value.
                    Dim Value As Object = Key.GetValue(Reg.ValueName)

                    If Value Is Nothing Then
                        Return CheckResult.Fail(DisplayPath, $"Value '{Reg.ValueName}' not found under '{Reg.KeyPath}'.")
                    End If

                    If Reg.ExistenceOnly Then Return CheckResult.Pass(DisplayPath)

                    Dim ActualData As String = Value.ToString()

                    ' Values are compared as text ignoring case, so "ABC" matches "abc".
                    If String.Equals(ActualData, Reg.ExpectedData, StringComparison.OrdinalIgnoreCase) Then
                        Return CheckResult.Pass(DisplayPath)
                    Else
                        Return CheckResult.Fail(DisplayPath,
                            $"Expected '{Reg.ExpectedData}', found '{ActualData}'.")
                    End If

                End Using

            Catch ex As Exception
                Return CheckResult.Fail(DisplayPath, $"Registry read error: {ex.Message}")
            End Try

        End Function

        Private Function GetHive(HiveName As String) As RegistryKey
            ' Short or full hive names are accepted in any case. Anything else returns Nothing and
            ' is reported as a failure.
            Select Case HiveName.ToUpperInvariant()
                Case "HKLM", "HKEY_LOCAL_MACHINE" : Return Registry.LocalMachine
                Case "HKCU", "HKEY_CURRENT_USER" : Return Registry.CurrentUser
                Case "HKCR", "HKEY_CLASSES_ROOT" : Return Registry.ClassesRoot
                Case "HKU", "HKEY_USERS" : Return Registry.Users
                Case "HKCC", "HKEY_CURRENT_CONFIG" : Return Registry.CurrentConfig
                Case Else : Return Nothing
            End Select
        End Function

#End Region

    End Class

End Namespace
