Imports System.Drawing
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>
''' Pulses the item's BackColor through shades of the animation colour on a long-running
''' background task, then restores the colour captured at construction.
''' </summary>
Public Class ToolStripItemAnimator
    ' Private member variables
    Private ReadOnly _toolStripItem As ToolStripItem
    Private ReadOnly _animationColor As Color
    Private ReadOnly OriginalBackColor As Color
    Private IsAnimatingNow As Boolean
    Private AnimationTask As Task
    Private CancellationTokenSource As CancellationTokenSource
    ''' <summary>
    ''' StateLock guards only the flag and AnimationLock guards the task and token; Start and
    ''' Stop never hold both at once.
    ''' </summary>
    Private ReadOnly AnimationLock As New Object()
    Private ReadOnly StateLock As New Object()
    Private AnimationSpeed As Integer
    Private ReadOnly _colorSteps As Integer

    ''' <summary>
    ''' Creates a new ToolStripItemAnimator for the specified item with the given animation color
    ''' </summary>
    Public Sub New(toolStripItem As ToolStripItem, animationColor As Color)

        _toolStripItem = toolStripItem
        _animationColor = animationColor
        ' Captured once here, so any BackColor set after construction is replaced by this
        ' colour on stop.
        OriginalBackColor = toolStripItem.BackColor
        IsAnimatingNow = False
        AnimationSpeed = 50
        _colorSteps = 20

    End Sub

    ''' <summary>
    ''' Indicates whether animation is currently active
    ''' </summary>
    Public ReadOnly Property IsAnimating As Boolean
        Get
            SyncLock StateLock
                Return IsAnimatingNow
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Starts the animation if it's not already running
    ''' </summary>
    Public Sub StartAnimation()
        ' The check and the set happen under one lock, so a second Start while running does
        ' nothing.
        SyncLock StateLock
            If IsAnimatingNow Then Return
            IsAnimatingNow = True
        End SyncLock

        ' Start a new animation task
        SyncLock AnimationLock

            CancellationTokenSource = New CancellationTokenSource()
            ' The token is also passed to StartNew, so cancelling before the task starts skips
            ' the loop entirely.
            AnimationTask = Task.Factory.StartNew(
            Sub() AnimationLoop(CancellationTokenSource.Token),
            CancellationTokenSource.Token,
            TaskCreationOptions.LongRunning,
            TaskScheduler.Default)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stops the animation if it's running
    ''' </summary>
    Public Sub StopAnimation()
        SyncLock StateLock
            If Not IsAnimatingNow Then Return
            IsAnimatingNow = False
        End SyncLock

        ' Signal the animation to stop and clean up the task
        SyncLock AnimationLock
            Try
                If CancellationTokenSource IsNot Nothing Then
                    CancellationTokenSource.Cancel()
                End If

                If AnimationTask IsNot Nothing Then
                    ' Bounded to 2000 ms; the loop checks the token only once per frame. Unlike
                    ' Wait, WaitAny does not throw for a task cancelled before it ran, and a task
                    ' still running after the wait cannot be disposed: it is only let go.
                    Task.WaitAny({AnimationTask}, 2000) ' Give it time to clean up gracefully
                    If AnimationTask.IsCompleted Then AnimationTask.Dispose()
                    AnimationTask = Nothing
                End If

                If CancellationTokenSource IsNot Nothing Then
                    CancellationTokenSource.Dispose()
                    CancellationTokenSource = Nothing
                End If

            Catch ex As Exception
            End Try
        End SyncLock
        ' Reset color
        RestoreOriginalColor()

    End Sub

    ''' <summary>
    ''' Sets the animation speed (time between steps in milliseconds)
    ''' </summary>
    Public Sub SetAnimationSpeed(milliseconds As Integer)
        ' Values below 10 ms are raised to 10. The loop reads this before every sleep, so a
        ' change applies from the next frame.
        AnimationSpeed = Math.Max(10, milliseconds)
    End Sub

    Public Sub Dispose()
        StopAnimation()
    End Sub

    ''' <summary>
    ''' Main animation loop that runs on a background thread
    ''' </summary>
    Private Sub AnimationLoop(cancellationToken As CancellationToken)
        Try
            Dim animatingIn = True
            Dim animationStep = 0

            While Not cancellationToken.IsCancellationRequested
                ' Calculate the color for this step
                Dim stepColor = CalculateColorStep(animationStep, _colorSteps)

                ' Update UI on the main thread
                UpdateItemColor(stepColor)

                ' Determine next animation step and direction
                If animatingIn Then
                    ' With 20 steps the frames run 0..19, 19 again, 18..1, then 0. That is 39
                    ' frames per pulse, about 1.95 s at 50 ms plus UI time.
                    animationStep += 1
                    If animationStep >= _colorSteps Then
                        animatingIn = False
                        animationStep = _colorSteps - 1
                    End If
                Else
                    animationStep -= 1
                    If animationStep <= 0 Then
                        animatingIn = True
                        animationStep = 0
                    End If
                End If

                ' Wait before next frame
                Thread.Sleep(AnimationSpeed)
            End While
        Catch ex As OperationCanceledException
            ' Task was canceled
        Catch ex As Exception
        Finally
            SyncLock StateLock
                ' Runs however the loop ends, so IsAnimating reads False once the task exits.
                IsAnimatingNow = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Calculates intermediate color based on animation progress
    ''' </summary>
    Private Function CalculateColorStep(AnimationStep As Integer, MaxSteps As Integer) As Color
        Try
            ' Simple opacity change by adjusting brightness
            Dim minOpacity = 0.6
            ' Progress peaks at 19/20, so brightness spans 60% to 88.5%; a channel of 200 goes
            ' from 120 to 177.
            Dim maxOpacity = 0.9

            ' Calculate progress as a value between 0 and 1
            Dim progress = CDbl(AnimationStep) / CDbl(MaxSteps)

            ' Calculate current opacity value
            Dim currentOpacity = minOpacity + (progress * (maxOpacity - minOpacity))

            ' Apply opacity to the animation color by adjusting its RGB values
            Dim r = CInt(Math.Min(255, Math.Max(0, _animationColor.R * currentOpacity)))
            Dim g = CInt(Math.Min(255, Math.Max(0, _animationColor.G * currentOpacity)))
            Dim b = CInt(Math.Min(255, Math.Max(0, _animationColor.B * currentOpacity)))

            ' Alpha is kept, and scaling only RGB darkens the colour toward black rather than
            ' adding transparency.
            Return Color.FromArgb(_animationColor.A, r, g, b)
        Catch ex As Exception
            Return _animationColor
        End Try
    End Function

    ''' <summary>
    ''' Updates the ToolStripItem's color in a thread-safe manner
    ''' </summary>
    Private Sub UpdateItemColor(color As Color)
        Try
            ' Ensure UI updates happen on the main thread
            If _toolStripItem.Owner IsNot Nothing AndAlso _toolStripItem.Owner.InvokeRequired Then
                ' Invoke is synchronous, so the loop waits for the UI thread to apply each
                ' frame before sleeping.
                _toolStripItem.Owner.Invoke(New Action(Of Color)(AddressOf UpdateItemColorDirect), color)
            Else
                ' Reached when the item has no Owner or the caller is already on the UI
                ' thread.
                UpdateItemColorDirect(color)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateItemColorDirect(color As Color)
        Try
            _toolStripItem.BackColor = color
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Restores the ToolStripItem's original color
    ''' </summary>
    Private Sub RestoreOriginalColor()
        Try
            If _toolStripItem.Owner IsNot Nothing AndAlso _toolStripItem.Owner.InvokeRequired Then
                _toolStripItem.Owner.Invoke(New Action(AddressOf RestoreOriginalColorDirect))
            Else
                RestoreOriginalColorDirect()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RestoreOriginalColorDirect()
        Try
            _toolStripItem.BackColor = OriginalBackColor
        Catch ex As Exception
        End Try
    End Sub
End Class
