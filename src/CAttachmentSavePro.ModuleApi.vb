' Implements the engine's module interface for an Outlook add-in that saves attachments and
' emails. When an explorer opens, YSExplorerOpen binds a Redemption session to Outlook's MAPI
' namespace, records the deleted-items and outbox folder ids, adds two toolbar buttons, and
' subscribes to folder events for each rule folder that CreateFolderTest can open; when no rules
' exist it seeds two toolbar rules instead. YSButtonAction answers those buttons by running the
' current selection through the matching toolbar rule, with a progress form and Busy/Ready
' messages to the engine queue. The m_saveManager Progress handler drives the same progress form.
' CreateFolderTest and the button actions depend on the shared session and engine references that
' YSExplorerOpen sets and YSShutdown clears, so explorer open must come first.
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Microsoft.Office.Interop.Outlook
Imports Redemption
Imports System.ComponentModel


Partial Public Class CAttachmentSavePro
    Implements IModuleAPI

#Region "Constants"

    ''' <summary>
    ''' Passed twice to YSAddButtonExplorer in YSExplorerOpen, as the fourth and the last argument,
    ''' and likewise for the email constant below.
    ''' </summary>
    Private Const m_explorerAttachmentSaveToolTip As String = "Save Attachments"

    Private Const m_explorerEmailSaveToolTip As String = "Save Emails"

#End Region

#Region "Private members"


    ''' <summary>
    ''' Returns True when the monitored folder can be opened through the shared RDO session, first
    ''' by entry id alone and then by entry id plus store id. It returns False when both lookups
    ''' give Nothing or an error is raised after the first lookup. YSExplorerOpen subscribes to a
    ''' folder's events only when this returns True, so m_rdoSession must already be set.
    ''' </summary>
    Private Function CreateFolderTest(monitoredFolder As COutlookFolder) As Boolean

        'Used for testing only to see if ABS alters the folder's store and entryid

        On Error Resume Next

        CreateFolderTest = False

        ' Runs under On Error Resume Next, so a failing lookup leaves aFolder as Nothing instead
        ' of raising, and the code falls through to the store-qualified retry.
        Dim aFolder As RDOFolder = AttachmentSaveRoutines.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId)

        ' Discards any error left by the first lookup before normal error handling resumes, so it
        ' is not reported through Failed later.
        Err.Clear()

        On Error GoTo Failed

        If aFolder Is Nothing Then

            ' Passing the store id as well lets the session resolve a folder that the entry id
            ' alone did not find, for example one held in a non-default store.
            aFolder = AttachmentSaveRoutines.m_rdoSession.GetFolderFromID(monitoredFolder.EntryId, monitoredFolder.StoreId)

            If aFolder Is Nothing Then

                WriteToLog("CreateFolderTest", $"Failed to create folder {monitoredFolder.FullPathName}")

            Else

                WriteToLog("CreateFolderTest", $"Successfully created folder {monitoredFolder.FullPathName}")

                CreateFolderTest = True

            End If

        Else

            WriteToLog("CreateFolderTest", $"Successfully created default folder {monitoredFolder.FullPathName}")

            CreateFolderTest = True

        End If

        aFolder = Nothing

        Exit Function

' The error path leaves the return value at its initial False and shows the folder's entry id and
' store id to help identify which folder failed.
Failed:
        Dim Msg As String = "Error occurred recreating folder " & monitoredFolder.FullPathName & ".  Reason: " & Err.Description
        MsgBox(Msg, vbOKCancel, "Attachment Save Pro")
        CYSUtil.YSUtil_MsgBox(Msg, MsgBoxResult.Ok, "AttachmentSavePro.CreateFolderTest")
        CYSUtil.YSUtil_MsgBox($"More info => EntryID: {monitoredFolder.EntryId}", MsgBoxResult.Ok, "AttachmentSavePro.CreateFolderTest")
        CYSUtil.YSUtil_MsgBox($"More info => StoreID: {monitoredFolder.StoreId}", MsgBoxResult.Ok, "AttachmentSavePro.CreateFolderTest")

    End Function


    ''' <summary>
    ''' Shows the file currently being saved. The shared m_frmProgress is created on demand, so this
    ''' works whether or not YSButtonAction has already opened the form.
    ''' </summary>
    Private Sub m_saveManager_Progress(ByVal workingOnFilename As String) Handles m_saveManager.Progress

        On Error GoTo Failed

        If m_frmProgress Is Nothing Then
            m_frmProgress = New frmProgress
        End If

        ' A form that has been closed is disposed and cannot be shown again, so a fresh instance
        ' replaces it.
        If m_frmProgress.IsDisposed Then
            m_frmProgress = Nothing
            m_frmProgress = New frmProgress
        End If

        m_frmProgress.lblEmailAddress.Text = workingOnFilename
        ' A visible form is only repainted so the new label text appears while the save continues;
        ' a hidden one is shown.
        If m_frmProgress.Visible Then
            m_frmProgress.Refresh()
        Else
            m_frmProgress.Show()
        End If

        Exit Sub
