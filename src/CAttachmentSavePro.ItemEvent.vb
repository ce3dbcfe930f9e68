' Handles item events that the engine delivers to this module and saves messages and their
' attachments according to the configured rules. YSItemEvent gives each item a GUID hashed from
' the folder and item fields and posts status strings to the "EngineQueue" module (Processing,
' Busy, then Done or Error, then Ready) around the work. The work itself is done by SaveOneItem,
' which runs each loaded rule against the item; the rules are written back only when some rule
' saved something. The other functions check signed or encrypted state, check a message class
' against a configured forms list, and find a Redemption draft by subject. Each routine catches
' its own errors and shows a message box instead of raising them.
Imports Redemption
Imports ElnetoInterfaceEngine
Imports ElnetoShared

Partial Public Class CAttachmentSavePro
    Implements IModuleAPI

    ''' <summary>
    ''' Only ItemEvent selectors are handled; any other selector returns at once with no status
    ''' messages. The Integer result is never assigned, so callers always receive 0.
    ''' </summary>
    Private Function YSItemEvent(ByRef eventSelector As EventSelectors.EventSelectorType, ByRef olItem As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent

        On Error GoTo errorhandler

        Dim olObjectName As String
        Dim rules As AttachmentSaveProShared.CRules
        Dim result As Boolean
        Dim resultOverall As Boolean
        Dim myFolder As AttachmentSaveProShared.COutlookFolder
        Dim itemGuid As Guid

        ' This function is entered when there is an event.

        If eventSelector = EventSelectors.EventSelectorType.ItemEvent Then
            olObjectName = CYSUtil.OutlookTypeName(olItem)

            If olObjectName = "MailItem" Then
                ' The GUID comes from a hash of "AttachmentSavePro", folder ID, subject, received
                ' time and EntryID joined together, so the same item in the same folder always
                ' gives the same GUID. This lets the engine match the Processing, Done and Error
                ' messages for that item; mail items also hash ReceivedTime, while other types
                ' hash only subject and EntryID.
                itemGuid = CYSUtil.YSUtil_GetMD5FromStringConvertToGUID("AttachmentSavePro" & folderEntryId + olItem.subject + olItem.ReceivedTime.ToString + olItem.EntryId)
                ' The Processing message carries the GUID, and the Busy message that follows has
                ' none.
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Processing; " & itemGuid.ToString())
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Busy")
            Else
                itemGuid = CYSUtil.YSUtil_GetMD5FromStringConvertToGUID("AttachmentSavePro" & folderEntryId + olItem.subject + olItem.EntryId)
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Processing; " & itemGuid.ToString())
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Busy")
            End If

            WriteToLog("YSItemEvent", olObjectName & " arrived with subject " & olItem.Subject)

            ' Storage items are rejected after the opening status messages, with an Error and a
            ' Ready, and no rules are loaded for them.
            If olObjectName = "StorageItem" Then
                ' Nothing to do.

                WriteToLog("YSItemEvent", "Not Support type: " & olObjectName)

                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Processing; " & itemGuid.ToString())
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Error; " & itemGuid.ToString() & "; Not Support type: " & olObjectName)
                AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
                Exit Function
            End If

            ' Items added to the deleted items folder get this extra handling and then still go
            ' through normal rule processing below.
            If folderEntryId = m_deletedItemsFolderEntryId Then
                HandleDeletedItemsFolderAdd(olItem)
            End If

            ' The rules are loaded again for every event. If Load fails, no rule runs and the item
            ' is not released, but Done is still posted.
            rules = New AttachmentSaveProShared.CRules()

            result = rules.Load("")

            If result Then
                ' resultOverall becomes True only when SaveOneItem reports a save, and it alone
                ' decides whether the rules are saved back.
                resultOverall = False

                If Not (olItem Is Nothing) Then
                    ' The folder object is built from the IDs the engine passed in, so that each
                    ' rule can test whether it monitors this folder.
                    myFolder = New AttachmentSaveProShared.COutlookFolder()
                    myFolder.EntryId = folderEntryId
                    myFolder.StoreId = folderStoreId
                    result = SaveOneItem(rules, olItem, myFolder, False)
                    If result Then
                        resultOverall = True
                    End If

                    myFolder = Nothing
                End If

                ' olItem is ByRef, so clearing it here also clears the caller's reference after
                ' the COM object is released.
                CYSUtil.YSUtil_DestroyComObject(olItem)
                olItem = Nothing
            End If

            If resultOverall Then
                rules.Save("")
            End If

            rules = Nothing
            AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Done; " & itemGuid.ToString() & "; Complete")
            AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
        End If

        Exit Function

errorhandler:

        ' The Ready that follows puts the engine status back after an error before the message box
        ' is shown.
        AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Error; " & itemGuid.ToString() & "; Error " & Err.Description)
        AttachmentSaveProShared.GlobalShared.m_engine.YSSendMessageToModule("EngineQueue", "AttachmentSavePro; Status:Ready")
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.YSItemEvent")
    End Function

    ''' <summary>
    ''' Every rule is checked in order, and matching does not stop the loop, so several rules may
    ''' save the same item. The function returns True if any rule's save returned True. On an error
    ''' it shows a message box and returns False, because the function value is never assigned.
    ''' </summary>
    Private Function SaveOneItem(rules As AttachmentSaveProShared.CRules, ByRef olItem As Object, Optional myFolder As AttachmentSaveProShared.COutlookFolder = Nothing, Optional retriesOnlyWanted As Boolean = False) As Boolean

        On Error GoTo errorhandler

        Dim saveItem As New AttachmentSaveProShared.CSaveItem()
        Dim i As Integer
        Dim rule As AttachmentSaveProShared.CRule
        Dim onFolder As Boolean
        Dim matches As Boolean
        Dim result As Boolean = False

        saveItem.OutlookApplication = AttachmentSaveProShared.GlobalShared.m_engine.olApp
        saveItem.LangStrings = m_langStrings

        ' lineNumber only records the step reached so the error message box can report it; its
        ' values are labels, not positions.
        Dim lineNumber As Integer = 14

        For i = 0 To rules.Count - 1
            lineNumber = 16
            rule = rules.Item(i)

            lineNumber = 162
            onFolder = rule.IsAMonitoredFolder(myFolder)

            lineNumber = 164

            If onFolder = False Then
                lineNumber = 166
                WriteToLog("SaveOneItem", "Rule " & i & ": Folder (nothing) is a monitored folder: " & onFolder)
            Else
                lineNumber = 168

                ' The folder is fetched only to put its name in the log and is dropped right
                ' after.
                Dim olFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = myFolder.FetchOutlookFolder(AttachmentSaveProShared.GlobalShared.m_engine.olApp)

                If olFolder Is Nothing Then
                    WriteToLog("SaveOneItem", "Rule " & i & ": Folder (which cannot be found) is a monitored folder: " & onFolder)
                Else
                    WriteToLog("SaveOneItem", "Rule " & i & ": Folder " & myFolder.Name & " is a monitored folder: " & onFolder)
                End If

                olFolder = Nothing
            End If

            lineNumber = 170

            If onFolder Then
                lineNumber = 18
                matches = rule.IsAMatch(olItem)
                WriteToLog("SaveOneItem", "Rule " & i & ": Matched conditions: " & matches)

                If matches Then
                    lineNumber = 20
                    saveItem.Rule = rule
                    ' A rule applies only when its folder test and its condition test both pass.
                    If rule.SaveEmailAndAttachments(m_langStrings, olItem) Then
                        result = True
                    End If
                End If
            End If

            rule = Nothing
        Next

        Return result

errorhandler:

        CYSUtil.YSUtil_MsgBox("Error occurred at line " & lineNumber & ".  Reason: " & Err.Description, 0, "AttachmentSavePro.SaveOneItem")
    End Function

    ''' <summary>
    ''' A lowercased message class matching one of four secure classes marks the item as signed.
    ''' Mail and post items that did not match are then judged by bit 2 of the flags property, and
    ''' RDO items are always judged by it, even after a class match. Bit 1 (encrypted) is only
    ''' logged. For example, flags 3 returns True and flags 1 returns False.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(olEmail As Object) As Boolean
        On Error GoTo errorhandler

        Dim messageClass As String
        Dim isSigned As Boolean
        Dim prop As Microsoft.Office.Interop.Outlook.PropertyAccessor
        Dim MessageFlags As Long

        messageClass = olEmail.MessageClass
        messageClass = messageClass.ToLower()

        If messageClass = "ipm.note.smime.multipartsigned" Then
            isSigned = True
        ElseIf messageClass = "ipm.note.secure.sign" Then
            isSigned = True
        ElseIf messageClass = "ipm.note.secure" Then
            isSigned = True
        ElseIf messageClass = "ipm.note.smime" Then
            isSigned = True
        Else
            isSigned = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " & messageClass & "; Signed: " & isSigned)

        If CYSUtil.OutlookTypeName(olEmail) = "MailItem" Or CYSUtil.OutlookTypeName(olEmail) = "PostItem" Then
            If Not isSigned Then
                prop = olEmail.PropertyAccessor
                ' An item without the flags property raises an error here and keeps flags 0.
                On Error Resume Next
                MessageFlags = prop.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003")
                On Error GoTo errorhandler

                WriteToLog("IsItSigned", "Original flag value is: " & MessageFlags)

                ' Encrypted is 1
                If (MessageFlags And 1L) <> 0L Then
                    WriteToLog("IsItSigned", "Encrypted: True")
                End If

                ' Signed is 2
                If (MessageFlags And 2L) <> 0L Then
                    WriteToLog("IsItSigned", "Signed: True")
                    isSigned = True
                Else
                    WriteToLog("IsItSigned", "Signed: False")
                    isSigned = False
                End If

                CYSUtil.YSUtil_DestroyComObject(prop)
                prop = Nothing
            End If
        ElseIf CYSUtil.OutlookTypeName(olEmail).StartsWith("RDO") Then
            ' Unlike the Outlook branch, a missing property here goes to the error handler, which
            ' shows a message box and returns False.
            MessageFlags = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")

            WriteToLog("IsItSignedRDO", "Original flag value is: " & MessageFlags)

            ' Encrypted is 1
            If (MessageFlags And 1L) <> 0L Then
                WriteToLog("IsItSignedRDO", "Encrypted: True")
            End If

            ' Signed is 2
            If (MessageFlags And 2L) <> 0L Then
                WriteToLog("IsItSignedRDO", "Signed: True")
                isSigned = True
            Else
                WriteToLog("IsItSignedRDO", "Signed: False")
                isSigned = False
            End If
        End If

        Return isSigned

errorhandler:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.IsItSignedOrEncrypted")
    End Function

    ''' <summary>
    ''' Returns True unless the message class equals an entry in the FormsList setting, whose
    ''' entries are split by "; " and compared ignoring case. An empty setting allows every class.
    ''' An error after the first assignment shows a message box and leaves the result True.
    ''' </summary>
    Private Function MyAllowedMessageClass(messageClassName As String) As Boolean

        On Error GoTo errorhandler

        MyAllowedMessageClass = True
        Dim myForms As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "FormsList", "")
        Dim myKeywords As CKeywords
        Dim i As Integer
        Dim keyword As String
        Dim OtherVersion As String

        If myForms <> "" Then
            myKeywords = New CKeywords()
            myKeywords.KeywordListDelimiter = "; "
            myKeywords.KeywordList = myForms

            For i = 0 To myKeywords.PhraseCount() - 1
                keyword = myKeywords.PhraseItem(i)

                WriteToLog("AllowedMessageClass", "Checking " & messageClassName & " vs " & keyword)

                If messageClassName.Equals(keyword, StringComparison.CurrentCultureIgnoreCase) Then
                    Return False
                End If

                ' Allow IPM.Note.* to be both with and without the "IPM.Note" prefix. This for backwards compatibility.

                If messageClassName.StartsWith("IPM.Note.", StringComparison.CurrentCultureIgnoreCase) Then
                    ' For example, "IPM.Note.SMIME" becomes "SMIME", so a list entry "SMIME" also
                    ' blocks it. Replace with count -1 removes every occurrence of the prefix,
                    ' ignoring case.
                    OtherVersion = Replace(messageClassName, "IPM.Note.", "", 1, -1, vbTextCompare)

                    WriteToLog("AllowedMessageClass", "Checking " & OtherVersion & " vs " & keyword)

                    If OtherVersion.Equals(keyword, StringComparison.CurrentCultureIgnoreCase) Then
                        Return False
                    End If
                End If

            Next
        End If

        Exit Function

errorhandler:

        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.AllowedMessageClass")
    End Function

    ''' <summary>
    ''' Scans the session's default Drafts folder for an item whose Subject equals subjectToLookFor,
    ''' and returns it or Nothing.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As Redemption.RDOSession, ByRef subjectToLookFor As String) As Redemption.RDOMail

        Dim found As Boolean

        On Error GoTo errorhandler

        ' Returns Nothing if not found!

        FindInDrafts = Nothing

        Dim drafts As RDOFolder
        Dim allItems As RDOItems
        Dim eachMail As RDOMail = Nothing
        Dim i As Integer

        drafts = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        allItems = drafts.Items

        ' The items collection is 1-based and is walked from the last index down, so the match
        ' with the highest index is the one returned.
        For i = allItems.Count To 1 Step -1
            eachMail = drafts.Items(i)

            If eachMail.Subject = subjectToLookFor Then
                found = True
                Exit For
            End If

            eachMail = Nothing
        Next

        If found Then
            FindInDrafts = eachMail
        End If

        eachMail = Nothing
        allItems = Nothing
        drafts = Nothing

        Exit Function

errorhandler:

        ' The return value is assigned only after a match, so an error during the scan returns
        ' Nothing.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.FindInDrafts")

        eachMail = Nothing
        allItems = Nothing
        drafts = Nothing
    End Function
End Class
