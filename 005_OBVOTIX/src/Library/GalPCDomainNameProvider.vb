Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Net.Http
Imports System.Threading.Tasks

''' <summary>
''' Knows the update server's host (GalPcDns): the first host of the config's CountyList section
''' that answers the server probe, the same probe the server finder uses.
''' </summary>
Public Class GalPCDomainNameProvider

    Private Shared PropertyVarGalPcDns As String = ""

    Public Shared ReadOnly Property GalPcDns As String
        Get
            Return PropertyVarGalPcDns
        End Get
    End Property

    ''' <summary>
    ''' Probes the CountyList hosts in their order and keeps the first that answers; with none
    ''' answering GalPcDns stays as it was. The section is read afresh, since the server finder may
    ''' have rewritten it.
    ''' </summary>
    Public Shared Async Function EstablishGalPcDns() As Task
        ConfigurationManager.RefreshSection("CountyList")
        Dim CountyList As NameValueCollection = TryCast(ConfigurationManager.GetSection("CountyList"), NameValueCollection)
        If CountyList Is Nothing Then Return
        For Each County As String In CountyList.AllKeys
            Dim Host As String = CountyList(County)
            If Not String.IsNullOrWhiteSpace(Host) AndAlso Await AnswersProbe(Host.Trim()) Then
                PropertyVarGalPcDns = Host.Trim()
                Return
            End If
        Next
    End Function

    Public Shared Function IsUpdateServiceAPIAvailable() As Task(Of Boolean)
        Return AnswersProbe(GalPcDns)
    End Function

    ''' <summary>
    ''' True when the host gives a 2xx answer to the probe within 5 seconds.
    ''' </summary>
    Private Shared Async Function AnswersProbe(Host As String) As Task(Of Boolean)
        If String.IsNullOrEmpty(Host) Then Return False
        Try
            Using Client As New HttpClient()
                Client.Timeout = TimeSpan.FromSeconds(5)
                Dim Response As HttpResponseMessage = Await Client.GetAsync($"https://{Host}:8443/updateService?command=getMessagesAddressedTo&addressedTo=AddressNotAvailable").ConfigureAwait(False)
                Return Response.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
