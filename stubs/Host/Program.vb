' Stand-in for the engine's own program, which runs inside Outlook: it opens the Outlook
' stand-in on a mailbox folder, loads MailBeat into the engine stand-in through IModuleAPI and
' runs the message loop until standard input ends, then shuts the module down.
Imports ElnetoInterfaceEngine
Imports MailBeat

Module Program
    Private m_inputEnded As Boolean

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("Usage: MailBeatHost.exe <mailbox folder>")
            Return 2
        End If
        Dim engine As New CEngine(New Microsoft.Office.Interop.Outlook.Application(args(0)))
        engine.LoadModule(New CMailBeat)
        Console.WriteLine("MailBeat is running on " & args(0) & "; end standard input to stop.")

        Dim reader As New Thread(Sub()
                                     Console.In.ReadToEnd()
                                     m_inputEnded = True
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Dim watch As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler watch.Tick, Sub() If m_inputEnded Then System.Windows.Forms.Application.ExitThread()
        watch.Start()
        System.Windows.Forms.Application.Run()

        engine.Unload()
        Return 0
    End Function
End Module
