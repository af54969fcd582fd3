Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Xml

Public Class WorkingDirectory
    ''' <summary>
    ''' The encrypted file begins with exactly SALT_SIZE salt bytes. Both encrypt and decrypt must
    ''' use the same SALT_SIZE and ITERATIONS, or the derived key won't match.
    ''' </summary>
    Const SALT_SIZE As Integer = 32
    Const ITERATIONS As Integer = 50000

    Protected Friend Shared ReadOnly Property XmlFilesDirectoryName As String
        Get
            Return "xml"
        End Get
    End Property

    Protected Friend Shared ReadOnly Property CommonXmlFilesDirectory As String
        Get
            ' The folder is named "xml" and sits next to the executing assembly, not under the
            ' process's current directory.
            Return Path.Combine(GetWorkingDirectory(), XmlFilesDirectoryName)
        End Get
    End Property

    Public Shared Function GetWorkingDirectory() As String
        ' CodeBase is a file URI whose path is percent-escaped, so it is unescaped (for example
        ' %20 back to a space) before taking the directory name.
        Dim codeBaseUri As New UriBuilder(Assembly.GetExecutingAssembly().CodeBase)
        Return Path.GetDirectoryName(Uri.UnescapeDataString(codeBaseUri.Path))
    End Function

    ''' <summary>
    ''' The output is laid out as [32-byte salt][AES-256-CBC ciphertext]. The key and IV are both
    ''' derived from the password and salt with PBKDF2, so only the salt needs to be stored.
    ''' </summary>
    Public Shared Sub EncryptFile(inputFile As String, outputFile As String, password As String)
        Dim salt As Byte() = GenerateRandomSalt()
        Using fs As New FileStream(outputFile, FileMode.Create, FileAccess.Write)
            fs.Write(salt, 0, salt.Length)

            Dim key As New Rfc2898DeriveBytes(password, salt, ITERATIONS)

            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.BlockSize = 128
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7

                ' Successive GetBytes calls continue one derived stream, so the key is the first
                ' 256\8 = 32 bytes and the IV the next 128\8 = 16. DecryptFile must request them
                ' in the same order.
                aesAlg.Key = key.GetBytes(aesAlg.KeySize \ 8)
                aesAlg.IV = key.GetBytes(aesAlg.BlockSize \ 8)

                Using cs As New CryptoStream(fs, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                    Using fsInput As New FileStream(inputFile, FileMode.Open, FileAccess.Read)
                        fsInput.CopyTo(cs)
                    End Using

                    ' Writes the final PKCS7-padded block. The ciphertext length is the input
                    ' rounded up to the next multiple of 16, for example 20 bytes becomes 32 and
                    ' 16 becomes 32.
                    cs.FlushFinalBlock()
                End Using
            End Using

        End Using
    End Sub

    Public Shared Sub DecryptFile(inputFile As String, outputFile As String, password As String)
        Dim salt(SALT_SIZE - 1) As Byte ' Read salt from the beginning of the file

        Using fs As New FileStream(inputFile, FileMode.Open, FileAccess.Read)

            ' A file shorter than 32 bytes fails here before any key derivation.
            If fs.Read(salt, 0, salt.Length) <> SALT_SIZE Then
                Throw New InvalidDataException("Invalid or missing salt in encrypted file.")
            End If

            Dim key As New Rfc2898DeriveBytes(password, salt, ITERATIONS)

            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.BlockSize = 128
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7

                aesAlg.Key = key.GetBytes(aesAlg.KeySize \ 8)
                aesAlg.IV = key.GetBytes(aesAlg.BlockSize \ 8)

                ' The stream position is already past the salt, so decryption starts at the
                ' ciphertext. A wrong password or damaged data can throw during the final block,
                ' after the output file has already been created.
                Using cs As New CryptoStream(fs, aesAlg.CreateDecryptor(), CryptoStreamMode.Read)
                    Using fsOutput As New FileStream(outputFile, FileMode.Create, FileAccess.Write)
                        cs.CopyTo(fsOutput)
                    End Using
                End Using
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Writes &lt;pmsgid&gt;&lt;msgid&gt;id&lt;/msgid&gt;&lt;t&gt;time&lt;/t&gt;&lt;/pmsgid&gt;
    ''' under the xml folder, replacing any existing file with that name.
    ''' </summary>
    Public Shared Sub CreateXmlFile(XmlFilename As String, MessageId As String)
        Try
            ' Define the common directory path
            Dim commonDirectoryPath As String = CommonXmlFilesDirectory
            ' Ensure the directory exists, create it if not
            If Not Directory.Exists(commonDirectoryPath) Then
                Directory.CreateDirectory(commonDirectoryPath)
            End If

            ' Define the file path
            Dim filePath As String = Path.Combine(commonDirectoryPath, XmlFilename)

            ' Create the XmlDocument and its elements
            Dim doc As New XmlDocument()
            Dim rootElement As XmlElement = doc.CreateElement("pmsgid")
            doc.AppendChild(rootElement)

            Dim msgElement As XmlElement = doc.CreateElement("msgid")
            msgElement.InnerText = MessageId
            rootElement.AppendChild(msgElement)

            Dim tElement As XmlElement = doc.CreateElement("t")
            ' Local time in 24-hour form with no time zone.
            tElement.InnerText = Now().ToString("yyyy-MM-dd HH:mm:ss")
            rootElement.AppendChild(tElement)

            ' Save the XmlDocument to the file
            doc.Save(filePath)
        Catch ex As Exception
            ' The bare Throw rethrows with the original stack trace intact.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty string for a missing file, a missing msgid element or any load or parse
    ''' error, so callers can't tell these cases apart.
    ''' </summary>
    Public Shared Function GetMsgIdFromXmlFile(XmlFilename As String) As String
        Dim MessageGuid As String = String.Empty

        Try
            ' Define the file path
            Dim filePath As String = Path.Combine(CommonXmlFilesDirectory, XmlFilename)
            If File.Exists(filePath) Then
                Dim doc As New XmlDocument()
                doc.Load(filePath)

                ' This path matches the layout CreateXmlFile writes; only the first match is read.
                Dim msgElement As XmlNode = doc.SelectSingleNode("//pmsgid/msgid")
                If msgElement IsNot Nothing Then
                    MessageGuid = msgElement.InnerText
                End If
            End If
        Catch ex As Exception
            MessageGuid = String.Empty
        End Try

        Return MessageGuid

    End Function

    Private Shared Function GenerateRandomSalt() As Byte()
        Dim salt As Byte() = New Byte(SALT_SIZE - 1) {}
        ' The salt comes from a cryptographic RNG and is new on each call, so encrypting the same
        ' file with the same password gives a different key, IV and ciphertext every time.
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(salt)
        End Using
        Return salt
    End Function

End Class
