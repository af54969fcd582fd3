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

                ' Blocks until the tool finishes; the tool's own exit code is not passed on.
                InstallUtilCall.WaitForExit()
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
        ' starts a message loop. A missing tool still exits with 0.
        Environment.Exit(0)
    End Sub

End Class
