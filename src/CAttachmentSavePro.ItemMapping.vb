' Stores default add-in settings on first run and reloads them into fields. It also follows
' Outlook items so that forwards and replies get post-processed. When the explorer selection
' changes, the first selected item goes into a typed field whose Forward, Reply and ReplyAll
' handlers are in this file. Each handler writes the item type and action into m_ProcessClickType
' and m_ProcessClickAction and starts a 100 ms timer. On the tick, the timer stops, the response
' window or inline response is located, and ProcessClick dispatches on those two shared fields.
' Items opened in inspectors are instead kept in the first free slot of ten per item type, and
' UnMapUnderlyingItems releases every slot.
Imports Microsoft.Office.Interop.Outlook
Imports ElnetoShared
Imports ElnetoTimers
Imports ElnetoInterfaceEngine
Imports AttachmentSavePro.AttachmentSaveProShared

Partial Public Class CAttachmentSavePro
    ' *************************************************************************
    ' Method: EnsureSettings
    '
    '   Inputs: None
    '  Returns: None
    '  Imports: None
    '
    ' Purpose: This routine Ensures settings exist for AttachmentSavePro
    '
    Private Sub EnsureSettings()
        ' Holds the stored value of the sentinel key; "Not Found" is the GetSetting default and
        ' means no settings have been written yet.
        Dim existingSetting As String
        Dim olNs As [NameSpace]
        Dim globalPath As String

        ' The MAPI namespace is taken before the error handler is armed, so a failure here is not
        ' caught by Do_Error.
        olNs = m_olApp.GetNamespace("MAPI")

        On Error GoTo Do_Error

        ' Look in the Registry to see if we even have to do this.
        ' Just check for one setting.  If there is one, assume
        ' we're cool.

        existingSetting = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SaveAllAttachments", "Not Found")
        ' Settings exist or not as a whole: any stored value for SaveAllAttachments, even "0",
        ' skips the whole block, so keys added here later would not reach users who already have
        ' settings.
        If existingSetting = "Not Found" Then
            ' Settings do not exist, create them

            ' Add the current Inbox as the first folder
            Dim inboxFolder As MAPIFolder
            ' The default Inbox of the default store becomes monitored folder 1.
            inboxFolder = olNs.GetDefaultFolder(OlDefaultFolders.olFolderInbox)

            ' A folder is stored as three numbered keys (name, EntryID, StoreID), and FolderCount
            ' says how many numbered sets exist; with one folder the keys end in 1 and FolderCount
            ' is "1".
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "FolderName1", inboxFolder.Name)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "FolderEntryId1", inboxFolder.EntryID)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "FolderStoreId1", inboxFolder.StoreID)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "FolderCount", "1")
            inboxFolder = Nothing

            ' Set the defaults.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SaveAllAttachments", "1")
            ' Flags are stored as the strings "1" and "0"; LoadSettings reads them back into
            ' fields and relies on string-to-number conversion.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SubjectLineEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SubjectLine", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AttachmentNameEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AttachmentName", "")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "EmailFromEnabled", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "EmailFrom", "")
            ' The default save folder is a "Saved Attachments" subfolder under the user's default
            ' folder. The trailing backslash is kept so file names can be appended directly.
            globalPath = CYSUtil.YSUtil_GetUserDefaultFolder(False) & "Saved Attachments\"
            CYSUtil.YSUtil_MakeFullPath(globalPath)
            ' The path is stored exactly as built here; LoadSettings expands any environment
            ' strings in it when reading.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SavePath", globalPath)
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "RemoveAttachment", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AddURL", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "RetainPaperclip", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "PostProcess", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ImitateOutlookFolders", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AutomaticRename", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ErrorPrompt", "1")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "OptionalRenameWanted", "1")
            ' AutomaticMode and ReadWrite are never written here, so on a fresh install
            ' LoadSettings falls back to its "0" defaults for both.
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SendDeleteAttachments", "0")
            SaveSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SendRemoveAttachments", "0")
        End If

        ' bail
        olNs = Nothing
        ' Skips the handler on success; on error, olNs is left set and the user sees a message
        ' box.
        Exit Sub

