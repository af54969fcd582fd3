Imports System.Security.Cryptography.X509Certificates

Namespace CodeSigning

    Public Class SignatureVerificationResult
        Public Property IsSigned As Boolean
        Public Property SignerSubject As String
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
            Result.IsSigned = True
            Result.SignerSubject = Signer.Subject
            Dim OwnSigner As X509Certificate = SignerOf(GetType(SignatureVerifier).Assembly.Location)
            Result.IsTrustedGalFile = OwnSigner IsNot Nothing AndAlso OwnSigner.GetCertHashString() = Signer.GetCertHashString()
            Return Result
        End Function

        Private Shared Function SignerOf(FilePath As String) As X509Certificate
            Try
                ' The signature must hold for the file as it is: Mono's Authenticode reader checks the
                ' file's hash and the signature (Reason 0; 6 when only the root is not trusted here).
                Dim Reader As New Mono.Security.Authenticode.AuthenticodeDeformatter(FilePath)
                If Reader.Reason <> 0 AndAlso Reader.Reason <> 6 Then Return Nothing
                Return X509Certificate.CreateFromSignedFile(FilePath)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
