Imports System.IO
Imports System.IO.Pipes
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports OBVOTIXEncryption

Namespace IPC

    ''' <summary>
    ''' The server end of one named-pipe connection. Every message on the pipe is a frame: its
    ''' length as a 4-byte little-endian integer, then its bytes. A client proves it runs on this
    ''' machine: the server sends 32 random bytes, the client answers with them protected by DPAPI
    ''' (machine scope), and the server must recover the same bytes within ConnectTimeout.
    ''' </summary>
    Public Class SecureServerPipe
        Implements IDisposable

        ''' <summary>
        ''' The answer must decrypt to exactly these bytes, so its length must match as well.
        ''' </summary>
        Private Const ChallengeLength As Integer = 32
        ''' <summary>
        ''' A header above 16 MiB, or a negative one, is rejected before any buffer is allocated for
        ''' it.
        ''' </summary>
        Private Const MaxFrameLength As Integer = 16 * 1024 * 1024

        Private ReadOnly Options As PipeChannelOptions
        Private ReadOnly Pipe As NamedPipeServerStream

        Public Sub New(Options As PipeChannelOptions)
            Me.Options = Options
            ' Byte mode is used because frames are marked by their length header, not by pipe
            ' messages.
            Pipe = New NamedPipeServerStream(Options.PipeName, PipeDirection.InOut, Options.MaxServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return Pipe.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' A cancel closes the pipe, so a wait that the platform does not cancel ends as well.
        ''' </summary>
        Public Async Function WaitForConnectionAsync(CancellationToken As CancellationToken) As Task
            ' The Using removes the registration once the wait ends. A later cancel of the same
            ' token therefore cannot close a pipe that is already connected.
            Using CancellationToken.Register(Sub() Pipe.Dispose())
                Try
                    Await Pipe.WaitForConnectionAsync(CancellationToken).ConfigureAwait(False)
                Catch ex As Exception When CancellationToken.IsCancellationRequested AndAlso Not TypeOf ex Is OperationCanceledException
                    Throw New OperationCanceledException(CancellationToken)
                End Try
            End Using
        End Function

        Public Async Function AuthenticateAsync(CancellationToken As CancellationToken) As Task
            Dim Challenge(ChallengeLength - 1) As Byte
            Using Random As RandomNumberGenerator = RandomNumberGenerator.Create()
                Random.GetBytes(Challenge)
            End Using
            ' The linked source cancels when the caller's token does, or when ConnectTimeout
            ' elapses, whichever comes first.
            Using Timeout As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(CancellationToken)
                Timeout.CancelAfter(Options.ConnectTimeout)
                Dim Answer As Byte()
                Try
                    Await SendMessageAsync(Challenge, Timeout.Token).ConfigureAwait(False)
                    Answer = Await ReadMessageByteAsync(Timeout.Token).ConfigureAwait(False)
                Catch ex As OperationCanceledException When Not CancellationToken.IsCancellationRequested
                    Throw New PipeAuthenticationFailedException("The pipe client did not answer the challenge in time.")
                End Try
                Dim Recovered As Byte() = Nothing
                Try
                    ' A Nothing answer means the client closed the pipe. A CryptographicException
                    ' leaves Recovered as Nothing. Both cases fail the check below.
                    If Answer IsNot Nothing Then Recovered = DPAPI.DPAPIDecrypt(Answer, Nothing, DataProtectionScope.LocalMachine)
                Catch ex As CryptographicException
                End Try
                If Recovered Is Nothing OrElse Not Recovered.SequenceEqual(Challenge) Then
                    Throw New PipeAuthenticationFailedException("The pipe client failed the challenge.")
                End If
            End Using
        End Function

        ''' <summary>
        ''' The next frame's bytes, or Nothing when the client has closed the pipe.
        ''' </summary>
        Public Async Function ReadMessageByteAsync(CancellationToken As CancellationToken) As Task(Of Byte())
            Dim Header As Byte() = Await ReadExactlyAsync(4, CancellationToken).ConfigureAwait(False)
            If Header Is Nothing Then Return Nothing
            ' BitConverter uses the same byte order that SendMessageAsync uses to write the
            ' header.
            Dim Length As Integer = BitConverter.ToInt32(Header, 0)
            If Length < 0 OrElse Length > MaxFrameLength Then Throw New InvalidDataException($"Bad frame length {Length}.")
            ' A length of 0 gives an empty array, not Nothing: Buffer(-1) has no elements, so the
            ' loop never runs.
            Return Await ReadExactlyAsync(Length, CancellationToken).ConfigureAwait(False)
        End Function

        Private Async Function ReadExactlyAsync(Count As Integer, CancellationToken As CancellationToken) As Task(Of Byte())
            Dim Buffer(Count - 1) As Byte
            Dim Offset As Integer = 0
            While Offset < Count
                Dim Read As Integer = Await Pipe.ReadAsync(Buffer, Offset, Count - Offset, CancellationToken).ConfigureAwait(False)
                ' End of stream means the client closed the pipe. A partly read header or frame
                ' also returns Nothing, and its bytes are dropped.
                If Read = 0 Then Return Nothing
                Offset += Read
            End While
            Return Buffer
        End Function

        Public Async Function SendMessageAsync(Data As Byte(), CancellationToken As CancellationToken) As Task
            ' The frame has Data.Length + 4 bytes. For example, 5 data bytes make a 9-byte frame:
            ' the length at 0–3 and the data at 4–8.
            Dim Frame(3 + Data.Length) As Byte
            BitConverter.GetBytes(Data.Length).CopyTo(Frame, 0)
            Data.CopyTo(Frame, 4)
            Await Pipe.WriteAsync(Frame, 0, Frame.Length, CancellationToken).ConfigureAwait(False)
            ' The flush pushes the whole frame out before the caller waits for a reply.
            Await Pipe.FlushAsync(CancellationToken).ConfigureAwait(False)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Pipe.Dispose()
        End Sub

    End Class

End Namespace
