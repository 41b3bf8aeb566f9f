' Stand-in for Microsoft.Office.Interop.Outlook: Outlook is a host program and no interop package
' is served. A mailbox is a folder on disk with one subfolder per Outlook folder (Inbox, Drafts,
' Sent Items, Outbox) and one text file per item: lines "Name: value" for its properties, a blank
' line, then the body, so that incoming mail can be written by hand. Outbox is where sent mail
' is handed to the mail server.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook
    Public Enum OlDefaultFolders
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Class Application
        Friend ReadOnly MailboxPath As String
        Private ReadOnly m_namespace As [NameSpace]

        Public Sub New(ByVal mailboxPath As String)
            Me.MailboxPath = Path.GetFullPath(mailboxPath)
            For Each folder As String In {"Inbox", "Drafts", "Sent Items", "Outbox"}
                Directory.CreateDirectory(Path.Combine(Me.MailboxPath, folder))
            Next
            m_namespace = New [NameSpace](Me)
        End Sub

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_namespace
        End Function

        Public ReadOnly Property Version As String
            Get
                ' This stub always gives a fixed version string, whereas Outlook reports the
                ' version of the copy that is installed.
                Return "16.0.0.0"
            End Get
        End Property
    End Class

    Public Class [NameSpace]
        Friend ReadOnly App As Application

        Friend Sub New(ByVal app As Application)
            Me.App = app
        End Sub

        ''' <summary>Outlook's MAPI session; here the namespace itself, through which the Redemption
        ''' stand-in opens the same mailbox.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folder As OlDefaultFolders) As MAPIFolder
            Select Case folder
                Case OlDefaultFolders.olFolderInbox : Return New MAPIFolder(App, "Inbox")
                Case OlDefaultFolders.olFolderDrafts : Return New MAPIFolder(App, "Drafts")
                Case OlDefaultFolders.olFolderSentMail : Return New MAPIFolder(App, "Sent Items")
                ' In this stub any other folder, such as Calendar or Deleted Items, gives Outbox,
                ' whereas Outlook returns the folder asked for.
                Case Else : Return New MAPIFolder(App, "Outbox")
            End Select
        End Function

        ''' <summary>A folder's EntryID is its subfolder's name.</summary>
        Public Function GetFolderFromID(ByVal entryIDFolder As String, Optional ByVal entryIDStore As String = "") As MAPIFolder
            ' This stub ignores the store ID, whereas Outlook uses it to find the folder in that
            ' store.
            If Not Directory.Exists(Path.Combine(App.MailboxPath, entryIDFolder)) Then Throw New ArgumentException("The folder " & entryIDFolder & " was not found.")
            Return New MAPIFolder(App, entryIDFolder)
        End Function
    End Class

    Public Class MAPIFolder
        Private ReadOnly m_app As Application

        Friend Sub New(ByVal app As Application, ByVal name As String)
            m_app = app
            EntryID = name
        End Sub

        Public ReadOnly Property EntryID As String

        Public ReadOnly Property StoreID As String
            Get
                ' This stub gives the mailbox path, whereas Outlook gives a hex string made from
                ' the store's entry ID.
                Return m_app.MailboxPath
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Return "\\" & Path.GetFileName(m_app.MailboxPath) & "\" & EntryID
            End Get
        End Property

        Friend Function ItemFiles() As String()
            Dim files As String() = Directory.GetFiles(Path.Combine(m_app.MailboxPath, EntryID), "*.txt")
            Array.Sort(files, StringComparer.Ordinal)
            Return files
        End Function

        Friend Function Items() As List(Of MailItem)
            Return ItemFiles().Select(Function(file) New MailItem(m_app, file)).ToList()
        End Function
    End Class

    Public Class MailItem
        Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"
        Private ReadOnly m_app As Application
        Private ReadOnly m_properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private m_file As String
        Private m_body As String = ""
        Private m_saved As Boolean
        Private m_deleted As Boolean

        Public Property DeleteAfterSubmit As Boolean

        Friend Sub New(ByVal app As Application, Optional ByVal file As String = Nothing)
            m_app = app
            If file Is Nothing Then Return
            m_file = file
            Dim text As String = System.IO.File.ReadAllText(file).Replace(vbCrLf, vbLf)
            Dim split As Integer = text.IndexOf(vbLf & vbLf)
            If split < 0 Then split = text.Length
            For Each line As String In text.Substring(0, split).Split(CChar(vbLf))
                Dim colon As Integer = line.IndexOf(":"c)
                If colon > 0 Then m_properties(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            Next
            If split < text.Length Then m_body = text.Substring(split + 2)
            ' Outlook stamps mail on arrival; a file written by hand without one gets its write time.
            If Prop("ReceivedTime") = "" Then m_properties("ReceivedTime") = System.IO.File.GetLastWriteTime(file).ToString(DateFormat)
            m_saved = True
        End Sub

        ''' <summary>Like Outlook, a deleted item raises when it is read.</summary>
        Friend Function Prop(ByVal name As String) As String
            If m_deleted Then Throw New InvalidOperationException("The item has been moved or deleted.")
            Dim value As String = Nothing
            Return If(m_properties.TryGetValue(name, value), value, "")
        End Function

        Private Sub SetProp(ByVal name As String, ByVal value As String)
            m_properties(name) = value
            m_saved = False
        End Sub

        ''' <summary>The item's folder and file name, or empty before it is saved.</summary>
        Public ReadOnly Property EntryID As String
            Get
                If m_file Is Nothing Then Return ""
                Return Path.GetFileName(Path.GetDirectoryName(m_file)) & "/" & Path.GetFileName(m_file)
            End Get
        End Property

        Public Property Subject As String
            Get
                Return Prop("Subject")
            End Get
            Set(ByVal value As String)
                SetProp("Subject", value)
            End Set
        End Property

        Public Property [To] As String
            Get
                Return Prop("To")
            End Get
            Set(ByVal value As String)
                SetProp("To", value)
            End Set
        End Property

        Public Property Body As String
            Get
                Return m_body
            End Get
            Set(ByVal value As String)
                m_body = value
                m_saved = False
            End Set
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return Prop("SenderName")
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return Prop("SenderEmailAddress")
            End Get
        End Property

        Public ReadOnly Property MessageClass As String
            Get
                Return If(Prop("MessageClass") = "", "IPM.Note", Prop("MessageClass"))
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return If(Prop("ReceivedTime") = "", Date.MinValue, Date.Parse(Prop("ReceivedTime")))
            End Get
        End Property

        ''' <summary>Mail is unread until its file says otherwise.</summary>
        Public Property UnRead As Boolean
            Get
                Return Not Prop("UnRead").Equals("False", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                SetProp("UnRead", CStr(value))
            End Set
        End Property

        ''' <summary>The subject without its RE: and FW: prefixes.</summary>
        Public ReadOnly Property ConversationTopic As String
            Get
                Return Regex.Replace(Subject, "^(\s*(RE|FWD?)\s*:)*\s*", "", RegexOptions.IgnoreCase)
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return m_saved
            End Get
        End Property

        Public ReadOnly Property Submitted As Boolean
            Get
                Return Prop("SentOn") <> ""
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return Submitted OrElse m_properties.ContainsKey("ReceivedTime")
            End Get
        End Property

        Public ReadOnly Property Attachments As New Attachments

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(Me)
            End Get
        End Property

        Public Function Reply() As MailItem
            Dim answer As New MailItem(m_app)
            answer.To = If(SenderEmailAddress <> "", SenderEmailAddress, SenderName)
            answer.Subject = "RE: " & Subject
            answer.Body = vbCrLf & "-----Original Message-----" & vbCrLf & Body
            Return answer
        End Function

        ''' <summary>Hands the mail to the server by putting it into Outbox, and keeps a copy in Sent
        ''' Items unless DeleteAfterSubmit.</summary>
        Public Sub Send()
            ' In this stub the item's own file, such as a saved draft, stays where it is, whereas
            ' Outlook moves a sent item out of its folder.
            SetProp("SentOn", Now.ToString(DateFormat))
            WriteTo(NewFile("Outbox"))
            If Not DeleteAfterSubmit Then WriteTo(NewFile("Sent Items"))
        End Sub

        ''' <summary>Writes the item's file; a new item is saved into Drafts.</summary>
        Public Sub Save()
            If m_file Is Nothing Then m_file = NewFile("Drafts")
            WriteTo(m_file)
            m_saved = True
        End Sub

        Public Sub Delete()
            ' This stub removes the file outright, whereas Outlook moves a deleted item into
            ' Deleted Items.
            System.IO.File.Delete(m_file)
            m_deleted = True
        End Sub

        Private Function NewFile(ByVal folder As String) As String
            Return Path.Combine(m_app.MailboxPath, folder, Guid.NewGuid().ToString("N") & ".txt")
        End Function

        Private Sub WriteTo(ByVal file As String)
            Dim lines As IEnumerable(Of String) = m_properties.Select(Function(p) p.Key & ": " & p.Value)
            System.IO.File.WriteAllText(file, String.Join(vbLf, lines) & vbLf & vbLf & m_body)
        End Sub
    End Class

    ''' <summary>The stand-in's mail carries no attachments.</summary>
    Public Class Attachments
        Public ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Class PropertyAccessor
        Private ReadOnly m_item As MailItem

        Friend Sub New(ByVal item As MailItem)
            m_item = item
        End Sub

        ''' <summary>Answers the security flags property (0x6E010003) from the item's SecurityFlags
        ''' line; like Outlook, raises for a property the item does not have.</summary>
        Public Function GetProperty(ByVal schemaName As String) As Object
            ' In this stub any other property raises, even one that Outlook would return.
            If Not schemaName.EndsWith("/0x6E010003", StringComparison.OrdinalIgnoreCase) OrElse m_item.Prop("SecurityFlags") = "" Then Throw New ArgumentException("The property " & schemaName & " is unknown or cannot be found.")
            Return CInt(Val(m_item.Prop("SecurityFlags")))
        End Function
    End Class

    ''' <summary>
    ''' Empty in this stub, whereas Outlook's Explorer and Inspector carry the window's members,
    ''' such as Caption.
    ''' </summary>
    Public Class Explorer
    End Class

    Public Class Inspector
    End Class
End Namespace
