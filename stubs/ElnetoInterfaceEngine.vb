' Stand-in for ElnetoInterfaceEngine, the engine's interface library: the module interface that
' CMailBeat implements and the engine interface that it calls.
Imports HookLibrary
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine
    Public Class EventSelectors
        Public Enum EventSelectorType
            SelectorItemSend
        End Enum
    End Class

    Public Interface IModuleAPI
        ReadOnly Property Key As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer
        Function YSItemEvent(ByRef eventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Application
        Function YSSubscribeToItemEvent(ByVal theModule As IModuleAPI, ByVal eventSelector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) As Integer
        Sub YSSendMessageToModule(ByVal moduleName As String, ByVal message As String)
        Function YSSendEmail(ByVal sendTo As String, ByVal subject As String, ByVal body As String) As Integer
    End Interface
End Namespace
