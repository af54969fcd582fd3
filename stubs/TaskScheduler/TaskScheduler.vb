' Stand-in for the Windows Task Scheduler 2.0 (the COM types of taskschd.dll, namespace TaskScheduler),
' which Mono does not have. Only the members the update service calls, under their documented names:
' a connected scheduler makes task definitions (description, principal, one program to run) and
' registers them in a folder. Tasks are files (<folder>/<name>.xml, holding all that was registered)
' under $TASKSCHEDULER_DIR, default ~/.local/share/TaskScheduler, so every process of the machine sees
' the same tasks. Run starts the task's program as the current user and the task is Ready again once
' the program has started.
Imports System.IO
Imports System.Xml.Linq

Namespace TaskScheduler

    Public Enum _TASK_STATE
        TASK_STATE_UNKNOWN = 0
        TASK_STATE_DISABLED = 1
        TASK_STATE_QUEUED = 2
        TASK_STATE_READY = 3
        TASK_STATE_RUNNING = 4
    End Enum

    Public Interface IRegisteredTask
        ReadOnly Property Name As String
        ReadOnly Property State As _TASK_STATE
        ReadOnly Property LastRunTime As Date
        Sub Run(Params As Object)
    End Interface

    Public Enum _TASK_LOGON_TYPE
        TASK_LOGON_PASSWORD = 1
        TASK_LOGON_S4U = 2
        TASK_LOGON_INTERACTIVE_TOKEN = 3
    End Enum

    Public Enum _TASK_RUNLEVEL
        TASK_RUNLEVEL_LUA = 0
        TASK_RUNLEVEL_HIGHEST = 1
    End Enum

    Public Enum _TASK_ACTION_TYPE
        TASK_ACTION_EXEC = 0
    End Enum

    Public Enum _TASK_CREATION
        TASK_CREATE_OR_UPDATE = 6
    End Enum

    Public Interface IRegistrationInfo
        Property Description As String
    End Interface

    Public Interface IPrincipal
        Property UserId As String
        Property LogonType As _TASK_LOGON_TYPE
        Property RunLevel As _TASK_RUNLEVEL
    End Interface

    Public Interface IAction
    End Interface

    Public Interface IExecAction
        Inherits IAction
        Property Path As String
        Property WorkingDirectory As String
        Property Arguments As String
    End Interface

    Public Interface IActionCollection
        Function Create(Type As _TASK_ACTION_TYPE) As IAction
    End Interface

    Public Interface ITaskDefinition
        ReadOnly Property RegistrationInfo As IRegistrationInfo
        ReadOnly Property Principal As IPrincipal
        ReadOnly Property Actions As IActionCollection
    End Interface

    Public Interface ITaskFolder
        Function GetTasks(flags As Integer) As IEnumerable(Of IRegisteredTask)
        Sub DeleteTask(Name As String, flags As Integer)
        Function RegisterTaskDefinition(Path As String, pDefinition As ITaskDefinition, flags As Integer, UserId As Object, password As Object, LogonType As _TASK_LOGON_TYPE, sddl As Object) As IRegisteredTask
    End Interface

    Public Class TaskSchedulerClass

        Private Connected As Boolean

        Private Shared ReadOnly Property RootDirectory As String
            Get
                Dim Dir As String = Environment.GetEnvironmentVariable("TASKSCHEDULER_DIR")
                If String.IsNullOrEmpty(Dir) Then Dir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler")
                Return Dir
            End Get
        End Property

        ''' <summary>
        ''' Connects to this machine's scheduler, which every other member needs.
        ''' </summary>
        Public Sub Connect(Optional serverName As Object = Nothing, Optional user As Object = Nothing, Optional domain As Object = Nothing, Optional password As Object = Nothing)
            ' The server, user, domain and password arguments are ignored here, so this always
            ' reaches this machine, unlike Task Scheduler, which can connect elsewhere with them.
            Directory.CreateDirectory(RootDirectory)
            Connected = True
        End Sub

        ''' <summary>
        ''' The folder at a path such as "\GAL", made when missing.
        ''' </summary>
        Public Function GetFolder(Path As String) As ITaskFolder
            EnsureConnected()
            ' Task Scheduler fails on a folder that does not exist.
            Dim Dir As String = IO.Path.Combine(RootDirectory, Path.Trim("\"c).Replace("\"c, IO.Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Dir)
            Return New TaskFolder(Dir)
        End Function

        Public Function NewTask(flags As UInteger) As ITaskDefinition
            EnsureConnected()
            Return New TaskDefinition
        End Function

        Private Sub EnsureConnected()
            If Not Connected Then Throw New InvalidOperationException("The Task Scheduler is not connected (call Connect first).")
        End Sub

    End Class

    Friend Class TaskDefinition
        Implements ITaskDefinition, IRegistrationInfo, IPrincipal, IActionCollection, IExecAction

        Public ReadOnly Property RegistrationInfo As IRegistrationInfo Implements ITaskDefinition.RegistrationInfo
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Principal As IPrincipal Implements ITaskDefinition.Principal
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Actions As IActionCollection Implements ITaskDefinition.Actions
            Get
                Return Me
            End Get
        End Property

        Public Property Description As String Implements IRegistrationInfo.Description
        Public Property UserId As String Implements IPrincipal.UserId
        Public Property LogonType As _TASK_LOGON_TYPE Implements IPrincipal.LogonType
        Public Property RunLevel As _TASK_RUNLEVEL Implements IPrincipal.RunLevel
        Public Property Path As String Implements IExecAction.Path
        Public Property WorkingDirectory As String Implements IExecAction.WorkingDirectory
        Public Property Arguments As String Implements IExecAction.Arguments

        ''' <summary>
        ''' The task's one program to run.
        ''' </summary>
        Public Function Create(Type As _TASK_ACTION_TYPE) As IAction Implements IActionCollection.Create
            ' Each call returns this same object, so a second action overwrites the first, unlike
            ' Task Scheduler, which adds a new action each time.
            Return Me
        End Function

    End Class

    Friend Class TaskFolder
        Implements ITaskFolder

        Private ReadOnly Dir As String

        Public Sub New(Dir As String)
            Me.Dir = Dir
        End Sub

        Public Function GetTasks(flags As Integer) As IEnumerable(Of IRegisteredTask) Implements ITaskFolder.GetTasks
            Return Directory.GetFiles(Dir, "*.xml").Select(Function(F) CType(New RegisteredTask(F), IRegisteredTask)).ToList()
        End Function

        Public Sub DeleteTask(Name As String, flags As Integer) Implements ITaskFolder.DeleteTask
            ' A missing task file passes silently here, unlike Task Scheduler, which fails for a
            ' task that does not exist.
            File.Delete(TaskFile(Name))
        End Sub

        Public Function RegisterTaskDefinition(Path As String, pDefinition As ITaskDefinition, flags As Integer, UserId As Object, password As Object, LogonType As _TASK_LOGON_TYPE, sddl As Object) As IRegisteredTask Implements ITaskFolder.RegisterTaskDefinition
            Dim Definition As TaskDefinition = CType(pDefinition, TaskDefinition)
            ' The flags, password and sddl arguments are ignored, so an existing task is always
            ' replaced whatever the flags say.
            Call New XElement("Task", New XElement("Description", If(Definition.Description, "")),
                              New XElement("UserId", If(UserId, If(Definition.UserId, ""))), New XElement("LogonType", LogonType), New XElement("RunLevel", Definition.RunLevel),
                              New XElement("Path", Definition.Path), New XElement("WorkingDirectory", If(Definition.WorkingDirectory, "")),
                              New XElement("Arguments", If(Definition.Arguments, ""))).Save(TaskFile(Path))
            Return New RegisteredTask(TaskFile(Path))
        End Function

        Private Function TaskFile(Name As String) As String
            Return IO.Path.Combine(Dir, Name & ".xml")
        End Function

    End Class

    Friend Class RegisteredTask
        Implements IRegisteredTask

        Private ReadOnly TaskFile As String

        Public Sub New(TaskFile As String)
            Me.TaskFile = TaskFile
        End Sub

        Public ReadOnly Property Name As String Implements IRegisteredTask.Name
            Get
                Return Path.GetFileNameWithoutExtension(TaskFile)
            End Get
        End Property

        Public ReadOnly Property State As _TASK_STATE Implements IRegisteredTask.State
            Get
                ' The state is Ready whenever the task file exists and Unknown otherwise, so this
                ' never reports Running, unlike Task Scheduler, which gives Running while the
                ' task's program runs.
                Return If(File.Exists(TaskFile), _TASK_STATE.TASK_STATE_READY, _TASK_STATE.TASK_STATE_UNKNOWN)
            End Get
        End Property

        Public ReadOnly Property LastRunTime As Date Implements IRegisteredTask.LastRunTime
            Get
                Dim Value As String = XElement.Load(TaskFile).Element("LastRunTime")?.Value
                Return If(Value Is Nothing, Date.MinValue, Date.Parse(Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind))
            End Get
        End Property

        ''' <summary>
        ''' Params is ignored, unlike Task Scheduler, which passes them to the action as arguments.
        ''' </summary>
        Public Sub Run(Params As Object) Implements IRegisteredTask.Run
            Dim Task As XElement = XElement.Load(TaskFile)
            Dim Start As New ProcessStartInfo(Task.Element("Path").Value, Task.Element("Arguments").Value) With {
                .WorkingDirectory = Task.Element("WorkingDirectory").Value, .UseShellExecute = False}
            ' A .NET program runs through a copy of this runtime named like it, so that its process
            ' bears the program's name (Process.GetProcessesByName) as on Windows.
            If Start.FileName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                Dim Runtime As String = Path.Combine(Path.GetDirectoryName(TaskFile), "bin", Path.GetFileName(Start.FileName))
                If Not File.Exists(Runtime) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(Runtime))
                    File.Copy(Process.GetCurrentProcess().MainModule.FileName, Runtime)
                End If
                Start.Arguments = $"""{Start.FileName}"" {Start.Arguments}"
                Start.FileName = Runtime
            End If
            Process.Start(Start)?.Dispose()
            Task.SetElementValue("LastRunTime", Now.ToString("o"))
            Task.Save(TaskFile)
        End Sub

    End Class

End Namespace
