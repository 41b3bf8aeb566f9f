Imports ElnetoShared

Public Class StartTests
    <Fact>
    Public Sub EngineLoadsMailBeatOnAFreshMailbox()
        Using host As New Harness
            Dim mailBeat = host.MailBeatModule
            ' The same key is expected in the AddInId setting below, which the harness deleted
            ' before loading.
            Assert.Equal("58", mailBeat.Key)
            Assert.Equal("MailBeat", mailBeat.RegistryName)
            Assert.Equal("MailBeat", mailBeat.FriendlyName)
            Assert.Matches("^\d+\.\d+\.\d+\.\d+$", mailBeat.Version)
            Assert.Equal("No Error", mailBeat.YSSendMessage("anything"))
            Assert.Equal("58", GetSetting(YSUtil_GetAppTitle(), "MailBeat", "AddInId"))

            ' On a fresh mailbox with no stored missive folder, loading is expected to store the
            ' default Inbox's path, entry id and store id.
            Dim inbox = host.Engine.olApp.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
            Assert.Equal(inbox.FolderPath, GetSetting(YSUtil_GetAppTitle(), "MailBeat", "MissiveFolderFullPath"))
            Assert.Equal(inbox.EntryID, GetSetting(YSUtil_GetAppTitle(), "MailBeat", "MissiveFolderEntryId"))
            Assert.Equal(inbox.StoreID, GetSetting(YSUtil_GetAppTitle(), "MailBeat", "MissiveFolderStoreId"))

            host.Deliver("SenderName: Someone", "Subject: Lunch", "", "Today?")
            ' A Processing line for a plain mail shows that the stored folder is the one being
            ' watched.
            Assert.Contains("MailBeat; Status:Processing; ", host.Output.ToString())
        End Using
    End Sub
End Class
