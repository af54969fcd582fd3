' Records the outcome of one verification check as a status, the item checked and an optional
' detail. Results are built through the Pass and Fail factories. An ordered list collects them,
' and its ToString prints one line per result.
Imports System.Collections.Generic
Namespace UpdateService

Public Class CheckResult

    Public Property Status As VerificationStatus
    Public Property Item   As String
    Public Property Detail As String

    Public Shared Function Pass(item As String) As CheckResult
        Return New CheckResult With {
            .Status = VerificationStatus.Pass,
            .Item = item,
            .Detail = String.Empty}
    End Function

    Public Shared Function Fail(item As String, detail As String) As CheckResult
        Return New CheckResult With {
            .Status = VerificationStatus.Fail,
            .Item = item,
            .Detail = detail}
    End Function

    Public ReadOnly Property IsPass As Boolean
        Get
            Return Status = VerificationStatus.Pass
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The dash and detail are added only when Detail is non-empty, so Pass("App.exe") prints
        ' "[Pass] App.exe" because Pass stores an empty detail.
        Return $"[{Status}] {Item}{If(String.IsNullOrEmpty(Detail), String.Empty, " — " & Detail)}"
    End Function

End Class

''' <summary>Ordered collection of CheckResult items.</summary>
Public Class CheckResultCollection
    Inherits List(Of CheckResult)

    Public Overrides Function ToString() As String
        Dim s As String = String.Empty
        For Each r As CheckResult In Me
            ' Every result line ends with vbNewLine, so non-empty output has a trailing line
            ' break, and an empty collection returns String.Empty.
            s &= r.ToString() & vbNewLine
        Next
        Return s
    End Function

End Class

End Namespace
