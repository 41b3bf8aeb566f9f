Imports System.Threading
Imports System.Windows.Forms
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports MailBeat.MailBeatShared

' The settings, the missives file and the log are shared, so tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>MailBeat loaded by the engine stand-in on a fresh mailbox, as the host program joins
''' them, after clearing its settings, missives file and log. Console output is kept.</summary>
Friend Class Harness
    Implements IDisposable

    Public Shared ReadOnly DataFolder As String = YSUtil_GetAppDataFolder(False)
    Public ReadOnly Mailbox As String = Path.Combine(Path.GetTempPath(), "mailbox-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Engine As CEngine
    Public ReadOnly MailBeatModule As IModuleAPI = New CMailBeat
    Public ReadOnly Output As New StringWriter
    Public ReadOnly Errors As New StringWriter
    Private ReadOnly m_out As TextWriter = Console.Out
    Private ReadOnly m_err As TextWriter = Console.Error
    Private ReadOnly watch As New System.Windows.Forms.Timer With {.Interval = 200}

    Public Sub New()
        Try
            DeleteSetting(YSUtil_GetAppTitle(), "MailBeat")
        Catch ex As ArgumentException
        End Try
        File.Delete(DataFolder & "MailBeatSettings.xml")
        File.Delete(DataFolder & "MailBeat.log")
        Environment.SetEnvironmentVariable("COMPUTERNAME", "TESTPC")
        Environment.SetEnvironmentVariable("USERNAME", "tester")
        Console.SetOut(Output)
        Console.SetError(Errors)
        Engine = New CEngine(New Microsoft.Office.Interop.Outlook.Application(Mailbox))
        Engine.LoadModule(MailBeatModule)
    End Sub

    Public Shared Sub Setting(ByVal name As String, ByVal value As String)
        SaveSetting(YSUtil_GetAppTitle(), "MailBeat", name, value)
    End Sub

    Public Shared ReadOnly Property Log As String
        Get
            Return If(File.Exists(DataFolder & "MailBeat.log"), File.ReadAllText(DataFolder & "MailBeat.log"), "")
        End Get
    End Property

    Public Shared Function NewMissive(ByVal missiveTo As String, ByVal subject As String, ByVal frequency As Integer, ByVal lastSent As String, ByVal waiting As Boolean) As CMissive
        Return New CMissive With {.MissiveTo = missiveTo, .MissiveSubject = subject, .MissiveFrequency = frequency, .LastSent = lastSent, .WaitingForResponse = waiting, .LastResponseReceived = ""}
    End Function

    ''' <summary>Writes the missives file through CMissives, as the settings program does.</summary>
    Public Shared Sub WriteMissives(ByVal ParamArray missives() As CMissive)
        Dim store As New CMissives
        store.Load()
        For Each missive As CMissive In missives
            store.Add(missive)
        Next
        store.Save()
    End Sub

    Public Shared Function ReadMissives() As CMissives
        Dim store As New CMissives
        store.Load()
        Return store
    End Function

    ''' <summary>The texts of the mail files in one of the mailbox's folders.</summary>
    Public Function Mail(ByVal folder As String) As String()
        Return Directory.GetFiles(Path.Combine(Mailbox, folder)).Select(Function(file) System.IO.File.ReadAllText(file)).ToArray()
    End Function

    ''' <summary>Writes a mail file into the Inbox and runs the message loop until MailBeat has
    ''' handled it. Returns the file's path.</summary>
    Public Function Deliver(ByVal ParamArray lines() As String) As String
        Dim handled As Integer = Count("Status:Ready")
        Dim file As String = Path.Combine(Mailbox, "Inbox", Guid.NewGuid().ToString("N") & ".txt")
        System.IO.File.WriteAllText(file, String.Join(vbLf, lines))
        Assert.True(PumpUntil(Function() Count("Status:Ready") > handled, 10), "The mail was not handed to MailBeat")
        Return file
    End Function

    Public Function Count(ByVal text As String) As Integer
        Return Output.ToString().Split({text}, StringSplitOptions.None).Length - 1
    End Function

    Public Shared Function PumpUntil(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Presses Ok on the warning window each time it shows, until this harness is
    ''' disposed; the list holds the windows seen.</summary>
    Public Function PressOkOnWarningWindow() As List(Of Form)
        Dim seen As New List(Of Form)
        AddHandler watch.Tick, Sub()
                                   For Each window As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                       If window.Name = "frmWarningWindow" AndAlso window.Visible Then
                                           seen.Add(window)
                                           CType(window.Controls("cmdOk"), Button).PerformClick()
                                       End If
                                   Next
                               End Sub
        watch.Start()
        Return seen
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        watch.Dispose()
        Engine.Unload()
        Console.SetOut(m_out)
        Console.SetError(m_err)
        Directory.Delete(Mailbox, True)
    End Sub
End Class
