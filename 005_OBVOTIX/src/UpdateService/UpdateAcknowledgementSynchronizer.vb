' Coordinates one update-confirmation prompt across processes that share a single state file.
' RequestUserAcknowledgement reloads the shared state and then takes one of three paths: it reuses
' a recent answer, it makes this caller the one that marks a prompt pending and sends the question
' through the pipe server given to SetPipeServer, or it polls the file until the pending flag
' clears. Every read and change of the shared instance happens under one shared lock, but the
' prompt itself and the polling wait run outside it. CleanupExpiredProcesses resets the process
' list and the pending flag once the last answer has expired.
Namespace UpdateService
    ''' <summary>
    ''' One shared instance per process, persisted to updack_sync.xml and loaded again from it
    ''' before each request and cleanup, so that every process sees the last answer, its time and
    ''' whether a prompt is pending. An answer counts for 15 minutes.
    ''' </summary>
    Public Class UpdateAcknowledgementSynchronizer
        Inherits XmlSerializableBase

        Private Const SynchronizerFilename As String = "updack_sync.xml"
        Private Const AcknowledgementValidityMinutes As Integer = 15

        Public Property LastAcknowledgementTime As DateTime?
        Public Property LastUserResponse As Boolean
        Public Property LastRequestMessageId As String
        Public Property IsAcknowledgementInProgress As Boolean
        Public Property ActiveProcessIds As List(Of String) = New List(Of String)

        ''' <summary>
        ''' Monitor locks are re-entrant, so methods that already hold this lock can still call
        ''' Instance and IsAcknowledgementRequired, which lock it again.
        ''' </summary>
        Private Shared SyncLockInstance As New Object
        Private Shared UpdateAcknowledgementSynchronizerInstance As UpdateAcknowledgementSynchronizer
        Private Shared PipeServer As UpdateServicePipeServer

        Private Shared ReadOnly Property SyncLockObject As Object
            Get
                Return SyncLockInstance
            End Get
        End Property
        ''' <summary>
        ''' The instance is loaded lazily on first access. It stays the same object until
        ''' RequestUserAcknowledgement or CleanupExpiredProcesses replaces it with a fresh load.
        ''' </summary>
        Public Shared ReadOnly Property Instance As UpdateAcknowledgementSynchronizer
            Get
                SyncLock SyncLockObject
                    If UpdateAcknowledgementSynchronizerInstance Is Nothing Then
                        UpdateAcknowledgementSynchronizerInstance = LoadOrCreateInstance()
                    End If
                    Return UpdateAcknowledgementSynchronizerInstance
                End SyncLock
            End Get
        End Property


        Private Sub New()
            MyBase.New(SynchronizerFilename)
        End Sub

        ''' <summary>
        ''' Lets derived types persist to a file name other than the default one.
        ''' </summary>
        Protected Sub New(fileName As String)
            MyBase.New(fileName)
        End Sub

        Public Shared Sub SetPipeServer(PipeServer As UpdateServicePipeServer)
            SyncLock SyncLockObject
                UpdateAcknowledgementSynchronizer.PipeServer = PipeServer
            End SyncLock
        End Sub

        Private Shared Function LoadOrCreateInstance() As UpdateAcknowledgementSynchronizer
            ' When ReadFromFile yields Nothing, a default instance is used instead. It has no
            ' acknowledgement time, so the first request will prompt.
            Dim Instance As UpdateAcknowledgementSynchronizer = UpdateAcknowledgementSynchronizer.ReadFromFile(Of UpdateAcknowledgementSynchronizer)(SynchronizerFilename)
            If Instance Is Nothing Then
                Instance = New UpdateAcknowledgementSynchronizer
            End If
            Return Instance
        End Function

        Public Shared Function IsAcknowledgementRequired(processId As String,
                                                         operation As String) _
                                                         As Boolean
            SyncLock SyncLockObject
                Dim Instance = UpdateAcknowledgementSynchronizer.Instance
                ' The caller is added to the in-memory list only. The list reaches the file when a
                ' later SaveState runs.
                Instance.RegisterActiveProcess(processId)

                If Not Instance.LastAcknowledgementTime.HasValue Then
                    Return True
                End If

                Dim timeSinceAcknowledgement = Now - Instance.LastAcknowledgementTime.Value
                ' If the last answer was at 10:00, a call at 10:14:59 gives 14.98 minutes and
                ' reuses that answer, while a call at 10:15 gives 15 minutes and requires a new
                ' prompt.
                If timeSinceAcknowledgement.TotalMinutes >= UpdateAcknowledgementSynchronizer.AcknowledgementValidityMinutes Then
                    Return True
                End If

                Return False
            End SyncLock
        End Function

        Public Shared Function RequestUserAcknowledgement(processId As String,
                                                          operation As String,
                                                          galProgram As String,
                                                          version As String) _
                                                          As Boolean
            Dim Instance As UpdateAcknowledgementSynchronizer
            Dim MustWait As Boolean

            SyncLock SyncLockObject
                ' Loaded again, so answers and pending prompts saved by other processes count.
                UpdateAcknowledgementSynchronizerInstance = LoadOrCreateInstance()
                Instance = UpdateAcknowledgementSynchronizer.Instance

                If Not IsAcknowledgementRequired(processId, operation) Then
                    Return Instance.LastUserResponse
                End If

                ' Another caller already owns the prompt, so this one waits for that caller's
                ' answer instead of asking again.
                If Instance.IsAcknowledgementInProgress Then
                    GoTo WaitForAck
                End If

                ' The flag is saved before prompting so that other processes that reload the file
                ' see a pending prompt and wait.
                Instance.IsAcknowledgementInProgress = True
                Instance.SaveState()
                ' Jumping out of the SyncLock releases the lock, so the possibly long prompt runs
                ' unlocked.
                GoTo ShowPrompt
            End SyncLock

