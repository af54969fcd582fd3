Option Strict On
Option Explicit On

Imports System.Environment
Imports System.IO
Imports System.Windows.Forms

Module Main
    <STAThread>
    Public Sub Main()
        Dim InstallUtilArguments As String = String.Empty

        ' With no arguments nothing is run and the process ends normally.
        If GetCommandLineArgs.Count >= 2 Then

            For Each Argument As String In GetCommandLineArgs.Skip(1) 'Skipping first argument (always pointing to the executing assembly)
                ' Existing paths are quoted so spaces in them stay one argument; anything else is
                ' passed exactly as typed.
                If (File.Exists(Argument)) Then
                    InstallUtilArguments &= " """ & Argument & """"
                Else
                    InstallUtilArguments &= " " & Argument
                End If
            Next

            Application.Run(New InstallUtilWrapper(InstallUtilArguments))
        End If
    End Sub

End Module
