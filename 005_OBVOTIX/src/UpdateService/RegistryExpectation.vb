' Describes a registry key or value to check, in one of three modes chosen by the constructor: the
' key exists, the value exists, or the value matches the expected data. The two flags decide which
' mode ToString reports.
Namespace UpdateService

''' <summary>
''' Describes one registry key/value that the installer is expected to write.
''' </summary>
Public Class RegistryExpectation

    Public Property Hive          As String   ' e.g. "HKLM", "HKCU"
    Public Property KeyPath       As String   ' full sub-key path below the hive
    Public Property ValueName     As String
    Public Property ExpectedData  As String
    Public Property KeyExistenceOnly As Boolean
    Public Property ExistenceOnly As Boolean


    ''' <summary>
    ''' In the key-only form, the value name and data are empty and KeyExistenceOnly is True.
    ''' </summary>
    Public Sub New(Hive As String, KeyPath As String)
        Me.Hive = Hive
        Me.KeyPath = KeyPath
        Me.ValueName = String.Empty
        Me.ExpectedData = String.Empty
        Me.KeyExistenceOnly = True
        Me.ExistenceOnly = False
    End Sub

    Public Sub New(Hive As String, KeyPath As String, ValueName As String, ExpectedData As String)
        Me.Hive = Hive
        Me.KeyPath = KeyPath
        Me.ValueName = ValueName
        Me.ExpectedData = ExpectedData
        Me.KeyExistenceOnly = False
        Me.ExistenceOnly = False
    End Sub

    ''' <summary>
    ''' When ExistenceOnly is True, only the value's presence is described; ExpectedData is still
    ''' stored, but ToString leaves it out.
    ''' </summary>
    Public Sub New(Hive As String, KeyPath As String, ValueName As String, ExpectedData As String, ExistenceOnly As Boolean)
        Me.Hive = Hive
        Me.KeyPath = KeyPath
        Me.ValueName = ValueName
        Me.ExpectedData = ExpectedData
        Me.KeyExistenceOnly = False
        Me.ExistenceOnly = ExistenceOnly
    End Sub

    Public Overrides Function ToString() As String
        ' KeyExistenceOnly is tested first, so if both flags are set later through the properties,
        ' the key text wins; for example, HKLM with Software\App gives "HKLM\Software\App (key
        ' exists)".
        If KeyExistenceOnly Then
            Return $"{Hive}\{KeyPath} (key exists)"
        ElseIf ExistenceOnly Then
            Return $"{Hive}\{KeyPath} | {ValueName} (exists)"
        End If
        Return $"{Hive}\{KeyPath} | {ValueName} = {ExpectedData}"
    End Function

End Class

End Namespace
