' Collects the outcome of each check from a verification run and works out the summary figures
' from them when asked. OverallStatus, PassCount and FailCount are recalculated from Results on
' every read and nothing is cached, so results added later change all three.
Namespace UpdateService

    ''' <summary>
    ''' Aggregates the results of a post-update verification run,
    ''' as produced by PostUpdateVerifier.Verify().
    ''' </summary>
    Public Class VerificationReport

        Public Property AppName As String

        Public Property VersionString As String

        ''' <summary>
        ''' Set once when the report object is constructed, not when the checks finish.
        ''' </summary>
        Public Property VerifiedAtUtc As Date = Date.UtcNow

        Public Property Results As New CheckResultCollection()

        ' Overall pass/fail  -  fails if any individual check failed
        Public ReadOnly Property OverallStatus As VerificationStatus
            Get
                ' An empty Results collection yields Pass, because no check failed.
                Return If(Results.Any(Function(r) r.Status = VerificationStatus.Fail),
                    VerificationStatus.Fail,
                    VerificationStatus.Pass)
            End Get
        End Property

        Public ReadOnly Property FailCount As Integer
            Get
                Return Results.FindAll(Function(r) r.Status = VerificationStatus.Fail).Count
            End Get
        End Property

        Public ReadOnly Property PassCount As Integer
            Get
                Return Results.FindAll(Function(r) r.Status = VerificationStatus.Pass).Count
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Reads OverallStatus, PassCount and FailCount separately, so each call scans Results
            ' three times.
            Return $"{AppName} v{VersionString}: {OverallStatus} ({PassCount} passed, {FailCount} failed) {vbCrLf} {Results}"
        End Function

    End Class

End Namespace
