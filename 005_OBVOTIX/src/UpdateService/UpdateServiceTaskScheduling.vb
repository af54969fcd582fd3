' Launches a program in the logged-in user's session through a one-off scheduled task and reports
' whether that task completed. Both functions follow the same sequence. They check that the file
' exists and passes the signature check, and delete any task left under the same name. They then
' register a task with highest privilege and an interactive-token logon for the current user, run
' it, wait for the complete state and delete the task. Any exception, missing user or failed check
' gives False.
Imports System.IO
Imports OBVOTIX.Services.Diagnostics

Namespace UpdateService

    Public Class UpdateServiceTaskScheduling
        Public Shared Function RestartGalProgram(GalProgramMainExeFullPath As String) As Boolean
            Dim swUpdate As GalWindowsTask
            Dim CurrentUsername As String
            Dim scheduledTaskName As String
            Dim taskCompletedSuccessfully As Boolean
            Try
                If Not File.Exists(GalProgramMainExeFullPath) Then Return False
                Dim verifier As New CodeSigning.SignatureVerifier()
                Dim verificationResult As CodeSigning.SignatureVerificationResult
                verificationResult = verifier.VerifyFile(GalProgramMainExeFullPath)
                If Not verificationResult.IsTrustedGalFile Then
                    Return False
                End If
                ' Named after the executable's file name without extension; a path ending in
                ' App.exe gives RestartGALProgram_App, so two programs with the same file name
                ' share one task name.
                scheduledTaskName = String.Format("RestartGALProgram_{0}", Path.GetFileNameWithoutExtension(GalProgramMainExeFullPath))
                ' A leftover task under this name is removed, so registration starts from a fresh
                ' definition.
                If TaskService.IsGALTaskRegistered(scheduledTaskName) Then
                    TaskService.DeleteGALTask(scheduledTaskName)
                End If
                swUpdate = New GalWindowsTask(scheduledTaskName, Nothing)
                swUpdate.TaskPrivilegeLevel = TaskService.PrivilegeLevel.PrivilegeHighest
                ' The interactive-token logon runs the action in the named user's interactive
                ' session.
                swUpdate.LogonType = TaskService.SecurityLogonType.TASK_LOGON_INTERACTIVE_TOKEN
                swUpdate.AddExecAction(GalProgramMainExeFullPath, Path.GetDirectoryName(GalProgramMainExeFullPath), Nothing)
                CurrentUsername = ClientMachineInfo.DomainAndUsername
                ' Without a user name, or with the not-logged-in marker, nothing is registered and
                ' the result is False.
                If Not String.IsNullOrEmpty(CurrentUsername) AndAlso CurrentUsername <> "USER NOT LOGGED IN" Then
                    swUpdate.RegisterGALTask(CurrentUsername)
                    swUpdate.Run(Nothing)
                    ' NOTE: Task will have State=TASK_STATE_QUEUED, then TASK_STATE_READY, then TASK_STATE_RUNNING
                    ' Wait for TASK_STATE_COMPLETE
                    If swUpdate.WaitForTaskState(TaskService.GalTaskState.TASK_STATE_COMPLETE, 60) = True Then
                        taskCompletedSuccessfully = True
                    Else
                        taskCompletedSuccessfully = False
                    End If
                    ' Deleted whether or not it completed; an exception before this point leaves
                    ' the task behind, and the next call's pre-delete removes it.
                    If TaskService.IsGALTaskRegistered(swUpdate.TaskName) Then
                        TaskService.DeleteGALTask(swUpdate.TaskName)
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Covers verification and task errors alike; callers see only False.
                Return False
            End Try
            Return taskCompletedSuccessfully
        End Function

        Public Shared Function RestartOBVOTIXNotificationArea() As Boolean
            Dim swUpdate As GalWindowsTask
            Dim CurrentUsername As String
            Dim scheduledTaskName As String = "RestartOBVOTIXNotificationArea"
            Dim taskCompletedSuccessfully As Boolean
            Dim WorkingDirectoryPath As String = WorkingDirectory.GetWorkingDirectory
            ' Expected beside this assembly, at the working directory plus the process name and
            ' .exe.
            Dim OBVOTIXNotificationAreaFullPath As String = Path.Combine(WorkingDirectoryPath, String.Format("{0}.exe", ServiceAssistantUtilities.ServiceAssistantProcessName))
            Try
                ' Check if already running
                If ServiceAssistantUtilities.IsOBVOTIXNotificationAreaRunning() Then Return True
                If Not File.Exists(OBVOTIXNotificationAreaFullPath) Then Return False
                Dim verifier As New CodeSigning.SignatureVerifier()
                Dim verificationResult As CodeSigning.SignatureVerificationResult
                verificationResult = verifier.VerifyFile(OBVOTIXNotificationAreaFullPath)
                ' A file that fails the signature check is not launched and gives False.
                If Not verificationResult.IsTrustedGalFile Then Return False

                If TaskService.IsGALTaskRegistered(scheduledTaskName) Then
                    TaskService.DeleteGALTask(scheduledTaskName)
                End If
                swUpdate = New GalWindowsTask(scheduledTaskName, Nothing)
                swUpdate.TaskPrivilegeLevel = TaskService.PrivilegeLevel.PrivilegeHighest
                swUpdate.LogonType = TaskService.SecurityLogonType.TASK_LOGON_INTERACTIVE_TOKEN
                swUpdate.AddExecAction(OBVOTIXNotificationAreaFullPath, WorkingDirectoryPath, Nothing)
                CurrentUsername = ClientMachineInfo.DomainAndUsername
                ' Same user check as RestartGalProgram; the monitor counts a False here as a
                ' failed restart and backs off.
                If Not String.IsNullOrEmpty(CurrentUsername) AndAlso CurrentUsername <> "USER NOT LOGGED IN" Then
                    swUpdate.RegisterGALTask(CurrentUsername)
                    swUpdate.Run(Nothing)
                    ' NOTE: Task will have State=TASK_STATE_QUEUED, then TASK_STATE_READY, then TASK_STATE_RUNNING
                    ' Wait for TASK_STATE_COMPLETE
                    If swUpdate.WaitForTaskState(TaskService.GalTaskState.TASK_STATE_COMPLETE, 60) = True Then
                        taskCompletedSuccessfully = True
                    Else
                        taskCompletedSuccessfully = False
                    End If
                    If TaskService.IsGALTaskRegistered(swUpdate.TaskName) Then
                        TaskService.DeleteGALTask(swUpdate.TaskName)
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
            Return taskCompletedSuccessfully
        End Function
    End Class

End Namespace
