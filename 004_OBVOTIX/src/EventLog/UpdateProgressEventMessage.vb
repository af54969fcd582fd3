Imports System.Text.RegularExpressions

Namespace EventLog

    ''' <summary>
    ''' One step of an install, update or uninstall, logged as
    ''' "[PROGRESS_UPDATE] Program: Status NN% Version x.y - text" (version and text optional).
    ''' </summary>
    Public Class UpdateProgressEventMessage

        ''' <summary>
        ''' Written by name. ParseProgressMessage matches names ignoring case, so the lower-case
        ''' "completed" and "failed" that ToString writes come back as Completed and Failed.
        ''' </summary>
        Public Enum ProgressStatus
            Preparing
            Downloading
            Verifying
            Installing
            Updating
            Uninstalling
            Completed
            Failed
        End Enum

        Private Const Tag As String = "[PROGRESS_UPDATE]"
        ''' <summary>
        ''' For example, "[PROGRESS_UPDATE] Setup: completed 100% Version 2.1 - done" gives program
        ''' "Setup", status completed, percent 100, version "2.1" and text "done". The program name
        ''' stops at the first colon and the status is letters only. Percent has at most 9 digits,
        ''' so CInt always fits an Integer. The version is read only when it is made of digits and
        ''' dots. Singleline lets the text span lines.
        ''' </summary>
        Private Shared ReadOnly Format As New Regex("^\[PROGRESS_UPDATE\] (?<program>[^:]+): (?<status>[A-Za-z]+) (?<percent>\d{1,9})%(?: Version (?<version>[0-9.]+))?(?: - (?<text>.*))?$", RegexOptions.Singleline)

        Public Property Log As ServiceLogs
        Public Property ProgramName As String = String.Empty
        Public Property Status As ProgressStatus
        ''' <summary>
        ''' Not clamped to 0–100; ToString writes whatever value is set.
        ''' </summary>
        Public Property ProgressPercentage As Integer
        Public Property Version As String = String.Empty
        Public Property MessageText As String = String.Empty
        Public Property CreatedTime As Date = Now

        Public Sub New(Log As ServiceLogs)
            Me.Log = Log
        End Sub

        ''' <summary>
        ''' Completed and Failed are written in lower case, the words the progress form looks for.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim StatusText As String = Status.ToString()
            If Status = ProgressStatus.Completed OrElse Status = ProgressStatus.Failed Then StatusText = StatusText.ToLowerInvariant()
            Dim Text As String = $"{Tag} {ProgramName}: {StatusText} {ProgressPercentage}%"
            ' An empty or Nothing Version or MessageText is left out entirely. Unmatched groups
            ' parse back as "", so they round-trip as empty strings.
            If Not String.IsNullOrEmpty(Version) Then Text &= $" Version {Version}"
            If Not String.IsNullOrEmpty(MessageText) Then Text &= $" - {MessageText}"
            Return Text
        End Function

        ''' <summary>
        ''' Category goes to WriteEntry as the entry's category; callers that pass nothing log
        ''' category 0.
        ''' </summary>
        Public Sub Send(Optional Category As Short = 0)
            Using Logger As New OBVOTIXEventLogger(Log, False)
                Logger.WriteEntry(ToString(), EventLogEntryType.Information, CInt(EventIDs.UPDATE_MESSAGE), Category)
            End Using
        End Sub

        ''' <summary>
        ''' Version and Info may be Nothing or empty; ToString then omits those parts.
        ''' </summary>
        Public Shared Sub SendProgress(Log As ServiceLogs, Program As GALProgramOption, Status As ProgressStatus, PercentageComplete As Integer, Version As String, Info As String, Optional Category As Short = 0)
            Dim Message As New UpdateProgressEventMessage(Log) With {
                .ProgramName = Program.ToString(),
                .Status = Status,
                .ProgressPercentage = PercentageComplete,
                .Version = Version,
                .MessageText = Info
            }
            Message.Send(Category)
        End Sub

        ''' <summary>
        ''' Returns Nothing for any text that is not a progress message.
        ''' </summary>
        Public Shared Function ParseProgressMessage(Log As ServiceLogs, Message As String, EventTime As Date) As UpdateProgressEventMessage
            If Message Is Nothing Then Return Nothing
            Dim Found As Match = Format.Match(Message)
            Dim Status As ProgressStatus
            ' A word that matches the pattern but names no ProgressStatus member (e.g. "Paused")
            ' returns Nothing.
            If Not Found.Success OrElse Not [Enum].TryParse(Found.Groups("status").Value, True, Status) Then Return Nothing
            ' CreatedTime is the caller's EventTime, the time the entry was logged, not the time
            ' of parsing.
            Return New UpdateProgressEventMessage(Log) With {
                .ProgramName = Found.Groups("program").Value,
                .Status = Status,
                .ProgressPercentage = CInt(Found.Groups("percent").Value),
                .Version = Found.Groups("version").Value,
                .MessageText = Found.Groups("text").Value,
                .CreatedTime = EventTime
            }
        End Function

    End Class

End Namespace
