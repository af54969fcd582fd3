Imports System.IO

''' <summary>
''' MD5 of files, as the update server gives it (32 lower-case hex digits).
''' </summary>
Public NotInheritable Class MD5

    Private Sub New()
    End Sub

    Public Shared Function GetMd5HashForFile(FilePath As String) As String
        Using Hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Using Stream As FileStream = File.OpenRead(FilePath)
                Return String.Concat(Hasher.ComputeHash(Stream).Select(Function(B) B.ToString("x2")))
            End Using
        End Using
    End Function

End Class
