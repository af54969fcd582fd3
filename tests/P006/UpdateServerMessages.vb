Imports System.IO
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' The update service's side of the update-server stand-in: messages queued with queue.sh as the
''' server's owner queues them, what the service posted (DataDir/posted), and the server stopped and
''' started again with the same certificate.
''' </summary>
Partial Public Class UpdateServerFixture

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Not Server.HasExited
        End Get
    End Property

    Public Sub StopServer()
        Server.Kill()
        Server.WaitForExit()
    End Sub

    Public Sub StartServer()
        Server = Process.Start(New ProcessStartInfo("sh", $"-c 'exec python3 ""$0"" ""$1"" >> ""$1/server.log"" 2>&1' ""{Path.Combine(RepoRoot, "stubs", "UpdateServer", "server.py")}"" ""{DataDir}""") With {.UseShellExecute = False})
        WaitUntil(AddressOf Listening, 30)
    End Sub

    ''' <summary>Queues a message for Recipient with queue.sh; returns its id.</summary>
    Public Function Queue(Recipient As String, Type As String, Optional Text As String = "") As String
        Using Queuing As Process = Process.Start(New ProcessStartInfo("sh", $"""{Path.Combine(RepoRoot, "stubs", "UpdateServer", "queue.sh")}"" {Recipient} {Type} ""{Text}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim Id As String = Queuing.StandardOutput.ReadToEnd().Trim()
            Queuing.WaitForExit()
            Return Id
        End Using
    End Function

    ''' <summary>All that was posted to the server after the id After, oldest first.</summary>
    Public Function Posted(Optional After As String = "") As List(Of XElement)
        Dim Folder As String = Path.Combine(DataDir, "posted")
        If Not Directory.Exists(Folder) Then Return New List(Of XElement)
        Return Directory.GetFiles(Folder, "*.xml").Where(Function(F) String.CompareOrdinal(Path.GetFileNameWithoutExtension(F), After) > 0).
            OrderBy(Function(F) F, StringComparer.Ordinal).Select(Function(F) XElement.Load(F)).ToList()
    End Function

    ''' <summary>The id of the newest message posted so far ("" for none).</summary>
    Public Function LastId() As String
        Return If(Posted().LastOrDefault()?.Element("MSGID").Value, "")
    End Function

    ''' <summary>
    ''' The messages of this type posted after the id After whose MSGTXT holds Text (and that answer the
    ''' message RespondingTo, if given), once there are Count of them.
    ''' </summary>
    Public Function WaitForPosted(After As String, Type As String, Text As String, Optional RespondingTo As String = Nothing, Optional Count As Integer = 1, Optional Seconds As Integer = 30) As List(Of XElement)
        Dim Found As List(Of XElement) = Nothing
        WaitUntil(Function()
                      Found = Posted(After).Where(Function(M) M.Element("MSGTYP").Value = Type AndAlso M.Element("MSGTXT").Value.Contains(Text) AndAlso
                                                      (RespondingTo Is Nothing OrElse M.Element("MSGRID").Value = RespondingTo)).ToList()
                      Return Found.Count >= Count
                  End Function, Seconds)
        Return Found
    End Function

    Public Shared Sub WaitUntil(Condition As Func(Of Boolean), Seconds As Integer)
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Deadline Then Throw New TimeoutException()
            Thread.Sleep(250)
        Loop
    End Sub

End Class
