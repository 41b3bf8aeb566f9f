' Replacement for Redemption, a COM library that is not served: its RDO objects over the Outlook
' stand-in's mailbox. CreateObject("SSOutlook.SSRDOSession") makes the session through its ProgId.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption
    Public Enum rdoDefaultFolders
        olFolderDrafts = 16
    End Enum

    <ComVisible(True), ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        ''' <summary>Outlook's MAPI session, through which this session opens the same mailbox.</summary>
        Public Property MAPIOBJECT As Object

        Private ReadOnly Property Session As [NameSpace]
            Get
                Return CType(MAPIOBJECT, [NameSpace])
            End Get
        End Property

        ''' <summary>With GetEncryptedMessage the item comes back as an RDOEncryptedMessage.</summary>
        Public Function GetRDOObjectFromOutlookObject(ByVal outlookObject As Object, Optional ByVal GetEncryptedMessage As Boolean = False) As Object
            If GetEncryptedMessage Then Return New RDOEncryptedMessage(CType(outlookObject, MailItem))
            Return New RDOMail(CType(outlookObject, MailItem))
        End Function

        Public Function GetMessageFromID(ByVal entryID As String) As RDOMail
            Return New RDOMail(New MailItem(Session.App, Path.Combine(Session.App.MailboxPath, entryID)))
        End Function

        Public Function GetDefaultFolder(ByVal folder As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(Session.GetDefaultFolder(CType(folder, OlDefaultFolders)))
        End Function
    End Class

    Public Class RDOMail
        Private ReadOnly m_item As MailItem

        Friend Sub New(ByVal item As MailItem)
            m_item = item
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return m_item.Subject
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return m_item.SenderEmailAddress
            End Get
        End Property

        ''' <summary>Nothing when the sender has no SMTP address.</summary>
        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                If Not SenderEmailAddress.Contains("@") Then Return Nothing
                Return New RDOAddressEntry With {.SMTPAddress = SenderEmailAddress}
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return m_item.Attachments
            End Get
        End Property

        Friend ReadOnly Property Item As MailItem
            Get
                Return m_item
            End Get
        End Property
    End Class

    ''' <summary>A signed or encrypted mail. The stand-in's mail carries its content in the clear,
    ''' so the decrypted message is the same content.</summary>
    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(ByVal item As MailItem)
            MyBase.New(item)
        End Sub

        Public Function GetDecryptedMessage() As RDOMail
            Return New RDOMail(Item)
        End Function
    End Class

    Public Class RDOAddressEntry
        Public Property SMTPAddress As String
    End Class

    Public Class RDOFolder
        Private ReadOnly m_folder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(m_folder.Items().Select(Function(item) New RDOMail(item)).ToList())
            End Get
        End Property
    End Class

    Public Class RDOItems
        Private ReadOnly m_items As List(Of RDOMail)

        Friend Sub New(ByVal items As List(Of RDOMail))
            m_items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>Items are numbered from 1.</summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As RDOMail
            Get
                Return m_items(index - 1)
            End Get
        End Property
    End Class
End Namespace
