' Modal warning dialog. The caller sets MissiveMessage before showing it, Load copies that text
' into the label once, and OK closes the form.
Option Strict On
Option Explicit On

Imports MailBeat.MailBeatShared
Imports ElnetoShared


Public Class frmWarningWindow
    Private m_missiveMessage As String

    Private Sub frmWarningWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        YSUtil_SetTheme(Me)
        lblMissiveMessage.Text = Me.m_missiveMessage
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.Close()
    End Sub

    Public Property MissiveMessage() As String
        Get
            Return m_missiveMessage
        End Get
        Set(ByVal Value As String)
            ' Setting this after the form has loaded does not update the label.
            m_missiveMessage = Value
        End Set
    End Property

End Class
