Partial Class Program

    ''' <summary>
    ''' The start: the constructor does all the work and ends the process.
    ''' </summary>
    <STAThread>
    Shared Sub Main()
        Application.Run(New Program())
    End Sub
End Class
