''' <summary>
''' Encrypted files hold the 32-byte salt followed by AES-256-CBC ciphertext. The key and IV both
''' come from PBKDF2 over the password and that salt.
''' </summary>
Public Class WorkingDirectory
    Private Const SALT_SIZE As Integer = 32        ' Salt size in bytes
    ''' <summary>
    ''' Changing either constant makes files encrypted earlier impossible to decrypt.
    ''' </summary>
    Private Const ITERATIONS As Integer = 50000    ' Number of PBKDF2 iterations

    Protected Friend Shared ReadOnly Property XmlFilesDirectoryName As String
        Get
            Return "xml"
        End Get
    End Property

    Protected Friend Shared ReadOnly Property CommonXmlFilesDirectory As String
        Get
            Return System.IO.Path.Combine(GetWorkingDirectory(), XmlFilesDirectoryName)
        End Get
    End Property

    Public Shared Function GetWorkingDirectory() As String
        ' CodeBase is the assembly's file URI, so this gives the program's folder, not the current
        ' directory. Unescaping restores characters such as spaces.
        Dim codeBase As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        Dim uriBuilder As New UriBuilder(codeBase)
        Return System.IO.Path.GetDirectoryName(Uri.UnescapeDataString(uriBuilder.Path))
    End Function

    Public Shared Sub EncryptFile(inputFile As String, _
                                  outputFile As String, _
                                  password As String)

        Dim salt As Byte()

        ' A fresh salt per call gives different output for the same file and password.
        salt = GenerateRandomSalt()

        'Instantiate file streams

        Using outputStream As New System.IO.FileStream(outputFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)

            ' Write the salt to the beginning of the output file
            outputStream.Write(salt, 0, salt.Length)

            ' Derive key and IV from password and salt
            Dim keyDerivation As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, ITERATIONS)

            Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                aes.KeySize = 256          ' AES-256
                aes.BlockSize = 128       ' AES block size
                aes.Mode = System.Security.Cryptography.CipherMode.CBC     ' CBC mode
                aes.Padding = System.Security.Cryptography.PaddingMode.PKCS7 ' PKCS7 padding
                ' The key comes first and then the IV, from the same derivation stream;
                ' DecryptFile must request the same sizes in the same order.
                aes.Key = keyDerivation.GetBytes(aes.KeySize \ 8)  ' Set key
                aes.IV = keyDerivation.GetBytes(aes.BlockSize \ 8) ' Set IV

                ' Create encryption stream
                Using cryptoStream As New System.Security.Cryptography.CryptoStream(outputStream, aes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    ' Encrypt the input file and write to the output file
                    Using inputStream As New System.IO.FileStream(inputFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        inputStream.CopyTo(cryptoStream)
                    End Using
                    ' Writes the final padded block. Output size is 32 plus the input rounded up
                    ' to the next 16 bytes: 100 bytes give 144 and an empty file gives 48.
                    cryptoStream.FlushFinalBlock()
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub DecryptFile(inputFile As String, _
                                  outputFile As String, _
                                  password As String)

        ' Buffer to store the salt
        Dim salt As Byte() = New Byte(SALT_SIZE - 1) {}

        ' Instantiate file streams
        Using inputStream As New System.IO.FileStream(inputFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            ' Read the salt from the beginning of the input file
            If inputStream.Read(salt, 0, salt.Length) <> SALT_SIZE Then
                Throw New System.IO.InvalidDataException("Invalid or missing salt in encrypted file.")
            End If

            ' Derive key and IV from password and salt
            Dim PBKDF2 As New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt, ITERATIONS)

            Using aes As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
                aes.KeySize = 256          ' AES-256
                aes.BlockSize = 128       ' AES block size
                aes.Mode = System.Security.Cryptography.CipherMode.CBC     ' CBC mode
                aes.Padding = System.Security.Cryptography.PaddingMode.PKCS7 ' PKCS7 padding
                aes.Key = PBKDF2.GetBytes(aes.KeySize \ 8)  ' Set key
                aes.IV = PBKDF2.GetBytes(aes.BlockSize \ 8) ' Set IV

                ' Create decryption stream
                Using cryptoStream As New System.Security.Cryptography.CryptoStream(inputStream, aes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)
                    ' Decrypt the input file and write to the output file
                    Using outputStream As New System.IO.MemoryStream()
                        ' Reading the salt left the position at byte 32. A wrong password usually
                        ' throws CryptographicException from the padding check, before outputFile
                        ' is touched: it is written only once the whole file has decrypted.
                        cryptoStream.CopyTo(outputStream)
                        System.IO.File.WriteAllBytes(outputFile, outputStream.ToArray())
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Public Shared Sub CreateXmlFile(XmlFilename As String, _
                                    MessageId As String)

        ' Any failure goes up to the caller, which then knows the file was not written.
        Try

            Dim root As System.Xml.XmlElement
            Dim xmldoc As System.Xml.XmlDocument

            Dim directoryPath As String = CommonXmlFilesDirectory

            If Not System.IO.Directory.Exists(directoryPath) Then

                System.IO.Directory.CreateDirectory(directoryPath)

            End If

            ' If XmlFilename is rooted, Path.Combine returns it unchanged and the xml folder is
            ' ignored.
            Dim fullPath As String = System.IO.Path.Combine(directoryPath, XmlFilename)

            xmldoc = New System.Xml.XmlDocument

            ' Create the root element

            root = xmldoc.CreateElement("pmsgid")
            xmldoc.AppendChild(root)

            ' Add nodes

            Dim msgidElement As System.Xml.XmlElement = xmldoc.CreateElement("msgid")
            msgidElement.InnerText = MessageId
            root.AppendChild(msgidElement)

            Dim tElement As System.Xml.XmlElement = xmldoc.CreateElement("t")
            ' Local time without a zone; the ':' follows the current culture's time separator.
            tElement.InnerText = Now.ToString("yyyy-MM-dd HH:mm:ss")
            root.AppendChild(tElement)

            ' Save the document

            xmldoc.Save(fullPath)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Public Shared Function GetMsgIdFromXmlFile(XmlFilename As String) As String

        Dim msgidNode As System.Xml.XmlNode
        Dim msgId As String
        Dim fullPath As String

        msgId = String.Empty

        Try

            fullPath = System.IO.Path.Combine(CommonXmlFilesDirectory, XmlFilename)

            If System.IO.File.Exists(fullPath) Then

                Dim xmldoc As New System.Xml.XmlDocument

                xmldoc.Load(fullPath)

                ' Only the first msgid under a pmsgid element is read, and the timestamp is
                ' ignored.
                msgidNode = xmldoc.SelectSingleNode("//pmsgid/msgid")

                If msgidNode IsNot Nothing Then

                    msgId = msgidNode.InnerText

                End If

            End If

        Catch ex As Exception
            msgId = String.Empty
        End Try

        ' Empty for a missing file, a missing node or unreadable XML alike.
        Return msgId

    End Function

    Private Shared Function GenerateRandomSalt() As Byte()
        Dim salt As Byte() = New Byte(SALT_SIZE - 1) {}
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(salt)
        End Using
        Return salt
    End Function

End Class
