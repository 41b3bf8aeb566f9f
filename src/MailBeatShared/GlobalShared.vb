' Holds the setting names and shared state that CMissive and CMissives read, plus small helpers
' they call for escaping hand-built XML, flashing a window through user32, finding an Outlook
' folder and logging. Setting keys are read with GetSetting under the "MailBeat" section.
' m_frmWarningWindow is the one warning window that every CMissive reuses.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop
Imports ElnetoShared
Imports System.Runtime.InteropServices

Namespace MailBeatShared
Module GlobalShared
    Public Const m_section = "MailBeat"
    Public Const m_friendlyName = "MailBeat"
    ' MailBeatShared Preferences
    Public Const m_prefTimerEnabled = "TimerEnabled"
    Public Const m_prefTimerGranularity = "TimerGranularity"
    Public Const m_prefMissiveFolderFullPath = "MissiveFolderFullPath"
    Public Const m_prefMissiveFolderEntryId = "MissiveFolderEntryId"
    Public Const m_prefMissiveFolderStoreId = "MissiveFolderStoreId"
    Public Const m_prefDeleteMissivesWanted = "DeleteMissivesWanted"
    Public Const m_prefRepliesFromThisMachineWanted = "RepliesFromThisMachineWanted"
    Public Const m_prefActionSendEmailWanted = "ActionSendEmailWanted"
    Public Const m_prefActionShowWindowWanted = "ActionShowWindowWanted"
    Public Const m_prefActionPlaySoundWanted = "ActionPlaySoundWanted"
    Public Const m_prefActionPlaySoundFile = "ActionPlaySoundFile"
    Public Const m_prefActionMessageTo = "ActionMessageTo"
    Public Const m_prefActionMessageSubject = "ActionMessageSubject"
    Public Const m_prefActionMessageBody = "ActionMessageBody"

    Public Const m_missiveSubjectPreamble = "MailBeat Missive"

    Public m_frmWarningWindow As frmWarningWindow

    Private Declare Function FlashWindowEx Lib "user32.dll" (ByRef pfwi As FLASHWINFO) As Integer

    ''' <summary>
    ''' Sequential layout keeps the fields in the native FLASHWINFO order, so FlashWindowEx can read
    ''' the structure passed by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure FLASHWINFO
        Public cbSize As Integer
        Public hWnd As IntPtr
        Public dwFlags As Integer
        Public uCount As Integer
        Public dwTimeout As Integer
    End Structure

    Private Const FLASHW_CAPTION As Integer = 1
    Private Const FLASHW_TRAY As Integer = &H2
    Private Const FLASHW_ALL As Integer = (FLASHW_CAPTION Or FLASHW_TRAY)

    ''' <summary>
    ''' cbSize must hold the marshalled structure size for the call to accept it. FLASHW_ALL (1 Or 2
    ''' = 3) flashes both the caption and the taskbar button, 5 times at 1000 ms intervals.
    ''' </summary>
    Public Sub FlashWindow(ByVal hWnd As IntPtr)
        Dim fwi As FLASHWINFO
        fwi = New FLASHWINFO
        fwi.cbSize = Marshal.SizeOf(fwi)
        fwi.hWnd = hWnd
        fwi.dwFlags = FLASHW_ALL
        fwi.uCount = 5
        fwi.dwTimeout = 1000
        FlashWindowEx(fwi)
    End Sub

    Public Function XMLEncode(ByVal expression As String) As String  ' converts invalid characters into Xml-compatable characters
        Dim retval As String
        retval = expression
        ' & is replaced first so the & inside the entities added next is not escaped again: "a<b"
        ' becomes "a&lt;b", not "a&amp;lt;b".
        retval = Replace(retval, "&", "&amp;")
        retval = Replace(retval, "<", "&lt;")
        retval = Replace(retval, ">", "&gt;")
        XMLEncode = retval
    End Function

    Public Function XMLDecode(ByVal expression As String) As String  ' converts Xml-compatable characters back to plain text
        Dim retval As String
        retval = expression
        retval = Replace(retval, "&lt;", "<")
        retval = Replace(retval, "&gt;", ">")
        ' &amp; is decoded last so escaped entity text survives: "&amp;lt;" becomes "&lt;" rather
        ' than "<".
        retval = Replace(retval, "&amp;", "&")
        XMLDecode = retval
    End Function

    ''' <summary>
    ''' Errors are suppressed. A failed first lookup leaves dupFolder Nothing and triggers the retry
    ''' with StoreId. If both fail, the error is cleared and Nothing is returned.
    ''' </summary>
    Public Function GetFolder(ByVal olNamespace As Outlook.NameSpace, ByVal EntryId As String, ByVal StoreId As String) As Outlook.MAPIFolder
        ' it is faster if we have the StoreId to send to Outlook, but if we don't, then send nothing

        On Error Resume Next
        Dim dupFolder As Outlook.MAPIFolder

        dupFolder = olNamespace.GetFolderFromID(EntryId)
        If dupFolder Is Nothing Then
            dupFolder = olNamespace.GetFolderFromID(EntryId, StoreId)
        End If
        Err.Clear()
        GetFolder = dupFolder
        dupFolder = Nothing
    End Function

    ''' <summary>
    ''' Creates a new CLog for each call and saves the message under the "MailBeat" section.
    ''' </summary>
    Public Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim log As New CLog

        log.SaveMessage(m_section, functionName, msg, False)
        log = Nothing
    End Sub

End Module
End Namespace
