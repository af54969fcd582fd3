' Cycles a NotifyIcon through frame icons on a background task, then restores a resting icon when
' stopped. A BusyAnimating flag guarded by BusyLock links the two public calls. RunAnimation sets
' the flag and starts the task, and the task loops while the flag stays set. StopAnimation clears
' the flag, waits for the task to end, then shows StaticIcon.
Imports System.ComponentModel
Imports System.Threading.Tasks
Imports System.Drawing
Imports System.Threading

Public Class TrayIconAnimator
    Private ReadOnly MainTrayIcon As NotifyIcon
    Private ReadOnly StaticIcon As Icon
    Private ReadOnly AnimationFrames As Icon()

    ''' <summary>
    ''' Read and written only through IsAnimating, SetBusy and SetNotBusy under BusyLock.
    ''' </summary>
    Private BusyAnimating As Boolean
    Private AnimationTask As Task
    Private ReadOnly LockObject As New Object
    Private ReadOnly BusyLock As New Object

    Public Sub New(trayIcon As NotifyIcon, restStateIcon As Icon, ParamArray animationFrames As Icon())

        MainTrayIcon = trayIcon
        StaticIcon = restStateIcon
        Me.AnimationFrames = animationFrames

    End Sub

    Public Sub RunAnimation()

        SyncLock LockObject
            If Not SetBusy() Then Exit Sub
        End SyncLock

        AnimationTask = Task.Factory.StartNew(Sub()
                                                  ' The flag is checked only between full passes, so
                                                  ' after a stop the task finishes its current pass;
                                                  ' with 3 frames that can take up to 600 ms.
                                                  Do While IsAnimating()
                                                      For Each AnimationFrame In AnimationFrames
                                                          MainTrayIcon.Icon = AnimationFrame
                                                          Thread.Sleep(200)
                                                      Next
                                                  Loop
                                              End Sub, TaskCreationOptions.LongRunning)
    End Sub

    Public Sub StopAnimation()

        SyncLock Me
            If Not SetNotBusy() Then Exit Sub

        End SyncLock

        ' Waiting first keeps a late frame from replacing StaticIcon.
        If Not AnimationTask Is Nothing Then

            AnimationTask.Wait()
            AnimationTask.Dispose()
            AnimationTask = Nothing

        End If

        MainTrayIcon.Icon = StaticIcon

    End Sub

    Private Function IsAnimating() As Boolean
        SyncLock BusyLock
            Return BusyAnimating
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns True only when the flag goes from False to True, so repeat starts launch no extra
    ''' task.
    ''' </summary>
    Private Function SetBusy() As Boolean
        SyncLock BusyLock
            If BusyAnimating Then
                Return False
            Else

                BusyAnimating = True

                Return True
            End If
        End SyncLock
    End Function

    Private Function SetNotBusy() As Boolean
        SyncLock BusyLock
            If Not BusyAnimating Then
                Return False
            Else
                BusyAnimating = False
                Return True
            End If
        End SyncLock
    End Function

End Class
