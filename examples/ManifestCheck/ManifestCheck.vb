''' <summary>
''' `ManifestCheck NSI VERSIONLIST MANIFEST`: generates the update manifest MANIFEST from an NSIS
''' script and a version list, reads it back and verifies the installed program against it, as the
''' update service's ManifestGenerator, ManifestXmlReader and PostUpdateVerifier do. Prints the
''' report; exit code 0 when every check passes, else 1.
''' </summary>
Module ManifestCheck

    Function Main(Arguments As String()) As Integer
        Call New ManifestGenerator().Generate(Arguments(0), Arguments(1), Arguments(2))
        Dim Manifest As UpdateManifest = New ManifestXmlReader().Read(Arguments(2))
        Dim Report As VerificationReport = New PostUpdateVerifier().Verify(Manifest)
        Console.WriteLine($"{Manifest} | generated {Manifest.ManifestGeneratedUtc:u}")
        Console.WriteLine(Report)
        Return If(Report.OverallStatus = VerificationStatus.Pass, 0, 1)
    End Function

End Module
