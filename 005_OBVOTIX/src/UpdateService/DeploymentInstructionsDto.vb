' Holds the settings for one deployment, such as the target program, file, version and checksum,
' how the program is stopped and restarted, retries, deferral and logging, and writes them as XML
' through XmlSerializableBase. Files go under a fixed subfolder of the common XML directory in the
' working directory. WriteToFile creates that folder if needed and never overwrites a file that
' already exists. When Encrypt is set, it writes a plain copy under a temporary name, encrypts it
' to the real name, and then removes the plain copy.
Imports System.Xml.Serialization
Imports OBVOTIX.Services.Core
Namespace UpdateService
<Serializable()>
Public Class DeploymentInstructionsDto
    Inherits XmlSerializableBase

    ''' <summary>
    ''' XmlIgnore keeps this out of the XML. The value is passed to the base constructor and used
    ''' again by WriteToFile to build the folder path, so both must agree.
    ''' </summary>
    <XmlIgnore> Public Const XmlSubfolder As String = "mupd"

    <XmlElement("ClientId")> Public Property ClientId As String
    <XmlElement("ProcessId")> Public Property ProcessId As String
    <XmlElement("ResponseMessageId")> Public Property ResponseMessageId As String
    <XmlElement("GalProgram")> Public Property GalProgram As String
    <XmlElement("Filename")> Public Property Filename As String
    <XmlElement("InstallVersion")> Public Property InstallVersion As String
    <XmlElement("FilenameMD5")> Public Property FilenameMD5 As String

    ''' <summary>
    ''' Nullable, so a missing date stays Nothing rather than a default date.
    ''' </summary>
    <XmlElement("ExecuteDate")> Public Property ExecuteDate As Nullable(Of Date)
    ''' <summary>
    ''' Defaults to True, so new instances, and XML without this element, send progress messages
    ''' unless this is set to False.
    ''' </summary>
    <XmlElement("SendProgressMessagesToMsgQue")> Public Property SendProgressMessagesToMsgQue As Boolean = True
    <XmlElement("ShowNotificationAfterUpdate")> Public Property ShowNotificationAfterUpdate As Boolean
    <XmlElement("ShowNotificationBeforeUpdate")> Public Property ShowNotificationBeforeUpdate As Boolean
    <XmlElement("WaitForGALProcessExit")> Public Property WaitForGALProcessExit As Boolean
    <XmlElement("KillGalProgramBeforeUpdate")> Public Property KillGalProgramBeforeUpdate As Boolean
    <XmlElement("CloseApplicationsGracefully")> Public Property CloseApplicationsGracefully As Boolean
    <XmlElement("AutoRestartGalProgramIfNeeded")> Public Property AutoRestartGalProgramIfNeeded As Boolean
    <XmlElement("RequireRebootAfterUpdate")> Public Property RequireRebootAfterUpdate As Boolean
    <XmlElement("AllowSameVersionReinstall")> Public Property AllowSameVersionReinstall As Boolean
    <XmlElement("RetryDownloadCount")> Public Property RetryDownloadCount As Integer
    <XmlElement("RequireInternetConnection")> Public Property RequireInternetConnection As Boolean
    <XmlElement("RetryUpdateOnFail")> Public Property RetryUpdateOnFail As Boolean
    <XmlElement("AllowUserToDefer")> Public Property AllowUserToDefer As Boolean
    <XmlElement("MaxDeferDays")> Public Property MaxDeferDays As Integer
    <XmlElement("BlockUpdateDuringWorkHours")> Public Property BlockUpdateDuringWorkHours As Boolean
    <XmlElement("ForceUpdateAfterDeadline")> Public Property ForceUpdateAfterDeadline As Boolean
    <XmlElement("EnableLogging")> Public Property EnableLogging As Boolean
    <XmlElement("IncludeDebugInfo")> Public Property IncludeDebugInfo As Boolean
    <XmlElement("LogToEventViewer")> Public Property LogToEventViewer As Boolean
    <XmlElement("ShowProgressToUser")> Public Property ShowProgressToUser As Boolean
    <XmlElement("AllowUserCancel")> Public Property AllowUserCancel As Boolean
    <XmlElement("RequireAcknowledgementToProceed")> Public Property RequireAcknowledgementToProceed As Boolean
    <XmlElement("VerifyChecksumBeforeInstall")> Public Property VerifyChecksumBeforeInstall As Boolean
    <XmlElement("VerifyUpdateFileSize")> Public Property VerifyUpdateFileSize As Boolean
    <XmlElement("Filesize")> Public Property Filesize As Long
    <XmlElement("UpdateMustSucceed")> Public Property UpdateMustSucceed As Boolean
    <XmlElement("UseTempDownloadDirectory")> Public Property UseTempDownloadDirectory As Boolean
    <XmlElement("CleanTempFilesAfterUpdate")> Public Property CleanTempFilesAfterUpdate As Boolean
    <XmlElement("UpdateCanExpire")> Public Property UpdateCanExpire As Boolean
    <XmlElement("UpdateExpiration")> Public Property UpdateExpiration As Date
    ''' <summary>
    ''' Not serialized. It only tells WriteToFile whether to encrypt, so it has to be set on each
    ''' instance before writing.
    ''' </summary>
    <XmlIgnore> Public Property Encrypt As Boolean

    Public ReadOnly Property DataTransferFileExists As Boolean
        Get
            ' Checks the path built from the current XmlFileName, which during an encrypted write
            ' is briefly the temporary name.
            Return IO.File.Exists(XmlFilePath)
        End Get
    End Property

    ''' <summary>
    ''' The name and the fixed subfolder go to the base class, which uses them to build XmlFilePath.
    ''' </summary>
    Public Sub New(XmlFilename As String)
        MyBase.New(XmlFilename, XmlSubfolder)
    End Sub

    Protected Sub New()
    End Sub

    Public Overrides Sub WriteToFile()
        Try
            ' The target folder has to exist before the base write or the encryption step can
            ' create a file in it.
            If IO.Directory.Exists(IO.Path.Combine(WorkingDirectory.GetWorkingDirectory, WorkingDirectory.CommonXmlFilesDirectory, XmlSubfolder)) = False Then
                IO.Directory.CreateDirectory(IO.Path.Combine(WorkingDirectory.GetWorkingDirectory, WorkingDirectory.CommonXmlFilesDirectory, XmlSubfolder))
            End If
            ' A file already at XmlFilePath makes the method return without writing, so an earlier
            ' set of instructions is kept.
            If IO.File.Exists(XmlFilePath) = True Then Exit Sub
            If Encrypt Then
                Dim xmlFile As String = Me.XmlFileName
                ' The plain XML is first written under a random ten-character name, so it never
                ' sits at the final name.
                Me.XmlFileName = Guid.NewGuid().ToString("N").Substring(0, 10)
                MyBase.WriteToFile()
                ' Read while the temporary name is still set, so it names the plain copy that is
                ' deleted below, also when encrypting fails.
                Dim plainFilePath = Me.XmlFilePath
                Try
                    ' The encrypted output always gets the original name plus ".xml" in the
                    ' subfolder. The key comes from the "enc" application setting.
                    WorkingDirectory.EncryptFile(Me.XmlFilePath, IO.Path.Combine(WorkingDirectory.GetWorkingDirectory, WorkingDirectory.CommonXmlFilesDirectory, XmlSubfolder, String.Format("{0}.xml", xmlFile)), System.Configuration.ConfigurationManager.AppSettings("enc"))
                Finally
                    ' Put back in Finally, so the object keeps its real name even if encryption
                    ' throws.
                    Me.XmlFileName = xmlFile
                    If IO.File.Exists(plainFilePath) Then IO.File.Delete(plainFilePath)
                End Try
            Else
                MyBase.WriteToFile()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
