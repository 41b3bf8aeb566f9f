' Stand-in for ElnetoShared, the engine's shared library: the utilities, log and keyword list
' that MailBeat calls, written from those calls.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Namespace ElnetoShared
    Public Module CYSUtil
        Public Function YSUtil_GetAppTitle() As String
            Return "Elneto"
        End Function

        ''' <summary>The engine's data folder, per user or for all users, made if missing; ends in a separator.</summary>
        Public Function YSUtil_GetAppDataFolder(ByVal allUsers As Boolean) As String
            Dim root As Environment.SpecialFolder = If(allUsers, Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolder.ApplicationData)
            Dim folder As String = Path.Combine(Environment.GetFolderPath(root), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>Stands in for the engine's message box: writes title and text to standard error
        ''' and answers Ok, so that unattended runs never stop on it.</summary>
        Public Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As MsgBoxResult = MsgBoxResult.Ok, Optional ByVal title As String = "") As MsgBoxResult
            Console.Error.WriteLine(title & ": " & prompt)
            Return MsgBoxResult.Ok
        End Function

        Public Function YSUtil_GetMD5FromStringConvertToGUID(ByVal text As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        ''' <summary>No volume licence is installed here, so no licensed user name is found.</summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        Public Sub YSUtil_DestroyComObject(ByRef comObject As Object)
            If comObject IsNot Nothing AndAlso Marshal.IsComObject(comObject) Then Marshal.ReleaseComObject(comObject)
            comObject = Nothing
        End Sub

        Public Sub YSUtil_SetTheme(ByVal form As System.Windows.Forms.Form)
            form.Font = System.Drawing.SystemFonts.MessageBoxFont
        End Sub
    End Module

    Public Module COutlookUtil
        Public Const MSGFLAG_READ As Integer = 1
        Public Const MSGFLAG_UNMODIFIED As Integer = 2

        Public Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function
    End Module

    Public Class CLog
        ''' <summary>Appends a time-stamped line to section.log in the app data folder.</summary>
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal showMessage As Boolean)
            File.AppendAllText(YSUtil_GetAppDataFolder(False) & section & ".log", Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & functionName & vbTab & message & Environment.NewLine)
            If showMessage Then YSUtil_MsgBox(message, , section)
        End Sub
    End Class

    Public Class CKeywords
        Private m_phrases() As String = {}

        Public Property KeywordListDelimiter As String

        ''' <summary>Setting the list splits it on the exact delimiter.</summary>
        Public Property KeywordList As String
            Get
                Return String.Join(KeywordListDelimiter, m_phrases)
            End Get
            Set(ByVal value As String)
                m_phrases = value.Split({KeywordListDelimiter}, StringSplitOptions.None)
            End Set
        End Property

        Public ReadOnly Property PhraseCount As Integer
            Get
                Return m_phrases.Length
            End Get
        End Property

        Public Function PhraseItem(ByVal index As Integer) As String
            Return m_phrases(index)
        End Function
    End Class
End Namespace
