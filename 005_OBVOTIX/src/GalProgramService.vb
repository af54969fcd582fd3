Imports System.ComponentModel

''' <summary>
''' GalProgramService is the abstract class for BelviZo, OBVOTIXInstallService and OBVOTIXUninstallSerice to run
''' as background workers so that each OBVOTIX Service's function is asynchronous and non-blocking. They can each run 
''' simultaneously while notifying OBVOTIXServiceAssistant of relevant progress. 
''' </summary>
''' <remarks></remarks>
Public MustInherit Class GalProgramService
    Inherits System.ComponentModel.BackgroundWorker


    Public Enum ServiceTypes
        Update
        Install
        Uninstall
    End Enum

    Public Enum OperationStatus
        Completed
        Failed
        Pending
        UpdateIsScheduled
        InProgress
        Cancelled
    End Enum
    Public MustOverride ReadOnly Property ServiceType As ServiceTypes
    Public MustOverride ReadOnly Property OperationType As String
End Class
