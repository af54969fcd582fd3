''' <summary>
''' The product's scheduled tasks, kept in the Task Scheduler folder \GAL.
''' </summary>
Public NotInheritable Class TaskService

    Public Const GALTaskFolderPath As String = "\GAL"

    Public Enum PrivilegeLevel
        PrivilegeLeast
        PrivilegeHighest
    End Enum

    Public Enum SecurityLogonType
        TASK_LOGON_PASSWORD = 1
        TASK_LOGON_S4U = 2
        TASK_LOGON_INTERACTIVE_TOKEN = 3
    End Enum

    ''' <summary>
    ''' The Task Scheduler's states, and COMPLETE: the task has run its program and is ready again.
    ''' </summary>
    Public Enum GalTaskState
        TASK_STATE_UNKNOWN
        TASK_STATE_DISABLED
        TASK_STATE_QUEUED
        TASK_STATE_READY
        TASK_STATE_RUNNING
        TASK_STATE_COMPLETE
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A scheduler connected to this machine's Task Scheduler.
    ''' </summary>
    Public Shared Function ConnectScheduler() As TaskScheduler.TaskSchedulerClass
        Dim Scheduler As New TaskScheduler.TaskSchedulerClass
        Scheduler.Connect()
        Return Scheduler
    End Function

    Public Shared Function GetGALTaskFolder() As TaskScheduler.ITaskFolder
        Return ConnectScheduler().GetFolder(GALTaskFolderPath)
    End Function

    Public Shared Function IsGALTaskRegistered(TaskName As String) As Boolean
        Return GetGALTaskFolder().GetTasks(0).Any(Function(Task) String.Equals(Task.Name, TaskName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Sub DeleteGALTask(TaskName As String)
        GetGALTaskFolder().DeleteTask(TaskName, 0)
    End Sub

End Class