' Any failure after the handler is armed ends the routine early. Keys written before the failure
' stay in place, but if SaveAllAttachments was not yet written, the next call starts the whole
' block again.
Do_Error:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.EnsureSettings")
    End Sub

    ''' <summary>
    ''' Forwards to the engine's log with this instance as the source, so every log line here is
    ''' tagged with the add-in and function name.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        m_engine.WriteToLog(Me, functionName, msg)
    End Sub

    ''' <summary>
    ''' Copies the registry settings into member fields. Missing keys fall back to "0", except
    ''' AutomaticRename, which defaults to "1", and SavePath, which defaults to My Documents.
    ''' </summary>
    Private Sub LoadSettings()
        ' With Resume Next, a line that fails to read or convert is skipped, and its field keeps
        ' whatever value it held before.
        On Error Resume Next

        m_automaticMode = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AutomaticMode", "0")
        m_sendDeleteAttachments = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SendDeleteAttachments", "0")
        m_sendRemoveAttachments = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SendRemoveAttachments", "0")
        m_errorPrompt = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ErrorPrompt", "0")
        m_saveAllAttachments = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SaveAllAttachments", "0")
        m_addURL = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AddURL", "0")
        m_removeAttachment = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "RemoveAttachment", "0")
        m_readWrite = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ReadWrite", "0")
        Dim tempPath As String = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "SavePath", My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\")
        ' Environment variables in the stored path are expanded, so a stored
        ' "%USERPROFILE%\Saved\" becomes the full profile path at load time.
        m_savePath = CYSUtil.YSUtil_ExpandEnvironmentStrings(tempPath)
        m_imitateOutlookFolders = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ImitateOutlookFolders", "0")
        m_postProcessing = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "PostProcess", "0")
        m_automaticRename = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AutomaticRename", "1")

    End Sub
    ''' <summary>
    ''' Runs the deferred forward or reply handling for the response that the timer tick located.
    ''' Returns the result of ForwardItem, ReplyItem or ReplyAllItem. Returns False when the
    ''' explorer is on the Outbox, when reattaching is turned off, when the action string is not
    ''' recognised, or when an error occurs.
    ''' </summary>
    Private Function ProcessClick(ByRef theTypeName As String, ByRef theIndex As Integer, ByRef theAction As String) As Boolean
        On Error GoTo Do_Error

        Dim olActiveExplorer As Explorer
        Dim olCurrentFolder As MAPIFolder
        Dim automaticReattachWanted As Integer

        WriteToLog("ProcessClick", theTypeName & " " & theIndex & " action: " & theAction)

        ProcessClick = False
        olActiveExplorer = m_olApp.ActiveExplorer()
        olCurrentFolder = olActiveExplorer.CurrentFolder
        ' Responses being viewed in the Outbox are ignored, because the current folder's EntryID
        ' matches the remembered Outbox ID.
        If olCurrentFolder.EntryID = m_outboxFolderEntryId Then
            WriteToLog("Processclick", "In Outbox, skipping processing")
        Else

            ' A missing key counts as "1" (on). The string is converted to Integer, and any
            ' nonzero value enables the dispatch below.
            automaticReattachWanted = GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "AutomaticReattachWanted", "1")
            If automaticReattachWanted Then
                ' Action strings must match exactly what the event handlers write: "Forward",
                ' "Reply" or "ReplyToAll".
                If (theAction = "Forward") Then
                    ProcessClick = ForwardItem(theIndex, theTypeName)
                Else
                    If (theAction = "Reply") Then
                        ProcessClick = ReplyItem(theIndex, theTypeName)
                    Else
                        If (theAction = "ReplyToAll") Then
                            ProcessClick = ReplyAllItem(theIndex, theTypeName)
                        End If
                    End If
                End If
            End If
        End If

        olCurrentFolder = Nothing
        olActiveExplorer = Nothing

        Exit Function

' Because the result was set to False at the start, an error after that point returns False once
' the message is shown.
Do_Error:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ProcessClick")
    End Function

    ''' <summary>
    ''' Each selection change re-hooks the event fields to the newly selected item, so forward and
    ''' reply clicks in the explorer are caught for whatever is selected.
    ''' </summary>
    Private Sub m_olExplorer_SelectionChange() Handles m_olExplorer.SelectionChange
        ExplorerMapUnderlyingItem(m_olExplorer.Selection)
    End Sub
    ''' <summary>
    ''' Reads the computer name once and caches it in m_machineName. If reading it fails, returns
    ''' "Machine" without caching, so the next call tries again.
    ''' </summary>
    Public Function GetMachineName() As String
        On Error GoTo Do_Error

        If m_machineName = "" Then
            m_machineName = My.Computer.Name
        End If

        GetMachineName = m_machineName

        Exit Function

Do_Error:

        GetMachineName = "Machine"
    End Function

    ''' <summary>
    ''' Hooks only the first item of the selection (Outlook collections start at 1) into the event
    ''' field for its type. Types other than mail, post, meeting and report items are read but not
    ''' hooked. Returns True on success and False after an error.
    ''' </summary>
    Private Function ExplorerMapUnderlyingItem(ByRef olSelection As Selection) As Boolean
        On Error GoTo Do_Error
        Dim olActiveExplorer As Explorer
        Dim olCurrentFolder As MAPIFolder
        Dim itemTypeName As String

        Dim o As Object
        Dim errorCurrentLine As Integer = 2

        ExplorerMapUnderlyingItem = False
        ' Messy with Exchange Cached Mode on and ost settings defining more than one mailbox.
        WriteToLog("ExplorerMapUnderlyingItem", "Entering")
        olActiveExplorer = m_olApp.ActiveExplorer()
        olCurrentFolder = olActiveExplorer.CurrentFolder
        ' Nothing is hooked while the Outbox is shown. The previously hooked items stay hooked in
        ' that case.
        If olCurrentFolder.EntryID <> m_outboxFolderEntryId Then

            If olSelection.Count > 0 Then
                WriteToLog("ExplorerMapUnderlyingItem", "Selection Count: " & CStr(olSelection.Count))
                o = olSelection.Item(1)
                itemTypeName = CYSUtil.OutlookTypeName(o)
                WriteToLog("ExplorerMapUnderlyingItem", "Item TypeName: " & TypeName(o))
                WriteToLog("ExplorerMapUnderlyingItem", "Outlook TypeName: " & CYSUtil.OutlookTypeName(o))
                ' some errors occur with release/listen/release
                If itemTypeName = "MailItem" Then
                    ' Clearing the field unhooks the old item's handlers. The forced collection
                    ' and the wait for finalizers let the old wrapper be finalized before the new
                    ' item's events are hooked. The same pattern repeats for each item type below.
                    m_olExplorerMailItem = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    ' Assigning the item here connects this file's Forward, Reply and ReplyAll
                    ' handlers for mail items.
                    m_olExplorerMailItem = o
                Else
                    If itemTypeName = "PostItem" Then
                        m_olExplorerPostItem = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_olExplorerPostItem = o
                    Else
                        If itemTypeName = "MeetingItem" Then
                            m_olExplorerMeetingItem = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                            m_olExplorerMeetingItem = o
                        Else
                            If itemTypeName = "ReportItem" Then
                                m_olExplorerReportItem = Nothing
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                m_olExplorerReportItem = o
                            End If
                        End If
                    End If
                End If
                o = Nothing
            End If
        End If

        olCurrentFolder = Nothing
        olActiveExplorer = Nothing

        ExplorerMapUnderlyingItem = True
        WriteToLog("ExplorerMapUnderlyingItem", "Leaving")

        Exit Function

