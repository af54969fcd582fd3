Imports System.IO

''' <summary>
''' For scheduling tasks related to the executable and service files
''' </summary>
''' <remarks></remarks>
Public Class UpdateServiceTaskScheduling

    ''' <summary>
    ''' This function will restart the GAL Program.  It will create a GAL Task to start the program and then monitor the task state.  
    ''' When the task state changes to Ready, the task will be deleted.  If the task state is still running, the function will wait for 60 seconds.
    ''' </summary>
    ''' <param name="GalProgramMainExeFullPath"></param>
    ''' <returns></returns>
    Public Shared Function RestartGalProgram(GalProgramMainExeFullPath As String) As Boolean
        Try
            If Not File.Exists(GalProgramMainExeFullPath) Then
                Return False
            End If

            Dim scheduleTaskName As String = $"RestartGALProgram_{Path.GetFileNameWithoutExtension(GalProgramMainExeFullPath)}"

            ' Create the Task object
            If TaskService.IsGALTaskRegistered(scheduleTaskName) Then TaskService.DeleteGALTask(scheduleTaskName)

            Dim galTask As New GalWindowsTask(scheduleTaskName, Nothing)
            galTask.TaskPrivilegeLevel = TaskService.PrivilegeLevel.Highest
            galTask.LogonType = TaskService.SecurityLogonType.ServiceAccount

            galTask.AddExecAction(GalProgramMainExeFullPath, Path.GetDirectoryName(GalProgramMainExeFullPath), Nothing)

            ' Get updated user login name
            Dim CurrentLoggedInUserName As String = ClientMachineInfo.DomainAndUsername

            ' Register the task/Schedule the task
            If Not String.IsNullOrEmpty(CurrentLoggedInUserName) AndAlso (CurrentLoggedInUserName <> "USER NOT LOGGED IN") Then
                galTask.RegisterGALTask(CurrentLoggedInUserName)

                ' Run Task
                galTask.Run(Nothing)
                If galTask.WaitForTaskState(TaskService.GalTaskState.Ready, 60) Then
                    RestartGalProgram = True
                Else
                    RestartGalProgram = False
                End If

                If TaskService.IsGALTaskRegistered(galTask.TaskName) Then TaskService.DeleteGALTask(galTask.TaskName)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function RestartOBVOTIXServiceAssistant() As Boolean
        Dim taskName As String = "RestartOBVOTIXServiceAssistant"
        Dim dirFolder = WorkingDirectory.GetWorkingDirectory()
        Dim savedFilePath As String = Path.Combine(dirFolder, String.Format("{0}.exe", "OBVOTIXServiceAssistant"))

        Try

            If Not File.Exists(savedFilePath) Then
                Return False
            End If

            If ServiceAssistantUtilities.IsOBVOTIXServiceAssistantRunning() Then Return True

            ' Create the Task object
            If TaskService.IsGALTaskRegistered(taskName) Then TaskService.DeleteGALTask(taskName)

            Dim galTask As New GalWindowsTask(taskName, Nothing)
            galTask.TaskPrivilegeLevel = TaskService.PrivilegeLevel.Highest
            galTask.LogonType = TaskService.SecurityLogonType.ServiceAccount

            galTask.AddExecAction(savedFilePath, dirFolder, Nothing)

            ' Get updated user login name
            Dim CurrentLoggedInUserName As String = ClientMachineInfo.DomainAndUsername

            ' Register the task/Schedule the task
            If Not String.IsNullOrEmpty(CurrentLoggedInUserName) AndAlso (CurrentLoggedInUserName <> "USER NOT LOGGED IN") Then
                galTask.RegisterGALTask(CurrentLoggedInUserName)

                ' Run Task
                galTask.Run(Nothing)
                If galTask.WaitForTaskState(TaskService.GalTaskState.Ready, 60) Then
                    RestartOBVOTIXServiceAssistant = True
                Else
                    RestartOBVOTIXServiceAssistant = False
                End If

                If TaskService.IsGALTaskRegistered(galTask.TaskName) Then TaskService.DeleteGALTask(galTask.TaskName)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


End Class
