Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Runs a part's program as a user starts it, on the Xvfb display that build.sh provides, and acts
''' on its windows as a user would (xdotool for keys and clicks; an X11 close request for the
''' window's close box).
''' </summary>
Public Module Desktop

    Public Function PartExe(Folder As String, ExeName As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", Folder, "src", "bin", "Release", "net48", ExeName))
    End Function

    Public Function Start(Exe As String, Arguments As String, Optional WorkingDirectory As String = Nothing) As Process
        Return Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" {Arguments}") With {
            .UseShellExecute = False,
            .WorkingDirectory = If(WorkingDirectory, Environment.CurrentDirectory)})
    End Function

    Public Function XDoTool(Arguments As String) As String
        Using Tool As Process = Process.Start(New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim Output As String = Tool.StandardOutput.ReadToEnd()
            Tool.WaitForExit()
            Return Output.Trim()
        End Using
    End Function

    ''' <summary>The id of the newest window named Title, waiting up to 20 s for it.</summary>
    Public Function WaitForWindow(Title As String) As String
        For Attempt As Integer = 1 To 80
            Dim Ids As String = XDoTool($"search --name ""^{Title}$""")
            If Ids <> "" Then Thread.Sleep(500) : Return Ids.Split(ControlChars.Lf).Last()
            Thread.Sleep(250)
        Next
        Throw New TimeoutException($"No window named {Title}")
    End Function

    <DllImport("libX11")> Private Function XOpenDisplay(Name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Function XInternAtom(Display As IntPtr, Name As String, OnlyIfExists As Boolean) As IntPtr
    End Function
    <DllImport("libX11")> Private Function XSendEvent(Display As IntPtr, Window As IntPtr, Propagate As Boolean, Mask As IntPtr, XEvent As Long()) As Integer
    End Function
    <DllImport("libX11")> Private Function XCloseDisplay(Display As IntPtr) As Integer
    End Function

    ''' <summary>Asks the window to close, as its close box does (WM_DELETE_WINDOW).</summary>
    Public Sub CloseWindow(WindowId As String)
        Dim Display As IntPtr = XOpenDisplay(IntPtr.Zero)
        ' An XClientMessageEvent laid out in the 24 longs of an XEvent (64-bit): type 33, window,
        ' message_type WM_PROTOCOLS, format 32, data(0) WM_DELETE_WINDOW.
        Dim XEvent(23) As Long
        XEvent(0) = 33
        XEvent(4) = Long.Parse(WindowId)
        XEvent(5) = XInternAtom(Display, "WM_PROTOCOLS", False).ToInt64()
        XEvent(6) = 32
        XEvent(7) = XInternAtom(Display, "WM_DELETE_WINDOW", False).ToInt64()
        XSendEvent(Display, New IntPtr(XEvent(4)), False, IntPtr.Zero, XEvent)
        XCloseDisplay(Display)
    End Sub

End Module
