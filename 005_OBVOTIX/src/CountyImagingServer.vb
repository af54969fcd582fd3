Imports System.IO

Public Class CountyImagingServer
    Public Const SolvaTro As String = "SolvaTro"
    Public Const GalPcIpAddressFilename = "GALPCInf.xml"
    Private PropertyVarImagingPath As String
    Public ReadOnly Property ImagingPath As String
        Get
            Return PropertyVarImagingPath
        End Get
    End Property
    Public ReadOnly Property SolvaTroFolderPath As String
        Get
            Dim FullPath As String

            If PropertyVarImagingPath.ToLower.Contains("site47") Then
                FullPath = Path.Combine(PropertyVarImagingPath, "SolvaTro")
            Else
                FullPath = Path.Combine(PropertyVarImagingPath, SolvaTro)
            End If

            Return FullPath
        End Get
    End Property

    Public ReadOnly Property GALPCIpAddressXmlFilePath As String
        Get
            ' For example, "\\host\Imaging" gives "\\host\Imaging\SolvaTro\GALPCInf.xml".
            Return Path.Combine(SolvaTroFolderPath, GalPcIpAddressFilename)
        End Get
    End Property
    Public Sub New(County As String)
        Dim ImagingPaths As New CountiesImagingPathCollection()
        ' Builds a fresh table and indexes it, so an unknown or wrongly cased county throws
        ' KeyNotFoundException here. Unlike CountyImagingConnection, no \imaging suffix is added.
        PropertyVarImagingPath = ImagingPaths(County).ImagingPath
    End Sub
End Class
