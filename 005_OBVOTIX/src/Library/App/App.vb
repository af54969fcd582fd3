Namespace App

    ''' <summary>
    ''' The product as the suite's settings know it: GAL settings of the service live under
    ''' HKLM\SOFTWARE\GAL\&lt;ProductName&gt;.
    ''' </summary>
    Public NotInheritable Class App

        Public Const ProductName As String = "OBVOTIX"

        Private Sub New()
        End Sub

    End Class

End Namespace
