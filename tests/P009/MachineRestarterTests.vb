Imports System.IO
Imports OBVOTIX.UpdateService
Imports Xunit

Namespace P009

    ''' <summary>
    ''' MachineRestarter with the shutdown.exe stand-in (stubs/Shutdown) first on PATH; the stand-in
    ''' records each call's arguments.
    ''' </summary>
    Public Class MachineRestarterTests
        Implements IDisposable

        ''' <summary>
        ''' Read when the instance is built, so Dispose can put PATH back even after a test has
        ''' replaced it.
        ''' </summary>
        Private ReadOnly SavedPath As String = Environment.GetEnvironmentVariable("PATH")
        ''' <summary>
        ''' A per-instance file where the shutdown tool writes each call's arguments, one line per
        ''' call; Dispose also removes the ".pending" file beside it.
        ''' </summary>
        Private ReadOnly Record As String = Path.Combine(Path.GetTempPath(), $"shutdown-{Guid.NewGuid():N}.txt")
        Private ReadOnly Events As New List(Of String)

        Public Sub New()
            Dim Stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Shutdown"))
            ' PATH and SHUTDOWN_RECORD are set on the test process itself, so the restarter's
            ' child processes inherit them.
            Environment.SetEnvironmentVariable("PATH", Stubs & Path.PathSeparator & SavedPath)
            Environment.SetEnvironmentVariable("SHUTDOWN_RECORD", Record)
        End Sub

        Private Function Restarter() As MachineRestarter
            Dim Result As New MachineRestarter()
            ' Each handler appends to Events, keeping events and log messages in the order they
            ' are raised.
            AddHandler Result.RestartInitiated, Sub(Sender, e) Events.Add("Initiated: " & e.Reason)
            AddHandler Result.RestartFailed, Sub(Sender, e) Events.Add("Failed: " & e.Exception.GetType().Name)
            AddHandler Result.LogMessage, Sub(Sender, e) Events.Add(e.Message)
            Return Result
        End Function

        <Fact>
        Public Sub RestartRunsShutdownWithItsArgumentsAndAbortCancelsIt()
            Using Machine As MachineRestarter = Restarter()
                Machine.DelaySeconds = 30
                Machine.ShutdownMessage = "Say ""hi"""
                Assert.True(Machine.Restart())
                Assert.True(Machine.AbortShutdown())
                Assert.False(Machine.AbortShutdown())
            End Using
            ' The message's double quotes come out as single ones: Say "hi" is passed as /c Say
            ' 'hi'. Both aborts run "/a", but the second returns False.
            Assert.Equal({"/r /t 30 /f /d p:4:2 /c Say 'hi'", "/a", "/a"}, File.ReadAllLines(Record))
            Assert.Equal({"Attempting restart via shutdown.exe", "Restart initiated via shutdown.exe", "Initiated: Restart started.",
                          "Shutdown abort command executed", "Shutdown abort command executed"}, Events)
        End Sub

        <Fact>
        Public Sub RestartWithoutShutdownToolRaisesFailed()
            ' With no shutdown tool on PATH, starting the process fails with Win32Exception, and
            ' no record file is ever written.
            Environment.SetEnvironmentVariable("PATH", "/nonexistent")
            Using Machine As MachineRestarter = Restarter()
                Assert.False(Machine.Restart())
                Assert.False(Machine.AbortShutdown())
            End Using
            Assert.False(File.Exists(Record))
            ' The failure event comes third, after two entries raised before it.
            Assert.Equal("Failed: Win32Exception", Events(2))
            Assert.StartsWith("Failed to abort shutdown: ", Events(3))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Environment.SetEnvironmentVariable("PATH", SavedPath)
            Environment.SetEnvironmentVariable("SHUTDOWN_RECORD", Nothing)
            ' File.Delete does not throw for a file that does not exist, so cleanup works after
            ' either test.
            File.Delete(Record)
            File.Delete(Record & ".pending")
        End Sub

    End Class

End Namespace
