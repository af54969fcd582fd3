Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace UpdateService

    ''' <summary>
    ''' Finds the folder of this assembly, encrypts and decrypts files with a password, and keeps
    ''' message IDs in XML files under its xml subfolder.
    ''' </summary>
    Public Class WorkingDirectory
        ' Constants for salt size and iterations
        Private Const SALT_SIZE As Integer = 32
        ''' <summary>
        ''' Together these define the encrypted file format. Changing either makes files written
        ''' before the change undecryptable with the same password.
        ''' </summary>
        Private Const ITERATIONS As Integer = 50000

        Protected Friend Shared ReadOnly Property XmlFilesDirectoryName As String
            Get
                Return "xml"
            End Get
        End Property
        Protected Friend Shared ReadOnly Property CommonXmlFilesDirectory As String
            Get
                Return Path.Combine(GetWorkingDirectory, XmlFilesDirectoryName)
            End Get
        End Property

        ''' <summary>
        ''' Retrieves the current working directory.
        ''' </summary>
        Public Shared Function GetWorkingDirectory() As String
            ' CodeBase is a file URI with escaped characters, so the path is unescaped before
            ' taking its folder. For example, %20 in Program%20Files becomes a space.
            Dim codeBase As String = Assembly.GetExecutingAssembly().CodeBase
            Dim uriBld As UriBuilder = New UriBuilder(codeBase)
            Return Path.GetDirectoryName(Uri.UnescapeDataString(uriBld.Path))
        End Function

        ''' <summary>
        ''' Encrypts a file using AES encryption.
        ''' </summary>
        ''' <param name="inputFile">The path to the input file to be encrypted.</param>
        ''' <param name="outputFile">The path where the encrypted file will be saved.</param>
        ''' <param name="password">The password used for encryption.</param>
        Public Shared Sub EncryptFile(ByVal inputFile As String, ByVal outputFile As String, ByVal password As String)
            ' File layout is a 32-byte random salt, then AES-256-CBC ciphertext with PKCS7
            ' padding. A new salt per file gives a different key and IV each time, even for the
            ' same password.
            Dim salt As Byte() = GenerateRandomSalt()
            ' Derived before the output file is made, so a missing password leaves no file.
            Dim key As New Rfc2898DeriveBytes(password, salt, ITERATIONS)
            Using writer As New FileStream(outputFile, FileMode.Create, FileAccess.Write)
                ' Write the salt to the output file, to be reused later when file needs to be decrypted.
                writer.Write(salt, 0, salt.Length)

                Using aesAlg As Aes = Aes.Create()
                    aesAlg.KeySize = 256
                    aesAlg.BlockSize = 128
                    aesAlg.Mode = CipherMode.CBC
                    aesAlg.Padding = PaddingMode.PKCS7
                    ' Key and IV come from one PBKDF2 stream in order: 256 \ 8 = 32 bytes for the
                    ' key, then 128 \ 8 = 16 bytes for the IV. DecryptFile must take them in the
                    ' same order.
                    aesAlg.Key = key.GetBytes(aesAlg.KeySize \ 8)
                    aesAlg.IV = key.GetBytes(aesAlg.BlockSize \ 8)

                    Using cs As New CryptoStream(writer, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                        Using inputStream As New FileStream(inputFile, FileMode.Open, FileAccess.Read)
                            inputStream.CopyTo(cs)
                        End Using
                        ' Ensure all data is written to cs.
                        cs.FlushFinalBlock()
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Decrypts a file using AES decryption.
        ''' </summary>
        ''' <param name="inputFile">The path to the input file to be decrypted.</param>
        ''' <param name="outputFile">The path where the decrypted file will be saved.</param>
        ''' <param name="password">The password used for decryption.</param>
        Public Shared Sub DecryptFile(ByVal inputFile As String, ByVal outputFile As String, ByVal password As String)
            Dim salt As Byte() = New Byte(SALT_SIZE - 1) {}
            Using reader As New FileStream(inputFile, FileMode.Open, FileAccess.Read)
                ' Read the salt from the input file.
                If reader.Read(salt, 0, salt.Length) <> SALT_SIZE Then
                    ' A file shorter than 32 bytes cannot hold the salt.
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

                    Using cs As New CryptoStream(reader, aesAlg.CreateDecryptor(), CryptoStreamMode.Read)
                        Using outputStream As New FileStream(outputFile, FileMode.Create, FileAccess.Write)
                            ' A wrong password or altered data normally fails here on padding with
                            ' a CryptographicException, after the output file has already been
                            ' created.
                            cs.CopyTo(outputStream)
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Creates an XML file with message ID information.
        ''' </summary>
        ''' <param name="XmlFilename">The name of the XML file to be created.</param>
        ''' <param name="MessageId">The message ID to be stored in the XML file.</param>
        Public Shared Sub CreateXmlFile(XmlFilename As String, MessageId As String)
            ' Every failure is swallowed, so callers cannot tell whether the file was written. An
            ' existing file with the same name is overwritten.
            Try
                Dim workingDir As String = CommonXmlFilesDirectory
                If Not Directory.Exists(workingDir) Then
                    Directory.CreateDirectory(workingDir)
                End If

                Dim filePath As String = Path.Combine(workingDir, XmlFilename)
                Dim xmlDoc As XmlDocument = Nothing

                xmlDoc = New XmlDocument()

                ' Create the XML structure
                Dim pmsgidElement As XmlElement = xmlDoc.CreateElement("pmsgid")
                xmlDoc.AppendChild(pmsgidElement)

                Dim msgidElement As XmlElement = xmlDoc.CreateElement("msgid")
                msgidElement.InnerText = MessageId
                pmsgidElement.AppendChild(msgidElement)

                Dim tElement As XmlElement = xmlDoc.CreateElement("t")
                ' Local time without offset, on a 24-hour clock.
                tElement.InnerText = Now.ToString("yyyy-MM-dd HH:mm:ss")
                pmsgidElement.AppendChild(tElement)

                ' Save the XML file
                xmlDoc.Save(filePath)

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string when the file is missing, cannot be read or parsed, or has no
        ''' pmsgid/msgid element.
        ''' </summary>
        Public Shared Function GetMsgIdFromXmlFile(XmlFilename As String) As String
            Dim msgIdNode As XmlNode
            Dim xmlDoc As XmlDocument
            Dim filePath As String
            Dim msgid As String = String.Empty
            Try
                filePath = Path.Combine(CommonXmlFilesDirectory, XmlFilename)
                If File.Exists(filePath) Then
                    xmlDoc = New XmlDocument()
                    ' With no resolver, external DTDs and entities referenced by the file are not
                    ' fetched.
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.Load(filePath)

                    ' Get the msgid element
                    msgIdNode = xmlDoc.SelectSingleNode("//pmsgid/msgid")
                    If msgIdNode IsNot Nothing Then
                        msgid = msgIdNode.InnerText
                    End If
                End If
            Catch ex As Exception
                msgid = String.Empty
            End Try

            Return msgid
        End Function

        ''' <summary>
        ''' Generates a random salt for encryption and decryption.
        ''' </summary>
        ''' <returns>A byte array containing the random salt.</returns>
        Private Shared Function GenerateRandomSalt() As Byte()
            Dim salt As Byte() = New Byte(SALT_SIZE - 1) {}
            Using rng = New RNGCryptoServiceProvider()
                rng.GetBytes(salt)
            End Using
            Return salt
        End Function

    End Class

End Namespace
