''' <summary>
''' Runs the inherited install workflow unchanged and only reports itself differently: ServiceType
''' is Update and OperationType reads "Update".
''' </summary>
Public Class GalProgramUpdateService

    Inherits GalProgramInstallService

    Public Overrides ReadOnly Property ServiceType As GalProgramService.ServiceTypes
        Get
            Return GalProgramService.ServiceTypes.Update
        End Get
    End Property

    Public Overrides ReadOnly Property OperationType As String
        Get
            Return "Update"
        End Get
    End Property

    Public Sub New()

        MyBase.New()

    End Sub


End Class
