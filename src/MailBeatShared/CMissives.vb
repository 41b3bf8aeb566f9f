' Keeps the in-memory list of CMissive records and stores it in one XML settings file. The file
' path comes from the FileSettingsLocation setting and defaults to MailBeatSettings.xml in the app
' data folder. Load must run first: it creates the collection every other member uses, then fills
' it through LoadXMLFile and ReadFromXML. Save renumbers the records by position, serialises each
' one with CMissive.ToXML and overwrites the file through WriteToXMLFile. Errors are reported in a
' message box, and the member then returns its type's default (0, Nothing or False) instead of
' raising.
Option Strict On
Option Explicit On

Imports ElnetoShared
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml


Namespace MailBeatShared

    Public Class CMissives
        Private Const m_section = "MailBeat" ' const
        Private Const m_friendlyName = "MailBeat" ' const
        ''' <summary>
        ''' Created only by Load; until then it is Nothing. Items are stored as Object and cast back
        ''' to CMissive when read.
        ''' </summary>
        Private m_missives As Collection(Of Object) 'Base classes like Object. 

        Sub New()

        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                ' Before Load the collection is Nothing, so this shows the error box and returns
                ' 0.
                On Error GoTo ERROR_HANDLER

                Return m_missives.Count()
ERROR_HANDLER:
                YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.CMissives.Count")
            End Get
        End Property


        ''' <summary>
        ''' index is a zero-based list position, not a MissiveId. An out-of-range index shows the
        ''' error box and yields Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As CMissive
            Get
                On Error GoTo ERROR_HANDLER

                Return CType(m_missives.Item(index), CMissive)
ERROR_HANDLER:
                YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.CMissives.Item")
            End Get
        End Property


        ''' <summary>
        ''' Appends without checking MissiveId, so duplicate ids are accepted; Save renumbers every
        ''' id anyway.
        ''' </summary>
        Public Function Add(ByVal missive As CMissive) As Boolean
            On Error GoTo ERROR_HANDLER

            m_missives.Add(missive)
            Add = True

            Exit Function
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.CMissives.Add")
            Exit Function
        End Function


        ''' <summary>
        ''' Scans the list in order and returns the first record whose id matches. When none
        ''' matches, the loop ends and Exit Function returns Nothing.
        ''' </summary>
        Public Function Find(ByVal missiveId As Integer) As CMissive
            On Error GoTo ERROR_HANDLER

            Dim msve As CMissive = Nothing
            Dim i As Integer

            For i = 0 To m_missives.Count - 1
                msve = CType(m_missives.Item(i), CMissive)
                If missiveId = msve.MissiveId Then
                    Return msve
                End If
                msve = Nothing
            Next
            Exit Function
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.CMissives.Find")
            Exit Function
        End Function


        ''' <summary>
        ''' Removes only the first record with the given id and returns True. Returning right after
        ''' RemoveAt stops the loop from indexing past the shortened list. Returns False when no id
        ''' matches. Remaining ids keep their values until Save renumbers them.
        ''' </summary>
        Public Function Remove(ByVal missiveId As Integer) As Boolean
            On Error GoTo ERROR_HANDLER

            Dim retval As Boolean = False
            Dim msve As CMissive
            Dim i As Integer

            For i = 0 To m_missives.Count - 1
                msve = CType(m_missives.Item(i), CMissive)
                If missiveId = msve.MissiveId Then
                    m_missives.RemoveAt(i)
                    Return True
                End If
                msve = Nothing
            Next
            Exit Function
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.CMissives.Find")
            Exit Function
        End Function


        ''' <summary>
        ''' Replaces the collection, so records added or removed since the last Save are discarded.
        ''' </summary>
        Public Function Load() As Boolean
            m_missives = New Collection(Of Object)
            Return LoadXMLFile()
        End Function


        Private Function LoadXMLFile() As Boolean
            On Error GoTo ERROR_HANDLER

            Dim retval As Boolean = False
            Dim contents As String
            Dim default_filename As String
            Dim filename As String
            Dim reader As StreamReader

            ' WriteToXMLFile repeats this path rule; both must stay in step, or saving and loading
            ' will use different files.
            default_filename = YSUtil_GetAppDataFolder(False) & "MailBeatSettings.xml"
            filename = GetSetting(YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", default_filename)

            ' An empty stored path skips loading and returns False.
            If filename <> "" Then
                If My.Computer.FileSystem.FileExists(filename) Then
                    WriteToLog("LoadXMLFile", "Fetching file from " & filename)
                    reader = New StreamReader(filename)
                    contents = reader.ReadToEnd()
                    retval = Me.ReadFromXML(contents)
                    WriteToLog("LoadXMLFile", "Read settings successfully: " & CStr(retval))
                    reader.Close()
                    reader.Dispose()
                    reader = Nothing
                Else
                    WriteToLog("LoadXMLFile", "Creating file: " & filename)
                End If
            End If
            Return retval
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "MailBeat.LoadXMLFile")
            Exit Function
        End Function


        ''' <summary>
        ''' Takes the first &lt;MailBeatMissives&gt; element and turns each child other than
        ''' FileVersion into a CMissive, reading that child's nodes by position from 0 (Id) to 6
        ''' (LastResponseReceived). lineNum records the last step reached and is shown in the error
        ''' box. On any error the box appears and False is returned, and missives parsed before the
        ''' failure stay in the list.
        ''' </summary>
        Private Function ReadFromXML(ByVal xmlString As String) As Boolean
            On Error GoTo ERROR_HANDLER

            ' returns true if data was successfully loaded from xmlString, false if a file error occurred
            Dim retval As Boolean = False
            Dim config_file As XmlDocument
            Dim filemainnode As XmlNode
            Dim filenodes As XmlNodeList
            Dim version As String
            Dim nodelist As XmlNodeList
            Dim node As XmlNode
            Dim subnode As XmlNode
            Dim filecount, loopcount As Integer
            Dim msve As CMissive
            Dim lineNum As Integer = 2

            config_file = New XmlDocument
            ' LoadXml drops whitespace-only text between elements by default. That keeps the tabs
            ' and newlines written by ToXML from becoming extra child nodes that would shift the
            ' positional reads.
            config_file.LoadXml(xmlString)
            lineNum = 4
            filenodes = config_file.GetElementsByTagName("MailBeatMissives")
            filemainnode = filenodes.Item(0)
            nodelist = filemainnode.ChildNodes
            filemainnode = Nothing
            filenodes = Nothing
            lineNum = 6
            filecount = nodelist.Count
            For loopcount = 1 To filecount
                WriteToLog("ReadFromXML", "Reading missive " & CStr(loopcount) & " of " & CStr(filecount))
                lineNum = 8
                node = nodelist.Item(loopcount - 1)
                WriteToLog("ReadFromXML", "Node.nodename: " & node.Name)
                ' A FileVersion child adds nothing to the list. Every other child is treated as a
                ' missive and needs at least seven child nodes, or a missing node fails into the
                ' error handler.
                If node.Name = "FileVersion" Then
                    version = node.ChildNodes(0).InnerText
                ElseIf Not (node.ChildNodes Is Nothing) Then
                    msve = New CMissive
                    lineNum = 100
                    subnode = node.ChildNodes(0)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    ' Non-numeric id text makes CInt throw, which lands in the error handler with
                    ' lineNum 100.
                    msve.MissiveId = CInt(subnode.InnerText)
                    subnode = Nothing
                    lineNum = 200
                    subnode = node.ChildNodes(1)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    msve.MissiveTo = XMLDecode(subnode.InnerText)
                    subnode = Nothing
                    lineNum = 300
                    subnode = node.ChildNodes(2)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    msve.MissiveSubject = XMLDecode(subnode.InnerText)
                    subnode = Nothing
                    lineNum = 400
                    subnode = node.ChildNodes(3)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    msve.MissiveFrequency = CInt(subnode.InnerText)
                    subnode = Nothing
                    lineNum = 500
                    subnode = node.ChildNodes(4)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    ' CBool accepts the "True" or "False" text that ToXML writes.
                    msve.WaitingForResponse = CBool(subnode.InnerText)
                    subnode = Nothing
                    lineNum = 600
                    subnode = node.ChildNodes(5)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    msve.LastSent = subnode.InnerText
                    subnode = Nothing
                    lineNum = 700
                    subnode = node.ChildNodes(6)
                    WriteToLog("ReadFromXML", subnode.Name & CStr(loopcount) & ": " & subnode.InnerText)
                    msve.LastResponseReceived = subnode.InnerText
                    subnode = Nothing
                    lineNum = 800
                    m_missives.Add(msve)
                    msve = Nothing
                End If
            Next
            nodelist = Nothing
            filemainnode = Nothing
            filenodes = Nothing
            config_file = Nothing
            Return True
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred at line " & CStr(lineNum) & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.ReadFromXML")
            Exit Function
        End Function


        ''' <summary>
        ''' Ids are reset to list positions before writing, so they change after removals: records
        ''' with ids 0, 1 and 2, after id 1 is removed, are saved as 0 and 1. A caller holding an id
        ''' should look it up again after Save.
        ''' </summary>
        Public Function Save() As Boolean
            On Error GoTo ERROR_HANDLER

            Dim contents As String
            Dim i As Integer
            Dim lineNum As Integer
            Dim msve As CMissive

            lineNum = 2

            For i = 0 To m_missives.Count - 1
                msve = CType(m_missives.Item(i), CMissive)
                msve.MissiveId = i
                msve = Nothing
            Next

            lineNum = 4

            ' The document is built by string concatenation. Each ToXML fragment sits between the
            ' <MailBeatMissives> tags that ReadFromXML looks for.
            contents = "<?xml version=""1.0""?>" & vbNewLine
            contents = contents & "<MailBeatMissives>" & vbNewLine

            lineNum = 6

            For i = 0 To m_missives.Count - 1
                msve = CType(m_missives.Item(i), CMissive)
                contents = contents & msve.ToXML
                msve = Nothing
            Next
            contents = contents & "</MailBeatMissives>"
            lineNum = 8
            If Not WriteToXMLFile(contents) Then Return False
            Return True
ERROR_HANDLER:
            YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "MailBeat.Save")
            Exit Function

        End Function

        ''' <summary>
        ''' append defaults to False, so the file is overwritten, which Save relies on to replace
        ''' the whole list. The full XML is logged before writing. On failure a warning box appears
        ''' and False is returned; the OK or Cancel choice is not examined.
        ''' </summary>
        Private Function WriteToXMLFile(ByVal xmlContent As String, Optional ByVal append As Boolean = False) As Boolean
            On Error GoTo ERROR_HANDLER

            Dim retval As Boolean = False
            Dim fileName As String
            Dim writer As StreamWriter

            WriteToLog("WriteToXMLFile", "Saving to file: " & vbNewLine & xmlContent)
            fileName = GetSetting(YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", YSUtil_GetAppDataFolder(False) & "MailBeatSettings.xml")
            writer = My.Computer.FileSystem.OpenTextFileWriter(fileName, append)
            writer.Write(xmlContent)
            writer.Flush()
            writer.Close()
            writer.Dispose()
            writer = Nothing
            Return True
ERROR_HANDLER:
            MsgBox("Warning: Could not write to file '" & fileName & "'.  Reason: " & Err.Description, MsgBoxStyle.OkCancel, "MailBeat.WriteToXMLFile")
            Err.Clear()
            Exit Function
        End Function

    End Class
End Namespace
