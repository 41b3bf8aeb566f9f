' Stand-in for the engine, the host program that loads modules into Outlook; it is not rebuilt.
' It does the host's part for one module over the Outlook stand-in: loads it, hands it the mail
' that arrives in the folders it subscribed to, prints its "EngineQueue" messages, sends its mail
' and shuts it down.
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine
    Public Class CEngine
        Implements IEngineAPI

        Private Class Subscription
            Public [Module] As IModuleAPI
            Public Selector As EventSelectors.EventSelectorType
            Public Folder As MAPIFolder
            Public StoreId As String
            Public Seen As HashSet(Of String)
        End Class

        Private ReadOnly m_subscriptions As New List(Of Subscription)
        Private WithEvents m_poll As New System.Windows.Forms.Timer With {.Interval = 500}
        Private m_module As IModuleAPI
        Private m_deleteAfterSend As Boolean

        Public Sub New(ByVal outlook As Application)
            olApp = outlook
        End Sub

        Public ReadOnly Property olApp As Application Implements IEngineAPI.olApp

        Public Sub LoadModule(ByVal theModule As IModuleAPI)
            m_module = theModule
            theModule.YSStartup(Me)
            theModule.YSExplorerOpen(New Explorer)
        End Sub

        Public Sub Unload()
            m_poll.Stop()
            m_module.YSShutdown()
        End Sub

        ''' <summary>Items already in the folder are not handed on; those that arrive later are.</summary>
        Public Function YSSubscribeToItemEvent(ByVal theModule As IModuleAPI, ByVal eventSelector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer Implements IEngineAPI.YSSubscribeToItemEvent
            Dim folder As MAPIFolder = olApp.GetNamespace("MAPI").GetFolderFromID(folderEntryId, folderStoreId)
            m_subscriptions.Add(New Subscription With {.Module = theModule, .Selector = eventSelector, .Folder = folder, .StoreId = folderStoreId, .Seen = New HashSet(Of String)(folder.ItemFiles())})
            m_poll.Start()
            Return 0
        End Function

        Private Sub m_poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_poll.Tick
            For Each subscribed As Subscription In m_subscriptions.ToArray()
                For Each file As String In subscribed.Folder.ItemFiles()
                    If subscribed.Seen.Add(file) Then
                        Dim item As Object = New MailItem(olApp, file)
                        Dim cancel As Boolean = False
                        subscribed.Module.YSItemEvent(subscribed.Selector, item, cancel, subscribed.Folder.EntryID, subscribed.StoreId)
                    End If
                Next
            Next
        End Sub

        Public Sub YSSendMessageToModule(ByVal moduleName As String, ByVal message As String) Implements IEngineAPI.YSSendMessageToModule
            If moduleName = "EngineQueue" Then Console.WriteLine(message)
            If moduleName = "engine" AndAlso message = "DeleteAfterSend" Then m_deleteAfterSend = True
        End Sub

        ''' <summary>Returns 0 when the mail was sent, 1 when it has no recipient. A DeleteAfterSend
        ''' message applies to the next send only.</summary>
        Public Function YSSendEmail(ByVal sendTo As String, ByVal subject As String, ByVal body As String) As Integer Implements IEngineAPI.YSSendEmail
            Dim deleteAfterSubmit As Boolean = m_deleteAfterSend
            m_deleteAfterSend = False
            If sendTo = "" Then Return 1
            Dim mail As New MailItem(olApp) With {.To = sendTo, .Subject = subject, .Body = body, .DeleteAfterSubmit = deleteAfterSubmit}
            mail.Send()
            Return 0
        End Function
    End Class
End Namespace
