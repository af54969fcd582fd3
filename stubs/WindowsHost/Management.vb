' Stand-in for WMI (System.Management), which Mono does not implement on Linux: only
' ManagementObjectSearcher(query).Get() and a found object's properties by name, for the two queries
' the update service sends, answered from this machine's own facts. Declared in the service's
' namespace OBVOTIX, whose types Visual Basic prefers over imported ones, so the calls bind to it.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace OBVOTIX

    Public Class ManagementObjectSearcher

        Private ReadOnly Query As String

        Public Sub New(queryString As String)
            Query = queryString
        End Sub

        ''' <summary>
        ''' "SELECT ... FROM Win32_OperatingSystem": this machine's system (Caption, Version,
        ''' OSArchitecture). "SELECT ... FROM Win32_Process WHERE Name = 'X.exe'": the running
        ''' processes of that name (ProcessId, SessionId, Name).
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim Parsed As Match = Regex.Match(Query, "^SELECT .+ FROM (\w+)(?: WHERE Name = '([^']*)')?$", RegexOptions.IgnoreCase)
            Select Case If(Parsed.Success, Parsed.Groups(1).Value.ToUpperInvariant(), "")
                Case "WIN32_OPERATINGSYSTEM"
                    Return New List(Of ManagementObject) From {New ManagementObject(New Dictionary(Of String, Object) From {
                        {"Caption", OperatingSystemName()}, {"Version", Environment.OSVersion.Version.ToString()},
                        {"OSArchitecture", If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")}})}
                Case "WIN32_PROCESS"
                    Dim Name As String = Parsed.Groups(2).Value
                    Return Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Name)).Select(Function(Found) New ManagementObject(New Dictionary(Of String, Object) From {
                        {"ProcessId", CUInt(Found.Id)}, {"SessionId", CUInt(Found.SessionId)}, {"Name", Name}})).ToList()
                Case Else
                    Throw New NotSupportedException($"Not a query served here: {Query}")
            End Select
        End Function

        ''' <summary>
        ''' The distribution's name from /etc/os-release, else the runtime's name for the system.
        ''' </summary>
        Private Shared Function OperatingSystemName() As String
            Dim Release As String = "/etc/os-release"
            Dim Pretty As String = If(File.Exists(Release), File.ReadLines(Release).FirstOrDefault(Function(Line) Line.StartsWith("PRETTY_NAME=")), Nothing)
            Return If(Pretty?.Substring("PRETTY_NAME=".Length).Trim(""""c), Environment.OSVersion.VersionString)
        End Function

    End Class

    Public Class ManagementObject

        Private ReadOnly Properties As Dictionary(Of String, Object)

        Friend Sub New(Properties As Dictionary(Of String, Object))
            Me.Properties = Properties
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property

    End Class

End Namespace