Failed:
        Dim Msg As String = $"Error occurred.  Reason: {Err.Description}"
        CYSUtil.YSUtil_MsgBox(Msg, MsgBoxResult.Ok, "AttachmentSavePro.saveManager.Progress")

    End Sub

#End Region


    ''' <summary>
    ''' Runs when an Outlook explorer opens and prepares all state the other handlers use. An error
    ''' at any step skips the remaining steps and leaves the return value at 0.
    ''' </summary>
    Private Function YSExplorerOpen(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen

        On Error GoTo Failed

        Dim olApp As Microsoft.Office.Interop.Outlook.Application
        olApp = GlobalShared.m_engine.olApp
        Dim olNs As Microsoft.Office.Interop.Outlook.NameSpace = olApp.GetNamespace("MAPI")
        ' The Redemption session is created by ProgID and given Outlook's own MAPI object, so it
        ' shares Outlook's logged-on session. It is stored in a shared field that CreateFolderTest
        ' reads.
        AttachmentSaveRoutines.m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
        AttachmentSaveRoutines.m_rdoSession.MAPIOBJECT = olNs.MAPIOBJECT

        'Assign these variables before mapping events otherwise infinite loop occurs.  MapUnderlying... triggers the scan...
        With olNs.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            m_deletedItemsFolderEntryId = .EntryID
            m_deletedItemsFolderStoreId = .StoreID
            ' Deleted Items is always subscribed, independent of any rule.
            GlobalShared.m_engine.YSSubscribeToItemEvent(Me, EventSelectors.EventSelectorType.eTypeFolder, .EntryID, .StoreID)
        End With
        m_outboxFolderEntryId = olNs.GetDefaultFolder(OlDefaultFolders.olFolderOutbox).EntryID

        ' Resets the prompt-state flags for the new explorer; YSInspectorOpen resets the same
        ' flags except m_noToAllWanted.
        m_resetNeeded = True
        m_yesToAllWanted = False
        m_resetCount = 0
        m_noToAllWanted = False

        ' The two button ids registered here are the ones YSButtonAction compares against to pick
        ' its branch.
        GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerAttachmentSaveButtonId, 0, m_explorerAttachmentSaveToolTip, False, explorer, "AttachmentSavePro-Attachment", m_explorerAttachmentSaveToolTip)
        GlobalShared.m_engine.YSAddButtonExplorer(Me, m_explorerEmailSaveButtonId, 0, m_explorerEmailSaveToolTip, False, explorer, "AttachmentSavePro-Email", m_explorerEmailSaveToolTip)

        Dim rules As New CRules
        ' When Load fails, no rule folder is subscribed and no placeholder rules are seeded.
        If rules.Load() Then

            If rules.Count > 0 Then

                Dim monitoredFolders As COutlookFolders = rules.UniqueMonitoredFolders

                Dim i As Integer
                Dim aMonitoredFolder As COutlookFolder

                WriteToLog("YSExplorerOpen", $"Preparing to map {monitoredFolders.Count} folders")

                ' The folder collection is zero-based, so with 3 folders i runs 0, 1, 2.
                For i = 0 To monitoredFolders.Count - 1

                    aMonitoredFolder = monitoredFolders.Item(i)

                    ' A folder that cannot be opened is skipped silently here; CreateFolderTest
                    ' has already logged or reported it.
                    If CreateFolderTest(aMonitoredFolder) Then
                        'Alert engine of of an event
                        GlobalShared.m_engine.YSSubscribeToItemEvent(Me, EventSelectors.EventSelectorType.eTypeFolder, aMonitoredFolder.EntryId, aMonitoredFolder.StoreId)

                        WriteToLog("YSExplorerOpen", "Mapping folder " & aMonitoredFolder.FullPathName)

                    End If

                    aMonitoredFolder = Nothing

                Next

                monitoredFolders = Nothing

            Else 'if no rules exist add two placeholder rules tagged as toolbar rules and rules will be generated when needed

                Dim aRule As CRule

                aRule = New CRule()
                aRule.Enabled = True
                ' The tags set here are the names YSButtonAction later passes to LoadButtonRule,
                ' which ties each button to its own rule.
                aRule.RuleId = 1
                aRule.Tag = GlobalShared.m_ruleNameSaveAttachmentsToolbarButton
                aRule.ConditionTypeAllWanted = True
                aRule.SaveOptionsSaveAttachmentsWanted = True
                rules.Add(aRule)
                aRule = Nothing

                aRule = New CRule()
                aRule.Enabled = True
                aRule.RuleId = 2
                aRule.Tag = GlobalShared.m_ruleNameSaveEmailsToolbarButton
                aRule.ConditionTypeAllWanted = True
                aRule.SaveOptionsSaveEmailsWanted = True
                rules.Add(aRule)
                aRule = Nothing

                ' Persisting the placeholders means the next Load finds two rules and takes the
                ' folder-mapping branch instead.
                rules.Save()

            End If

        End If

        m_olExplorer = Nothing
        ' Keeps the opened explorer in the class field so later code and shutdown can reach it.
        m_olExplorer = explorer

        rules = Nothing
        olNs = Nothing
        olApp = Nothing

        Exit Function
