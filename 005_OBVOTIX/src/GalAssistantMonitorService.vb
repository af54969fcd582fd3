' Keeps a separate assistant process running by polling it on a background thread and restarting
' it when it is down. StartMonitoring starts the loop in OnDoWork. Each pass checks the process,
' restarts it if needed, reports the outcome through ReportProgress and the event log, then
' sleeps. StopMonitoring or CancelAsync ends the loop. The wait after failed restarts grows with
' the count of failures in a row via GetDelayBasedOnAttempts, and one successful restart resets
' it.
Imports System.ComponentModel
Imports System.Threading
Imports OBVOTIX.EventLog

Public Class GalAssistantMonitorService
    Inherits BackgroundWorker

    Private OBVOTIXEventLog As OBVOTIXEventLogger
    Private CancellationTokenSource As CancellationTokenSource

    Public Property CheckInterval As Integer = 60000
    ''' <summary>
    ''' Hides the base property with a constant True. The constructor is what turns the base flags
    ''' on, which ReportProgress and CancelAsync need.
    ''' </summary>
    Public ReadOnly Property WorkerReportsProgress As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property WorkerSupportsCancellation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New()
        MyBase.WorkerReportsProgress = True
        MyBase.WorkerSupportsCancellation = True
        OBVOTIXEventLog = New OBVOTIXEventLogger(ServiceLogs.UpdateService, False)
    End Sub

    Public Sub StartMonitoring()

        ' While the worker is busy the call does nothing, so the running loop keeps the token
        ' source it is watching.
        If Not IsBusy Then

            CancellationTokenSource = New CancellationTokenSource()
            MyBase.RunWorkerAsync()

        End If

    End Sub

    Public Sub StopMonitoring()

        ' This only signals. The loop sees it at its next condition check, after the current sleep
        ' ends, so stopping can take a full interval or backoff delay.
        If CancellationTokenSource IsNot Nothing Then
            CancellationTokenSource.Cancel()
        End If

    End Sub

    Private Function GetDelayBasedOnAttempts(AttemptNumber As Integer) As Integer

        ' Determine the delay based on the attempt number defined lapses
        ' 0 - 2 = 1 minute
        ' 3 - 9 = 30 mins
        ' 10 - 29 = 2 hrs
        ' 30 - 39 = 8 hrs
        ' 40 - above = 12 hrs

        Dim DelayAsMilliSeconds As Integer


        ' The first True case wins, so zero or negative counts get 1 minute. Example: a tenth
        ' failure in a row gives 7,200,000 ms.
        Select Case True

            Case (AttemptNumber < 3)

                DelayAsMilliSeconds = 60000  ' 1 minute

            Case AttemptNumber >= 3 And AttemptNumber < 10

                DelayAsMilliSeconds = 1800000  ' 30 minute

            Case AttemptNumber >= 10 And AttemptNumber < 30

                DelayAsMilliSeconds = 7200000  ' 2 hrs

            Case AttemptNumber >= 30 And AttemptNumber < 40

                DelayAsMilliSeconds = 28800000   ' 8 hrs

            Case Else

                DelayAsMilliSeconds = 43200000  ' 12 hrs

        End Select

        Return DelayAsMilliSeconds

    End Function

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)

        Try

            MyBase.OnDoWork(e)

            OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker started monitoring at {Date.Now:G}")

            ' Both start at 0 and persist across passes. The streak counts failed restarts in a
            ' row and resets to 0 on a successful restart.
            Dim failureAttemptStreak As Integer
            Dim AutoRecoveryDelay As Integer

            While Not CancellationTokenSource.Token.IsCancellationRequested AndAlso Not CancellationPending

                ' Reset on each pass so that only a pass which found the process down uses the
                ' longer sleep below.
                Dim attemptedRestart = False

                Try

                    If Not ServiceAssistantUtilities.IsOBVOTIXServiceAssistantRunning() Then

                        attemptedRestart = True

                        OBVOTIXEventLog.WriteEntry("OBVOTIXServiceAssistant.exe is not running. Attempting to restart.")

                        If UpdateServiceTaskScheduling.RestartOBVOTIXServiceAssistant() Then

                            failureAttemptStreak = 0
                            AutoRecoveryDelay = 0

                            OBVOTIXEventLog.WriteEntry("Successfully restarted OBVOTIXServiceAssistant.exe")

                            ReportProgress(100, "OBVOTIXServiceAssistant.exe restarted successfully")

                        Else

                            failureAttemptStreak += 1

                            ' Get the appropriate delay time based on the current failure attempt
                            AutoRecoveryDelay = GetDelayBasedOnAttempts(failureAttemptStreak)

                            OBVOTIXEventLog.WriteEntry("Failed to restart OBVOTIXServiceAssistant.exe")

                            ReportProgress(0, "Failed to restart OBVOTIXServiceAssistant.exe")

                            ' contine to extend the check interval at the loop below

                        End If

                    Else

                        ReportProgress(50, "OBVOTIXServiceAssistant.exe is running normally")

                    End If

                Catch ex As Exception

                    OBVOTIXEventLog.WriteEntry($"Error in ServiceAssistantMonitorWorker: {ex} {ex.StackTrace}")
                    ReportProgress(0, $"Monitoring error: {ex.Message}")

                End Try

                ' Example: after a fourth failure in a row the wait is 5,000 + 1,800,000 =
                ' 1,805,000 ms. If the Catch ran after a restart attempt, the delay left from the
                ' last failure is used, or 0 after a success.
                If Not attemptedRestart Then
                    ' Normal check interval when service assistnt is running
                    Thread.Sleep(CheckInterval)
                Else
                    ' Extended sleep due to restart, give chance to let the service starting.
                    Thread.Sleep(5000 + AutoRecoveryDelay)
                End If

            End While

            OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker stopped monitoring at {Date.Now:G}")

        Catch ex As Exception

            ' A failure while logging is swallowed, so the worker still ends without an error.
            Try
                If OBVOTIXEventLog IsNot Nothing Then
                    OBVOTIXEventLog.WriteEntry($"{ex} {ex.StackTrace}")
                End If
            Catch

            End Try


        End Try

    End Sub

    Protected Overrides Sub OnRunWorkerCompleted(e As RunWorkerCompletedEventArgs)
        MyBase.OnRunWorkerCompleted(e)

        ' e.Cancelled is True only if a DoWork handler set e.Cancel, because the loop itself never
        ' sets it.
        If e.Cancelled Then
            OBVOTIXEventLog.WriteEntry("ServiceAssistantMonitorWorker was cancelled")
        ElseIf e.Error IsNot Nothing Then
            OBVOTIXEventLog.WriteEntry($"ServiceAssistantMonitorWorker completed with error: {e.Error}")
        Else
            OBVOTIXEventLog.WriteEntry("ServiceAssistantMonitorWorker completed normally")
        End If

    End Sub

End Class
