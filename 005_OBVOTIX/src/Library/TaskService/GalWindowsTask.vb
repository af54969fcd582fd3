Imports System.Threading

''' <summary>
''' A scheduled task of the GAL folder that runs one program: built, registered for a user, run,
''' and watched until it reaches a state.
''' </summary>
Public Class GalWindowsTask

    ''' <summary>
    ''' Stored by AddExecAction and read only by RegisterGALTask, so AddExecAction must be called
    ''' first for the action to get them.
    ''' </summary>
    Private ExecPath As String
    Private ExecWorkingDirectory As String
    Private ExecArguments As String
    ''' <summary>
    ''' Set by RegisterGALTask. Run and State both use it, so registration must come before them.
    ''' </summary>
    Private RegisteredTask As TaskScheduler.IRegisteredTask
    ''' <summary>
    ''' Stays Date.MinValue until Run is called. State uses it to tell a finished run from a task
    ''' that was never run.
    ''' </summary>
    Private RunStarted As Date

    Public ReadOnly Property TaskName As String
    Public Property Description As String
    Public Property TaskPrivilegeLevel As TaskService.PrivilegeLevel
    Public Property LogonType As TaskService.SecurityLogonType

    Public Sub New(TaskName As String, Description As String)
        Me.TaskName = TaskName
        Me.Description = Description
    End Sub

    Public Sub AddExecAction(ProgramPath As String, WorkingDirectory As String, Arguments As String)
        ExecPath = ProgramPath
        ExecWorkingDirectory = WorkingDirectory
        ExecArguments = Arguments
    End Sub

    Public Sub RegisterGALTask(UserId As String)
        Dim Scheduler As TaskScheduler.TaskSchedulerClass = TaskService.ConnectScheduler()
        ' The argument of NewTask is reserved and must be 0.
        Dim Definition As TaskScheduler.ITaskDefinition = Scheduler.NewTask(0)
        Definition.RegistrationInfo.Description = Description
        Definition.Principal.UserId = UserId
        ' These casts rely on matching numbers. The logon types 1–3 equal the scheduler's, and
        ' PrivilegeLeast and PrivilegeHighest (0, 1) equal the scheduler's least-privilege and
        ' highest run levels.
        Definition.Principal.LogonType = CType(LogonType, TaskScheduler._TASK_LOGON_TYPE)
        Definition.Principal.RunLevel = CType(TaskPrivilegeLevel, TaskScheduler._TASK_RUNLEVEL)
        Dim Action As TaskScheduler.IExecAction = CType(Definition.Actions.Create(TaskScheduler._TASK_ACTION_TYPE.TASK_ACTION_EXEC), TaskScheduler.IExecAction)
        Action.Path = ExecPath
        Action.WorkingDirectory = ExecWorkingDirectory
        Action.Arguments = ExecArguments
        ' TASK_CREATE_OR_UPDATE replaces a task of the same name in \GAL. No password is given,
        ' and the logon type is taken from the principal.
        RegisteredTask = Scheduler.GetFolder(TaskService.GALTaskFolderPath).RegisterTaskDefinition(TaskName, Definition, TaskScheduler._TASK_CREATION.TASK_CREATE_OR_UPDATE,
                                                                                                   UserId, Nothing, Definition.Principal.LogonType, Nothing)
    End Sub

    Public Sub Run(Params As Object)
        ' Recorded before starting, so the LastRunTime of this run is not earlier than RunStarted.
        RunStarted = Now
        RegisteredTask.Run(Params)
    End Sub

    Public ReadOnly Property State As TaskService.GalTaskState
        Get
            ' The cast relies on GalTaskState matching the scheduler's states 0–4. COMPLETE (5)
            ' has no counterpart in the scheduler.
            Dim Current As TaskService.GalTaskState = CType(CInt(RegisteredTask.State), TaskService.GalTaskState)
            ' The scheduler has no finished state; a finished task goes back to Ready. For
            ' example, Run at time T, LastRunTime T+1s and state Ready gives COMPLETE. Before any
            ' Run, Ready stays READY.
            If Current = TaskService.GalTaskState.TASK_STATE_READY AndAlso RunStarted <> Date.MinValue AndAlso RegisteredTask.LastRunTime >= RunStarted Then
                Return TaskService.GalTaskState.TASK_STATE_COMPLETE
            End If
            Return Current
        End Get
    End Property

    ''' <summary>
    ''' True once the task is in the state, False when it is not within the seconds given.
    ''' </summary>
    Public Function WaitForTaskState(Wanted As TaskService.GalTaskState, TimeoutSeconds As Integer) As Boolean
        ' The state is polled every 500 ms. It is checked before the deadline, so with 0 seconds
        ' it is still checked at least once.
        Dim Deadline As Date = Now.AddSeconds(TimeoutSeconds)
        Do
            If State = Wanted Then Return True
            If Now > Deadline Then Return False
            Thread.Sleep(500)
        Loop
    End Function

End Class