Failed:
        CYSUtil.YSUtil_MsgBox($"Errro occurred.  Reason: {Err.Description}", vbOKOnly, "AttachmentSavePro.YSExplorerOpen")

    End Function

    ''' <summary>
    ''' Handles both toolbar buttons. Returns 0 when the user declines the prompt or an error
    ''' occurs, and 1 otherwise, including for a button id neither branch handles.
    ''' </summary>
    Private Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction

        On Error GoTo Failed

        YSButtonAction = 0

        'Flag the procedure as busy.  This will not prevent a second request from occuring but will cause the second
        'request to undergo a pause and reset while the first request is completely processed.
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Busy")

        ' Attachment branch: confirm, load the attachment toolbar rule, then apply it to each
        ' selected item.
        If buttonId = m_explorerAttachmentSaveButtonId Then

            Dim promptBeforeFolderSave As Boolean
            Dim dlgType As Microsoft.VisualBasic.MsgBoxStyle

            ' Read from the per-user settings store; a missing value defaults to "True", so the
            ' prompt is shown unless turned off.
            promptBeforeFolderSave = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "PromptBeforeFolderSaveWanted", "True"))

            If promptBeforeFolderSave Then
                ' DefaultButton2 makes No the default, so pressing Enter cancels the save.
                dlgType = MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2
                If MsgBox("Do you want to save the selected attachments in this folder?", dlgType, "Attachment Save Pro") <> MsgBoxResult.Yes Then
                    ' Busy was already posted above, so Ready must be sent before leaving, or the
                    ' engine queue would stay marked busy.
                    GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
                    Exit Function
                End If
            End If

            ' A manager left over from an earlier run is reused; every completed run disposes it
            ' and sets it to Nothing.
            If m_saveManager Is Nothing Then m_saveManager = New CSaveItem

            Dim olApp As Microsoft.Office.Interop.Outlook.Application = GlobalShared.m_engine.olApp
            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = olApp.ActiveExplorer

            Dim currentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = explorer.CurrentFolder
            Dim selection As Microsoft.Office.Interop.Outlook.Selection = explorer.Selection
            Dim anItem As Object

            WriteToLog("YSButtonAction", "Preparing to examine " & CStr(selection.Count) & " items in folder " & currentFolder.FolderPath)

            ' A new progress form is created for each run, sized so that its bar reaches Maximum
            ' on the last selected item.
            m_frmProgress = New frmProgress
            m_frmProgress.ProgressBar1.Minimum = 0
            m_frmProgress.ProgressBar1.Maximum = selection.Count
            m_frmProgress.ProgressBar1.Value = 0
            m_frmProgress.ProgressBar1.Visible = True
            m_frmProgress.Show()

            Dim rules As New CRules

            ' The rule's root save folder and flags are updated and the rules saved before any
            ' item is processed, so the chosen folder and dates persist even if a later step
            ' fails.
            Dim aRule As CRule = rules.LoadButtonRule(GlobalShared.m_ruleNameSaveAttachmentsToolbarButton)
            aRule.SaveOptionsRootSaveFolder = GlobalShared.FetchSaveFolder(aRule)
            aRule.SaveOptionsSaveAttachmentsWanted = True
            aRule.DateModified = Now()
            aRule.DateLastUsed = Now()
            rules.Save()
            ' The manager gets the same rule and language strings; its Progress events feed
            ' m_frmProgress through the handler above.
            m_saveManager.OutlookApplication = olApp
            m_saveManager.LangStrings = m_langStrings
            m_saveManager.Rule = aRule

            'Assign a monitored folder based on the current location in outlook
            Dim aMonitoredFolder As COutlookFolder = New COutlookFolder With {.EntryId = currentFolder.EntryID, .StoreId = currentFolder.StoreID}

            ' The settings name suppression, so each per-item message box appears only while its
            ' stored value is False, which is the default.
            Dim displayWarnings As Boolean = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ExceptionSuppressWarningsWanted", "False"))
            Dim displaySuccess As Boolean = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ExceptionSuppressSuccessWanted", "False"))

            Dim actionResult As Boolean = False
            Dim totalSavedCount As Integer = 0

            ' Selection is 1-based and walked from last to first. The bar value is Count - i + 1;
            ' with 5 items, i = 5 gives 1 and i = 1 gives 5, the Maximum.
            For i As Integer = selection.Count To 1 Step -1

                m_frmProgress.ProgressBar1.Value = selection.Count - i + 1
                anItem = selection.Item(i)

                If anItem IsNot Nothing Then

                    ' Only items that meet the rule's conditions are saved; others are left
                    ' untouched apart from the COM release below.
                    Dim isMatch As Boolean = aRule.IsAMatch(anItem)

                    WriteToLog("IModuleAPI_YSButtonAction", $"Rule {i}: Matched conditions: {isMatch}")

                    If isMatch Then

                        actionResult = aRule.SaveEmailAndAttachments(m_langStrings, anItem)

                        If actionResult Then

                            ' A saved item is marked read and counted, while a failed one is
                            ' marked unread so it still stands out in the folder.
                            If Not displaySuccess Then MsgBox("Successfully saved attachment with subject " & anItem.Subject, vbOKOnly, "Attachment Save Pro")
                            WriteToLog("YSButtonAction", "Successfully saved attachment with subject '" & anItem.Subject & "'")
                            anItem.UnRead = False
                            totalSavedCount = totalSavedCount + 1

                        Else

                            If Not displayWarnings Then MsgBox("Failed to save attachment with subject " & anItem.Subject, vbOKOnly, "Attachment Save Pro")
                            WriteToLog("YSButtonAction", "Failed to save attachment with subject '" & anItem.Subject & "'")
                            anItem.UnRead = True

                        End If

                    End If

                End If

                ' Each item's COM reference is released inside the loop, so Outlook is not left
                ' holding one reference per selected item.
                CYSUtil.YSUtil_DestroyComObject(anItem)
                anItem = Nothing

            Next

            ' The total counts only items whose save returned True; unmatched and failed items are
            ' excluded.
            MsgBox("Successfully saved " & CStr(totalSavedCount) & " emails", vbOKOnly, "Attachment Save Pro")

            m_frmProgress.Close()
            m_frmProgress = Nothing
            aRule = Nothing
            ' Disposing and clearing the manager makes the next button press build a new one.
            m_saveManager.Dispose()
            m_saveManager = Nothing

            currentFolder = Nothing
            explorer = Nothing
            olApp = Nothing

        ElseIf buttonId = m_explorerEmailSaveButtonId Then

            ' Email branch: the same flow as the attachment branch, but it uses the email toolbar
            ' rule and sets SaveOptionsSaveEmailsWanted.
            Dim promptBeforeFolderSave As Boolean
            Dim dlgType As Microsoft.VisualBasic.MsgBoxStyle

            promptBeforeFolderSave = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "PromptBeforeFolderSaveWanted", "True"))

            If promptBeforeFolderSave Then
                dlgType = MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2
                If MsgBox("Do you want to save the selected emails in this folder?", dlgType, "Attachment Save Pro") <> MsgBoxResult.Yes Then
                    GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
                    Exit Function
                End If
            End If

            If m_saveManager Is Nothing Then m_saveManager = New CSaveItem

            Dim olApp As Microsoft.Office.Interop.Outlook.Application = GlobalShared.m_engine.olApp
            Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = olApp.ActiveExplorer

            Dim currentFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = explorer.CurrentFolder
            Dim selection As Microsoft.Office.Interop.Outlook.Selection = explorer.Selection
            Dim anItem As Object

            WriteToLog("YSButtonAction", "Preparing to examine " & CStr(selection.Count) & " items in folder " & currentFolder.FolderPath)

            m_frmProgress = New frmProgress
            m_frmProgress.ProgressBar1.Minimum = 0
            m_frmProgress.ProgressBar1.Maximum = selection.Count
            m_frmProgress.ProgressBar1.Value = 0
            m_frmProgress.ProgressBar1.Visible = True
            m_frmProgress.Show()

            Dim rules As New CRules

            ' Loaded by the email toolbar tag that YSExplorerOpen seeds, with the same folder
            ' fetch and save before processing.
            Dim aRule As CRule = rules.LoadButtonRule(GlobalShared.m_ruleNameSaveEmailsToolbarButton)
            aRule.SaveOptionsRootSaveFolder = GlobalShared.FetchSaveFolder(aRule)
            aRule.SaveOptionsSaveEmailsWanted = True
            aRule.DateModified = Now()
            aRule.DateLastUsed = Now()
            rules.Save()
            m_saveManager.OutlookApplication = olApp
            m_saveManager.LangStrings = m_langStrings
            m_saveManager.Rule = aRule

            'Assign a monitored folder based on the current location in outlook
            Dim aMonitoredFolder As COutlookFolder = New COutlookFolder With {.EntryId = currentFolder.EntryID, .StoreId = currentFolder.StoreID}

            Dim displayWarnings As Boolean = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ExceptionSuppressWarningsWanted", "False"))
            Dim displaySuccess As Boolean = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle, "AttachmentSavePro", "ExceptionSuppressSuccessWanted", "False"))

            Dim actionResult As Boolean = False
            Dim totalSavedCount As Integer = 0

            ' Same reverse walk and progress arithmetic as in the attachment branch.
            For i As Integer = selection.Count To 1 Step -1

                m_frmProgress.ProgressBar1.Value = selection.Count - i + 1
                anItem = selection.Item(i)

                If anItem IsNot Nothing Then

                    Dim isMatch As Boolean = aRule.IsAMatch(anItem)

                    WriteToLog("IModuleAPI_YSButtonAction", $"Rule {i}: Matched conditions: {isMatch}")

                    If isMatch Then

                        actionResult = aRule.SaveEmailAndAttachments(m_langStrings, anItem)

                        If actionResult Then

                            If Not displaySuccess Then MsgBox("Successfully saved email with subject " & anItem.Subject, vbOKOnly, "Attachment Save Pro")
                            WriteToLog("YSButtonAction", "Successfully saved email with subject '" & anItem.Subject & "'")
                            anItem.UnRead = False
                            totalSavedCount = totalSavedCount + 1

                        Else

                            If Not displayWarnings Then MsgBox("Failed to save email with subject " & anItem.Subject, vbOKOnly, "Attachment Save Pro")
                            WriteToLog("YSButtonAction", "Failed to save email with subject '" & anItem.Subject & "'")
                            anItem.UnRead = True

                        End If

                    End If

                End If

                CYSUtil.YSUtil_DestroyComObject(anItem)
                anItem = Nothing

            Next

            MsgBox("Successfully saved " & CStr(totalSavedCount) & " emails", vbOKOnly, "Attachment Save Pro")
            m_frmProgress.Close()
            m_frmProgress = Nothing
            aRule = Nothing
            m_saveManager.Dispose()
            m_saveManager = Nothing

            currentFolder = Nothing
            explorer = Nothing
            olApp = Nothing

        End If

        ' Reached after either branch completes, or directly for an unrecognised button id.
        YSButtonAction = 1

        'free the procedure so it's not busy.  This allows for any other pending events to fire.
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")

        Exit Function

