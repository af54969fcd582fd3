' Connects to a network share for the lifetime of the object through the Windows WNet functions in
' mpr.dll, and removes the connection again on Dispose. The constructor fixes the remote path.
' ConnectToNetworkPath opens the share with the given credentials and sets IsImagingConnected.
' DisconnectNetworkPath and Dispose cancel the connection only while that flag is True.
Imports System.Runtime.InteropServices

Public Class CountyImagingConnection
    Implements IDisposable

    ''' <summary>
    ''' Remote path used by both connect and disconnect. After the constructor runs, it ends in
    ''' \imaging, ignoring case.
    ''' </summary>
    Private NASNetworkPath As String

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NETRESOURCE
        Public dwScope As UInteger
        Public dwType As UInteger
        Public dwDisplayType As UInteger
        Public dwUsage As UInteger
        <MarshalAs(UnmanagedType.LPTStr)> Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpProvider As String
    End Structure

    Private Const NO_ERROR As UInteger = 0
    Private Const RESOURCETYPE_DISK As Integer = 1
    Private Const CONNECT_UPDATE_PROFILE As Integer = 1

    <DllImport("mpr.dll", CharSet:=CharSet.Auto)>
    Private Shared Function WNetAddConnection2(ByRef lpNetResource As NETRESOURCE,
       <[In](), MarshalAs(UnmanagedType.LPTStr)> ByVal lpPassword As String,
       <[In](), MarshalAs(UnmanagedType.LPTStr)> ByVal lpUserName As String,
       ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Auto)>
    Private Shared Function WNetCancelConnection2(
        <[In](), MarshalAs(UnmanagedType.LPTStr)> ByVal lpName As String,
        ByVal dwFlags As Integer, <MarshalAs(UnmanagedType.Bool)> ByVal fForce As Boolean) As Integer
    End Function

    Private _IsImagingConnected As Boolean

    Public Property IsImagingConnected As Boolean
        Get
            Return _IsImagingConnected
        End Get
        Set(value As Boolean)
            _IsImagingConnected = value
        End Set
    End Property

    ''' <summary>
    ''' No local name is set, so the share connects without a drive letter, and flags 0 keep it out
    ''' of the user profile. A non-zero result clears IsImagingConnected, but an exception returns
    ''' False and leaves the flag unchanged.
    ''' </summary>
    Public Function ConnectToNetworkPath(User As String, Pw As String) As Boolean
        Dim nr As NETRESOURCE = New NETRESOURCE
        nr.dwType = RESOURCETYPE_DISK
        nr.lpRemoteName = NASNetworkPath

        Try
            Dim ret As Integer = WNetAddConnection2(nr, Pw, User, 0)
            If ret = NO_ERROR Then
                IsImagingConnected = True
                Return True
            Else
                IsImagingConnected = False
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function DisconnectNetworkPath() As Boolean
        If Not IsImagingConnected Then Return False
        Try
            ' Forces the cancel even when files are open. If the cancel fails, the flag stays True
            ' and the method returns False.
            If WNetCancelConnection2(NASNetworkPath, CONNECT_UPDATE_PROFILE, True) = NO_ERROR Then IsImagingConnected = False
            Return Not IsImagingConnected
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub New(NetworkPath As String)
        NASNetworkPath = NetworkPath
        ' For example, \\host\Share becomes \\host\Share\imaging, while \\host\Imaging is left as
        ' it is.
        If Not NetworkPath.ToLower.EndsWith("\imaging") Then
            NASNetworkPath = NetworkPath & "\imaging"
        End If
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If IsImagingConnected Then DisconnectNetworkPath()
                Me.disposedValue = True
            End If
        End If
    End Sub

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
