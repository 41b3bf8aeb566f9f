Imports System.Text.RegularExpressions

''' <summary>
''' Every test builds its own Harness, which clears the settings, the missives file and the log
''' first, so each test starts from nothing and checks its results in the mailbox folders' text
''' files and in the captured console output.
''' </summary>
Public Class IncomingMailTests
    ''' <summary>
    ''' The stored subject is the one the reply tests answer with "RE: " in front of it, and the
    ''' recipient is what the reply's sender name or address must equal for the missive to count as
    ''' answered.
    ''' </summary>
    Private Shared Sub WriteWaitingMissive(ByVal missiveTo As String)
        Harness.WriteMissives(Harness.NewMissive(missiveTo, "MailBeat Missive from office", 60, "12/15/2026 09:00:00", True))
    End Sub

    <Fact>
    Public Sub CheckInFromAnotherMachineIsAnswered()
        Using host As New Harness
            ' The subject is lowercase, and the test expects an answer anyway, so it passes only
            ' if check-ins are recognised regardless of case.
            Dim checkIn = host.Deliver("SenderName: Peer", "SenderEmailAddress: peer@example.com", "Subject: mailbeat missive from peer", "", "Are you there?")

            ' Exactly one mail must reach the Outbox, addressed to the sender's address, with the
            ' incoming subject quoted behind "RE: ".
            Dim reply = Assert.Single(host.Mail("Outbox"))
            Assert.Contains("To: peer@example.com", reply)
            Assert.Contains("Subject: RE: mailbeat missive from peer", reply)
            ' Two line feeds mean the footer follows a blank line after the body; the pattern
            ' stops at "at " because a time follows.
            Assert.Matches("\n\nThis reply was sent from TESTPC by tester at ", reply)
            ' Unlike the DeleteMissivesWanted case, a copy of the answer is kept in Sent Items.
            Assert.Single(host.Mail("Sent Items"))
            ' Answering rewrites the check-in file with "UnRead: False", which marks it read.
            Assert.Contains("UnRead: False", File.ReadAllText(checkIn))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteMissivesWantedDeletesCheckInsAndReplies()
        Using host As New Harness
            ' The setting is saved after the module has loaded, so it must be read when mail
            ' arrives, not at load.
            Harness.Setting("DeleteMissivesWanted", "True")
            ' Only the first missive's recipient equals the reply's sender name, so index 0 is the
            ' one expected to be cleared.
            Harness.WriteMissives(Harness.NewMissive("Peer", "MailBeat Missive from office", 60, "12/15/2026 09:00:00", True),
                                  Harness.NewMissive("Other", "MailBeat Missive to other", 60, "12/15/2026 09:00:00", True))
            Dim checkIn = host.Deliver("SenderName: Peer", "SenderEmailAddress: peer@example.com", "Subject: MailBeat Missive from peer", "", "")
            Dim reply = host.Deliver("SenderName: Peer", "Subject: RE: MailBeat Missive from office", "", "")

            ' Both incoming files must be gone from the Inbox, the check-in after being answered
            ' and the reply after clearing its missive.
            Assert.False(File.Exists(checkIn))
            Assert.False(File.Exists(reply))
            ' The answer is still sent, but no copy of it stays in Sent Items.
            Assert.Single(host.Mail("Outbox"))
            Assert.Empty(host.Mail("Sent Items"))
            Assert.False(Harness.ReadMissives()(0).WaitingForResponse)
        End Using
    End Sub

    <Fact>
    Public Sub NoAnswerWhenRepliesFromThisMachineAreNotWanted()
        Using host As New Harness
            Harness.Setting("RepliesFromThisMachineWanted", "False")
            Dim checkIn = host.Deliver("SenderName: Peer", "Subject: MailBeat Missive from peer", "", "")

            Assert.Empty(host.Mail("Outbox"))
            ' With answers off, not even the UnRead line is written, so the check-in stays unread.
            Assert.DoesNotContain("UnRead", File.ReadAllText(checkIn))
        End Using
    End Sub

    <Fact>
    Public Sub ReplyMarksItsMissiveAnswered()
        Using host As New Harness
            WriteWaitingMissive("Peer")
            ' The sender name equals the missive's recipient and the subject is its subject with
            ' "RE: ", which together match the reply to it.
            Dim reply = host.Deliver("SenderName: Peer", "Subject: RE: MailBeat Missive from office", "", "Here.")

            Dim missive = Harness.ReadMissives()(0)
            Assert.False(missive.WaitingForResponse)
            ' LastResponseReceived is stored as text that CDate can read, set to the time the
            ' reply was handled.
            Assert.True(Now.Subtract(CDate(missive.LastResponseReceived)).TotalMinutes < 1)
            Assert.Contains("UnRead: False", File.ReadAllText(reply))
            ' A reply to a missive is not itself answered.
            Assert.Empty(host.Mail("Outbox"))
        End Using
    End Sub

    ''' <summary>Not matched by name, the sender is matched by SMTP address through Redemption: a
    ''' plain mail without security flags, one signed by its message class, and one signed by its
    ''' security flags.</summary>
    <Theory>
    <InlineData("IPM.Note", "")>
    <InlineData("IPM.Note.SMIME.MultipartSigned", "0")>
    <InlineData("IPM.Note", "2")>
    Public Sub ReplyIsMatchedBySmtpAddress(ByVal messageClass As String, ByVal securityFlags As String)
        ' The sender name differs from the recipient, so only a match on the address can clear
        ' WaitingForResponse.
        Using host As New Harness
            WriteWaitingMissive("peer@example.com")
            host.Deliver("SenderName: Peer Machine", "SenderEmailAddress: peer@example.com", "MessageClass: " & messageClass, "SecurityFlags: " & securityFlags, "Subject: RE: MailBeat Missive from office", "", "")

            Assert.False(Harness.ReadMissives()(0).WaitingForResponse)
            ' Reading the address must write nothing to the error stream in any of the three
            ' cases.
            Assert.Equal("", host.Errors.ToString())
        End Using
    End Sub

    ''' <summary>An excluded message class has no Redemption copy, so its sender is matched by
    ''' name only.</summary>
    <Fact>
    Public Sub ExcludedMessageClassIsNotMatchedByAddress()
        Using host As New Harness
            ' The mail's class is expected to count as excluded through the entry
            ' "SMIME.MultipartSigned", which lacks the "IPM.Note." prefix.
            Harness.Setting("FormsList", "IPM.Note.Other; SMIME.MultipartSigned")
            ' Index 0 can only be matched by address and index 1 only by name, so the asserts
            ' below tell which match was used.
            Harness.WriteMissives(Harness.NewMissive("peer@example.com", "MailBeat Missive from office", 60, "12/15/2026 09:00:00", True),
                                  Harness.NewMissive("Peer Machine", "MailBeat Missive from office", 60, "12/15/2026 09:00:00", True))
            host.Deliver("SenderName: Peer Machine", "SenderEmailAddress: peer@example.com", "MessageClass: IPM.Note.SMIME.MultipartSigned", "Subject: RE: MailBeat Missive from office", "", "")

            ' Handling still finishes normally; the excluded class only skips the address match.
            Assert.Contains("MailBeat; Status:Done", host.Output.ToString())
            Assert.True(Harness.ReadMissives()(0).WaitingForResponse)
            Assert.False(Harness.ReadMissives()(1).WaitingForResponse)
        End Using
    End Sub

    <Fact>
    Public Sub EngineQueueHearsProcessingThenDone()
        Using host As New Harness
            host.Deliver("SenderName: Someone", "Subject: Lunch", "", "")

            ' Anchored at both ends, the pattern allows exactly these four lines in this order and
            ' nothing else, with either line ending.
            Dim queue = Regex.Match(host.Output.ToString(), "^MailBeat; Status:Processing; (\S+)\r?\nMailBeat; Status:Busy\r?\nMailBeat; Status:Done; (\S+); Complete\r?\nMailBeat; Status:Ready\r?\n$")
            Assert.True(queue.Success, host.Output.ToString())
            ' The same token after Processing and after Done ties the finished work to the mail
            ' that started it.
            Assert.Equal(queue.Groups(1).Value, queue.Groups(2).Value)
        End Using
    End Sub

    <Fact>
    Public Sub MailFromSomeoneElseOrForAnAnsweredMissiveChangesNothing()
        Using host As New Harness
            ' A is waiting and B is already answered, so neither delivery below should be able to
            ' change either missive.
            Harness.WriteMissives(Harness.NewMissive("Peer", "MailBeat Missive A", 60, "12/15/2026 09:00:00", True),
                                  Harness.NewMissive("Peer", "MailBeat Missive B", 60, "12/15/2026 09:00:00", False))
            Dim missivesFile = Harness.DataFolder & "MailBeatSettings.xml"
            ' Equal text afterwards shows that no field changed, LastResponseReceived included.
            Dim before = File.ReadAllText(missivesFile)
            Dim fromStranger = host.Deliver("SenderName: Stranger", "SenderEmailAddress: stranger@example.com", "Subject: RE: MailBeat Missive A", "", "")
            Dim secondReply = host.Deliver("SenderName: Peer", "Subject: RE: MailBeat Missive B", "", "")

            Assert.Equal(before, File.ReadAllText(missivesFile))
            ' Neither mail is marked read, so only a reply that clears a waiting missive gets
            ' "UnRead: False".
            Assert.DoesNotContain("UnRead", File.ReadAllText(fromStranger))
            Assert.DoesNotContain("UnRead", File.ReadAllText(secondReply))
        End Using
    End Sub
End Class
