Imports Microsoft.Win32

Namespace Global.OBVOTIXSharedModules

    ''' <summary>
    ''' The suite's settings, kept machine-wide in the registry under
    ''' HKEY_LOCAL_MACHINE\SOFTWARE\GAL\&lt;application&gt;[\&lt;section&gt;], one value per key.
    ''' </summary>
    Public NotInheritable Class Registry

        ''' <summary>
        ''' All settings live under HKEY_LOCAL_MACHINE, so they are shared by every user of the
        ''' machine.
        ''' </summary>
        Private Const GalSettingsRoot As String = "SOFTWARE\GAL"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' For example, AppName "A" with an empty Section gives SOFTWARE\GAL\A, and with Section
        ''' "S" it gives SOFTWARE\GAL\A\S.
        ''' </summary>
        Private Shared Function SettingsKeyPath(AppName As String, Section As String) As String
            Dim KeyPath As String = $"{GalSettingsRoot}\{AppName}"
            If Not String.IsNullOrEmpty(Section) Then KeyPath &= $"\{Section}"
            Return KeyPath
        End Function

        Public Shared Function GetGALSetting(AppName As String, Section As String, Key As String, Optional DefaultValue As String = "") As String
            ' Any failure, such as a missing key or denied access, returns DefaultValue. Callers
            ' cannot tell a missing setting from one that cannot be read.
            Try
                Using SettingsKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SettingsKeyPath(AppName, Section), False)
                    If SettingsKey Is Nothing Then Return DefaultValue
                    Dim Value As Object = SettingsKey.GetValue(Key)
                    If Value Is Nothing Then Return DefaultValue
                    ' Values that are not strings come back as their ToString text.
                    Return Value.ToString()
                End Using
            Catch ex As Exception
                Return DefaultValue
            End Try
        End Function

        Public Shared Sub SaveGALSetting(AppName As String, Section As String, Key As String, Setting As String)
            ' CreateSubKey opens or creates every key on the path, writable. Unlike GetGALSetting,
            ' failures here are not caught.
            Using SettingsKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SettingsKeyPath(AppName, Section))
                SettingsKey.SetValue(Key, Setting)
            End Using
        End Sub

        Public Shared Sub DeleteGALSetting(AppName As String, Section As String, Key As String)
            Using SettingsKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SettingsKeyPath(AppName, Section), True)
                ' A missing key does nothing. The False argument keeps DeleteValue from throwing
                ' when the value is absent.
                If SettingsKey IsNot Nothing Then SettingsKey.DeleteValue(Key, False)
            End Using
        End Sub

    End Class

End Namespace
