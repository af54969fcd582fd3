Namespace IPC

    ''' <summary>
    ''' Settings of a named-pipe channel, made by PipeChannelOptionsBuilder.
    ''' </summary>
    Public Class PipeChannelOptions
        Public Property PipeName As String
        ''' <summary>
        ''' Default is 15 seconds. SecureServerPipe.AuthenticateAsync uses it as the deadline for
        ''' the whole challenge exchange: sending the challenge and reading the answer.
        ''' </summary>
        Public Property ConnectTimeout As TimeSpan = TimeSpan.FromSeconds(15)
        ''' <summary>
        ''' Passed to NamedPipeServerStream as its maximum instance count. With the default of 1,
        ''' only one server stream can exist for the pipe name at a time.
        ''' </summary>
        Public Property MaxServerInstances As Integer = 1
    End Class

    Public Class PipeChannelOptionsBuilder

        ''' <summary>
        ''' The builder changes this single instance. Build copies it into a new object, so later
        ''' With... calls do not change options that were already built.
        ''' </summary>
        Private ReadOnly Options As New PipeChannelOptions

        Public Function WithPipeName(PipeName As String) As PipeChannelOptionsBuilder
            Options.PipeName = PipeName
            Return Me
        End Function

        Public Function WithConnectTimeout(Timeout As TimeSpan) As PipeChannelOptionsBuilder
            Options.ConnectTimeout = Timeout
            Return Me
        End Function

        Public Function WithMaxServerInstances(Count As Integer) As PipeChannelOptionsBuilder
            Options.MaxServerInstances = Count
            Return Me
        End Function

        Public Function Build() As PipeChannelOptions
            ' Only the name is checked. The timeout and instance count keep their defaults when
            ' they are never set.
            If String.IsNullOrEmpty(Options.PipeName) Then Throw New InvalidOperationException("A pipe name is needed.")
            Return New PipeChannelOptions With {.PipeName = Options.PipeName, .ConnectTimeout = Options.ConnectTimeout, .MaxServerInstances = Options.MaxServerInstances}
        End Function

    End Class

    ''' <summary>
    ''' The client on the pipe did not prove that it runs on this machine.
    ''' </summary>
    Public Class PipeAuthenticationFailedException
        Inherits Exception

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