Failed:
        ' The cleanup mirrors the normal exit: the form is closed and the manager disposed so the
        ' next press starts fresh, and Ready is sent so the queue is not left busy.
        If m_frmProgress IsNot Nothing Then m_frmProgress.Close() : m_frmProgress = Nothing
        If m_saveManager IsNot Nothing Then m_saveManager.Dispose() : m_saveManager = Nothing
        GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
        CYSUtil.YSUtil_MsgBox($"Error occurred.  Reason: {Err.Description}", MsgBoxResult.Ok, "AttachmentSavePro.YSButtonAction")

    End Function

#Region "Shutdown"


    ''' <summary>
    ''' Releases the module's state when the engine stops or the object is destroyed. After it runs,
    ''' YSExplorerOpen must run again before CreateFolderTest or a button action can work, since
    ''' both rely on the engine and session references cleared here.
    ''' </summary>
    Private Function YSShutdown() As Integer Implements IModuleAPI.YSShutdown

        On Error GoTo Failed

        'Shutdown happens when the engine shuts down or when the object is destroyed externally.

        WriteToLog("Shutdown", "AttachmentSavePro is stopping")

        m_pendingList = Nothing
        m_userSavedList = Nothing
        m_olExplorer = Nothing

        ' The unmap calls run while GlobalShared.m_engine and the RDO session are still set; both
        ' are cleared only afterwards.
        ExplorerUnMapUnderlyingItems()
        UnMapUnderlyingItems()

        m_langStrings = Nothing
        m_olApp = Nothing
        GlobalShared.m_engine = Nothing

        AttachmentSaveRoutines.m_rdoSession = Nothing

        Exit Function
Failed:
        CYSUtil.YSUtil_MsgBox($"Error ocurred during shutdown.  Reason: {Err.Description}", MsgBoxResult.Ok, "AttachmentSavePro.YSShutdown")

    End Function

#End Region

#Region "Other API Functions"

    ''' <summary>
    ''' Maps the item shown in the newly opened inspector and resets the prompt-state flags.
    ''' m_noToAllWanted is left as it was, unlike in YSExplorerOpen.
    ''' </summary>
    Private Function YSInspectorOpen(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorOpen

        On Error GoTo Failed

        MapUnderlyingItem(inspector)

        m_resetNeeded = True
        m_yesToAllWanted = False
        m_resetCount = 0

        Exit Function
Failed:
        CYSUtil.YSUtil_MsgBox($"Error occurred.  Reason: {Err.Description}", 0, "AttachmentSavePro.YSInspectorOpen")

    End Function

    ''' <summary>
    ''' This and the other empty handlers below return the default 0 and take no action.
    ''' </summary>
    Private Function YSInspectorClose(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorClose

    End Function

    Private Function YSInspectorActivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorActivate

    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate

    End Function

    ''' <summary>
    ''' Only logs the event; the explorer reference is kept until YSShutdown.
    ''' </summary>
    Private Function YSExplorerClose(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose

        WriteToLog("YSExplorerClose", "YSExplorerClose occurred")

    End Function

    Private Function YSExplorerActivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate

    End Function

    Private Function YSExplorerDeactivate(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate

    End Function

    ''' <summary>
    ''' Returns "noerror" for any message, without looking at its content.
    ''' </summary>
    Private Function YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage

        On Error GoTo Failed

        YSSendMessage = "noerror"

        Exit Function
Failed:
        CYSUtil.YSUtil_MsgBox($"Error occurred.  Reason: {Err.Description}", MsgBoxResult.Ok, "AttachmentSavePro.SendMessage")

    End Function

    ''' <summary>
    ''' Empty, so any menu action returns 0 and leaves CancelDefault unchanged.
    ''' </summary>
    Private Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
    End Function

    Private Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
    End Function

#End Region

End Class