' The error message is not shown when the machine is named DEVSTATION; on any other machine, the
' user sees a hint about cached mode together with shared mailboxes.
Do_Error:
        If GetMachineName() <> "DEVSTATION" Then
            CYSUtil.YSUtil_MsgBox("Error occurred at line " & errorCurrentLine & ".  Reason: " & Err.Description & ".  Check to see if Exchange Cached Mode and Shared Mailboxes are being used at the same time.", 0, "AttachmentSavePro.ExplorerMapUnderlyingItem")
        End If
        Err.Clear()
        o = Nothing
    End Function
    ''' <summary>
    ''' Unhooks all four explorer item fields, so no forward or reply handler fires until the next
    ''' selection change hooks an item again.
    ''' </summary>
    Private Function ExplorerUnMapUnderlyingItems() As Boolean
        m_olExplorerMailItem = Nothing
        m_olExplorerPostItem = Nothing
        m_olExplorerMeetingItem = Nothing
        m_olExplorerReportItem = Nothing

    End Function
    ''' <summary>
    ''' Creates the timer once and reuses it after that. Every call sets the interval to 100 ms and
    ''' starts it again. If several clicks come within one interval, the shared type and action
    ''' fields hold only the last one.
    ''' </summary>
    Public Function StartTimer() As Boolean
        On Error GoTo Do_Error

        If m_ExplorerButtonClickTimer Is Nothing Then
            m_ExplorerButtonClickTimer = New COutlookTimer
            m_ExplorerButtonClickTimer.CallerSection = "AttachmentSavePro"
            m_ExplorerButtonClickTimer.CallerFriendlyName = "Attachment Save Pro"
        End If
        m_ExplorerButtonClickTimer.Interval = 100
        m_ExplorerButtonClickTimer.StartTimer()

        StartTimer = True
        Exit Function

Do_Error:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.StartTimer")
        StartTimer = False
    End Function

    ''' <summary>
    ''' Runs once per click, 100 ms after a forward or reply event, by which time the response may
    ''' exist. Stopping the timer first keeps it from firing again while this tick does its work.
    ''' </summary>
    Private Sub m_ExplorerButtonClickTimer_TimerTick() Handles m_ExplorerButtonClickTimer.TimerTick
        Dim olcurrentexplorer As Explorer

        ' Create the inspector window object
        Dim inlineResponse As Object
        Dim olInspector As Inspector

        m_ExplorerButtonClickTimer.StopTimer()

        ' Try to see if we have an inspector window active
        olInspector = m_engine.olApp.ActiveInspector()

        ' No inspector window is active, so use the inline response's inspector
        If olInspector Is Nothing Then

            olcurrentexplorer = m_engine.olApp.ActiveExplorer()
            ' A response written inside the reading pane shows up as the explorer's inline
            ' response rather than as a separate inspector window.
            inlineResponse = olcurrentexplorer.ActiveInlineResponse
            ' No response is open (not yet, or no longer), so there is nothing to process.
            If inlineResponse Is Nothing Then Exit Sub
            olInspector = inlineResponse.GetInspector()
            ' The inline response's inspector is activated so it becomes the active item before
            ' ProcessClick runs.
            olInspector.Activate()
        End If

        ' The index is always 0 here. Type and action come from the fields that the most recent
        ' event handler wrote.
        ProcessClick(m_ProcessClickType, 0, m_ProcessClickAction)

    End Sub

    ''' <summary>
    ''' Only records what was clicked and defers the work to the timer. Setting Cancel to False lets
    ''' Outlook create the forward as usual. Every handler below follows the same pattern with its
    ''' own type name and action string.
    ''' </summary>
    Private Sub m_olExplorerMailItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.Forward

        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "Forward"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    Private Sub m_olExplorerMailItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.Reply
        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
        Exit Sub
    End Sub

    Private Sub m_olExplorerMailItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMailItem.ReplyAll

        m_ProcessClickType = "MailItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub


    ''' <summary>
    ''' Post items use the same flow; only the type name passed on to ProcessClick differs.
    ''' </summary>
    Private Sub m_olExplorerPostItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.Forward

        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "Forward"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    Private Sub m_olExplorerPostItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.Reply
        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
        Exit Sub
    End Sub

    Private Sub m_olExplorerPostItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerPostItem.ReplyAll

        m_ProcessClickType = "PostItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    ''' <summary>
    ''' Meeting items use the same flow, passing "MeetingItem" on to ProcessClick.
    ''' </summary>
    Private Sub m_olExplorerMeetingItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.Forward

        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "Forward"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    Private Sub m_olExplorerMeetingItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.Reply
        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
        Exit Sub
    End Sub

    Private Sub m_olExplorerMeetingItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerMeetingItem.ReplyAll

        m_ProcessClickType = "MeetingItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    ''' <summary>
    ''' Report items use the same flow, passing "ReportItem" on to ProcessClick.
    ''' </summary>
    Private Sub m_olExplorerReportItem_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.Forward

        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "Forward"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub

    Private Sub m_olExplorerReportItem_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.Reply
        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "Reply"
        StartTimer()
        Cancel = False
        Exit Sub
    End Sub

    Private Sub m_olExplorerReportItem_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olExplorerReportItem.ReplyAll

        m_ProcessClickType = "ReportItem"
        m_ProcessClickAction = "ReplyToAll"
        StartTimer()
        Cancel = False

        Exit Sub
    End Sub
    ''' <summary>
    ''' Sends the inspector's current item to the mapper for its Outlook type and returns that
    ''' mapper's result. For any other type it returns False, and it also returns False after an
    ''' error message.
    ''' </summary>
    Private Function MapUnderlyingItem(ByRef olInsp As Inspector) As Boolean
        On Error GoTo Do_Error
        Dim itemTypeName As String
        MapUnderlyingItem = False

        ' For some strange reason Visual Basic thinks this is a Word Document when compiled
        ' Even when declaring as an Object.  Only when executing the document type returned.
        ' by the compiled version of VSTO is this running.
        itemTypeName = CYSUtil.OutlookTypeName(olInsp.CurrentItem)
        If itemTypeName = "MailItem" Then
            Return MapMailItem(olInsp)
        Else
            If itemTypeName = "PostItem" Then
                Return MapPostItem(olInsp)
            Else
                If itemTypeName = "MeetingItem" Then
                    Return MapMeetingItem(olInsp)
                Else
                    If itemTypeName = "ReportItem" Then
                        Return MapReportItem(olInsp)
                    End If
                End If
            End If
        End If

        Exit Function

Do_Error:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.MapUnderylingItem")
    End Function


    ''' <summary>
    ''' Releases all forty inspector item slots, ten for each of four item types. Resume Next makes
    ''' sure one failing release does not leave the remaining slots set.
    ''' </summary>
    Private Function UnMapUnderlyingItems() As Boolean
        On Error Resume Next

        m_olMailItem1 = Nothing
        m_olMailItem2 = Nothing
        m_olMailItem3 = Nothing
        m_olMailItem4 = Nothing
        m_olMailItem5 = Nothing
        m_olMailItem6 = Nothing
        m_olMailItem7 = Nothing
        m_olMailItem8 = Nothing
        m_olMailItem9 = Nothing
        m_olMailItem10 = Nothing

        m_olPostItem1 = Nothing
        m_olPostItem2 = Nothing
        m_olPostItem3 = Nothing
        m_olPostItem4 = Nothing
        m_olPostItem5 = Nothing
        m_olPostItem6 = Nothing
        m_olPostItem7 = Nothing
        m_olPostItem8 = Nothing
        m_olPostItem9 = Nothing
        m_olPostItem10 = Nothing

        m_olMeetingItem1 = Nothing
        m_olMeetingItem2 = Nothing
        m_olMeetingItem3 = Nothing
        m_olMeetingItem4 = Nothing
        m_olMeetingItem5 = Nothing
        m_olMeetingItem6 = Nothing
        m_olMeetingItem7 = Nothing
        m_olMeetingItem8 = Nothing
        m_olMeetingItem9 = Nothing
        m_olMeetingItem10 = Nothing

        m_olReportItem1 = Nothing
        m_olReportItem2 = Nothing
        m_olReportItem3 = Nothing
        m_olReportItem4 = Nothing
        m_olReportItem5 = Nothing
        m_olReportItem6 = Nothing
        m_olReportItem7 = Nothing
        m_olReportItem8 = Nothing
        m_olReportItem9 = Nothing
        m_olReportItem10 = Nothing

    End Function

    ''' <summary>
    ''' Keeps the inspector's mail item in the lowest-numbered empty slot of ten, so the item and
    ''' its event connection stay alive while the window is open. For example, with slots 1 and 2
    ''' filled, the item goes into slot 3. If all ten slots are full, the item is not stored, but
    ''' the function still returns True.
    ''' </summary>
    Private Function MapMailItem(ByRef olInsp As Inspector) As Boolean
        On Error GoTo Do_Error


        MapMailItem = False
        ' Need to keep track of the MailItem event sinks linked
        ' to the UNDERLYING mailitems. So the items don't go away.
        If m_olMailItem1 Is Nothing Then
            m_olMailItem1 = olInsp.CurrentItem
        Else
            If m_olMailItem2 Is Nothing Then
                m_olMailItem2 = olInsp.CurrentItem
            Else
                If m_olMailItem3 Is Nothing Then
                    m_olMailItem3 = olInsp.CurrentItem
                Else
                    If m_olMailItem4 Is Nothing Then
                        m_olMailItem4 = olInsp.CurrentItem
                    Else
                        If m_olMailItem5 Is Nothing Then
                            m_olMailItem5 = olInsp.CurrentItem
                        Else
                            If m_olMailItem6 Is Nothing Then
                                m_olMailItem6 = olInsp.CurrentItem
                            Else
                                If m_olMailItem7 Is Nothing Then
                                    m_olMailItem7 = olInsp.CurrentItem
                                Else
                                    If m_olMailItem8 Is Nothing Then
                                        m_olMailItem8 = olInsp.CurrentItem
                                    Else
                                        If m_olMailItem9 Is Nothing Then
                                            m_olMailItem9 = olInsp.CurrentItem
                                        Else
                                            If m_olMailItem10 Is Nothing Then
                                                m_olMailItem10 = olInsp.CurrentItem
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        MapMailItem = True

        Exit Function

Do_Error:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.MapMailItem")
    End Function
    ''' <summary>
    ''' Works the same way as MapMailItem, but with the ten post item slots: the first empty slot
    ''' takes the item, and if all ten are full, nothing is stored and the function still returns
    ''' True.
    ''' </summary>
    Private Function MapPostItem(ByRef olInsp As Inspector) As Boolean
        On Error GoTo Do_Error


        MapPostItem = False
        ' Need to keep track of the PostItem event sinks linked
        ' to the UNDERLYING Postitems. So the items don't go away.
        If m_olPostItem1 Is Nothing Then
            m_olPostItem1 = olInsp.CurrentItem
        Else
            If m_olPostItem2 Is Nothing Then
                m_olPostItem2 = olInsp.CurrentItem
            Else
                If m_olPostItem3 Is Nothing Then
                    m_olPostItem3 = olInsp.CurrentItem
                Else
                    If m_olPostItem4 Is Nothing Then
                        m_olPostItem4 = olInsp.CurrentItem
                    Else
                        If m_olPostItem5 Is Nothing Then
                            m_olPostItem5 = olInsp.CurrentItem
                        Else
                            If m_olPostItem6 Is Nothing Then
                                m_olPostItem6 = olInsp.CurrentItem
                            Else
                                If m_olPostItem7 Is Nothing Then
                                    m_olPostItem7 = olInsp.CurrentItem
                                Else
                                    If m_olPostItem8 Is Nothing Then
                                        m_olPostItem8 = olInsp.CurrentItem
                                    Else
                                        If m_olPostItem9 Is Nothing Then
                                            m_olPostItem9 = olInsp.CurrentItem
                                        Else
                                            If m_olPostItem10 Is Nothing Then
                                                m_olPostItem10 = olInsp.CurrentItem
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        MapPostItem = True

        Exit Function

' An error here returns False because the result was set to False before the slot search, and only
' the success path sets it to True.
Do_Error:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.MapPostItem")
    End Function


End Class
