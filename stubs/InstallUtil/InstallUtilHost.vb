''' <summary>
''' Stand-in for Windows' InstallUtil.exe together with the .NET Framework's installers, which Mono
''' leaves unimplemented (its Installer.Install runs no child installer; ServiceInstaller and
''' EventLogInstaller throw NotImplementedException). `InstallUtilHost [/i | /u] ASSEMBLY...`
''' creates each RunInstaller(True) class of the assemblies and installs or uninstalls it as the
''' framework does: before-event, its own work, its child installers, after-event. A service is
''' registered and removed with the service control tool sc.exe (on Linux the stand-in in
''' stubs/ServiceManager, found on PATH); an event log source is made in the local event log.
''' Exit code 0, or 1 after printing the failure.
''' </summary>
Module InstallUtilHost

    Function Main(Arguments As String()) As Integer
        Dim Uninstalling As Boolean = Arguments.Any(Function(Argument) {"/u", "-u", "/uninstall", "-uninstall"}.Contains(Argument.ToLowerInvariant()))
        Try
            For Each AssemblyPath As String In Arguments.Where(AddressOf File.Exists).Select(AddressOf Path.GetFullPath)
                For Each InstallerType As Type In Assembly.LoadFrom(AssemblyPath).GetTypes()
                    Dim Attribute = InstallerType.GetCustomAttributes(GetType(RunInstallerAttribute), True).OfType(Of RunInstallerAttribute)().FirstOrDefault()
                    If Attribute Is Nothing OrElse Not Attribute.RunInstaller OrElse Not GetType(Installer).IsAssignableFrom(InstallerType) Then Continue For
                    Using Root As Installer = CType(Activator.CreateInstance(InstallerType), Installer)
                        Root.Context = New InstallContext()
                        Root.Context.Parameters("assemblypath") = AssemblyPath
                        If Uninstalling Then Uninstall(Root, New Hashtable()) Else Install(Root, New Hashtable())
                    End Using
                Next
            Next
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(If(ex.InnerException, ex))
            Return 1
        End Try
    End Function

    Private Sub Install(Item As Installer, State As IDictionary)
        Raise(Item, "OnBeforeInstall", State)
        If TypeOf Item Is ServiceInstaller Then
            ServiceControl("create", CType(Item, ServiceInstaller).ServiceName, "binPath=", Item.Context.Parameters("assemblypath"))
        ElseIf TypeOf Item Is EventLogInstaller Then
            Dim Log As EventLogInstaller = CType(Item, EventLogInstaller)
            If Not EventLog.SourceExists(Log.Source) Then EventLog.CreateEventSource(Log.Source, Log.Log)
        ElseIf Not TypeOf Item Is ServiceProcessInstaller Then
            Item.Install(State)
        End If
        For Each Child As Installer In Item.Installers
            Child.Context = Item.Context
            Install(Child, State)
        Next
        Raise(Item, "OnAfterInstall", State)
    End Sub

    ''' <summary>Children go in reverse order; a service is stopped before it is removed.</summary>
    Private Sub Uninstall(Item As Installer, State As IDictionary)
        Raise(Item, "OnBeforeUninstall", State)
        If TypeOf Item Is ServiceInstaller Then
            Dim ServiceName As String = CType(Item, ServiceInstaller).ServiceName
            If ServiceControl("query", ServiceName).Contains("RUNNING") Then ServiceControl("stop", ServiceName)
            ServiceControl("delete", ServiceName)
        ElseIf TypeOf Item Is EventLogInstaller Then
            Dim Source As String = CType(Item, EventLogInstaller).Source
            If EventLog.SourceExists(Source) Then EventLog.DeleteEventSource(Source)
        ElseIf Not TypeOf Item Is ServiceProcessInstaller Then
            Item.Uninstall(State)
        End If
        For Each Child As Installer In Item.Installers.Cast(Of Installer)().Reverse()
            Child.Context = Item.Context
            Uninstall(Child, State)
        Next
        Raise(Item, "OnAfterUninstall", State)
    End Sub

    ''' <summary>Calls the installer's protected On... method, which raises its event.</summary>
    Private Sub Raise(Item As Installer, MethodName As String, State As IDictionary)
        Item.GetType().GetMethod(MethodName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Item, {State})
    End Sub

    Private Function ServiceControl(ParamArray Arguments As String()) As String
        Dim Info As New ProcessStartInfo("sc.exe", String.Join(" ", Arguments.Select(Function(Argument) If(Argument.EndsWith("="), Argument, $"""{Argument}""")))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using Tool As Process = Process.Start(Info)
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            If Tool.ExitCode <> 0 Then Throw New InvalidOperationException(Output)
            Return Output
        End Using
    End Function

End Module
