Imports System.IO
Imports System.Xml.Linq
Imports OBVOTIX.Services.Core

Namespace UpdateService
''' <summary>
''' Provides synchronization mechanisms to prevent duplicate update notifications
''' from being shown to users when the MainForm and NotificationForm are running
''' in separate processes.
''' </summary>
Public Class NotificationSynchronizer
    ''' <summary>
    ''' Represents the different types of notifications that can be suppressed
    ''' </summary>
    Public Enum NotificationType
        ''' <summary>
        ''' Pre-update notification (before update is downloaded)
        ''' </summary>
        BeforeUpdate
        ''' <summary>
        ''' Post-update notification (after update is downloaded)
        ''' </summary>
        AfterUpdate
    End Enum

    ''' <summary>
    ''' The tracking and lock files both sit in the common XML directory, so every process using
    ''' this class reads and writes the same record of shown notifications.
    ''' </summary>
    Private Const NotificationTrackingFilename As String = "notification_tracking.xml"
    Private Const NotificationLockFilename As String = "notification.lock"
    ''' <summary>
    ''' AcquireFileLock retries every 100 ms until this much time has passed, so about 50 attempts
    ''' before it gives up.
    ''' </summary>
    Private Const LockTimeoutMilliseconds As Integer = 5000
    Private Shared ReadOnly Property NotificationTrackingFilePath As String
        Get
            Return Path.Combine(WorkingDirectory.CommonXmlFilesDirectory, NotificationTrackingFilename)
        End Get
    End Property

    Private Shared ReadOnly Property NotificationLockFilePath As String
        Get
            Return Path.Combine(WorkingDirectory.CommonXmlFilesDirectory, NotificationLockFilename)
        End Get
    End Property

    Private Shared PropertyVarSyncLock As Object
    ''' <summary>
    ''' Guards watcher setup inside one process only; coordination between processes goes through
    ''' the lock file.
    ''' </summary>
    Private Shared ReadOnly Property SyncLockObject() As Object
        Get
            If PropertyVarSyncLock Is Nothing Then
                PropertyVarSyncLock = New Object
            End If
            Return PropertyVarSyncLock
        End Get
    End Property
    ''' <summary>
    ''' Determines if a notification should be shown.
    ''' </summary>
    ''' <param name="ProgramName">Name of the program.</param>
    ''' <param name="NotificationType">Type of notification.</param>
    ''' <param name="UpdateId">Optional update ID.</param>
    ''' <returns>True if the notification should be shown; False otherwise.</returns>
    Public Shared Function ShouldShowNotification(ByVal ProgramName As String, ByVal NotificationType As NotificationType, ByVal UpdateId As String) As Boolean
        ' The result starts as False, so a lock timeout or any exception suppresses the
        ' notification instead of risking a second showing.
        Dim IsLockAcquired As Boolean = False
        Dim NotificationKey As String
        Dim ShowNotification As Boolean = False
        Try
            NotificationKey = GenerateNotificationKey(ProgramName, NotificationType, UpdateId)
            IsLockAcquired = AcquireFileLock()
            If IsLockAcquired Then
                InitializeFileWatcherIfNeeded()
                EnsureTrackingFileExists()
                ' The check and the mark happen while the lock file is held, so when two processes
                ' ask for the same key at once only the first gets True.
                If Not HasNotificationBeenShown(NotificationKey) Then
                    MarkNotificationAsShown(NotificationKey)
                    ShowNotification = True
                End If
            End If
        Catch ex As Exception
            ' Log errors if necessary
        Finally
            ' Only release when acquired; otherwise this would delete a lock file another process
            ' is holding.
            If IsLockAcquired Then
                ReleaseFileLock()
            End If
        End Try
        Return ShowNotification
    End Function

    ''' <summary>
    ''' Cleans up expired notifications from the tracking file.
    ''' </summary>
    Public Shared Sub CleanupExpiredNotifications()
        Dim IsLockAcquired As Boolean = False
        Dim TrackingDoc As XDocument
        Dim ExpiredNotifications As IEnumerable(Of XElement)
        Dim CutoffTime As DateTime
        Try
            ' Acquire file lock
            IsLockAcquired = AcquireFileLock()

            If IsLockAcquired Then
                ' Ensure the tracking file exists
                EnsureTrackingFileExists()

                ' Parse the tracking file
                TrackingDoc = XDocument.Load(NotificationTrackingFilePath)

                ' Determine cutoff time (24 hours ago)
                CutoffTime = Now.AddHours(-24)

                ' Find expired notifications
                ExpiredNotifications = TrackingDoc.Root.Elements("Notification").Where(
                Function(e)
                    ' Entries older than 24 hours, with no timestamp, or with a timestamp TryParse
                    ' rejects all count as expired; comparison is against local Now, matching the
                    ' local time MarkNotificationAsShown writes.
                    Dim TimestampString As String = e.Attribute("timestamp")?.Value
                    If String.IsNullOrEmpty(TimestampString) Then
                        Return True ' Consider notifications without timestamps as expired
                    End If

                    Dim NotificationTimestamp As DateTime
                    If DateTime.TryParse(TimestampString, NotificationTimestamp) Then
                        Return NotificationTimestamp < CutoffTime
                    Else
                        Return True ' Consider unparseable timestamps as expired
                    End If
                End Function
            )

                ' Remove expired notifications
                For Each expiredNotification In ExpiredNotifications.ToList()
                    ' Removal runs over a ToList snapshot because removing elements while the lazy
                    ' Where query is still walking the same parent would disturb that enumeration.
                    expiredNotification.Remove()
                Next

                ' Save the updated tracking file
                TrackingDoc.Save(NotificationTrackingFilePath)
            End If
        Catch ex As Exception
            ' Log errors if necessary
        Finally
            ' Release file lock
            If IsLockAcquired Then
                ReleaseFileLock()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs at most once per process; the flag is read and set inside SyncLock so concurrent
    ''' threads cannot create two watchers.
    ''' </summary>
    Private Shared Sub InitializeFileWatcherIfNeeded()
        SyncLock SyncLockObject
            If Not PropertyVarIsWatcherInitialized Then
                PropertyVarFileWatcher = New FileSystemWatcher(WorkingDirectory.CommonXmlFilesDirectory, NotificationTrackingFilename)
                PropertyVarFileWatcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.Size
                PropertyVarFileWatcher.EnableRaisingEvents = True
                PropertyVarIsWatcherInitialized = True
            End If
        End SyncLock
    End Sub

    Private Shared PropertyVarFileWatcher As FileSystemWatcher
    Private Shared PropertyVarIsWatcherInitialized As Boolean = False
    ''' <summary>
    ''' Generates a unique key for the notification.
    ''' </summary>
    ''' <param name="ProgramName">Name of the program.</param>
    ''' <param name="NotificationType">Type of notification.</param>
    ''' <param name="UpdateId">Optional update ID.</param>
    ''' <returns>A string key representing the notification.</returns>
    Private Shared Function GenerateNotificationKey(ByVal ProgramName As String, ByVal NotificationType As NotificationType, ByVal UpdateId As String) As String
        ' Example: "MyApp", AfterUpdate, "42" gives "MyApp_AfterUpdate_42"; the enum formats as
        ' its name, and a Nothing UpdateId leaves a trailing underscore, "MyApp_AfterUpdate_".
        Return String.Format("{0}_{1}_{2}", ProgramName, NotificationType, UpdateId)
    End Function
    ''' <summary>
    ''' Attempts to acquire a file lock to ensure thread-safe operations.
    ''' </summary>
    ''' <returns>True if the lock was acquired; False otherwise.</returns>
    Private Shared Function AcquireFileLock() As Boolean
        Dim LockFileStream As FileStream = Nothing
        Dim StartTime As DateTime = Now

        ' Loop until the lock is acquired or the timeout is reached
        Do While Now.Subtract(StartTime).TotalMilliseconds < LockTimeoutMilliseconds
            Try
                ' The lock is held while the lock file exists. An IOException here means another
                ' process holds it, which leads to a 100 ms sleep and a retry; any other exception
                ' ends the attempt with False.
                LockFileStream = New FileStream(NotificationLockFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using StreamWriter As New StreamWriter(LockFileStream)
                    StreamWriter.WriteLine(String.Format("Locked by process {0} at {1}", System.Diagnostics.Process.GetCurrentProcess().Id, Now))
                End Using
                Return True ' Lock acquired
            Catch ex As IOException
                ' Lock already acquired by another process; wait and retry
                Threading.Thread.Sleep(100)
            Catch ex As Exception
                ' Handle other exceptions if necessary
                Exit Do
            Finally
                If LockFileStream IsNot Nothing Then
                    LockFileStream.Dispose()
                End If
            End Try
        Loop
        Return False ' Lock not acquired
    End Function
    ''' <summary>
    ''' Releases the file lock by deleting the lock file.
    ''' </summary>
    Private Shared Sub ReleaseFileLock()
        Try
            ' Best effort: a failed delete is swallowed and the caller is not told.
            If File.Exists(NotificationLockFilePath) Then
                File.Delete(NotificationLockFilePath)
            End If
        Catch ex As Exception
            ' Log error if necessary
        End Try
    End Sub
    ''' <summary>
    ''' Ensures that the notification tracking file exists.
    ''' </summary>
    Private Shared Sub EnsureTrackingFileExists()
        Try
            ' A new file gets an empty NotificationTracking root so later loads can use Root
            ' without a null check.
            If Not File.Exists(NotificationTrackingFilePath) Then
                Dim RootElement As New XElement("NotificationTracking")
                RootElement.Save(NotificationTrackingFilePath)
            End If
        Catch ex As Exception
            ' Log error if necessary
        End Try
    End Sub

    ''' <summary>
    ''' Checks if the notification has already been shown.
    ''' </summary>
    ''' <param name="NotificationKey">The key representing the notification.</param>
    ''' <returns>True if the notification has been shown; False otherwise.</returns>
    Private Shared Function HasNotificationBeenShown(ByVal NotificationKey As String) As Boolean
        Try
            ' A load or parse failure returns True, so the caller suppresses the notification
            ' instead of risking a second showing.
            Dim TrackingDoc As XDocument = XDocument.Load(NotificationTrackingFilePath)
            Dim Notification As XElement = TrackingDoc.Root.Elements("Notification").FirstOrDefault(
            Function(e) e.Attribute("key")?.Value = NotificationKey)
            Return Notification IsNot Nothing
        Catch ex As Exception
            ' Log error if necessary
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Marks the notification as shown by adding it to the tracking file.
    ''' </summary>
    ''' <param name="NotificationKey">The key representing the notification.</param>
    Private Shared Sub MarkNotificationAsShown(ByVal NotificationKey As String)
        Try
            Dim trackingDoc As XDocument = XDocument.Load(NotificationTrackingFilePath)
            Dim notificationElement As New XElement("Notification")
            notificationElement.SetAttributeValue("key", NotificationKey)
            ' CleanupExpiredNotifications parses this format back; if TryParse could no longer
            ' read it, every entry would be removed as expired on the next cleanup.
            notificationElement.SetAttributeValue("timestamp", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            notificationElement.SetAttributeValue("processId", Diagnostics.Process.GetCurrentProcess().Id)
            trackingDoc.Root.Add(notificationElement)
            trackingDoc.Save(NotificationTrackingFilePath)
        Catch ex As Exception
            ' Log error if necessary
        End Try
    End Sub
End Class
End Namespace
