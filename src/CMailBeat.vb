' Runs an Outlook add-in module that emails "missives" to configured recipients on a schedule and
' tracks whether each one gets a reply in time. The engine calls YSStartup to hand over itself,
' then YSExplorerOpen binds a Redemption session to Outlook's MAPI session, resolves the watched
' folder (the Inbox by default), subscribes to item events and starts a timer. Each timer tick
' runs CheckSends and CheckReceives against the stored missive list, and YSItemEvent either
' auto-replies to incoming "MailBeat Missive" mail or marks the matching missive as answered.
' m_engine, m_rdoSession, m_timer and m_justStarted are shared by these paths, so YSStartup and
' YSExplorerOpen must run before any tick or item event.
Imports HookLibrary
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoTimers
Imports Microsoft.Office.Interop.Outlook
Imports MailBeat.MailBeatShared
Imports MailBeat.MailBeatShared.GlobalShared

''' <summary>
''' Implements the engine's module contract; handlers with empty bodies simply return 0, the default
''' for an Integer function.
''' </summary>
Public Class CMailBeat
    Implements IModuleAPI

    ''' <summary>
    ''' Saved as the AddInId setting at startup and returned by Key, where it is converted
    ''' implicitly to the string "58".
    ''' </summary>
    Private Const m_addInId As Integer = 58
    ''' <summary>
    ''' Registry section for every setting this class reads and writes; the TimerGranularity reads
    ''' use the same literal "MailBeat" directly.
    ''' </summary>
    Private Const m_section As String = "MailBeat"
    Private Const m_friendlyName As String = "MailBeat"

    Private m_engine As IEngineAPI
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' Set by YSExplorerOpen and cleared after the first enabled tick, so only that first pass runs
    ''' sends before receives.
    ''' </summary>
    Private m_justStarted As Boolean

    ''' <summary>
    ''' Declared WithEvents so m_timer_Tick is bound to its TimerTick event; replacing or clearing
    ''' the field rebinds or unbinds the handler.
    ''' </summary>
    Private WithEvents m_timer As COutlookTimer

    Private Sub Class_Terminate_Renamed()
        m_engine = Nothing
    End Sub

    Private ReadOnly Property Key As String Implements IModuleAPI.Key
        Get
            Key = m_addInId
        End Get
    End Property

    Private ReadOnly Property RegistryName As String Implements IModuleAPI.RegistryName
        Get
            RegistryName = m_section
        End Get
    End Property

    Private ReadOnly Property FriendlyName As String Implements IModuleAPI.FriendlyName
        Get
            FriendlyName = m_friendlyName
        End Get
    End Property

    Private ReadOnly Property User As String Implements IModuleAPI.User
        Get
            User = YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Private ReadOnly Property Version As String Implements IModuleAPI.Version
        Get
            Version = My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the first engine it is given, so a later call with a different object has no
    ''' effect until YSShutdown clears m_engine. It also records the add-in id in settings. Any
    ''' error is shown in a message box and cleared, and the function still returns 0.
    ''' </summary>
    Private Function YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo ErrorHandler

        If m_engine Is Nothing Then m_engine = Engine

        SaveSetting(YSUtil_GetAppTitle, m_section, "AddInId", m_addInId)

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "MailBeat.Startup")
        Err.Clear()
    End Function

    ''' <summary>
    ''' Releases the RDO session, then stops the timer before dropping it so no tick can fire
    ''' against a cleared engine, and releases the engine last.
    ''' </summary>
    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo ErrorHandler

        m_rdoSession = Nothing

        WriteToLog("Shutdown", "MailBeat is stopping")

        If Not m_timer Is Nothing Then
            m_timer.StopTimer()
            m_timer = Nothing
        End If

        m_engine = Nothing

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error ocurred during shutdown.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.YSShutdown")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores the incoming message and always answers "No Error".
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        YSSendMessage = "No Error"
    End Function

    ''' <summary>
    ''' Does nothing when no engine was stored, so YSStartup has to come first. Otherwise it creates
    ''' the RDO session FetchRDOMail relies on, settles which folder to watch, subscribes to that
    ''' folder's item events, and starts the one-minute timer. Any failure is reported in a message
    ''' box and the function returns 0.
    ''' </summary>
    Private Function YSExplorerOpen(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo ErrorHandler

        Dim olApp As Microsoft.Office.Interop.Outlook.Application
        Dim olNs As [NameSpace]
        Dim MissiveFolderEntryId As String
        Dim MissiveFolderStoreId As String
        Dim olMissiveFolder As MAPIFolder

        WriteToLog("ExplorerOpen", "Typename(m_engine): " & TypeName(m_engine))

        If Not m_engine Is Nothing Then
            olApp = m_engine.olApp
            olNs = olApp.GetNamespace("MAPI")

            ' Sharing Outlook's MAPIOBJECT puts the RDO session on the same logged-on profile, so
            ' no separate logon is needed.
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = olNs.MAPIOBJECT

            ' Only an empty entry id triggers the Inbox fallback below; a stored store id alone is
            ' not enough to skip it.
            MissiveFolderEntryId = GetSetting(YSUtil_GetAppTitle(), m_section, "MissiveFolderEntryId", "")
            MissiveFolderStoreId = GetSetting(YSUtil_GetAppTitle(), m_section, "MissiveFolderStoreId", "")
            WriteToLog("ExplorerOpen", "MissiveFolderEntryId: " & MissiveFolderEntryId)

            '       If the Missives Folder wasn't set up, use the Inbox
            If MissiveFolderEntryId = "" Then
                olMissiveFolder = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                MissiveFolderEntryId = olMissiveFolder.EntryID
                MissiveFolderStoreId = olMissiveFolder.StoreID
                ' All three values are persisted, so later starts read them back and skip this
                ' branch.
                SaveSetting(YSUtil_GetAppTitle(), m_section, "MissiveFolderFullPath", olMissiveFolder.FolderPath)
                SaveSetting(YSUtil_GetAppTitle(), m_section, "MissiveFolderEntryId", MissiveFolderEntryId)
                SaveSetting(YSUtil_GetAppTitle(), m_section, "MissiveFolderStoreId", MissiveFolderStoreId)
            End If

            ' The engine will call YSItemEvent with these same folder ids for items in the
            ' subscribed folder.
            m_engine.YSSubscribeToItemEvent(Me, EventSelectors.EventSelectorType.SelectorItemSend, MissiveFolderEntryId, MissiveFolderStoreId)

            '       This flag will instruct the timer to do the first pass checking for
            '       sends followed by receives.  On all subsequent timer events
            '       it will do receives followed by sends.
            m_justStarted = True

            m_timer = New COutlookTimer
            m_timer.CallerSection = m_section
            m_timer.CallerFriendlyName = m_friendlyName

            '       Set the interval to 1 minute frequency that the timer fires.
            m_timer.Interval = 60000

            m_timer.StartTimer()
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.YSExplorerOpen")
        Exit Function
    End Function

    Private Function YSExplorerClose(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerClose

    End Function

    Private Function YSExplorerActivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

    End Function

    Private Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer

    End Function

    Private Function YSInspectorOpen(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorOpen

    End Function

    Private Function YSInspectorClose(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorClose

    End Function

    Private Function YSInspectorActivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

    End Function

    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction

    End Function

    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction

    End Function

    Private Function YSHotkeyAction(ByRef theHotkey As KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction

    End Function

    ''' <summary>
    ''' Handles only the send selector and returns 0 for every other selector. It brackets the work
    ''' with Processing/Busy and Done/Ready messages to the engine queue, keyed by a processId
    ''' derived from the item. Mail items then take one of two paths by subject: an auto-reply for
    ''' missives from another machine, or reply tracking against the stored missives. Non-mail items
    ''' still get the status messages but no other processing.
    ''' </summary>
    Private Function YSItemEvent(ByRef eventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        On Error GoTo ErrorHandler

        Dim olMailItem As MailItem = Nothing
        Dim MissivesToProcess As CMissives
        Dim MissiveToProcess As CMissive
        Dim Count As Integer
        Dim FromName As String
        Dim FromAddress As String
        Dim oRDOMail As Redemption.RDOMail
        Dim olSender As Redemption.RDOAddressEntry
        Dim DeleteMissivesWanted As Boolean
        Dim RepliesFromThisMachineWanted As Boolean
        Dim forThisMissive As Boolean
        Dim missiveUpdated As Boolean
        Dim Subject As String
        Dim lineNumber As Integer = 0
        Dim processId As Guid

        If eventSelector = EventSelectors.EventSelectorType.SelectorItemSend Then
            If OutlookTypeName(item) = "MailItem" Then
                ' The id is an MD5 of "MailBeat" + folder entry id + subject + received time +
                ' entry id turned into a GUID, so the same item always yields the same id.
                ' Non-mail items omit the received time.
                processId = YSUtil_GetMD5FromStringConvertToGUID("MailBeat" + folderEntryId + item.subject + item.ReceivedTime.ToString + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Processing; " + processId.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Busy")
            Else
                processId = YSUtil_GetMD5FromStringConvertToGUID("MailBeat" + folderEntryId + item.subject + item.EntryId)
                m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Processing; " + processId.ToString)
                m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Busy")
            End If
            If OutlookTypeName(item) = "MailItem" Then
                olMailItem = item

                lineNumber = 32
                Subject = olMailItem.Subject

                WriteToLog("YSItemEvent", "Comparing 'MailBeat Missive' vs '" + Subject + "'")

                ' The prefix test ignores case, so "MAILBEAT MISSIVE - site A" takes this branch
                ' while "Re: MailBeat Missive" does not.
                If Subject.StartsWith("MailBeat Missive", StringComparison.OrdinalIgnoreCase) Then

                    ' GetSetting returns a string such as "True" that is converted implicitly to
                    ' Boolean. A value that cannot be converted raises an error and goes to
                    ' ErrorHandler.
                    RepliesFromThisMachineWanted = GetSetting(YSUtil_GetAppTitle(), m_section, "RepliesFromThisMachineWanted", "True")
                    WriteToLog("YSItemEvent", "RepliesFromThisMachineWanted: " + CStr(RepliesFromThisMachineWanted))
                    If RepliesFromThisMachineWanted Then
                        '           This item is a reply missive from some other machine.
                        '           Someone replied to it, and we need to reply back from this
                        '           machine to regain the lost connection
                        If ReplyTo(olMailItem) Then

                            ' The item is deleted or marked read only after ReplyTo reports a
                            ' successful send; a failed reply leaves the item untouched and
                            ' unread.
                            DeleteMissivesWanted = GetSetting(YSUtil_GetAppTitle(), m_section, "DeleteMissivesWanted", "False")

                            If DeleteMissivesWanted Then
                                olMailItem.Delete()
                            Else
                                olMailItem.UnRead = False
                                olMailItem.Save()
                            End If
                        End If
                    End If
                Else
                    '           This item is a reply to a missive from one of our missive recipients.
                    '           It is now on OUR machine and telling us that the other machine has
                    '           heard of our missive and a reply was received.  Let's update the
                    '           corresponding missive, save it, and mark the "Waiting for Response" 
                    '           flag as False.
                    MissivesToProcess = New CMissives
                    ' Loads the missive list afresh for each event. It is written back only when a
                    ' missive actually changed.
                    MissivesToProcess.Load()

                    lineNumber = 4
                    WriteToLog("YSItemEvent", "Retrieving " + CStr(MissivesToProcess.Count) + " missives")

                    missiveUpdated = False

                    For Count = 0 To MissivesToProcess.Count - 1

                        MissiveToProcess = MissivesToProcess.Item(Count)
                        forThisMissive = False
                        '       Compare the Missive subject to the conversation topic, then the sender of the inbox item
                        WriteToLog("YSItemEvent", "Comparing '" + MissiveToProcess.MissiveSubject + "' vs '" + olMailItem.ConversationTopic + "'")
                        Subject = olMailItem.ConversationTopic
                        If Subject.StartsWith(MissiveToProcess.MissiveSubject, StringComparison.OrdinalIgnoreCase) Then
                            FromName = olMailItem.SenderName
                            WriteToLog("YSItemEvent", "Comparing sender name '" + MissiveToProcess.MissiveTo + "' vs '" + FromName + "'")
                            If FromName.Equals(MissiveToProcess.MissiveTo, StringComparison.OrdinalIgnoreCase) Then
                                forThisMissive = True
                            Else
                                '       Didn't match by name.  Compare by email address as a backup plan
                                oRDOMail = FetchRDOMail(olMailItem)
                                ' With no RDO mail the address becomes empty, which matches only a
                                ' missive whose MissiveTo is also empty.
                                If oRDOMail Is Nothing Then
                                    FromAddress = ""
                                ElseIf oRDOMail.Sender Is Nothing Then
                                    FromAddress = oRDOMail.SenderEmailAddress
                                Else
                                    olSender = oRDOMail.Sender
                                    FromAddress = olSender.SMTPAddress
                                End If

                                WriteToLog("YSItemEvent", "Comparing sender address '" + MissiveToProcess.MissiveTo + "' vs '" + FromAddress + "'")

                                If FromAddress.Equals(MissiveToProcess.MissiveTo, StringComparison.OrdinalIgnoreCase) Then forThisMissive = True
                                olSender = Nothing
                                oRDOMail = Nothing
                            End If
                        End If

                        WriteToLog("YSItemEvent", "Update missive wanted: " + CStr(forThisMissive))

                        If forThisMissive Then
                            ' Only missives still waiting are touched, so a second reply to an
                            ' already answered missive changes nothing. Several missives can match
                            ' one mail. When deletion is wanted the loop stops after the first
                            ' match because the item is gone; otherwise later matches are updated
                            ' too.
                            If MissiveToProcess.WaitingForResponse Then
                                MissiveToProcess.WaitingForResponse = False
                                ' The response time is stored as text in the current culture's
                                ' date format.
                                MissiveToProcess.LastResponseReceived = Now.ToString
                                missiveUpdated = True
                                DeleteMissivesWanted = GetSetting(YSUtil_GetAppTitle(), m_section, "DeleteMissivesWanted", "False")

                                If DeleteMissivesWanted Then
                                    olMailItem.Delete()
                                    Exit For
                                Else
                                    olMailItem.UnRead = False
                                    olMailItem.Save()
                                End If

                            End If

                        End If

                    Next

                    If missiveUpdated Then
                        MissivesToProcess.Save()
                    End If

                    MissivesToProcess = Nothing

                End If

            End If

            ' The Done and Ready messages go out for non-mail items as well, always paired with
            ' the Processing message sent above.
            m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Done; " + processId.ToString + "; Complete")
            m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Ready")
        End If

        olMailItem = Nothing

        Exit Function

ErrorHandler:
        ' lineNumber shows the last checkpoint reached (0, 32 or 4). Cancel is forced to False so
        ' a failure here never cancels the item event for the engine.
        m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Error; " + processId.ToString + "; Error " + Err.Description)
        m_engine.YSSendMessageToModule("EngineQueue", "MailBeat; Status:Ready")
        YSUtil_MsgBox("Error occurred at line " & CStr(lineNumber) & ".  Reason: " & Err.Description, , "MailBeat.ItemSend")
        Err.Clear()
        Cancel = False
    End Function

    ''' <summary>
    ''' Replies to a missive from another machine, with the local computer name, user name and time
    ''' placed above the quoted body. It returns True only when Send completes without raising an
    ''' error; on error it shows a message box and returns False.
    ''' </summary>
    Private Function ReplyTo(ByVal olMailItem As MailItem) As Boolean
        On Error GoTo ErrorHandler

        '   We are replying to *this missive* from our various projects.
        '   They reply to us with a *reply missive*, and instruct their copy
        '   of the Add-In to send a reply that matches this missive
        '   Therefore, to do this programmatically, we simply need to
        '   send a reply.

        ReplyTo = False  'until proven otherwise

        Dim olReplyItem As MailItem

        olReplyItem = olMailItem.Reply
        olReplyItem.Body = "This reply was sent from " + Environ("COMPUTERNAME") + " by " + Environ("USERNAME") + " at " + Now.ToString + vbCrLf + vbCrLf + olReplyItem.Body
        If GetSetting(YSUtil_GetAppTitle(), m_section, "DeleteMissivesWanted", "False") Then
            ' When missives are to be deleted, the sent reply is dropped rather than kept in Sent
            ' Items.
            olReplyItem.DeleteAfterSubmit = True
        End If
        WriteToLog("ReplyTo", "Replied to " + olReplyItem.To + " with subject " + olReplyItem.Subject)

        olReplyItem.Send()

        olReplyItem = Nothing

        ReplyTo = True
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.ReplyTo")
    End Function

    ''' <summary>
    ''' TimerEnabled is read on every tick, so disabling it stops sends and checks without stopping
    ''' the timer. m_justStarted is cleared only on an enabled tick, so the sends-first order waits
    ''' until the first tick that actually runs.
    ''' </summary>
    Private Sub m_timer_Tick() Handles m_timer.TimerTick
        '   This sub gets called as a result of the 1-minute firing of the m_timer object
        '   Its job is to check the current status of relevant missives and act accordingly

        Dim timerEnabled As Boolean
        Dim timerGranularity As Integer

        timerEnabled = GetSetting(YSUtil_GetAppTitle(), m_section, "TimerEnabled", "True")
        WriteToLog("Timer.Tick", "Timer Enabled: " + timerEnabled.ToString)

        If timerEnabled Then
            '       This event is fired once or so per minute depending on m_timer.Interval
            '       We want to check first for sends and then receives the very first time this runs
            '       because if we were otherwise 1 minute old when the app starts, we don't want
            '       a sent missive to expire before we get a chance to send it.  The sense of
            '       urgency is not as time-sensitive from this point.

            If m_justStarted Then
                CheckSends()
                CheckReceives()
            Else
                CheckReceives()
                CheckSends()
            End If

            m_justStarted = False
        End If

        'test to see if the user has changed the granularity of the timer.  We check each time
        '   to allow for dynamic changes on the fly
        '   Example:  If the user sets a 5-day missive to be stale after 3 hours, we want the audit
        '   routine to execute more frequently, down to every minute to make sure it is detected
        '   in a timely manner.
        timerGranularity = GetSetting(YSUtil_GetAppTitle(), "MailBeat", "TimerGranularity", 30)

        ' The interval is compared in milliseconds, for example a granularity of 5 gives 300,000.
        ' The timer is restarted only when the value differs, so an unchanged setting leaves the
        ' running timer alone.
        If timerGranularity * 60 * 1000 <> m_timer.Interval Then
            m_timer.StopTimer()
            m_timer.Interval = timerGranularity * 60 * 1000
            m_timer.StartTimer()
        End If

    End Sub

    ''' <summary>
    ''' Loads its own copy of the missives, so when CheckSends runs first its saved LastSent values
    ''' are already visible here. For each waiting missive the deadline is LastSent plus
    ''' MissiveFrequency minutes. For example, LastSent 10:00 with a frequency of 90 gives 11:30,
    ''' and the action fires on any tick after that. This method neither clears WaitingForResponse
    ''' nor saves. The Boolean result is never set, so callers always get False.
    ''' </summary>
    Private Function CheckReceives() As Boolean
        On Error GoTo ErrorHandler

        Dim Missives As CMissives
        Dim aMissive As CMissive
        Dim Count As Integer
        Dim TheExpectedResponseTime As Date

        Missives = New CMissives
        Missives.Load()
        WriteToLog("CheckReceives", "Retrieving missives")

        For Count = 0 To Missives.Count - 1
            aMissive = Missives.Item(Count)
            If aMissive.WaitingForResponse Then
                TheExpectedResponseTime = aMissive.LastSent
                ' LastSent is converted implicitly from the stored value to a Date, so an
                ' unparsable value raises an error and ends the whole pass in ErrorHandler.
                TheExpectedResponseTime = TheExpectedResponseTime.AddMinutes(aMissive.MissiveFrequency)
                WriteToLog("CheckReceives", "Reply was expected by " + CStr(TheExpectedResponseTime))
                If TheExpectedResponseTime < Now Then
                    '       We did not receive a reply before the expiration time.  Per this missive, do something
                    aMissive.PerformAction(m_engine)
                End If
            End If
            aMissive = Nothing
        Next

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.CheckReceives")

    End Function

    ''' <summary>
    ''' A missive is due when it was never sent or when LastSent plus TimerGranularity minutes has
    ''' passed. For example, a send at 09:00 with granularity 30 becomes due after 09:30. The resend
    ''' spacing uses the granularity, not the missive's own frequency. The list is saved only when
    ''' at least one send succeeded.
    ''' </summary>
    Private Function CheckSends() As Boolean
        '   Examine each SEND missive.  Send it if it's time to do so
        On Error GoTo ErrorHandler

        Dim Missives As CMissives
        Dim aMissive As CMissive
        Dim Count As Integer
        Dim TimeItWasSent As Date
        Dim DueToSend As Boolean
        Dim TimeItShouldBeReSent As Date
        Dim TimerGranularity As Integer
        Dim Resend As Boolean

        Missives = New CMissives
        Missives.Load()

        WriteToLog("CheckSends", "Retrieving missives")
        Resend = False

        For Count = 0 To Missives.Count - 1

            aMissive = Missives.Item(Count)

            DueToSend = False
            '   If never sent, then it's due to be sent
            '   If sent, is the sent time + Timer Granularity < Now?

            If aMissive.LastSent = "" Then
                DueToSend = True
            Else
                TimeItWasSent = aMissive.LastSent
                ' Re-read for each missive, so a settings change takes effect within the same
                ' pass.
                TimerGranularity = GetSetting(YSUtil_GetAppTitle(), "MailBeat", "TimerGranularity", 30)
                TimeItShouldBeReSent = TimeItWasSent.AddMinutes(TimerGranularity)
                If TimeItShouldBeReSent < Now Then
                    DueToSend = True
                End If
            End If

            If DueToSend Then
                If CreateAndSend(aMissive) Then Resend = True
            End If
            aMissive = Nothing

        Next

        If Resend Then Missives.Save()

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.CheckSends")
    End Function

    ''' <summary>
    ''' Sends one missive through the engine with the machine and user name as the body. On a zero
    ''' status it marks the passed missive as waiting and stamps LastSent. It changes that object in
    ''' memory only; CheckSends saves the list afterward. Any other status, or an error, returns
    ''' False and leaves the missive unchanged.
    ''' </summary>
    Private Function CreateAndSend(ByVal missive As CMissive) As Boolean

        On Error GoTo ErrorHandler
        '   We send the missive to its recipient through the engine, with a
        '   body naming this machine and user.
        '   Then mark the last sent field for the missive
        '   to Now in case it should be resent later when it's due to expire

        Dim sStatus As Integer
        Dim strSignature As String

        If GetSetting(YSUtil_GetAppTitle(), m_section, "DeleteMissivesWanted", "False") Then
            ' The engine is told to delete after sending before the send call is made, so the
            ' instruction applies to this email.
            m_engine.YSSendMessageToModule("engine", "DeleteAfterSend")
        End If
        CreateAndSend = False  'until proven otherwise

        strSignature = "This email was sent from " + Environ("COMPUTERNAME") + " by " + Environ("USERNAME")

        sStatus = m_engine.YSSendEmail(missive.MissiveTo, missive.MissiveSubject, strSignature)

        If sStatus = 0 Then             'successfully sent
            missive.WaitingForResponse = True
            missive.LastSent = Now
            CreateAndSend = True
            WriteToLog("CreateAndSend", "Missive sent to " + missive.MissiveTo)
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.CreateAndSend")
    End Function

    ''' <summary>
    ''' Returns a Redemption mail for an Outlook item, or Nothing when its message class is on the
    ''' FormsList setting. The item is saved first unless it is already saved, or it is a meeting
    ''' item under an Outlook version starting with "15". A signed or encrypted item is replaced by
    ''' its decrypted message. If the RDO copy's attachment count differs from Outlook's, the copy
    ''' is dropped and looked up again by entry id, then by subject in Drafts.
    ''' </summary>
    Private Function FetchRDOMail(ByVal olItem As Object) As Redemption.RDOMail
        On Error GoTo ErrorHandler

        Dim allowConvertToMail As Boolean
        Dim objApp As Microsoft.Office.Interop.Outlook.Application
        Dim strVer As String
        Dim ItemIsSigned As Boolean
        Dim lineNumber As Integer = 2

        FetchRDOMail = Nothing

        lineNumber = 4
        WriteToLog("ProcessItem", "Entering with subject '" & olItem.Subject & "' and type '" & TypeName(olItem) & "'")
        WriteToLog("ProcessItem", "olMailItem.Saved: " & olItem.Saved)
        WriteToLog("ProcessItem", "olMailItem.Sent: " & olItem.Sent)
        WriteToLog("ProcessItem", "olMailItem.Submitted: " & olItem.Submitted)
        WriteToLog("ProcessItem", "olMailItem.Attachments: " & olItem.Attachments.Count)
        lineNumber = 6
        allowConvertToMail = MyAllowedMessageClass(olItem.MessageClass)

        If allowConvertToMail Then
            lineNumber = 8
            'under Outlook 2013 we need to pay attention to whether it is already saved or not before we arbitrarily save it
            '   or we'll get a save conflict
            Dim ItemNeedsToBeSaved As Boolean
            ItemNeedsToBeSaved = True
            objApp = m_engine.olApp
            strVer = objApp.Version
            If strVer.StartsWith("15") Then
                If OutlookTypeName(olItem) = "MeetingItem" Then
                    ItemNeedsToBeSaved = False
                    WriteToLog("ProcessItem", "Save declined for " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
                End If
            End If
            If olItem.Saved Then
                ItemNeedsToBeSaved = False
            End If
            lineNumber = 10
            ' From here until the matching On Error GoTo, a failing call is skipped rather than
            ' jumping to ErrorHandler. A failed lookup leaves FetchRDOMail as it was and flows on
            ' into the Nothing checks below.
            On Error Resume Next        'this might go away soon, but for now we are bypassing this to get through all the autosignature issues
            If ItemNeedsToBeSaved Then
                ' We need to save the item in case the user immediately wants to
                ' reply.  Otherwise, as of this writing, Outlook pulls up the item's
                ' old "saved copy" on reply
                olItem.Save()
                WriteToLog("ProcessItem", "Calling Save on " & OutlookTypeName(olItem) & " with subject '" & olItem.Subject & "'")
            End If
            lineNumber = 500
            ItemIsSigned = IsItSignedOrEncrypted(olItem)
            ' The signed flag is passed along so Redemption can return an object that can be cast
            ' to an encrypted message below.
            FetchRDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(olItem, ItemIsSigned)

            If ItemIsSigned Then
                lineNumber = 502
                Dim RDOEncryptedMessage As Redemption.RDOEncryptedMessage
                RDOEncryptedMessage = FetchRDOMail
                FetchRDOMail = Nothing
                lineNumber = 504
                FetchRDOMail = RDOEncryptedMessage.GetDecryptedMessage
            End If

            lineNumber = 20
            WriteToLog("FetchRDOMail", "Number of RDO attachments: " & FetchRDOMail.Attachments.Count)
            WriteToLog("FetchRDOMail", "Number of Outlook attachments: " & olItem.Attachments.Count)
            ' A mismatched count discards the first result, which forces the entry-id and Drafts
            ' lookups below.
            If olItem.Attachments.Count <> FetchRDOMail.Attachments.Count Then
                FetchRDOMail = Nothing
            End If

            lineNumber = 22
            If FetchRDOMail Is Nothing Then
                Dim strEntryID As String = olItem.EntryID
                FetchRDOMail = m_rdoSession.GetMessageFromID(strEntryID)
                If FetchRDOMail Is Nothing Then
                    lineNumber = 24
                    FetchRDOMail = FindInDrafts(m_rdoSession, olItem.Subject)
                End If
                ' Clears any error the skipped calls left behind, so it is not carried past this
                ' point.
                Err.Clear()
                If FetchRDOMail Is Nothing Then
                    YSUtil_MsgBox("Error occurred: Failed to obtain item.", , "")
                    Exit Function
                End If
                WriteToLog("FetchRDOMail", "Redo Number of RDO attachments: " & FetchRDOMail.Attachments.Count)
            End If

            On Error GoTo ErrorHandler
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & CStr(lineNumber), , "MailBeat.FetchRDOMail")
    End Function

    ''' <summary>
    ''' First classifies the item by lowercased message class, where four classes count as signed. A
    ''' MailItem or PostItem not yet flagged is then decided by the MSGFLAG_UNMODIFIED bit of a MAPI
    ''' property read through PropertyAccessor. An RDO object is always decided by that bit,
    ''' replacing the class result. Other item types keep the class result. The MSGFLAG_READ test
    ''' only writes a log line.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail As Object) As Boolean
        ' This function receives an Outlook email object and checks whether
        ' it is signed or encrypted or not.  This can be done via two different
        ' property accessors - opening the item or the Message Class Property
        ' Returns true or false

        On Error GoTo ErrorHandler

        Dim MessageClass As String
        Dim ItemIsSigned As Boolean
        Dim accessor As PropertyAccessor
        Dim olFlags As Long

        MessageClass = olEmail.MessageClass
        MessageClass = MessageClass.ToLower

        Select Case MessageClass
            Case "ipm.note.smime.multipartsigned"
                '       This is a signed item.
                '      There's not much more we can do with it
                ItemIsSigned = True
            Case "ipm.note.secure.sign"
                ItemIsSigned = True
            Case "ipm.note.secure"
                ItemIsSigned = True
            Case "ipm.note.smime"
                ItemIsSigned = True
            Case Else
                ItemIsSigned = False
        End Select

        WriteToLog("SignedOrEncrypted", "MessageClass: " + MessageClass + "; Signed: " + CStr(ItemIsSigned))
        If OutlookTypeName(olEmail) = "MailItem" Or OutlookTypeName(olEmail) = "PostItem" Then
            If Not ItemIsSigned Then
                accessor = olEmail.PropertyAccessor
                ' A failed property read is ignored, leaving olFlags at 0, so the item is treated
                ' as not signed.
                On Error Resume Next
                olFlags = accessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
                On Error GoTo ErrorHandler
                WriteToLog("IsItSigned", "Original flag value is: " + CStr(olFlags))
                If (olFlags And MSGFLAG_READ) Then
                    WriteToLog("IsItSigned", "Encrypted: " + "True")
                End If
                If olFlags And MSGFLAG_UNMODIFIED Then
                    WriteToLog("IsItSigned", "Signed: " + "True")
                    ItemIsSigned = True
                Else
                    WriteToLog("IsItSigned", "Signed: " + "False")
                    ItemIsSigned = False
                End If
                YSUtil_DestroyComObject(accessor)
                accessor = Nothing
            End If
        Else
            If OutlookTypeName(olEmail).StartsWith("RDO") Then
                olFlags = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
                WriteToLog("IsItSignedRDO", "Original flag value is: " + CStr(olFlags))
                If (olFlags And MSGFLAG_READ) Then
                    WriteToLog("IsItSignedRDO", "Encrypted: " + "True")
                End If
                If olFlags And MSGFLAG_UNMODIFIED Then
                    WriteToLog("IsItSignedRDO", "Signed: " + "True")
                    ItemIsSigned = True
                Else
                    WriteToLog("IsItSignedRDO", "Signed: " + "False")
                    ItemIsSigned = False
                End If
            End If
        End If
        IsItSignedOrEncrypted = ItemIsSigned

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.IsItSignedOrEncrypted")
    End Function

    ''' <summary>
    ''' Returns True unless the FormsList setting names this message class. Entries are split on ";
    ''' " and compared while ignoring case, either against the full class or against the class with
    ''' "IPM.Note." removed. For example, the list "Secure; Custom" rejects "IPM.Note.Secure". The
    ''' prefix test itself is case-sensitive, so "ipm.note.secure" is compared only whole. The
    ''' result is set before error handling starts, so an error returns True.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean
        Const FORM_ALLOW_LIST As String = "FormsList"    'the setting that lists the forms to leave alone

        MyAllowedMessageClass = True

        On Error GoTo ErrorHandler

        Dim formsList As String
        Dim Forms As CKeywords
        Dim Count As Integer
        Dim aForm As String
        Dim unadornedMessageClassName As String

        formsList = GetSetting(YSUtil_GetAppTitle(), m_section, FORM_ALLOW_LIST, "")

        If formsList <> "" Then
            Forms = New CKeywords
            Forms.KeywordListDelimiter = "; "
            Forms.KeywordList = formsList

            For Count = 0 To Forms.PhraseCount - 1
                aForm = Forms.PhraseItem(Count)
                WriteToLog("AllowedMessageClass", "Checking " + messageClassName + " vs " + aForm)
                If messageClassName.Equals(aForm, StringComparison.CurrentCultureIgnoreCase) Then
                    MyAllowedMessageClass = False
                    Exit Function
                End If
                If messageClassName.StartsWith("IPM.Note.") Then
                    unadornedMessageClassName = messageClassName.Replace("IPM.Note.", "")
                    WriteToLog("AllowedMessageClass", "Checking " + unadornedMessageClassName + " vs " + aForm)
                    If unadornedMessageClassName.Equals(aForm, StringComparison.CurrentCultureIgnoreCase) Then
                        MyAllowedMessageClass = False
                        Exit Function
                    End If
                End If
            Next
        End If

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.AllowedMessageClass")

    End Function

    ''' <summary>
    ''' Walks the Drafts folder from the highest index down to 1 and returns the first item whose
    ''' subject equals the given one exactly; otherwise it returns Nothing. draftItem is cleared on
    ''' each miss, so only a match survives the loop. On error it shows a message box and returns
    ''' Nothing.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As Redemption.RDOSession, ByRef subjectToLookFor As String) As Redemption.RDOMail
        On Error GoTo ErrorHandler

        FindInDrafts = Nothing

        Dim draftsFolderToLookIn As Redemption.RDOFolder
        Dim draftItems As Redemption.RDOItems
        Dim draftItem As Redemption.RDOMail = Nothing
        Dim counter As Integer
        Dim subjectLooksGood As Boolean

        draftsFolderToLookIn = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        draftItems = draftsFolderToLookIn.Items
        For counter = draftItems.Count To 1 Step -1
            draftItem = draftsFolderToLookIn.Items(counter)
            If draftItem.Subject = subjectToLookFor Then
                subjectLooksGood = True
                Exit For
            End If
            draftItem = Nothing
        Next

        If subjectLooksGood Then
            FindInDrafts = draftItem
        End If

        draftItem = Nothing
        draftItems = Nothing
        draftsFolderToLookIn = Nothing

        Exit Function

ErrorHandler:

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.FindInDrafts")

        draftItem = Nothing
        draftItems = Nothing
        draftsFolderToLookIn = Nothing
    End Function

End Class
