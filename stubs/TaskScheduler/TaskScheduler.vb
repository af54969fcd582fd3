' Stand-in for the Windows Task Scheduler (the COM types of taskschd.dll, namespace TaskScheduler),
' which Mono does not have. Only what the update service uses: a folder of registered tasks, each
' running one program. Tasks are files (<folder>/<name>.xml) under $TASKSCHEDULER_DIR, default
' ~/.local/share/TaskScheduler, so every process of the machine sees the same tasks. Run starts the
' task's program as the current user and the task is Ready again once the program has started.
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

    Public Interface ITaskFolder
        ReadOnly Property Path As String
        Function GetTasks(Flags As Integer) As IEnumerable(Of IRegisteredTask)
        Function GetTask(Name As String) As IRegisteredTask
        Sub DeleteTask(Name As String, Flags As Integer)
        Function RegisterExecTask(Name As String, ProgramPath As String, WorkingDirectory As String, Arguments As String, UserId As String) As IRegisteredTask
    End Interface

    Public Class TaskSchedulerClass

        Private Shared ReadOnly Property RootDirectory As String
            Get
                Dim Dir As String = Environment.GetEnvironmentVariable("TASKSCHEDULER_DIR")
                If String.IsNullOrEmpty(Dir) Then Dir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler")
                Return Dir
            End Get
        End Property

        ''' <summary>
        ''' The folder at a path such as "\GAL", made when missing.
        ''' </summary>
        Public Function GetFolder(FolderPath As String) As ITaskFolder
            Dim Dir As String = IO.Path.Combine(RootDirectory, FolderPath.Trim("\"c).Replace("\"c, IO.Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Dir)
            Return New TaskFolder(FolderPath, Dir)
        End Function

    End Class

    Friend Class TaskFolder
        Implements ITaskFolder

        Private ReadOnly Dir As String

        Public Sub New(FolderPath As String, Dir As String)
            Me.Path = FolderPath
            Me.Dir = Dir
        End Sub

        Public ReadOnly Property Path As String Implements ITaskFolder.Path

        Public Function GetTasks(Flags As Integer) As IEnumerable(Of IRegisteredTask) Implements ITaskFolder.GetTasks
            Return Directory.GetFiles(Dir, "*.xml").Select(Function(F) CType(New RegisteredTask(F), IRegisteredTask)).ToList()
        End Function

        Public Function GetTask(Name As String) As IRegisteredTask Implements ITaskFolder.GetTask
            Dim F As String = TaskFile(Name)
            If Not File.Exists(F) Then Throw New FileNotFoundException($"Task {Name} is not registered.", F)
            Return New RegisteredTask(F)
        End Function

        Public Sub DeleteTask(Name As String, Flags As Integer) Implements ITaskFolder.DeleteTask
            File.Delete(TaskFile(Name))
        End Sub

        Public Function RegisterExecTask(Name As String, ProgramPath As String, WorkingDirectory As String, Arguments As String, UserId As String) As IRegisteredTask Implements ITaskFolder.RegisterExecTask
            Call New XElement("Task", New XElement("Path", ProgramPath), New XElement("WorkingDirectory", If(WorkingDirectory, "")),
                              New XElement("Arguments", If(Arguments, "")), New XElement("UserId", If(UserId, ""))).Save(TaskFile(Name))
            Return New RegisteredTask(TaskFile(Name))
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
                Return If(File.Exists(TaskFile), _TASK_STATE.TASK_STATE_READY, _TASK_STATE.TASK_STATE_UNKNOWN)
            End Get
        End Property

        Public ReadOnly Property LastRunTime As Date Implements IRegisteredTask.LastRunTime
            Get
                Dim Value As String = XElement.Load(TaskFile).Element("LastRunTime")?.Value
                Return If(Value Is Nothing, Date.MinValue, Date.Parse(Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind))
            End Get
        End Property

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
