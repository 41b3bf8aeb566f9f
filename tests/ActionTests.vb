Imports System.Windows.Forms
Imports MailBeat.MailBeatShared

''' <summary>What an overdue missive does, called as CheckReceives calls it, and the missives store
''' as the settings program uses it.</summary>
Public Class ActionTests
    Private Shared ReadOnly Overdue As CMissive = Harness.NewMissive("Backup Server", "MailBeat Missive to backup", 5, "12/15/2026 09:00:00", True)

    <Fact>
    Public Sub WarningWindowShowsTheMissiveAndOkClosesIt()
        Using host As New Harness
            ' The list is taken before PerformAction and is filled while it runs, so the test then
            ' expects exactly one window, no longer visible.
            Dim windows = host.PressOkOnWarningWindow()
            Overdue.PerformAction(host.Engine)

            Dim window = Assert.Single(windows)
            Assert.False(window.Visible)
            ' The message joins the name and the last time given to Overdue.
            Assert.Equal("Warning: There has been no response received from Backup Server since 12/15/2026 09:00:00.", window.Controls("lblMissiveMessage").Text)
            Assert.NotNull(CType(window.Controls("PictureBox1"), PictureBox).Image)
            Assert.Equal(16, window.Icon.Width)
            ' With no action settings written, showing the window sends no mail.
            Assert.Empty(host.Mail("Outbox"))
        End Using
    End Sub

    <Fact>
    Public Sub ActionSettingsChooseTheActions()
        Using host As New Harness
            Harness.Setting("ActionShowWindowWanted", "False")
            Harness.Setting("ActionSendEmailWanted", "True")
            Harness.Setting("ActionMessageTo", "admin@example.com")
            Harness.Setting("ActionMessageSubject", "Backup is quiet")
            Harness.Setting("ActionMessageBody", "Look at the backup server.")
            Dim windows = host.PressOkOnWarningWindow()
            Overdue.PerformAction(host.Engine)
            ' The condition never holds, so this pumps the message loop for its whole limit before
            ' Outbox is read.
            Harness.PumpUntil(Function() False, 1)

            Assert.Empty(windows)
            ' MailItem writes its properties in the order they were set, then a blank line and the
            ' body, so To comes first and Subject follows.
            Assert.StartsWith("To: admin@example.com" & vbLf & "Subject: Backup is quiet", Assert.Single(host.Mail("Outbox")))
            Assert.EndsWith(vbLf & vbLf & "Look at the backup server.", host.Mail("Outbox")(0))
        End Using
    End Sub

    <Fact>
    Public Sub MissivesStoreSavesWhatLoadReadsBack()
        Using host As New Harness
            Dim location = Path.Combine(host.Mailbox, "missives.xml")
            Harness.Setting("FileSettingsLocation", location)
            Dim store As New CMissives
            ' No file exists at the new location yet, so Load answers False.
            Assert.False(store.Load())
            For Each id In {7, 9, 12}
                ' The angle brackets and ampersand check that the subject comes back unchanged
                ' after Save and Load.
                Dim missive = Harness.NewMissive("peer" & id & "@example.com", "Check <" & id & "> & more", id, "", False)
                missive.MissiveId = id
                store.Add(missive)
            Next
            Assert.Equal("peer9@example.com", store.Find(9).MissiveTo)
            Assert.Null(store.Find(8))
            Assert.True(store.Remove(7))
            Assert.False(store.Remove(7))
            Assert.True(store.Save())

            Dim loaded As New CMissives
            Assert.True(loaded.Load())
            Assert.Equal(2, loaded.Count)
            ' Load numbers missives by their position, so the saved ids 9 and 12 come back as 0
            ' and 1.
            Assert.Equal({0, 1}, {loaded(0).MissiveId, loaded(1).MissiveId})
            Assert.Equal("peer12@example.com", loaded(1).MissiveTo)
            Assert.Equal("Check <12> & more", loaded(1).MissiveSubject)
            Assert.Equal(12, loaded(1).MissiveFrequency)
        End Using
    End Sub

    <Fact>
    Public Sub MalformedMissivesFileLoadsWhatCameBeforeTheFault()
        Using host As New Harness
            ' The store reads MailBeatSettings.xml in the data folder here, and the second
            ' missive, which holds only an id, makes reading fail.
            File.WriteAllText(Harness.DataFolder & "MailBeatSettings.xml", "<MailBeatMissives>" & Overdue.ToXML() & "<Missive><MissiveId>1</MissiveId></Missive></MailBeatMissives>")
            Dim store As New CMissives
            Assert.False(store.Load())

            ' The missive read before the fault is kept even though Load answered False, and the
            ' fault is logged under MailBeat.ReadFromXML.
            Assert.Equal(1, store.Count)
            Assert.Equal("Backup Server", store(0).MissiveTo)
            Assert.Contains("MailBeat.ReadFromXML", host.Errors.ToString())
        End Using
    End Sub
End Class
