Imports MailBeat.MailBeatShared

''' <summary>MailBeat's timer ticks first a minute after the explorer opens, so each of these
''' waits for it.</summary>
Public Class TimerTests
    ''' <summary>
    ''' Seconds: enough for the first tick a minute after start, with room to spare.
    ''' </summary>
    Private Const TickWait As Integer = 75

    ''' <summary>
    ''' Splitting the log on the marker gives one more piece than there are ticks, so one logged
    ''' tick gives 2 pieces and 2 &gt; 1 passes.
    ''' </summary>
    Private Shared Function Tick(ByVal host As Harness, ByVal ticks As Integer) As Boolean
        Return Harness.PumpUntil(Function() Harness.Log.Split({"Timer.Tick"}, StringSplitOptions.None).Length > ticks, TickWait)
    End Function

    ''' <summary>Sends run before receives on the first tick: the missive both due and overdue is
    ''' sent again before its reply is judged late, so no warning goes out.</summary>
    <Fact>
    Public Sub FirstTickSendsTheMissivesThatAreDue()
        Using host As New Harness
            Harness.Setting("DeleteMissivesWanted", "True")
            Harness.Setting("ActionSendEmailWanted", "True")
            Harness.Setting("ActionShowWindowWanted", "False")
            Harness.Setting("ActionMessageTo", "admin@example.com")
            ' The stamp is kept as the same text CStr gives, so it can be compared as text after
            ' the tick.
            Dim recently As String = CStr(Now.AddMinutes(-5))
            ' Due are "new", never sent, and "late", sent 60 minutes ago every 10; "recent", sent
            ' 5 minutes ago every 60, is not due; "refused" has no recipient.
            Harness.WriteMissives(Harness.NewMissive("peer@example.com", "MailBeat Missive new", 60, "", False),
                                  Harness.NewMissive("recent@example.com", "MailBeat Missive recent", 60, recently, True),
                                  Harness.NewMissive("", "MailBeat Missive refused", 60, "", False),
                                  Harness.NewMissive("late@example.com", "MailBeat Missive late", 10, CStr(Now.AddMinutes(-60)), True))
            Assert.True(Tick(host, 1))

            Dim sent = host.Mail("Outbox")
            ' Only "new" and "late" go out; no warning mail to the admin appears, because "late"
            ' is resent before its reply is judged.
            Assert.Equal(2, sent.Length)
            ' Sent missives end with "This email" rather than the "This reply" footer that answers
            ' carry.
            Assert.Contains(sent, Function(mail) mail.StartsWith("To: peer@example.com" & vbLf & "Subject: MailBeat Missive new") AndAlso mail.EndsWith(vbLf & vbLf & "This email was sent from TESTPC by tester"))
            Assert.Contains(sent, Function(mail) mail.StartsWith("To: late@example.com"))
            ' DeleteMissivesWanted also keeps sent missives out of Sent Items.
            Assert.Empty(host.Mail("Sent Items"))
            Dim missives = Harness.ReadMissives()
            ' Sending a missive sets it waiting and stamps LastSent with the time it was sent.
            Assert.True(missives(0).WaitingForResponse)
            Assert.True(Now.Subtract(CDate(missives(0).LastSent)).TotalMinutes < 2)
            ' A missive that isn't due keeps its LastSent text unchanged.
            Assert.Equal(recently, missives(1).LastSent)
            ' With an empty recipient nothing is sent, and the missive is neither stamped nor set
            ' waiting.
            Assert.Equal("", missives(2).LastSent)
            Assert.False(missives(2).WaitingForResponse)
            Assert.True(Now.Subtract(CDate(missives(3).LastSent)).TotalMinutes < 2)
        End Using
    End Sub

    <Fact>
    Public Sub OverdueMissiveRunsItsActions()
        Using host As New Harness
            ' Deleting the file first means it can exist afterwards only if this test played a
            ' sound.
            Dim sound = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "sound.raw")
            File.Delete(sound)
            Harness.Setting("ActionSendEmailWanted", "True")
            Harness.Setting("ActionMessageTo", "admin@example.com")
            Harness.Setting("ActionPlaySoundWanted", "True")
            ' The WAV file goes into the mailbox folder, which the harness deletes when disposed.
            Harness.Setting("ActionPlaySoundFile", WriteSound(host.Mailbox))
            ' Sent 10 minutes ago with a 5 minute frequency, the missive is overdue at the first
            ' tick.
            Dim lastSent As String = CStr(Now.AddMinutes(-10))
            Harness.WriteMissives(Harness.NewMissive("Backup Server", "MailBeat Missive to backup", 5, lastSent, True))
            ' The watcher must start before the tick so the warning window is pressed as soon as
            ' it shows.
            Dim windows = host.PressOkOnWarningWindow()
            Assert.True(Tick(host, 1))

            ' The warning quotes LastSent exactly as it was stored.
            Dim warning = "Warning: There has been no response received from Backup Server since " & lastSent & "."
            Assert.StartsWith("To: admin@example.com" & vbLf & "Subject: Warning: MailBeat message not replied to", Assert.Single(host.Mail("Outbox")))
            Assert.EndsWith(vbLf & vbLf & warning, host.Mail("Outbox")(0))
            ' The window shows the same text as the mail body.
            Assert.Equal(warning, Assert.Single(windows).Controls("lblMissiveMessage").Text)
            ' tests/run points ALSA's default device at this file.
            Assert.True(Harness.PumpUntil(Function() File.Exists(sound) AndAlso New FileInfo(sound).Length > 0, 10), "No sound was played")
        End Using
    End Sub

    ''' <summary>Two seconds of a tone, as a WAV file.</summary>
    Private Shared Function WriteSound(ByVal folder As String) As String
        ' Standard PCM WAV layout: the RIFF size 36 + 32000 covers the header after it plus the
        ' data.
        Dim file = Path.Combine(folder, "warning.wav")
        Using writer As New BinaryWriter(System.IO.File.Create(file))
            writer.Write("RIFF".ToCharArray()) : writer.Write(36 + 32000) : writer.Write("WAVEfmt ".ToCharArray())
            ' Format chunk of 16 bytes: PCM, mono, 8000 Hz, 16000 bytes a second (8000 × 2), 2
            ' bytes a frame, 16 bits.
            writer.Write(16) : writer.Write(CShort(1)) : writer.Write(CShort(1)) : writer.Write(8000) : writer.Write(16000) : writer.Write(CShort(2)) : writer.Write(CShort(16))
            ' 16000 samples × 2 bytes = 32000 data bytes, two seconds at 8000 Hz.
            writer.Write("data".ToCharArray()) : writer.Write(32000)
            For sample = 0 To 15999
                ' One cycle every 2π·5 ≈ 31.4 samples, about 255 Hz; an amplitude of 8000 stays
                ' within Short.
                writer.Write(CShort(8000 * Math.Sin(sample / 5)))
            Next
        End Using
        Return file
    End Function

    ''' <summary>TimerEnabled False stops the checks at the next tick; set True again, the checks
    ''' run at the tick after, which comes TimerGranularity minutes later.</summary>
    <Fact>
    Public Sub TimerSettingsTakeEffectWithoutARestart()
        Using host As New Harness
            ' With the timer disabled it still ticks and logs, only the checks are skipped; the
            ' granularity is 1 minute.
            Harness.Setting("TimerEnabled", "False")
            Harness.Setting("TimerGranularity", "1")
            Harness.WriteMissives(Harness.NewMissive("peer@example.com", "MailBeat Missive new", 60, "", False))
            ' The due missive isn't sent, and the log records the disabled state.
            Assert.True(Tick(host, 1))
            Assert.Contains("Timer Enabled: False", Harness.Log)
            Assert.Empty(host.Mail("Outbox"))

            ' Changed only in the settings, with no reload; the next tick comes one minute later,
            ' within the wait.
            Harness.Setting("TimerEnabled", "True")
            Assert.True(Tick(host, 2))
            Assert.Single(host.Mail("Outbox"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownStopsTheTimer()
        Using host As New Harness
            Harness.WriteMissives(Harness.NewMissive("peer@example.com", "MailBeat Missive new", 60, "", False))
            ' Unloading before the first tick; Dispose calls Unload a second time.
            host.Engine.Unload()
            Assert.Contains("Shutdown" & vbTab & "MailBeat is stopping", Harness.Log)

            ' No tick is logged, so the wait is expected to run out after 75 seconds.
            Assert.False(Tick(host, 1))
            Assert.Empty(host.Mail("Outbox"))
        End Using
    End Sub
End Class
