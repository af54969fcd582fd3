Imports System.Security.Cryptography

Namespace Global.OBVOTIXEncryption

    ''' <summary>
    ''' Data protection of the pipe's messages: bytes protected with the system's data protection
    ''' (ProtectedData) for the given scope, and wiped after use.
    ''' </summary>
    Public NotInheritable Class DPAPI

        Private Sub New()
        End Sub

        Public Shared Function DPAPIEncrypt(Data As Byte(), Entropy As Byte(), Scope As DataProtectionScope) As Byte()
            Return ProtectedData.Protect(Data, Entropy, Scope)
        End Function

        Public Shared Function DPAPIDecrypt(Data As Byte(), Entropy As Byte(), Scope As DataProtectionScope) As Byte()
            Return ProtectedData.Unprotect(Data, Entropy, Scope)
        End Function

        ''' <summary>
        ''' Overwrites the bytes with zeros; Nothing is left alone.
        ''' </summary>
        Public Shared Sub SecureErase(Data As Byte())
            If Data IsNot Nothing Then Array.Clear(Data, 0, Data.Length)
        End Sub

    End Class

End Namespace
