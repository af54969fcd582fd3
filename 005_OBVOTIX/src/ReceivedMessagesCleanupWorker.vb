Imports System.ComponentModel
Imports OBVOTIX.Galque

Public Class ReceivedMessagesCleanupWorker
    Inherits System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Shared, so one lock object serves every instance, and all workers serialize their tracker
    ''' access through it.
    ''' </summary>
    Private Shared ReadOnly Property SyncLockObj As New Object()
    ''' <summary>
    ''' The tracker is created per instance in the constructor and is only reached through methods
    ''' that hold SyncLockObj.
    ''' </summary>
    Private ReceivedMessagesTracker As ReceivedMessagesTracker
    Public Sub New()
        ' Set WorkerSupportsCancellation to true to allow cancellation
        WorkerSupportsCancellation = True
        ' Set WorkerReportsProgress to true to enable progress reporting
        WorkerReportsProgress = True
        ReceivedMessagesTracker = New ReceivedMessagesTracker()
    End Sub

    Public Sub RemoveMessageIDThreadSafe(messageID As String)
        SyncLock SyncLockObj
            ReceivedMessagesTracker.RemoveMessageID(messageID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lock is held for the whole loop, so other threads never see a batch half removed.
    ''' </summary>
    Public Sub RemoveMessageIDsThreadSafe(messageIDs As List(Of String))
        SyncLock SyncLockObj
            For Each messageID In messageIDs
                ReceivedMessagesTracker.RemoveMessageID(messageID)
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. The argument may be a single ID string or a List(Of String). Any
    ''' other type, or Nothing, leaves the list empty and removes nothing.
    ''' </summary>
    Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
        Dim MessageIDsToRemove As New List(Of String)
        If e.Argument IsNot Nothing Then

            Select Case True
                Case TypeOf e.Argument Is String
                    MessageIDsToRemove.Add(CStr(e.Argument))
                Case TypeOf e.Argument Is List(Of String)
                    ' AddRange copies the caller's items here, so later changes to the caller's
                    ' list don't affect this removal.
                    MessageIDsToRemove.AddRange(DirectCast(e.Argument, List(Of String)))
            End Select

            SyncLock SyncLockObj

                ' SyncLock is reentrant on the same thread, so the nested lock taken inside
                ' RemoveMessageIDsThreadSafe succeeds rather than blocking.
                RemoveMessageIDsThreadSafe(MessageIDsToRemove)
            End SyncLock
        End If
    End Sub

    Public Sub AddMessageIDThreadSafe(messageID As String)
        SyncLock SyncLockObj
            ReceivedMessagesTracker.AddMessageID(messageID)
        End SyncLock
    End Sub

    Public Sub AddMessageIDsThreadSafe(messageIDs As List(Of String))
        SyncLock SyncLockObj
            For Each messageID In messageIDs
                ReceivedMessagesTracker.AddMessageID(messageID)
            Next
        End SyncLock
    End Sub

    Public Sub ClearAllMessageIDsThreadSafe()
        SyncLock SyncLockObj
            ReceivedMessagesTracker.ClearAllMessageIDs()
        End SyncLock
    End Sub
End Class
