Option Strict On
Option Explicit On

Imports System.IO
Imports System.Diagnostics

Public Class InstallUtilWrapper
    Inherits ApplicationContext
    ''' <summary>
    ''' Fixed path to the .NET Framework 4 installer tool; nothing is searched for elsewhere.
    ''' </summary>
    Private Const InstallUtilExe As String = "C:\Windows\Microsoft.NET\Framework\v4.0.30319\InstallUtil.exe"
    Private InstallUtilMainForm As Form

    Public Sub New(InstallUtilArguments As String)
        MyBase.New()
        ' Stays -1 unless the tool is found, runs and ends with 0.
        Dim ExitCode As Integer = -1

        Try
            InstallUtilMainForm = New Form()
            MyBase.MainForm = InstallUtilMainForm
            If File.Exists(InstallUtilExe) Then

                Dim InstallUtilCall As Process
                InstallUtilCall = Process.Start(
                                New ProcessStartInfo() With {
                                .FileName = InstallUtilExe,
                                .Arguments = InstallUtilArguments,
                                .UseShellExecute = False,
                                .CreateNoWindow = True})

                ' Blocks until the tool finishes; a nonzero exit code of the tool is a failure.
                InstallUtilCall.WaitForExit()
                If InstallUtilCall.ExitCode = 0 Then ExitCode = 0
                InstallUtilCall.Close()
                InstallUtilCall.Dispose()
            End If
        Catch x As Exception
            ' Any failure here, such as the tool not starting, ends the process with -1.
            MainForm.Close()
            Environment.Exit(-1)
        End Try
        MainForm.Close()
        ' Environment.Exit ends the process inside the constructor, so Application.Run never
        ' starts a message loop. A missing or failed tool exits with -1.
        Environment.Exit(ExitCode)
    End Sub

End Class
