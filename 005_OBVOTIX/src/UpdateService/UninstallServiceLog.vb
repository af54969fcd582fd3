' Records an uninstall's progress as timestamped status entries and persists them through
' XmlSerializableBase. AddLogEntry only appends in memory, LogProgress writes the whole object to
' its file, ClearLog deletes that file, and LoadLogFromFile reads one back. The file name given to
' the public constructor also becomes UninstallId.
Namespace UpdateService
Public Class UninstallServiceLog
    Inherits XmlSerializableBase

    ''' <summary>
    ''' Gets or sets the unique uninstall ID.
    ''' </summary>
    Public Property UninstallId As String

    ''' <summary>
    ''' Gets or sets the name of the GalProgram uninstalled.
    ''' </summary>
    Public Property GalProgramUninstalled As String

    ''' <summary>
    ''' Gets or sets the version of the program uninstalled.
    ''' </summary>
    Public Property Version As String

    Public Property UninstallLogEntries As List(Of UninstallLogEntry)

    Public Sub New(ByVal FileName As String)
        MyBase.New(FileName, Nothing)
        Me.UninstallId = FileName
        Me.UninstallLogEntries = New List(Of UninstallLogEntry)
    End Sub

    ''' <summary>
    ''' This constructor leaves UninstallLogEntries unassigned, so AddLogEntry on such an instance
    ''' needs the list to be set first, for example by loading from file.
    ''' </summary>
    Protected Sub New()
        MyBase.New(String.Empty, Nothing)
    End Sub

    Public Class UninstallLogEntry
        Public Property Status As Int32
        Public Property StatusMessage As String
        Public Property LogTimestamp As DateTime
        Public Property ProgressPercentage As Int32
    End Class

    Public Sub AddLogEntry(ByVal UninstallStatus As BackgroundWorker.OperationStatus, ByVal StatusMessage As String, ByVal LogTimestamp As DateTime, ByVal ProgressPercentage As Int32)
        Dim UninstallLog As New UninstallLogEntry
        ' Status is an Int32, so the enum is stored as its numeric value.
        UninstallLog.Status = UninstallStatus
        UninstallLog.StatusMessage = StatusMessage
        UninstallLog.LogTimestamp = LogTimestamp
        UninstallLog.ProgressPercentage = ProgressPercentage
        Me.UninstallLogEntries.Add(UninstallLog)
    End Sub

    Public Sub LogProgress()
        Me.WriteToFile()
    End Sub

    Public Sub ClearLog()
        Me.DeleteFile()
    End Sub

    Public Shared Function LoadLogFromFile(ByVal FileName As String) As UninstallServiceLog
        Return XmlSerializableBase.ReadFromFile(Of UninstallServiceLog)(FileName)
    End Function

End Class
End Namespace
