Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports OBVOTIX
Imports OBVOTIX.EventLog

''' <summary>
''' For the Service Assistant's tests: each test gets an event log of its own and runs the tray
''' on a thread of its own, whose windows are closed at its end. Dialogs are answered from the
''' background, as a user would answer them.
''' </summary>
Public MustInherit Class TrayTest
    Inherits MarshalByRefObject
    Implements IDisposable

    Private ReadOnly SharedLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
    Private ReadOnly Made As New List(Of String)

    Protected Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Environment.CurrentDirectory, "p004", Guid.NewGuid().ToString("N")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", SharedLog)
        For Each Folder In Made
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Next
    End Sub

    ''' <summary>
    ''' Mono's windowing takes the first thread that opens a window in an application domain for
    ''' the program's own thread, as it is in the program. So each test of the tray runs in a
    ''' domain of its own: called in the tests' domain, this runs the calling test there and
    ''' returns True; there, it returns False.
    ''' </summary>
    Protected Function Elsewhere(<Runtime.CompilerServices.CallerMemberName> Optional Test As String = Nothing) As Boolean
        If AppDomain.CurrentDomain.FriendlyName = "P004" Then Return False
        Dim Domain As AppDomain = AppDomain.CreateDomain("P004", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim There As TrayTest = Domain.CreateInstanceAndUnwrap(Me.GetType().Assembly.FullName, Me.GetType().FullName)
        Try
            There.Run(Test)
        Finally
            There.Dispose()
        End Try
        Return True
    End Function

    Public Sub Run(Test As String)
        Try
            Me.GetType().GetMethod(Test).Invoke(Me, Nothing)
        Catch ex As TargetInvocationException
            Throw New Exception(ex.InnerException.ToString())
        End Try
    End Sub

    Protected Shared Function Program(Name As String) As Object
        Return [Enum].Parse(GetType(TrayServiceHost).Assembly.GetType("OBVOTIXSharedModules.GALProgramOption"), Name)
    End Function

    ''' <summary>
    ''' Installs a program where the tray looks for it: its exe in the programs folder, its version
    ''' in the GAL setting under the exe's ProductName.
    ''' </summary>
    Protected Sub Install(Name As String, Version As String)
        Dim Folders As Type = GetType(TrayServiceHost).Assembly.GetType("OBVOTIXSharedModules.FolderFunctions")
        Dim Exe As String = Folders.GetMethod("GetProgramPath").Invoke(Nothing, {Program(Name), ""})
        Made.Add(Path.GetDirectoryName(Exe))
        Directory.CreateDirectory(Path.GetDirectoryName(Exe))
        File.Copy(GetType(TrayServiceHost).Assembly.Location, Exe, True)
        Using Key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\GAL\" & FileVersionInfo.GetVersionInfo(Exe).ProductName)
            Key.SetValue("VersionString.NET", Version)
        End Using
    End Sub

    Protected Shared Function LogEntries() As List(Of EventLogEntry)
        Using Log As New OBVOTIXEventLogger(ServiceLogs.ServiceLog, False)
            Return Log.Entries.Cast(Of EventLogEntry)().ToList()
        End Using
    End Function

    ''' <summary>
    ''' Runs Body with a new tray on a thread of its own, then hides the icon and closes that
    ''' thread's windows.
    ''' </summary>
    Friend Shared Sub RunTray(Body As Action(Of TrayServiceHost))
        RunUi(Sub()
                  Dim Host As New TrayServiceHost
                  Try
                      Body(Host)
                  Finally
                      Host.ExitThread()
                  End Try
              End Sub)
    End Sub

    Protected Shared Sub RunUi(Body As Action)
        Dim Failure As Exception = Nothing
        Dim Ui As New Thread(Sub()
                                 Try
                                     Body()
                                 Catch ex As Exception
                                     Failure = ex
                                 Finally
                                     For Each Window In OpenForms().Where(Function(f) Not f.InvokeRequired)
                                         Window.Dispose()
                                     Next
                                 End Try
                             End Sub) With {.IsBackground = True}
        Ui.SetApartmentState(ApartmentState.STA)
        Ui.Start()
        Assert.True(Ui.Join(30000), "the tray's thread did not end")
        If Failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Failure).Throw()
    End Sub

    ''' <summary>
    ''' Pumps the calling thread's messages until Done or the time is up; returns Done.
    ''' </summary>
    Protected Shared Function PumpUntil(Done As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        Dim Limit As Date = Now.AddSeconds(Seconds)
        Do Until Done() OrElse Now > Limit
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return Done()
    End Function

    Protected Shared Function OpenForms() As List(Of Form)
        Try
            Return Application.OpenForms.Cast(Of Form)().ToList()
        Catch ex As InvalidOperationException
            Return New List(Of Form)
        End Try
    End Function

    ''' <summary>
    ''' Waits in the background for a shown window that Match accepts, then runs Act on it on the
    ''' window's own thread. Wait on the task to see Act's failures.
    ''' </summary>
    Protected Shared Function WhenShown(Match As Func(Of Form, Boolean), Act As Action(Of Form)) As Task
        Return Task.Run(Sub()
                            Dim Limit As Date = Now.AddSeconds(20)
                            Do Until Now > Limit
                                Dim Found As Form = OpenForms().FirstOrDefault(Function(f) f.Visible AndAlso Match(f))
                                If Found IsNot Nothing Then
                                    Found.Invoke(Sub() Act(Found))
                                    Return
                                End If
                                Thread.Sleep(50)
                            Loop
                            Throw New TimeoutException("no such window was shown")
                        End Sub)
    End Function

    ''' <summary>
    ''' Answers the message box with this caption when it shows.
    ''' </summary>
    Protected Shared Function Answer(Caption As String, Result As DialogResult) As Task
        Return WhenShown(Function(f) f.Text = Caption, Sub(f) f.DialogResult = Result)
    End Function

    Protected Shared Function Member(Target As Object, Name As String) As Object
        Dim Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Field As FieldInfo = Target.GetType().GetField(Name, Flags)
        If Field IsNot Nothing Then Return Field.GetValue(Target)
        Return Target.GetType().GetProperty(Name, Flags).GetValue(Target)
    End Function

    ''' <summary>
    ''' Calls a handler of the tray, such as a timer's Tick.
    ''' </summary>
    Protected Shared Sub Raise(Target As Object, Handler As String)
        Target.GetType().GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, {Nothing, EventArgs.Empty})
    End Sub

    Friend Shared Sub Click(Host As TrayServiceHost, Caption As String)
        CType(Member(Host, "ContextMenu"), ContextMenuStrip).Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = Caption).PerformClick()
    End Sub

End Class
