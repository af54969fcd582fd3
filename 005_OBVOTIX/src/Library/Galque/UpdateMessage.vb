Imports System.Globalization

Namespace Galque

    ''' <summary>
    ''' A deployment order from the update server. Its MSGTXT holds one pair per property, named as
    ''' the property (the program as GALPRG, as in the other messages); a missing or unreadable
    ''' value leaves the property's default.
    ''' </summary>
    Public Class UpdateMessage
        Inherits Message

        ''' <summary>
        ''' Filled from the GALPRG pair; ParseMessageText skips this property in its reflection
        ''' loop.
        ''' </summary>
        Public Property GalProgram As String
        Public Property FilenameForUpdate As String
        Public Property MD5 As String
        Public Property Filesize As Long
        Public Property InstallVersion As String
        ''' <summary>
        ''' Nullable, so it stays Nothing when MSGTXT has no usable value; the conversion loop
        ''' unwraps it to Date first.
        ''' </summary>
        Public Property ScheduledUpdateDatetime As Date?
        Public Property RequireInternetConnection As Boolean
        Public Property RetryUpdateOnFail As Boolean
        Public Property AllowUserToDefer As Boolean
        Public Property MaxDeferDays As Integer
        Public Property BlockUpdateDuringWorkHours As Boolean
        Public Property ForceUpdateAfterDeadline As Boolean
        Public Property EnableLogging As Boolean
        Public Property IncludeDebugInfo As Boolean
        Public Property AllowUserCancel As Boolean
        Public Property ShowProgress As Boolean
        Public Property RetryDownloadCount As Integer
        Public Property RequireAcknowledgementToProceed As Boolean
        Public Property VerifyChecksumBeforeInstall As Boolean
        Public Property VerifyUpdateFileSize As Boolean
        Public Property UseTempDownloadDirectory As Boolean
        Public Property CleanTempFilesAfterUpdate As Boolean
        Public Property UpdateCanExpire As Boolean
        ''' <summary>
        ''' Only consulted when UpdateCanExpire is True.
        ''' </summary>
        Public Property UpdateExpiration As Date
        Public Property LogToEventViewer As Boolean
        Public Property AllowSameVersionReinstall As Boolean
        Public Property CloseApplicationsGracefully As Boolean
        Public Property AutoRestartGalProgramIfNeeded As Boolean
        Public Property KillGalProgramBeforeUpdate As Boolean
        Public Property WaitForGALProcessExit As Boolean
        Public Property ShowNotificationBeforeUpdate As Boolean
        Public Property ShowNotificationAfterUpdate As Boolean
        Public Property RequireRebootAfterUpdate As Boolean
        ''' <summary>
        ''' Defaults to True; only a pair with a convertible value, such as "False", turns it off.
        ''' </summary>
        Public Property SendProgressMessagesToMsgQue As Boolean = True
        Public Property UpdateMustSucceed As Boolean

        Public Overrides ReadOnly Property IsExpired As Boolean
            Get
                ' With UpdateCanExpire False the message never expires, whatever UpdateExpiration
                ' holds. With True and an expiration already past, it is expired.
                Return UpdateCanExpire AndAlso UpdateExpiration < Now
            End Get
        End Property

        Public Overrides Sub ParseMessageText(Text As String)
            ' The base fills the pair list first, and every GetMsgTxt call below reads from it.
            MyBase.ParseMessageText(Text)
            GalProgram = GetMsgTxt("GALPRG")
            For Each Prop In GetType(UpdateMessage).GetProperties()
                ' Inherited Message properties (MessageID, MessageType and the rest) are skipped,
                ' so MSGTXT pairs cannot overwrite header fields. The read-only IsExpired and the
                ' separately set GalProgram are skipped as well.
                If Prop.DeclaringType IsNot GetType(UpdateMessage) OrElse Not Prop.CanWrite OrElse Prop.Name = NameOf(GalProgram) Then Continue For
                ' Keys match the property name ignoring case, and the first pair with that key
                ' wins.
                Dim Value As String = GetMsgTxt(Prop.Name)
                ' An empty or missing value leaves the property at its default, e.g.
                ' SendProgressMessagesToMsgQue stays True.
                If Value = "" Then Continue For
                Try
                    ' Convert.ChangeType cannot target Nullable(Of Date), so the underlying Date
                    ' is used instead.
                    Dim Target As Type = If(Nullable.GetUnderlyingType(Prop.PropertyType), Prop.PropertyType)
                    ' Converts with the invariant culture. "Filesize=1048576" gives a Long of
                    ' 1048576, "True" or "true" gives a Boolean, and the yyyy-MM-ddTHH:mm:ss form
                    ' that ToWire writes gives a Date. A value that fails to convert, such as
                    ' "yes" for a Boolean, is swallowed and the default stays.
                    Prop.SetValue(Me, Convert.ChangeType(Value, Target, CultureInfo.InvariantCulture))
                Catch ex As Exception
                End Try
            Next
        End Sub

    End Class

End Namespace
