' Holds one tracked message record (recipient, subject, send interval in minutes, timing text and
' a waiting flag) and raises the configured alerts, whose text says no response has come from the
' recipient since the last send. PerformAction reads three on/off settings from the "MailBeat"
' section and runs e-mail, the warning window and the sound in that fixed order. The window is
' shown modally, so a later sound waits until the user closes it. ToXML writes the record as a
' <Missive> element whose child order must match the positional reader in CMissives.ReadFromXML.
Option Strict On
Option Explicit On

Imports ElnetoInterfaceEngine
Imports ElnetoShared

Namespace MailBeatShared
    Public Class CMissive
        Private m_missiveId As Integer
        Private m_missiveTo As String
        Private m_missiveSubject As String
        Private m_missiveFrequency As Integer   ' in minutes
        ''' <summary>
        ''' Kept as the exact text read from or written to the settings file and inserted as is into
        ''' alert messages and ToXML; nothing here parses it as a date.
        ''' </summary>
        Private m_lastSent As String
        Private m_waitingForResponse As Boolean
        Private m_lastResponseReceived As String


        Sub New()

        End Sub


        Public Property MissiveId() As Integer
            Get
                Return m_missiveId
            End Get
            Set(ByVal value As Integer)
                m_missiveId = value
            End Set
        End Property

        Public Property MissiveTo() As String
            Get
                Return m_missiveTo
            End Get
            Set(ByVal Value As String)
                m_missiveTo = Value
            End Set
        End Property

        Public Property MissiveSubject() As String
            Get
                Return m_missiveSubject
            End Get
            Set(ByVal Value As String)
                m_missiveSubject = Value
            End Set
        End Property

        Public Property MissiveFrequency() As Integer
            Get
                Return m_missiveFrequency
            End Get
            Set(ByVal Value As Integer)
                m_missiveFrequency = Value
            End Set
        End Property

        Public Property LastSent() As String
            Get
                Return m_lastSent
            End Get
            Set(ByVal Value As String)
                m_lastSent = Value
            End Set
        End Property

        Public Property WaitingForResponse() As Boolean
            Get
                Return m_waitingForResponse
            End Get
            Set(ByVal Value As Boolean)
                m_waitingForResponse = Value
            End Set
        End Property

        Public Property LastResponseReceived() As String
            Get
                Return m_lastResponseReceived
            End Get
            Set(ByVal Value As String)
                m_lastResponseReceived = Value
            End Set
        End Property


        ''' <summary>
        ''' Settings are re-read on every call, so changes take effect without reloading the
        ''' missive.
        ''' </summary>
        Public Function PerformAction(ByVal theEngine As IEngineAPI) As Boolean
            Dim bSendEmail As Boolean
            Dim bShowWindow As Boolean
            Dim bPlaySound As Boolean

            WriteToLog("PerformAction", "Entering")

            ' Stored settings are text, and CType turns "True" or "False" into a Boolean. With
            ' nothing stored, the defaults leave the warning window as the only action switched
            ' on.
            bSendEmail = CType(GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionSendEmailWanted, "False"), Boolean)
            If bSendEmail Then
                SendEmail(theEngine)
            End If

            bShowWindow = CType(GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionShowWindowWanted, "True"), Boolean)
            If bShowWindow Then
                ShowWarningWindow()
            End If

            bPlaySound = CType(GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionPlaySoundWanted, "False"), Boolean)
            If bPlaySound Then
                PlaySound()
            End If

            WriteToLog("PerformAction", "Leaving")

        End Function

        ''' <summary>
        ''' Returns True only when YSSendEmail reports a nonzero result; PerformAction ignores the
        ''' return value.
        ''' </summary>
        Private Function SendEmail(ByVal theEngine As IEngineAPI) As Boolean
            Dim retval As Boolean
            Dim email_to As String
            Dim email_subject As String
            Dim email_body As String
            Dim msg As String
            Dim result As Integer

            retval = False

            email_to = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionMessageTo, "")
            email_subject = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionMessageSubject, "Warning: MailBeat message not replied to")
            msg = "Warning: There has been no response received from " & m_missiveTo & " since " & m_lastSent & "."
            ' The built-in warning text is only a fallback. A stored ActionMessageBody replaces it
            ' entirely, so a custom body does not include the recipient or the send time.
            email_body = GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionMessageBody, msg)
            result = theEngine.YSSendEmail(email_to, email_subject, email_body)
            If result <> 0 Then
                retval = True
            End If
            Return retval
        End Function

        Private Function ShowWarningWindow() As Boolean

            ' The form is kept in the shared module field so repeated alerts reuse one instance. A
            ' disposed form cannot be shown again, so it is replaced.
            If m_frmWarningWindow Is Nothing Then
                m_frmWarningWindow = New frmWarningWindow
            End If
            If m_frmWarningWindow.IsDisposed Then
                m_frmWarningWindow = Nothing
                m_frmWarningWindow = New frmWarningWindow
            End If

            WriteToLog("ShowWarningWindow", "Visible: " & CStr(m_frmWarningWindow.Visible))
            ' If an earlier alert's dialog is still open, that window is flashed instead of
            ' opening a second one, and its message text is left unchanged.
            If m_frmWarningWindow.Visible Then
                FlashWindow(m_frmWarningWindow.Handle)
            Else
                ' The message must be set before ShowDialog, because the form copies it into its
                ' label in its Load handler.
                m_frmWarningWindow.MissiveMessage = "Warning: There has been no response received from " & m_missiveTo & " since " & m_lastSent & "."
                m_frmWarningWindow.ShowDialog()
            End If

        End Function

        Private Function PlaySound() As Boolean
            ' The file path comes from ActionPlaySoundFile, which has an empty default.
            My.Computer.Audio.Play(GetSetting(YSUtil_GetAppTitle(), m_section, m_prefActionPlaySoundFile, ""))
        End Function

        ''' <summary>
        ''' Elements are written in the fixed order Id, To, Subject, Frequency, WaitingForResponse,
        ''' LastSent, LastResponseReceived. ReadFromXML reads children by position, so reordering or
        ''' inserting elements here breaks loading.
        ''' </summary>
        Public Function ToXML() As String
            Dim contents As String

            contents = "<Missive>" & vbNewLine
            contents = contents & vbTab & "<MissiveId>" & CStr(m_missiveId) & "</MissiveId>" & vbNewLine
            contents = contents & vbTab & "<MissiveTo>" & XMLEncode(m_missiveTo) & "</MissiveTo>" & vbNewLine
            contents = contents & vbTab & "<MissiveSubject>" & XMLEncode(m_missiveSubject) & "</MissiveSubject>" & vbNewLine
            contents = contents & vbTab & "<MissiveFrequency>" & CStr(m_missiveFrequency) & "</MissiveFrequency>" & vbNewLine
            ' CStr gives "True" or "False", which CBool in ReadFromXML converts back. Only To and
            ' Subject pass through XMLEncode; the two time strings are written as is.
            contents = contents & vbTab & "<WaitingForResponse>" & CStr(m_waitingForResponse) & "</WaitingForResponse>" & vbNewLine
            contents = contents & vbTab & "<LastSent>" & m_lastSent & "</LastSent>" & vbNewLine
            contents = contents & vbTab & "<LastResponseReceived>" & m_lastResponseReceived & "</LastResponseReceived>" & vbNewLine
            contents = contents & "</Missive>" & vbNewLine
            ToXML = contents

        End Function

    End Class
End Namespace
