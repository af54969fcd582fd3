' Records the progress of one update install as a list of timestamped status entries and saves it
' as XML through the base class. Callers create it with a file name and add entries with
' AddLogEntry, which only changes memory. LogProgress then writes the file, LoadLogFromFile reads
' a saved log back, and ClearLog deletes it.
Imports System.Xml.Serialization
Imports OBVOTIX.Services.Core

Namespace UpdateService
Public Class InstallServiceLog
    Inherits XmlSerializableBase

    Public Class UpdateLogEntry
        Public Property UpdateStatus As Integer
        Public Property StatusMessage As String
        Public Property LogTimestamp As Date
        Public Property ProgressPercentage As Integer
    End Class

    Public Property UpdateId As String
    Public Property GalProgramUpdated As String
    Public Property GalProgramFilename As String
    Public Property UpdateScheduledTime As Nullable(Of Date)
    Public Property UpdateLogEntries As List(Of UpdateLogEntry)

    Public Sub New(FileName As String)
        ' Passes Nothing as the subfolder, unlike DeploymentInstructionsDto. The file name also
        ' becomes UpdateId.
        MyBase.New(FileName, Nothing)
        UpdateId = FileName
        UpdateLogEntries = New List(Of UpdateLogEntry)()
    End Sub

    Protected Sub New()
        ' Leaves UpdateLogEntries as Nothing, so the list exists only if it is read from a file.
        MyBase.New(String.Empty, Nothing)
    End Sub

    Public Sub AddLogEntry(UpdateStatus As BackgroundWorker.OperationStatus, StatusMessage As String, LogTimestamp As Date, ProgressPercentage As Integer)
        Dim entry As New UpdateLogEntry
        ' The enum is stored as its integer value, so the saved log holds numbers, not status
        ' names.
        entry.UpdateStatus = CInt(UpdateStatus)
        entry.StatusMessage = StatusMessage
        entry.LogTimestamp = LogTimestamp
        entry.ProgressPercentage = ProgressPercentage
        UpdateLogEntries.Add(entry)
    End Sub

    Public Sub LogProgress()
        Me.WriteToFile()
    End Sub

    Public Sub ClearLog()
        Me.DeleteFile()
    End Sub

    Public Shared Function LoadLogFromFile(FileName As String) As InstallServiceLog
        Return XmlSerializableBase.ReadFromFile(Of InstallServiceLog)(FileName)
    End Function
End Class
End Namespace
