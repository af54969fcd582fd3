Imports System.Security.Cryptography.X509Certificates

Namespace CodeSigning

    Public Class SignatureVerificationResult
        ''' <summary>
        ''' Signed by the same certificate as this service's own file.
        ''' </summary>
        Public Property IsTrustedGalFile As Boolean
    End Class

    ''' <summary>
    ''' Reads a file's Authenticode signature. A file is a trusted GAL file when it is signed by the
    ''' certificate that signs the running service itself; an unsigned file, or a service that is
    ''' not signed, trusts nothing.
    ''' </summary>
    Public Class SignatureVerifier

        Public Function VerifyFile(FilePath As String) As SignatureVerificationResult
            Dim Result As New SignatureVerificationResult
            Dim Signer As X509Certificate = SignerOf(FilePath)
            If Signer Is Nothing Then Return Result
            Dim OwnSigner As X509Certificate = SignerOf(GetType(SignatureVerifier).Assembly.Location)
            Result.IsTrustedGalFile = OwnSigner IsNot Nothing AndAlso OwnSigner.GetCertHashString() = Signer.GetCertHashString()
            Return Result
        End Function

        Private Shared Function SignerOf(FilePath As String) As X509Certificate
            Try
                ' The signature must hold in full for the file as it is: Mono's Authenticode reader
                ' checks the file's hash, the signature and its chain to a trusted root (Reason 0).
                Dim Reader As New Mono.Security.Authenticode.AuthenticodeDeformatter(FilePath)
                If Reader.Reason <> 0 Then Return Nothing
                Return X509Certificate.CreateFromSignedFile(FilePath)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
