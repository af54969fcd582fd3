' Stand-in for the desktop program on the update service's pipe "BelviZoPipe" (the program is not
' in the repo). It speaks the pipe as OBVOTIX.IPC and DPAPI define it: each frame is a 4-byte
' little-endian length and its bytes; the service sends a 32-byte challenge that the client sends
' back protected by DPAPI (machine scope); after that every message is XML protected the same way.
'
'   PipeClient [-send TEXT] [-command NAME] [-ack yes|no] [-seconds N]
'
' -send sends TEXT as it is, then -command sends <Command name="NAME"/>; -ack answers acknowledgement
' requests (unanswered without it); every message from the service is printed as one line. Runs
' until the service closes the pipe, or for N seconds.
Imports System.IO.Pipes
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Module PipeClient

    Private Pipe As NamedPipeClientStream
    Private ExitTimer As Timer

    Function Main(Args As String()) As Integer
        Dim Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Index As Integer = 0 To Args.Length - 2 Step 2
            Options(Args(Index).TrimStart("-"c)) = Args(Index + 1)
        Next
        If Options.ContainsKey("seconds") Then
            ExitTimer = New Timer(Sub() Environment.Exit(0), Nothing, CInt(Options("seconds")) * 1000, Timeout.Infinite)
        End If

        Pipe = New NamedPipeClientStream(".", "BelviZoPipe", PipeDirection.InOut)
        Pipe.Connect(15000)
        Dim Challenge As Byte() = ReadFrame()
        WriteFrame(ProtectedData.Protect(Challenge, Nothing, DataProtectionScope.LocalMachine))
        Console.WriteLine("Connected")

        If Options.ContainsKey("send") Then Send(Options("send"))
        If Options.ContainsKey("command") Then Send($"<Command name=""{Options("command")}"" />")

        Do
            Dim Frame As Byte() = ReadFrame()
            If Frame Is Nothing Then Exit Do
            Dim Text As String = Encoding.UTF8.GetString(ProtectedData.Unprotect(Frame, Nothing, DataProtectionScope.LocalMachine))
            Console.WriteLine(Text)
            Dim Message As XElement = XElement.Parse(Text)
            If CStr(Message.Attribute("Type")) = "AcknowledgementRequest" AndAlso Options.ContainsKey("ack") Then
                Dim Accepted As Boolean = Options("ack").Equals("yes", StringComparison.OrdinalIgnoreCase)
                Send(New XElement("Message", New XAttribute("Type", "AcknowledgementResponse"),
                                  New XElement("UniqueId", CStr(Message.Element("UniqueId"))),
                                  New XElement("Accepted", Accepted)).ToString(SaveOptions.DisableFormatting))
                Console.WriteLine($"Answered {If(Accepted, "Yes", "No")}")
            End If
        Loop
        Console.WriteLine("Disconnected")
        Return 0
    End Function

    Private Sub Send(Text As String)
        WriteFrame(ProtectedData.Protect(Encoding.UTF8.GetBytes(Text), Nothing, DataProtectionScope.LocalMachine))
    End Sub

    Private Sub WriteFrame(Data As Byte())
        Pipe.Write(BitConverter.GetBytes(Data.Length), 0, 4)
        Pipe.Write(Data, 0, Data.Length)
        Pipe.Flush()
    End Sub

    ''' <summary>The next frame's bytes, or Nothing once the service has closed the pipe.</summary>
    Private Function ReadFrame() As Byte()
        Dim Header As Byte() = ReadExactly(4)
        If Header Is Nothing Then Return Nothing
        Return ReadExactly(BitConverter.ToInt32(Header, 0))
    End Function

    Private Function ReadExactly(Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Offset As Integer = 0
        While Offset < Count
            Dim Read As Integer
            Try
                Read = Pipe.Read(Buffer, Offset, Count - Offset)
            Catch ex As IO.IOException
                Return Nothing
            End Try
            If Read = 0 Then Return Nothing
            Offset += Read
        End While
        Return Buffer
    End Function

End Module