WaitForAck:
            SyncLock SyncLockObject
                ' A pending prompt with no earlier answer time makes this caller prompt as well. A
                ' pending prompt with an earlier time makes it wait. If the flag is clear, control
                ' falls through to ShowPrompt.
                If Instance.IsAcknowledgementInProgress AndAlso
                   Not Instance.LastAcknowledgementTime.HasValue Then
                    GoTo ShowPrompt

                ElseIf Instance.IsAcknowledgementInProgress Then
                    MustWait = True

                End If
            End SyncLock
            ' The wait runs unlocked, so the prompting caller can store its answer.
            If MustWait Then Return WaitForAcknowledgementResponse(processId)

ShowPrompt:
            Try
                Dim userResponse = ShowAcknowledgementRequest(operation, galProgram, version)

                SyncLock SyncLockObject
                    ' Stamping the time here starts the 15-minute window that every process then
                    ' reuses.
                    Instance.LastAcknowledgementTime = Now
                    Instance.LastUserResponse = userResponse
                    Instance.IsAcknowledgementInProgress = False
                    Instance.SaveState()
                End SyncLock

                Return userResponse

            Catch ex As Exception
                ' On failure the flag is cleared so that waiters stop polling. No time is
                ' recorded, so the next request asks again.
                SyncLock SyncLockObject
                    Instance.IsAcknowledgementInProgress = False
                    Instance.SaveState()
                End SyncLock
                Return False
            End Try
        End Function

        Private Shared Function WaitForAcknowledgementResponse(processId As String) As Boolean
            Dim Instance As UpdateAcknowledgementSynchronizer
            Dim waitedMilliseconds = 0

            ' Polls once a second, 180 times, for about three minutes in all, and returns False if
            ' no answer arrives.
            While waitedMilliseconds < 180000
                Threading.Thread.Sleep(1000)
                waitedMilliseconds += 1000

                SyncLock SyncLockObject
                    ' Each poll reads a fresh copy from the file without replacing the shared
                    ' instance.
                    Instance = UpdateAcknowledgementSynchronizer.LoadOrCreateInstance()
                    If Not Instance.IsAcknowledgementInProgress Then
                        Return Instance.LastUserResponse
                    End If
                End SyncLock
            End While

            Return False
        End Function

        Private Shared Function ShowAcknowledgementRequest(operation As String,
                                                           galProgram As String,
                                                           version As String) _
                                                           As Boolean
            ' The pipe reference is copied under the lock and then used unlocked, so a concurrent
            ' SetPipeServer does not block the prompt.
            Dim Pipe As UpdateServicePipeServer
            SyncLock SyncLockObject
                Pipe = UpdateAcknowledgementSynchronizer.PipeServer
            End SyncLock

            ' With no pipe or no connected client, nobody can be asked, and the result is a
            ' refusal.
            If Pipe Is Nothing OrElse Not Pipe.IsClientConnected Then
                Return False
            End If

            Try
                Dim message = String.Format("Fabrikam Software Inc. would like to {0} {1} to version {2}. Do you want to proceed?",
                                            operation.ToLower(), galProgram, version)
                ' Blocks until the asynchronous request completes. Any exception from building or
                ' sending the request becomes False.
                Return Pipe.SendAcknowledgementRequestAsync(message).GetAwaiter().GetResult()

            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Sub CleanupExpiredProcesses()
            SyncLock SyncLockObject
                UpdateAcknowledgementSynchronizerInstance = LoadOrCreateInstance()
                Dim Instance = UpdateAcknowledgementSynchronizer.Instance

                ' State that has never been answered is left untouched, including a pending flag.
                If Instance.LastAcknowledgementTime.HasValue Then
                    Dim timeSinceAcknowledgement = Now - Instance.LastAcknowledgementTime.Value
                    If timeSinceAcknowledgement.TotalMinutes >= UpdateAcknowledgementSynchronizer.AcknowledgementValidityMinutes Then
                        Instance.ActiveProcessIds.Clear()
                        Instance.IsAcknowledgementInProgress = False
                        Instance.SaveState()
                    End If
                End If
            End SyncLock
        End Sub

        Public Sub RegisterActiveProcess(processId As String)
            ' Keeps each process id at most once, however often the same process asks.
            If Not ActiveProcessIds.Contains(processId) Then
                ActiveProcessIds.Add(processId)
            End If
        End Sub

        Public Sub UnregisterActiveProcess(processId As String)
            ' An id that is not in the list has no effect. Nothing is saved here.
            ActiveProcessIds.Remove(processId)
        End Sub

        Public Sub SaveState()
            WriteToFile()
        End Sub

        ''' <summary>
        ''' Applies the same 15-minute rule as IsAcknowledgementRequired, inverted. With no answer
        ''' time recorded, it returns False.
        ''' </summary>
        Public Function IsLastAcknowledgementValid() As Boolean
            If Not LastAcknowledgementTime.HasValue Then Return False

            Dim timeSinceAcknowledgement = Now - LastAcknowledgementTime.Value
            Return timeSinceAcknowledgement.TotalMinutes < AcknowledgementValidityMinutes
        End Function
    End Class
End Namespace
