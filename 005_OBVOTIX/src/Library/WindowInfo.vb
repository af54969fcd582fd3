''' <summary>
''' A top-level window of a process: its title, handle and process id.
''' </summary>
Public Class WindowInfo

    Public ReadOnly Property Title As String
    Public ReadOnly Property Handle As IntPtr
    Public ReadOnly Property ProcessId As Integer

    Public Sub New(Title As String, Handle As IntPtr, ProcessId As Integer)
        Me.Title = Title
        Me.Handle = Handle
        Me.ProcessId = ProcessId
    End Sub

End Class
