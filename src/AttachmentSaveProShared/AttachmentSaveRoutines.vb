Imports ElnetoShared
Imports ElnetoShared.CYSUtil

Namespace AttachmentSaveProShared
''' <summary>
''' Holds the state that the save routines share: the Redemption session reused by UpdateEmailBody,
''' the two running counters, the HTML link buffer and the language strings. Each preference
''' constant below is a value name read with GetSetting from the AttachmentSavePro section of the VB
''' registry settings under YSUtil_GetAppTitle(). Renaming a constant therefore orphans values that
''' are already stored.
''' </summary>
Public Module AttachmentSaveRoutines
    ''' <summary>
    ''' Set to the save folder only while SaveAttachments loops over more than one attachment, and
    ''' cleared to empty after that loop. A reader sees a path only during a multi-attachment save.
    ''' </summary>
    Public m_multipleAttachmentsPath As String

    ''' <summary>
    ''' Preference value names. The integer-valued ones are stored as strings such as "0" and "1"
    ''' and read back through implicit conversion. A stored non-numeric value therefore raises
    ''' inside the reading routine and lands in that routine's error handler.
    ''' </summary>
    Public Const m_prefPostProcess As String = "PostProcess"
    Public Const m_prefAutomaticRename As String = "AutomaticRename"
    ''' <summary>
    ''' RenameIt and AutomaticallyRename both read this one keyword template, with different
    ''' defaults: "&lt;subject&gt;" for emails and "&lt;attachment name&gt;" for attachments.
    ''' </summary>
    Public Const m_prefAutomaticRenameKeywords As String = "AutomaticRenameKeywords"         'for backwards compatibility
    ''' <summary>
    ''' The stored value is a .NET DateTime format string. The default yyyy/MM/dd hh:mm uses hh, a
    ''' 12-hour clock. The slashes and colons it produces are turned into dashes before the text
    ''' goes into a file name.
    ''' </summary>
    Public Const m_prefAutomaticRenameDateTimeFormat As String = "AutomaticRenameDateTimeFormat"         'for backwards compatibility
    ''' <summary>
    ''' Read as 0 when unset. 0 means an existing file may be overwritten; any other value makes the
    ''' rename routines append -1, -2 and so on until the name is free.
    ''' </summary>
    Public Const m_prefOverwriteWanted As String = "OverwriteWanted"
    ''' <summary>
    ''' Read by AttachPaperclip with default "1", so the icon is added unless this setting is turned
    ''' off.
    ''' </summary>
    Public Const m_prefRetainPaperclip As String = "RetainPaperclip"
    Public Const m_prefOptionalRenameWanted As String = "OptionalRenameWanted"
    ''' <summary>
    ''' Holds semicolon-separated entries, each matched by IsAMatch against the cleaned attachment
    ''' file name. A match makes SaveAttachment skip that attachment with status 2.
    ''' </summary>
    Public Const m_prefExclusionList As String = "ExclusionList"
    ''' <summary>
    ''' These two are read only when CheckForAttachments is called with calledFromSend. If either is
    ''' non-zero, every attachment is processed without the filters.
    ''' </summary>
    Public Const m_prefSendDeleteAttachments As String = "SendDeleteAttachments"
    Public Const m_prefSendRemoveAttachments As String = "SendRemoveAttachments"
    Public Const m_prefReadWrite As String = "ReadWrite"
    Public Const m_prefAddURL As String = "AddURL"
    Public Const m_prefErrorPrompt As String = "ErrorPrompt"
    Public Const m_prefImitateOutlookFolders As String = "ImitateOutlookFolders"
    Public Const m_prefRemoveAttachment As String = "RemoveAttachment"      'for backwards compatability
    Public Const m_prefSavePath As String = "SavePath"
    Public Const m_prefAutomaticMode As String = "AutomaticMode"

    ''' <summary>
    ''' Filter preferences come in pairs. The Enabled flag switches a test on in CheckSave, and the
    ''' plain value holds the text, the size in kilobytes or the day count that the test compares
    ''' against.
    ''' </summary>
    Public Const m_prefEmailFrom As String = "EmailFrom"
    Public Const m_prefEmailFromEnabled As String = "EmailFromEnabled"
    Public Const m_prefAttachmentName As String = "AttachmentName"
    Public Const m_prefAttachmentNameEnabled As String = "AttachmentNameEnabled"
    Public Const m_prefSubjectLine As String = "SubjectLine"
    Public Const m_prefSubjectLineEnabled As String = "SubjectLineEnabled"
    Public Const m_prefAttachmentSize As String = "AttachmentSize"
    Public Const m_prefAttachmentSizeEnabled As String = "AttachmentSizeEnabled"
    ''' <summary>
    ''' Stored as text such as "30 days". CheckSave strips " days" and treats the rest as a number
    ''' of days back from now.
    ''' </summary>
    Public Const m_prefReceivedDate As String = "ReceivedDate"
    Public Const m_prefReceivedDateEnabled As String = "ReceivedDateEnabled"
    Public Const m_prefEnableButton As String = "EnableButton"
    Public Const m_prefHotkeyKeystroke As String = "HotkeyKeystroke"
    Public Const m_prefHotkeyEnabled As String = "HotkeyEnabled"

    Public Const m_prefSaveAllAttachments As String = "SaveAllAttachments"
    Public Const m_prefFolderCount As String = "FolderCount"
    Public Const m_prefFolderName As String = "FolderName"
    Public Const m_prefFolderEntryId As String = "FolderEntryId"
    Public Const m_prefFolderStoreId As String = "FolderStoreId"

    'Email Reattachments
    Public Const m_prefLinkLocation As String = "LinkLocation"
    Public Const m_prefAutomaticReattachWanted As String = "AutomaticReattachWanted"
    ''' <summary>
    ''' Defaults to "1", so attachment saving is on unless turned off, while email saving defaults
    ''' to off.
    ''' </summary>
    Public Const m_prefSaveAttachmentsWanted As String = "SaveAttachmentsWanted"         'for backwards compatibility reasons

    Public Const m_prefSaveEmailsWanted As String = "SaveEmailsWanted"
    ''' <summary>
    ''' Indexes into the m_formatIndex constants. SaveEmail defaults the first to MSG and the second
    ''' to None, so only one copy is written unless the second is set.
    ''' </summary>
    Public Const m_prefSaveEmailsAs1 As String = "SaveEmailsAs1"
    Public Const m_prefSaveEmailsAs2 As String = "SaveEmailsAs2"
    ''' <summary>
    ''' Values of the ExecuteOn preference. ExecuteProgramOnEmail runs for 0 or 2 and ExecuteProgram
    ''' for 1 or 2; the default when unset is 1.
    ''' </summary>
    Public Const m_executeOnEmailsOnly As Integer = 0
    Public Const m_executeOnAttachmentsOnly As Integer = 1
    Public Const m_executeOnBoth As Integer = 2
    Public Const m_prefExecuteWanted As String = "ExecuteWanted"
    Public Const m_prefExecuteOn As String = "ExecuteOn"
    Public Const m_prefExecuteCommandLine As String = "ExecuteCommandLine"
    Public Const m_prefPredefinedDeleteOption As String = "PredefinedDeleteOption"
    Public Const m_prefDOSCommand As String = "DOSCommand"
    Public Const m_prefDOSDestinationPath As String = "DOSDestinationPath"
    Public Const m_prefDOSManualOption As String = "DOSManualOption"
    Public Const m_prefDOSSelectedOption As String = "DOSSelectedOption"

    ''' <summary>
    ''' Read by RenameIt with default "0". Only a non-zero value applies the keyword template to
    ''' saved email names.
    ''' </summary>
    Public Const m_prefRenameEmailWanted As String = "RenameEmailWanted"

    ''' <summary>
    ''' Created lazily by UpdateEmailBody the first time an RTF body needs a link, bound to the
    ''' Outlook session's MAPIOBJECT, and reused by every later call in the process.
    ''' </summary>
    Public m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' Raised by one each time SaveAttachment finishes with status 1, including OLE attachments it
    ''' leaves unsaved. It is never reset here, so CheckForAttachments compares against a snapshot
    ''' rather than the absolute value.
    ''' </summary>
    Public AttachmentsRemovedCount As Integer
    ''' <summary>
    ''' Reset to 0 at the start of every CheckForAttachments call and raised by one for each SaveAs
    ''' in SaveEmail, so it ends at 0, 1 or 2 for a single item.
    ''' </summary>
    Public EmailsSavedCount As Integer
    ''' <summary>
    ''' Collects link paragraphs when UpdateEmailBody finds an empty HTML body. SaveAttachments
    ''' clears it before its loop and, after a successful run with addURL set, writes it into the
    ''' body wrapped in Body tags.
    ''' </summary>
    Private m_HTMLBody As String

    ''' <summary>
    ''' Holds whatever dictionary SetLangStrings last supplied, and starts as Nothing. Every
    ''' user-visible prompt and rename token is fetched from it by numeric ID through
    ''' YSUtil_GetHelpForControl.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' ANSI entry points of the Win32 attribute calls. SaveAttachment uses them to set or clear the
    ''' read-only bit, value 1, on saved files.
    ''' </summary>
    Public Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
    Public Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Integer) As Integer
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Public Const m_responseNo As Integer = 1
    Public Const m_responseNoToAll As Integer = 2
    Public Const m_responseYes As Integer = 3
    Public Const m_responseYesToAll As Integer = 4

    Public Const m_oldOldHotkeyKeystroke As String = "OldHotkeyKeystroke"

    ''' <summary>
    ''' Value name read by SaveAttachment with default "0". Together with OptionalRenameWanted it
    ''' decides whether the save-as dialog appears.
    ''' </summary>
    Public Const m_semiButtonClicked As String = "ButtonClicked"
    Public Const m_msgRefreshButton As String = "RefreshButton"
    Public Const m_msgRefreshHotkey As String = "RefreshHotkey"

    ''' <summary>
    ''' postProcessing values tested in CheckForAttachments. Any value other than read or unread
    ''' reaches the deleting branch, and that branch itself also requires delete.
    ''' </summary>
    Public Const m_optPostProcessing_read As Integer = 0
    Public Const m_optPostProcessing_unread As Integer = 1
    Public Const m_optPostProcessing_delete As Integer = 2
    ''' <summary>
    ''' readWrite values tested in SaveAttachment. Any value outside 0 to 2 leaves the file
    ''' attributes untouched.
    ''' </summary>
    Public Const m_optReadWrite_noChange As Integer = 0
    Public Const m_optReadWrite_readOnly As Integer = 1
    Public Const m_optReadWrite_readWrite As Integer = 2

    'These are the IDs for the formats in the message's menubar 
    Public Const m_formatIndexMSG As Integer = 0
    Public Const m_formatIndexHTML As Integer = 1
    Public Const m_formatIndexTEXT As Integer = 2
    Public Const m_formatIndexRTF822 As Integer = 3
    Public Const m_formatIndexTNEF As Integer = 4
    ''' <summary>
    ''' SaveEmail maps 0 to 4 onto Outlook save types and file extensions. None, or any other
    ''' number, means that copy is not written.
    ''' </summary>
    Public Const m_formatIndexNone As Integer = 5

    ''' <summary>
    ''' Replaces the shared reference. The caller's dictionary object is kept rather than copied, so
    ''' later edits the caller makes to it are seen here.
    ''' </summary>
    Public Sub SetLangStrings(langStrings As Dictionary(Of String, String))
        If m_langStrings IsNot Nothing Then m_langStrings = Nothing
        m_langStrings = langStrings
    End Sub

    ''' <summary>
    ''' Entry point for one Outlook item. It optionally saves the item itself through SaveEmail.
    ''' Then, for mail, post, appointment and meeting items with attachments, it decides which
    ''' attachments to save and applies post-processing. Returns 1 when AttachmentsRemovedCount grew
    ''' during the call, 0 when it did not, and -1 when an error reached the handler. savePath is
    ''' ByRef and SaveEmail may append a backslash to it, which the caller then sees.
    ''' </summary>
    Public Function CheckForAttachments(ByRef olItem As Object, ByRef saveAllAttachments As Integer, ByRef postProcessing As Integer,
                                            ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer,
                                            ByRef readWrite As Integer, ByRef savePath As String,
                                            Optional ByRef calledFromSend As Boolean = False) As Integer
        ' Snapshot of the shared counter. Comparing against it at the end is how this method
        ' learns whether SaveAttachment counted anything, including saves made directly by
        ' CheckSave's name and size filters.
        Dim retVal As Integer = AttachmentsRemovedCount
        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0
        ' Assigning to the function name sets the value returned when the method reaches Exit
        ' Function without an explicit Return.
        CheckForAttachments = 0 ' set status to unsuccessful
        EmailsSavedCount = 0                                                'initialize the count (for failure also)

        Dim tempPrompt As String
        Dim tempStatus As Integer
        ' Progress marker shown by the error handler. The value 4 has a special meaning there, so
        ' keep it reserved for the stretch between the type check and the attachment count.
        Dim lastLineNumber As Integer = 2

        ' The email save runs before, and independently of, the item type test below. It is
        ' therefore attempted for every item passed in whenever the setting is on.
        Dim saveEmailsWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSaveEmailsWanted, "0")
        If saveEmailsWanted Then                                'Save the email, if wanted
            SaveEmail(olItem, saveAllAttachments, savePath)
        End If

        Dim saveAttachmentsWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSaveAttachmentsWanted, "1")
        If saveAttachmentsWanted Then
            ' Only these four type names get attachment handling. Any other item returns 0 after
            ' the optional email save.
            If (CYSUtil.OutlookTypeName(olItem) = "MailItem") Or
                (CYSUtil.OutlookTypeName(olItem) = "PostItem") Or
                (CYSUtil.OutlookTypeName(olItem) = "AppointmentItem") Or
                (CYSUtil.OutlookTypeName(olItem) = "MeetingItem") Then

                lastLineNumber = 4
                WriteToLog("CheckForAttachments", "Typename(olItem): " & TypeName(olItem))

                Dim doSaveProcessing As Boolean
                ' The raw Attachments.Count is the gate here, while the save routines count
                ' through CRealAttachments.
                If olItem.Attachments.Count > 0 Then
                    lastLineNumber = 6
                    WriteToLog("CheckForAttachments", "Attachment Count: " & olItem.Attachments.Count)

                    WriteToLog("CheckForAttachments", "Save Path: " & savePath)

                    lastLineNumber = 8
                    doSaveProcessing = False

                    ' Local copies let the send-time settings raise removal and deletion for this
                    ' call without altering the caller's ByRef removeAttachment.
                    Dim removeAttach As Integer = removeAttachment
                    Dim deleteAttachment As Integer = 0
                    If calledFromSend Then
                        Dim sendRemoveAttachments As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSendRemoveAttachments, "0")
                        Dim sendDeleteAttachments As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSendDeleteAttachments, "0")
                        ' With both send settings off, doSaveProcessing stays False and the item
                        ' falls through to the ordinary save-all or filter logic below.
                        If sendDeleteAttachments <> 0 Or sendRemoveAttachments <> 0 Then      'Only if something is checked, do we select both
                            doSaveProcessing = True

                            'We want to remove the attachment only if one is checked
                            If sendRemoveAttachments Then
                                removeAttach = 1
                            End If

                            'We want to delete the attachment only if the checkbox is checked
                            If sendDeleteAttachments Then
                                deleteAttachment = 1
                            End If
                        End If
                    End If

                    If Not doSaveProcessing Then
                        If saveAllAttachments Then          'Nothing can retain it in this case
                            doSaveProcessing = True
                        Else
                            'Save by the regular rules
                            lastLineNumber = 64
                            ' Each filter flag and value is re-read from the registry on every
                            ' call, so a settings change takes effect for the next item.
                            Dim saveBySubject As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSubjectLineEnabled, "0")

                            lastLineNumber = 66
                            Dim saveByName As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentNameEnabled, "0")

                            lastLineNumber = 68
                            Dim saveByFrom As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefEmailFromEnabled, "0")

                            lastLineNumber = 70
                            Dim saveBySize As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentSizeEnabled, "0")

                            lastLineNumber = 8
                            ' Text filters are lower-cased here and again inside CheckSave. A
                            ' missing value reads as "not found" after lowering and is compared
                            ' like any other pattern.
                            Dim textSubject As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSubjectLine, "Not Found")
                            textSubject = LCase(textSubject)

                            lastLineNumber = 10
                            Dim textName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentName, "Not Found")
                            textName = LCase(textName)

                            lastLineNumber = 11
                            Dim textFrom As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefEmailFrom, "Not Found")
                            textFrom = LCase(textFrom)

                            lastLineNumber = 12
                            ' Prefixing "0" lets an empty stored value convert to 0 instead of
                            ' raising: "" becomes "0", and "500" becomes "0500", which is 500. The
                            ' value is in kilobytes, and CheckSave converts it.
                            Dim textSize As Integer = CInt("0" & GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentSize, 0))

                            Dim saveByDate As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefReceivedDateEnabled, "0")
                            ' The date value is the only filter text with a usable default: with
                            ' nothing stored it reads "30 days".
                            Dim textDate As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefReceivedDate, "30 days")

                            lastLineNumber = 14
                            ' With checkForEmail False, CheckSave saves attachments matched by the
                            ' name or size filters itself and returns False for them. It returns
                            ' True only when the subject, sender or date test passed, in which
                            ' case every attachment is saved below.
                            doSaveProcessing = CheckSave(olItem, savePath, saveBySubject, textSubject, saveByFrom, textFrom, saveByName,
                                                       textName, saveBySize, textSize, saveByDate, textDate, errorPrompt, addURL, removeAttachment,
                                                       deleteAttachment, readWrite, False)
                        End If
                    End If

                    If doSaveProcessing Then
                        ' Captured before SaveAttachments runs, so the unread option can restore
                        ' the state the item had on entry.
                        Dim filterSaidNotRead As Boolean = olItem.unread
                        ' Called with the local removeAttach and deleteAttachment, so the
                        ' send-time settings apply here. True means the loop finished without a
                        ' status-0 attachment, or the item had no real attachments.
                        Dim boolRetainedAttachment As Boolean = SaveAttachments(olItem, errorPrompt, addURL, removeAttach, deleteAttachment, readWrite, savePath)
                        lastLineNumber = 36
                        ' Post-processing runs only on this path. Items whose attachments were
                        ' saved by CheckSave's name or size filters are neither marked read nor
                        ' deleted.
                        If postProcessing = m_optPostProcessing_read Then
                            olItem.unread = False               'mark as read
                        Else
                            If postProcessing = m_optPostProcessing_unread Then
                                If filterSaidNotRead Then         'Was the email marked as unread before it came here
                                    olItem.unread = True        'mark as unread
                                End If
                            Else
                                'delete
                                If boolRetainedAttachment And postProcessing = m_optPostProcessing_delete Then
                                    'So we don't have to confirm the deletion
                                    SaveSetting(CYSUtil.YSUtil_GetAppTitle(), CYSUtil.YSUtil_GetAppTitle(), "YPTemporarilyDisabled", True)

                                    ' The YPTemporarilyDisabled value written just before this is
                                    ' stored with the application title as both the application
                                    ' and section name, unlike the AttachmentSavePro section used
                                    ' everywhere else.
                                    olItem.Delete
                                    WriteToLog("SaveAttachment", "Deleting email")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Any increase in the counter, however large, produces 1. Reaching Exit Function instead
        ' returns the 0 set at the start.
        If AttachmentsRemovedCount <> retVal Then Return 1

        Exit Function

L0:
        Dim lastError As String = Err.Description
        ' A failure while the marker is still 4, which is while reading the attachment count of a
        ' recognised item, is logged as "no mailitem" and never prompts the user. Every other
        ' failure is logged with its marker and shown when errorPrompt is set.
        If lastLineNumber <> 4 Then
            WriteToLog("CheckForAttachments.Handler", "Error occurred at line: " & lastLineNumber & "; Reason: " & lastError)
            If errorPrompt Then
                tempPrompt = "Error occurred at line " & lastLineNumber & "; Reason: " & lastError
                tempStatus = 0
                YSUtil_MsgBox(tempPrompt, tempStatus, "AttachmentSave.CheckForAttachments")
            End If
        Else
            WriteToLog("CheckForAttachments.Handler", "Exiting, no mailitem present")
        End If
        ' Clearing Err keeps the failure out of the caller's own Err checks, leaving the -1 result
        ' as the only signal.
        Err.Clear()
        Return -1
    End Function

    ''' <summary>
    ''' Writes the item to disk in up to two formats, chosen by SaveEmailsAs1 and SaveEmailsAs2.
    ''' When saveAllEmailsAndOrAttachments is zero, the same filters as the attachment path decide,
    ''' through CheckSave in checkForEmail mode, which never saves or alters attachments. Always
    ''' returns False, so callers learn of saves only through EmailsSavedCount. Errors show a
    ''' message box whatever the errorPrompt setting.
    ''' </summary>
    Private Function SaveEmail(ByRef olItem As Object, ByRef saveAllEmailsAndOrAttachments As Integer, ByRef savePath As String) As Boolean
        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0

        Dim doSaveProcessing As Boolean
        If saveAllEmailsAndOrAttachments Then                                   'save all emails and/or attachments
            doSaveProcessing = True
        Else
            Dim saveBySubject As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSubjectLineEnabled, "0")
            Dim saveByName As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentNameEnabled, "0")
            Dim saveByFrom As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefEmailFromEnabled, "0")
            Dim saveBySize As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentSizeEnabled, "0")
            Dim saveByDate As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefReceivedDateEnabled, "0")

            Dim textSubject As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSubjectLine, "Not Found")
            textSubject = LCase(textSubject)

            Dim textName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentName, "Not Found")
            textName = LCase(textName)

            Dim textFrom As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefEmailFrom, "Not Found")
            textFrom = LCase(textFrom)

            Dim textSize As Integer = CInt("0" & GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAttachmentSize, 0))
            Dim textDate As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefReceivedDate, "30 days")

            ' Placeholder values for the ByRef parameters CheckSave needs. With checkForEmail True
            ' they reach only its error path, where errorPrompt 0 suppresses the second prompt.
            Dim errorPrompt As Integer = 0
            Dim addURL As Integer = 0
            Dim removeAttachment As Integer = 0
            Dim deleteAttachment As Integer = 0
            Dim readWrite As Integer = 0
            doSaveProcessing = CheckSave(olItem, savePath, saveBySubject, textSubject, saveByFrom, textFrom, saveByName, textName,
                                       saveBySize, textSize, saveByDate, textDate, errorPrompt, addURL, removeAttachment, deleteAttachment, readWrite, True)
        End If

        If doSaveProcessing Then
            doSaveProcessing = False
            'Save as the First File type.  One of the options will always be true.
            Dim saveEmailsAs1 As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSaveEmailsAs1, CStr(m_formatIndexMSG))
            Dim extension As String = ""
            Dim oFormat As Microsoft.Office.Interop.Outlook.OlSaveAsType
            If saveEmailsAs1 = m_formatIndexMSG Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG
                extension = ".msg"
            ElseIf saveEmailsAs1 = m_formatIndexHTML Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olHTML
                extension = ".html"
            ElseIf saveEmailsAs1 = m_formatIndexTEXT Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olTXT
                extension = ".txt"
            ElseIf saveEmailsAs1 = m_formatIndexRTF822 Then
                doSaveProcessing = True
                ' Save types outside the interop enumeration's named members are passed through a
                ' cast: 1024 pairs with the .eml extension and 1025 with .tnef.
                oFormat = CType(1024, Microsoft.Office.Interop.Outlook.OlSaveAsType)
                extension = ".eml"
            ElseIf saveEmailsAs1 = m_formatIndexTNEF Then
                doSaveProcessing = True
                oFormat = CType(1025, Microsoft.Office.Interop.Outlook.OlSaveAsType)
                extension = ".tnef"
            End If

            If doSaveProcessing Then
                ' The subject becomes the default file name. RenameIt replaces it only when
                ' automatic renaming is on and RenameIt returns a non-empty path.
                Dim rawFileName As String = olItem.subject
                Dim validFileName As String = YSUtil_MakeValidFileName(rawFileName)

                Dim finalDestination As String = ""

                'Rename the file or move it.
                Dim automaticRename As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRename, "1"))
                If automaticRename Then
                    ' RenameIt returns an empty string for a Nothing item, a folder it could not
                    ' create, or an error. Each of those falls back to the plain subject name
                    ' below.
                    Dim renamedFile As String = RenameIt(olItem, extension, savePath)
                    If renamedFile <> "" Then finalDestination = renamedFile
                End If
                If finalDestination = "" Then
                    ' The fallback builds the folder and appends a backslash to savePath itself;
                    ' because savePath is ByRef, the change reaches CheckForAttachments and its
                    ' caller. No collision check is made here, so SaveAs is handed whatever name
                    ' results.
                    YSUtil_MakeFullPath(savePath)
                    If Right(savePath, 1) <> "\" Then savePath &= "\"
                    finalDestination = savePath & validFileName & extension
                End If

                WriteToLog("SaveEmail", "Saving to " & finalDestination)
                ' oFormat is assigned only in the five branches above, and this block runs only
                ' when one of them set doSaveProcessing, so it always holds a chosen format.
                olItem.SaveAs(finalDestination, oFormat)
                EmailsSavedCount += 1

                'Change the modification date/time to be that of the email
                Dim emailReceivedDate As String =
                    olItem.ReceivedTime
                ' The item's ReceivedTime, taken here as a string, is applied to the saved file's
                ' timestamps. This happens for the first copy only.
                ManipulateFileTime.ChangeDateTo(finalDestination, emailReceivedDate)

                ' Command execution is tied to the first copy only. The second format below is
                ' saved without a timestamp change or execution.
                Dim executeWanted As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteWanted, "0"))
                If executeWanted Then
                    ExecuteProgramOnEmail(finalDestination)
                End If
            End If

            'Save as the Second File type if wanted
            doSaveProcessing = False
            ' The default is the text form of m_formatIndexNone, so no second copy is written
            ' unless configured. The same index-to-format table as above applies.
            Dim saveEmailsAs2 As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefSaveEmailsAs2, CStr(m_formatIndexNone))
            If saveEmailsAs2 = m_formatIndexMSG Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG
                extension = ".msg"
            ElseIf saveEmailsAs2 = m_formatIndexHTML Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olHTML
                extension = ".html"
            ElseIf saveEmailsAs2 = m_formatIndexTEXT Then
                doSaveProcessing = True
                oFormat = Microsoft.Office.Interop.Outlook.OlSaveAsType.olTXT
                extension = ".txt"
            ElseIf saveEmailsAs2 = m_formatIndexRTF822 Then
                doSaveProcessing = True
                oFormat = CType(1024, Microsoft.Office.Interop.Outlook.OlSaveAsType)
                extension = ".eml"
            ElseIf saveEmailsAs2 = m_formatIndexTNEF Then
                doSaveProcessing = True
                oFormat = CType(1025, Microsoft.Office.Interop.Outlook.OlSaveAsType)
                extension = ".tnef"
            End If

            If doSaveProcessing Then
                Dim rawFileName As String = olItem.subject
                Dim validFileName As String = YSUtil_MakeValidFileName(rawFileName)

                Dim finalDestination As String = ""

                'Rename the file or move it.
                Dim automaticRename As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRename, "1"))
                If automaticRename Then
                    ' The second copy goes through RenameIt again with its own extension, so with
                    ' overwrite protection on it gets its own numeric suffix if needed.
                    Dim renamedFile As String = RenameIt(olItem, extension, savePath)
                    If renamedFile <> "" Then finalDestination = renamedFile
                End If
                If finalDestination = "" Then
                    YSUtil_MakeFullPath(savePath)
                    If Right(savePath, 1) <> "\" Then savePath &= "\"
                    finalDestination = savePath & validFileName & extension
                End If

                WriteToLog("SaveEmail", "Saving 2nd to " & finalDestination)
                olItem.SaveAs(finalDestination, oFormat)
                EmailsSavedCount += 1
            End If
        End If
        Return False

L0:
        ' Any error, including a failed SaveAs, lands here after one message box. When the first
        ' copy fails, the second is not attempted.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.SaveEmail")
        Return False
    End Function

    ''' <summary>
    ''' Builds the full destination path for a saved email. With RenameEmailWanted on, it expands
    ''' the keyword template (received time, sender name, sender address, subject) and cleans the
    ''' result. Otherwise it uses the cleaned subject, cut to 124 characters when longer than 127.
    ''' Both branches create the folder if needed and, when OverwriteWanted is non-zero, add a
    ''' numeric suffix until the name is free. Returns an empty string for a Nothing item, a folder
    ''' that could not be created, or an error.
    ''' </summary>
    Private Function RenameIt(ByVal olMailItem As Object, ByVal theExtension As String, ByVal rawPath As String) As String
        On Error GoTo L0
        Dim lastLineNumber As Integer = 2
        RenameIt = ""
        Dim renameEmailWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefRenameEmailWanted, "0")

        Dim newFileName As String = ""
        Dim newPath As String = ""
        Dim finalFileName As String = ""

        WriteToLog("RenameIt", "renameEmail : " & renameEmailWanted)
        If Not olMailItem Is Nothing Then
            WriteToLog("SaveEmail", "Entering the If ")

            If renameEmailWanted Then
                lastLineNumber = 4

                ' The template defaults to "<subject>". The token strings themselves come from the
                ' language dictionary by ID, and matching ignores case.
                newFileName = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRenameKeywords, "<subject>")
                WriteToLog("RenameIt", "Attachment Keywords: " & newFileName)

                '<receivedDate> replacement
                Dim htmlControlString As String
                ' Token 308 is replaced by the received time, formatted with the stored pattern.
                ' Slashes and colons are then turned into dashes, so the default pattern yields
                ' only digits, dashes and a space.
                htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 308)
                If newFileName.IndexOf(htmlControlString, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    Dim timeFormatPref As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRenameDateTimeFormat, "yyyy/MM/dd hh:mm")
                    ' ReceivedTime is read late-bound, so an item without that property raises and
                    ' the handler returns an empty result.
                    Dim receivedTime As DateTime = olMailItem.ReceivedTime
                    Dim timeStr As String = receivedTime.ToString(timeFormatPref)
                    timeStr = Replace(timeStr, "/", "-")        'For Windows
                    timeStr = Replace(timeStr, ":", "-")        'For Windows
                    newFileName = Replace(newFileName, htmlControlString, timeStr, compare:=vbTextCompare)
                    WriteToLog("RenameIt", "A)newFileName: " & newFileName)
                End If

                lastLineNumber = 6
                ' Token 306 is replaced by the sender's display name, read through a safe mail
                ' item wrapper created for this one replacement.
                htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 306)
                If InStr(1, newFileName, htmlControlString, vbTextCompare) Then
                    Dim extItem As Object = CreateObject("SSOutlook.SSSafeMailItem")
                    extItem.item = olMailItem
                    Dim senderName As String = extItem.SenderName
                    newFileName = Replace(newFileName, htmlControlString, senderName, compare:=vbTextCompare)
                    WriteToLog("RenameIt", "B)newFileName: " & newFileName)
                    extItem = Nothing
                End If

                lastLineNumber = 8
                ' Token 307 becomes the sender's address. For an "EX" sender the SMTP address is
                ' resolved through CExtendedMAPIProperties; for any other sender, or when there is
                ' no sender object, the plain sender address is read.
                htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 307)
                If InStr(1, newFileName, htmlControlString, vbTextCompare) Then
                    Dim extprop As New CExtendedMAPIProperties
                    Dim extItem As Object = CreateObject("SSOutlook.SSSafeMailItem")
                    extItem.item = olMailItem
                    Dim senderEmailAddress As String
                    If extItem.Sender IsNot Nothing Then
                        Dim sender As Object = extItem.Sender
                        If sender.Type = "EX" Then
                            senderEmailAddress = extprop.GetSMTPAddress(sender)
                        Else
                            senderEmailAddress = extprop.GetSenderEmailAddress(extItem)
                        End If
                        sender = Nothing
                    Else
                        senderEmailAddress = extprop.GetSenderEmailAddress(extItem)
                    End If
                    extItem = Nothing
                    newFileName = Replace(newFileName, htmlControlString, senderEmailAddress, compare:=vbTextCompare)
                    WriteToLog("RenameIt", "C)newFileName: " & newFileName)
                    extprop = Nothing
                End If

                lastLineNumber = 10
                'Let's build the finalLength of the filename first.
                'Substitute the <subject> section correctly.
                Dim subject As String = olMailItem.Subject
                Dim finalFileNamePortion As String = YSUtil_MakeValidFileName(subject)

                'We need to trim the final string.
                Dim tempLen As Integer = Len(newFileName)
                ' The subject is cut so that template plus subject stays within 127 characters. A
                ' template 20 characters long after the earlier replacements leaves room for 107
                ' subject characters. That length includes the subject token itself, and when the
                ' template is 127 characters or longer the token is not replaced at all.
                Dim wantedLen As Integer = 127
                If tempLen < wantedLen Then
                    finalFileNamePortion = Left(finalFileNamePortion, wantedLen - tempLen)
                    'Update the final filename extension portion accordingly
                    htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 305)
                    ' Token 305 is the subject placeholder. It is replaced last so that its length
                    ' budget reflects the other substitutions.
                    newFileName = Replace(newFileName, htmlControlString, finalFileNamePortion, compare:=vbTextCompare)
                End If

                lastLineNumber = 12
                ' MakeValidPath keeps backslashes and one drive colon. The file name is appended
                ' directly to the result, so rawPath is expected to end with a backslash.
                newPath = MakeValidPath(rawPath)

                lastLineNumber = 14
                If Not My.Computer.FileSystem.DirectoryExists(newPath) Then         'Let's create the path if necessary
                    lastLineNumber = 16
                    Dim successOrFailure As Boolean = YSUtil_MakeFullPath(newPath)
                    If Not successOrFailure Then
                        ' Strings 294 and 295 frame the failing folder in the message. Returning
                        ' here leaves the result empty, so SaveEmail falls back to its own path.
                        MsgBox(YSUtil_GetHelpForControl(m_langStrings, 294) & newPath & vbCrLf & YSUtil_GetHelpForControl(m_langStrings, 295),
                               MsgBoxStyle.OkOnly, "AttachmentSavePro")
                        Exit Function
                    End If
                End If

                lastLineNumber = 18
                ' A second cleaning pass, because the substituted sender name, address or time can
                ' bring in characters not allowed in a file name.
                Dim saveFileName As String = YSUtil_MakeValidFileName(newFileName)

                WriteToLog("RenameIt", "saveFileName: " & saveFileName)
                lastLineNumber = 20
                finalFileName = newPath & saveFileName & theExtension

                Dim overwriteWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefOverwriteWanted, "0")
                WriteToLog("RenameIt", "overwriteWanted = " & overwriteWanted)
                ' 0 leaves finalFileName as built, so SaveAs overwrites an existing file. Any
                ' other value enters the suffix loop.
                If overwriteWanted = 0 Then         'overwrite if it exists
                Else                                'Don't overwrite if it exists
                    lastLineNumber = 22
                    Dim count As Integer = 1

                    If YSUtil_FileExists(finalFileName) Then
                        ' Each pass rebuilds from the unsuffixed name, split at the last dot of
                        ' name plus extension. If Report.msg exists the loop tries Report-1.msg,
                        ' then Report-2.msg, until a name is free. Since theExtension normally
                        ' starts with a dot, pos is rarely 0.
                        While My.Computer.FileSystem.FileExists(finalFileName)
                            'Break the name into two bits: one, the file name; the second bit, everything after the last dot, including
                            'the dot.
                            Dim tempFileName As String = saveFileName & theExtension
                            Dim pos As Integer = InStrRev(tempFileName, ".")
                            If pos = 0 Then
                                finalFileName = newPath & tempFileName & "-" & count
                            Else
                                Dim rawFileName As String = Mid(tempFileName, 1, pos - 1)
                                Dim rawExtension As String = Mid(tempFileName, pos, (Len(tempFileName) - pos) + 1)
                                finalFileName = newPath & rawFileName & "-" & count & rawExtension
                            End If

                            count = count + 1
                        End While
                    End If
                End If
                Return finalFileName

                'Do not rename
            Else
                lastLineNumber = 24
                newPath = MakeValidPath(rawPath)

                lastLineNumber = 26
                If Not My.Computer.FileSystem.DirectoryExists(newPath) Then         'Let's create the path if necessary
                    lastLineNumber = 28
                    Dim successOrFailure As Boolean = YSUtil_MakeFullPath(newPath)
                    If Not successOrFailure Then
                        MsgBox(YSUtil_GetHelpForControl(m_langStrings, 294) & newPath & vbCrLf & YSUtil_GetHelpForControl(m_langStrings, 295),
                               MsgBoxStyle.OkOnly, "AttachmentSavePro")
                        Exit Function
                    End If
                End If

                lastLineNumber = 30
                'Let's build the finalLength of the filename first.
                'Substitute the <subject> section correctly.
                Dim subject As String = olMailItem.Subject
                Dim finalFileNamePortion As String = YSUtil_MakeValidFileName(subject)

                'We need to trim the final string.
                Dim tempLen As Integer = Len(finalFileNamePortion)
                Dim wantedLen As Integer = 127
                ' Only subjects over 127 characters are cut, and they are cut to 124: a
                ' 200-character subject keeps its first 124.
                If tempLen > wantedLen Then
                    finalFileNamePortion = Left(finalFileNamePortion, wantedLen - 3)
                End If

                lastLineNumber = 32
                newFileName = finalFileNamePortion & theExtension

                lastLineNumber = 34
                ' Same precondition as the rename branch: rawPath is expected to end with a
                ' backslash, because the name is appended directly.
                finalFileName = newPath & newFileName

                Dim overwriteWanted As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefOverwriteWanted, "0")
                If overwriteWanted = 0 Then         'overwrite if it exists
                Else                                'Don't overwrite if it exists
                    lastLineNumber = 36
                    Dim count As Integer = 1

                    If YSUtil_FileExists(finalFileName) Then
                        ' Same suffix scheme as above, based on newFileName, which already
                        ' contains the extension.
                        While My.Computer.FileSystem.FileExists(finalFileName)
                            'Break the name into two bits: one, the file name; the second bit, everything after the last dot, including
                            'the dot.
                            Dim tempFileName As String = newFileName
                            Dim pos As Integer = InStrRev(tempFileName, ".")
                            If pos = 0 Then
                                finalFileName = newPath & newFileName & "-" & count
                            Else
                                Dim rawFileName As String = Mid(tempFileName, 1, pos - 1)
                                Dim rawExtension As String = Mid(tempFileName, pos, (Len(tempFileName) - pos) + 1)
                                finalFileName = newPath & rawFileName & "-" & count & rawExtension
                            End If

                            count = count + 1
                        End While
                    End If
                End If
                Return finalFileName

            End If
        End If

        Exit Function

L0:
        ' Errors show the marker and leave the result empty, which SaveEmail treats as no rename.
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.RenameIt")
        Exit Function
    End Function

    ''' <summary>
    ''' Applies the filters in a fixed order: subject, sender name then sender address, received
    ''' date, attachment name, attachment size. The email-level tests stop at the first that passes.
    ''' With checkForEmail True it only reports whether any filter passed. With it False, the name
    ''' and size tests save matching attachments directly through SaveAttachment and leave the
    ''' result False, so the caller does not save them again. The result is then True only when a
    ''' subject, sender or date test passed. Returns False after an error.
    ''' </summary>
    Private Function CheckSave(ByRef olItem As Object, ByRef path As String, ByRef saveBySubjectEnabled As Integer, ByRef textSubject As String,
                               ByRef saveByFromEnabled As Integer, ByRef textFrom As String, ByRef saveByNameEnabled As Integer, ByRef textFileName As String,
                               ByRef saveBySizeEnabled As Integer, ByRef textFileSize As Integer, ByRef saveByDateEnabled As Integer, ByRef textDate As String,
                               ByRef errorPrompt As Integer, ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer,
                               Optional ByRef checkForEmail As Boolean = False) As Boolean
        Dim nextStatementDebug As Integer = 28

        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0


        ' All reads go through a safe mail item wrapper around olItem, not the Outlook object
        ' itself.
        Dim extItem As Object = CreateObject("SSOutlook.SSSafeMailItem")
        nextStatementDebug = 30
        extItem.item = olItem

        nextStatementDebug = 32
        WriteToLog("CheckSave", "Typename: " & TypeName(olItem))
        WriteToLog("CheckSave", "SaveBySubjectEnabled: " & saveBySubjectEnabled)
        WriteToLog("CheckSave", "TextSubject: " & textSubject)
        WriteToLog("CheckSave", "SaveByFromEnabled: " & saveByFromEnabled)
        WriteToLog("CheckSave", "TextFrom: " & textFrom)
        WriteToLog("CheckSave", "SaveByNameEnabled: " & saveByNameEnabled)
        WriteToLog("CheckSave", "TextFileName: " & textFileName)
        WriteToLog("CheckSave", "SaveBySizeEnabled: " & saveBySizeEnabled)
        WriteToLog("CheckSave", "TextFileSize: " & textFileSize)
        WriteToLog("CheckSave", "SaveByDateEnabled: " & saveByDateEnabled)
        WriteToLog("CheckSave", "TextDate: " & textDate)

        nextStatementDebug = 40
        Dim doSaveProcessing As Boolean = False

        If saveBySubjectEnabled Then
            Dim emailSubject As String = extItem.Subject
            emailSubject = LCase(emailSubject)
            textSubject = LCase(textSubject)
            WriteToLog("CheckSave", "EmailSubject: " & emailSubject)
            ' The filter result is used as a truth value: any non-zero result passes.
            Dim filterResult As Integer = YSUtil_CompareFilter(emailSubject, textSubject)
            If filterResult Then doSaveProcessing = True
        End If

        nextStatementDebug = 50
        If Not doSaveProcessing Then
            If saveByFromEnabled Then
                Dim emailFrom As String = extItem.SenderName
                emailFrom = LCase(emailFrom)
                textFrom = LCase(textFrom)
                WriteToLog("CheckSave", "emailFrom (.SenderName): " & emailFrom)
                Dim filterResult As Integer = YSUtil_CompareFilter(emailFrom, textFrom)
                If filterResult Then doSaveProcessing = True

                If Not doSaveProcessing Then            'Try the sender address next
                    ' When the display name fails, the sender's address is tried. Exchange senders
                    ' are resolved to SMTP; others use SenderEmailAddress. A Nothing sender skips
                    ' the address test.
                    Dim senderAdr As Redemption.AddressEntry = extItem.Sender

                    If Not senderAdr Is Nothing Then
                        If senderAdr.Type = "EX" Then        'Does not work for POP3 email folders accounts
                            Dim exProp As New CExtendedMAPIProperties
                            emailFrom = exProp.GetSMTPAddress(senderAdr)
                            If emailFrom <> "" Then
                                emailFrom = LCase(emailFrom)
                                WriteToLog("CheckSave", "emailFrom (GetSMTPAddress): " & emailFrom)
                                filterResult = YSUtil_CompareFilter(emailFrom, textFrom)
                                If filterResult Then doSaveProcessing = True
                            End If
                            exProp = Nothing
                        Else                            'Works with POP3 email folders accounts
                            emailFrom = extItem.SenderEmailAddress
                            emailFrom = LCase(emailFrom)
                            textFrom = LCase(textFrom)
                            WriteToLog("CheckSave", "emailFrom (.SenderEmailAddress): " & emailFrom)
                            filterResult = YSUtil_CompareFilter(emailFrom, textFrom)
                            If filterResult Then doSaveProcessing = True
                        End If
                    End If
                    senderAdr = Nothing
                End If
            End If
        End If

        nextStatementDebug = 60
        If Not doSaveProcessing Then
            If saveByDateEnabled Then
                Dim emailReceivedDate As Date
                Dim cutoffDate As DateTime
                ' Appointments are tested on their creation time instead of a received time.
                Dim tempType As String = CYSUtil.OutlookTypeName(extItem)
                WriteToLog("CheckSave", "Typename: " & tempType)
                If tempType.Contains("Appointment") Then
                    emailReceivedDate = extItem.CreationTime        '.CreationTime - The time the first draft of this appointment was saved, if the appointment is saved. Returns an invalid date/time if the appointment hasn't been saved. If the appointment is an exception in a recurring series, returns an invalid date/time.

                Else
                    emailReceivedDate = extItem.ReceivedTime
                End If

                ' Only a numeric value left after removing " days" is used. "30 days" gives a
                ' cutoff 30 days before now, and items received at or before the cutoff pass, so
                ' the test selects older items. Text such as "2 weeks" fails IsNumeric, and the
                ' test does not pass.
                Dim keyword As String = textDate.ToLower
                keyword = keyword.Replace(" days", "")
                If IsNumeric(keyword) Then
                    Dim lookbackdate As Double = CDbl(keyword)
                    lookbackdate = -1 * lookbackdate

                    cutoffDate = Now
                    cutoffDate = cutoffDate.AddDays(lookbackdate)

                    If emailReceivedDate <= cutoffDate Then doSaveProcessing = True
                End If
                WriteToLog("CheckSave", "ReceivedDate: " & emailReceivedDate)
                WriteToLog("CheckSave", "CutoffDate: " & cutoffDate)
                WriteToLog("CheckSave", "Passed: " & doSaveProcessing.ToString)
            End If
        End If

        nextStatementDebug = 70
        Dim passedFilter As Boolean
        Dim savedAttachment As Boolean
        ' The name and size tests run only when no email-level test passed. savedAttachment
        ' records whether either of them has already saved something.
        If Not doSaveProcessing Then
            savedAttachment = False
            If saveByNameEnabled Then
                textFileName = LCase(textFileName)

                Dim rAttach As New CRealAttachments

                rAttach.Section = "AttachmentSavePro"
                rAttach.olApp = extItem.Application
                Dim attachmentCount As Integer = rAttach.Count(olItem)

                Dim counter As Integer
                ' Iterates from the highest index down to 0, the same order SaveAttachments uses.
                For counter = attachmentCount - 1 To 0 Step -1
                    passedFilter = False
                    Dim curAttachment As Object = rAttach.OutlookAttachment(counter)

                    ' DisplayName is tried first and FileName only when it fails, so either form
                    ' of the name can satisfy the pattern.
                    Dim emailFileName As String = curAttachment.DisplayName
                    emailFileName = LCase(emailFileName)
                    WriteToLog("CheckSave", "emailFileName (.DisplayName): " & emailFileName)
                    Dim filterResult As Integer = YSUtil_CompareFilter(emailFileName, textFileName)
                    If filterResult Then
                        passedFilter = True
                    Else
                        emailFileName = curAttachment.FileName
                        emailFileName = LCase(emailFileName)
                        WriteToLog("CheckSave", "emailFileName (.FileName): " & emailFileName)
                        filterResult = YSUtil_CompareFilter(emailFileName, textFileName)
                        If filterResult Then passedFilter = True
                    End If
                    WriteToLog("CheckSave", "Passed Filter: " & passedFilter)

                    If passedFilter Then
                        ' In email mode a match only sets the result. Later iterations never clear
                        ' it, so the loop finishes with True.
                        If checkForEmail Then
                            doSaveProcessing = True
                        Else
                            ' Each matching attachment is saved on its own. The status
                            ' SaveAttachment returns is not inspected here.
                            SaveAttachment(olItem, curAttachment, errorPrompt, addURL, removeAttachment, deleteAttachment, readWrite, path)
                            savedAttachment = True
                            doSaveProcessing = False                        'reset it so we can continue in this loop
                        End If
                    End If
                Next
                rAttach = Nothing
            End If
        End If

        nextStatementDebug = 80
        If Not doSaveProcessing Then
            ' The size test is skipped when the name test already saved an attachment.
            If Not savedAttachment Then
                If saveBySizeEnabled Then
                    ' Converts kilobytes to bytes in place. textFileSize is ByRef, so the caller's
                    ' variable holds bytes afterwards: 500 becomes 512000, and only attachments
                    ' strictly larger pass.
                    textFileSize = textFileSize * 1024          'Convert to bytes

                    Dim rAttach As New CRealAttachments

                    rAttach.Section = "AttachmentSavePro"
                    rAttach.olApp = extItem.Application
                    Dim attachmentCount As Integer = rAttach.Count(olItem)

                    Dim counter As Integer
                    For counter = attachmentCount - 1 To 0 Step -1
                        Dim curAttachment As Object = rAttach.OutlookAttachment(counter)

                        WriteToLog("CheckSave", "Attachment Size: " & curAttachment.Size & "; Wanted Size: " & textFileSize)
                        If curAttachment.Size > textFileSize Then
                            If checkForEmail Then
                                doSaveProcessing = True
                            Else
                                WriteToLog("CheckSave", "Attachment Size passed")
                                SaveAttachment(olItem, curAttachment, errorPrompt, addURL, removeAttachment, deleteAttachment, readWrite, path)
                                savedAttachment = True
                                doSaveProcessing = False                'reset it so we can continue in this loop
                            End If
                        Else
                            WriteToLog("CheckSave", "Attachment Size failed")
                        End If
                    Next
                    rAttach = Nothing
                End If
            End If
        End If

        nextStatementDebug = 90
        'Always do this, if you save the email, and make sure to leave this in the if checkForEmail = false
        If Not checkForEmail Then
            If savedAttachment Then
                ' AttachPaperclip returns True on every path that does not raise, so the wrapper
                ' is saved unless that call failed. It adds the icon only when no real attachments
                ' remain.
                If AttachPaperclip(extItem, False, Nothing) = True Then         'We save the email with the Paperclip icon.  Then we come back here and extItem.Save would inervene to reset it
                    extItem.Save
                End If
            End If
        End If

        WriteToLog("CheckSave", "Leaving (Returning: " & doSaveProcessing & ")")
        CheckSave = doSaveProcessing
        extItem = Nothing

        Exit Function
L0:
        Dim lastError As String = Err.Description
        ' The first message always appears, and errorPrompt adds a second one built from string
        ' 296. The function value stays False, so nothing further is saved for this item.
        YSUtil_MsgBox("Error occurred at line " & nextStatementDebug & ".  Could not check attachment.  Reason: " & lastError, 0, "AttachmentSavePro.CheckSave")
        If errorPrompt Then
            MsgBox(YSUtil_GetHelpForControl(m_langStrings, 296) & lastError, MsgBoxStyle.OkOnly, "AttachmentSavePro.CheckSave")
        End If
        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Replaces characters not allowed in a path with replacementChar while keeping folder
    ''' separators and a leading drive colon. For example, C:\Mail\Q#1? becomes C:\Mail\Q-1-, and a
    ''' forward slash is turned into a dash rather than treated as a separator.
    ''' </summary>
    Private Function MakeValidPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String

        'Routine hijacked from YSUtil_MakeValidFileName.  
        On Error Resume Next
        Dim i As Integer
        Dim invalidCharacters As String

        Dim path As String = newDir
        Dim beginsWithDrive As Boolean = False
        ' The drive colon is noted before the loop turns every colon into the replacement, and it
        ' is written back afterwards.
        If Mid(path, 2, 1) = ":" Then beginsWithDrive = True
        invalidCharacters = "#/:*?<>|" & Chr(34)

        For i = 1 To Len(invalidCharacters)			    'Windows problem

            ' vbBinaryCompare makes each replacement exact and case-sensitive.
            path = Replace(path, Mid(invalidCharacters, i, 1), replacementChar, , , vbBinaryCompare)
        Next

        Dim chars() As Char
        ' The framework's invalid path characters add control characters and similar. The
        ' backslash is not among them, so separators survive.
        chars = System.IO.Path.GetInvalidPathChars()

        For Each invalidChar As Char In chars
            path = Replace(path, invalidChar, replacementChar, , , vbBinaryCompare)
        Next

        'Restore the colon at index #2, as we are only allowed one drive letter.
        If beginsWithDrive Then
            ' Mid used as a statement overwrites one character in place. beginsWithDrive already
            ' guarantees a second character exists.
            Mid(path, 2, 1) = ":"
        End If

        MakeValidPath = path
    End Function

    ''' <summary>
    ''' Adds the Paperclip.ico file from the program directory to an item as an attachment when the
    ''' item has no real attachments left. It acts when forceRetain is True or the RetainPaperclip
    ''' setting (default 1) is non-zero, and only if CRealAttachments counts zero attachments.
    ''' Returns True when it finished, including when it decided to do nothing, and False after an
    ''' error.
    ''' </summary>
    Public Function AttachPaperclip(ByRef olMailItem As Object, Optional ByVal forceRetain As Boolean = False, Optional olApp As Microsoft.Office.Interop.Outlook.Application = Nothing) As Boolean
        On Error GoTo L0
        Dim position As Integer
        Dim lastLineNumber As Integer = 300

        Dim retainPaperclip As Boolean = False
        If Not forceRetain Then             'Only make changes if we are not enforcing it
            Dim retainPaperclipFlag As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefRetainPaperclip, "1"))
            If retainPaperclipFlag Then
                retainPaperclip = True      'Retain it whether the attachment was present or not
            End If
        Else
            retainPaperclip = True
        End If
        WriteToLog("AttachPaperclip", "Retain Paperclip: " & retainPaperclip)

        lastLineNumber = 310
        If retainPaperclip Then

            lastLineNumber = 312

            Dim sa As Object
            ' An object whose type name is SafeMailItem is used directly; anything else is
            ' wrapped.
            If TypeName(olMailItem) = "SafeMailItem" Then
                sa = olMailItem
            Else
                sa = CreateObject("SSOutlook.SSSafeMailItem")
                lastLineNumber = 314
                sa.item = olMailItem
            End If

            Dim realAttach As New CRealAttachments
            realAttach.Section = "AttachmentSavePro"
            ' The callers in this module pass Nothing for olApp.
            realAttach.olApp = olApp
            Dim attachmentsCount As Integer = realAttach.Count(sa)

            lastLineNumber = 316
            WriteToLog("AttachPaperclip", "Attachment Count: " & sa.Attachments.Count)

            If attachmentsCount = 0 Then            'only do this if there are no attachments; if there are attachments, Outlook takes care of the paperclip automatically.
                lastLineNumber = 318
                ' The insertion position depends on the body format but is only written to the
                ' log. The icon is added through Attachments.Add with no position argument.
                Dim sType As String = sa.BodyFormat.ToString
                If sType = "RTF" Then
                    position = InStrRev(sa.RTFBody, ">") + 1
                ElseIf sType = "HTML" Then
                    position = Len(sa.HTMLBody) - 1
                Else
                    position = Len(sa.body) - 1
                End If
                lastLineNumber = 320
                WriteToLog("AttachPaperclip", "Adding paperclip to " & sType & " email at " & position)

                'work around for Outlook 2007 file /icon fault
                olMailItem.Attachments.Add(My.Application.Info.DirectoryPath & "\Paperclip.ico", , ,
                                           "Paperclip retained by Attachment Save Pro")


                lastLineNumber = 330
                WriteToLog("AttachPaperclip", "Retained paperclip with " & My.Application.Info.DirectoryPath & "\Paperclip.ico")

                lastLineNumber = 340

            End If

            sa = Nothing

        End If
        Return True

L0:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.AttachPaperclip")
        Exit Function

    End Function

    ''' <summary>
    ''' Saves each real attachment of olItem through SaveAttachment, highest index first, after
    ''' making the target folder. A status of 0 stops the loop; statuses 1, 2 and 3 continue it.
    ''' When the last attachment handled, index 0, ended with status 1, it re-adds the paperclip if
    ''' needed, writes any buffered HTML links and saves the item. Returns True unless the loop
    ''' stopped on a failure, and False after an error or when the folder cannot be created.
    ''' </summary>
    Private Function SaveAttachments(ByRef olItem As Object, ByRef errorPrompt As Integer, ByRef addURL As Integer,
                                     ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer,
                                     ByRef rawPath As String) As Boolean
        Dim CurrentAttachment_pos As Integer
        Dim statusInteger As Integer
        Dim saveFolder As String
        Dim currentItem As Object
        Dim CurrentAttachment As Microsoft.Office.Interop.Outlook.Attachment
        Dim editorFormat As CEditorFormat
        Dim safeItem As Object
        Dim nextStatementforDebug As Integer = 42

        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0

        ' The folder is cleaned once here, and each SaveAttachment call receives this cleaned
        ' form; SaveAttachment appends the file name directly to it.
        saveFolder = MakeValidPath(rawPath)

        nextStatementforDebug = 43
        If Not My.Computer.FileSystem.DirectoryExists(saveFolder) Then       'Let's create the path if necessary
            nextStatementforDebug = 44
            Dim successOrFailure As Boolean = YSUtil_MakeFullPath(saveFolder)
            If Not successOrFailure Then
                MsgBox(YSUtil_GetHelpForControl(m_langStrings, 294) & saveFolder & vbCrLf & YSUtil_GetHelpForControl(m_langStrings, 295),
                       MsgBoxStyle.OkOnly, "AttachmentSavePro")
                ' Returns False without touching the item when the folder cannot be created.
                Exit Function
            End If
        End If

        nextStatementforDebug = 6

        Dim lastError As String
        Dim tempPrompt As String
        Dim tempStatus As Integer

        currentItem = olItem
        Dim rAttach As New CRealAttachments

        rAttach.Section = "AttachmentSavePro"
        rAttach.olApp = currentItem.Application
        Dim attachmentsCount As Integer = rAttach.Count(olItem)
        tempPrompt = "Attachments Count:" & attachmentsCount
        WriteToLog("SaveAttachments", tempPrompt)
        tempPrompt = "SavePath:" & saveFolder
        WriteToLog("SaveAttachments", tempPrompt)

        nextStatementforDebug = 8
        ' Cleared before the loop so that links buffered by UpdateEmailBody belong to this item
        ' only.
        m_HTMLBody = ""

        'Save all attachments
        nextStatementforDebug = 10
        m_multipleAttachmentsPath = ""
        If attachmentsCount > 1 Then                    'Added to accomodate the feature of the delay in opening
            m_multipleAttachmentsPath = saveFolder      'a goto folder for multiple manual attachments
        End If

        'We need to move back to counting the attachments by position due to the complications of WinMail.
        For CurrentAttachment_pos = attachmentsCount - 1 To 0 Step -1
            nextStatementforDebug = 12

            CurrentAttachment = rAttach.OutlookAttachment(CurrentAttachment_pos)
            nextStatementforDebug = 141
            tempPrompt = "Attachment Index:" & CurrentAttachment_pos
            WriteToLog("SaveAttachments", tempPrompt)
            nextStatementforDebug = 142
            tempPrompt = "Attachment TypeName: " & TypeName(CurrentAttachment)
            WriteToLog("SaveAttachments", tempPrompt)
            nextStatementforDebug = 143
            tempPrompt = "Attachment Type: " & CurrentAttachment.Type.ToString
            WriteToLog("SaveAttachments", tempPrompt)
            nextStatementforDebug = 144
            tempPrompt = "Attachment DisplayName: " & CurrentAttachment.DisplayName
            WriteToLog("SaveAttachments", tempPrompt)

            nextStatementforDebug = 148
            ' OLE attachments are logged by index and type only. SaveAttachment also passes them
            ' without saving.
            If CurrentAttachment.Type <> Microsoft.Office.Interop.Outlook.OlAttachmentType.olOLE Then
                tempPrompt = "Attachment Name: " & CurrentAttachment.DisplayName
                WriteToLog("SaveAttachments", tempPrompt)
            End If

            'don't create an array of eligible attachments due to FirstOrDefault, Where, etc, issues
            nextStatementforDebug = 16
            ' SaveAttachment status codes: 0 failed or abandoned by the user, 1 done, 2 skipped
            ' (excluded, one of two icon file names, or declined by the user), 3 save dialog
            ' cancelled.
            statusInteger = SaveAttachment(currentItem, CurrentAttachment, errorPrompt, addURL, removeAttachment, deleteAttachment, readWrite,
                                            saveFolder)
            nextStatementforDebug = 18
            tempPrompt = "Result: " & statusInteger

            WriteToLog("SaveAttachments", tempPrompt)
            If statusInteger = 0 Then
                nextStatementforDebug = 20
                CurrentAttachment = Nothing
                Exit For
            Else
                ' Switches to Resume Next just long enough to clear any leftover error, then
                ' restores the handler so later failures still reach L0.
                On Error Resume Next            'We want to ignore the errors here
                Err.Clear()
                On Error GoTo L0                    'Reset it
                nextStatementforDebug = 22
                CurrentAttachment = Nothing
            End If
        Next

        nextStatementforDebug = 24
        m_multipleAttachmentsPath = ""
        ' statusInteger holds the result of the last attachment handled, index 0. An item whose
        ' final attachment was skipped (2 or 3) is not saved or given a paperclip here, even if
        ' other attachments were saved.
        If statusInteger = 1 Then
            AttachPaperclip(currentItem, False, Nothing)

            'Handle Addition of Body URL for addURL option.
            If m_HTMLBody <> "" Then

                ' Links gathered while the HTML body was empty replace the body entirely, wrapped
                ' in Body tags, through a new safe item wrapper.
                If addURL Then
                    safeItem = CreateObject("SSOutlook.SSSafeMailItem")

                    safeItem.item = currentItem

                    safeItem.HTMLBody = "<Body>" & m_HTMLBody & "</Body>"

                    safeItem.Save

                    safeItem = Nothing

                    m_HTMLBody = ""
                End If
            End If

            nextStatementforDebug = 350
            ' This final save commits the attachment removals and body changes made through
            ' currentItem.
            currentItem.Save

        End If
        rAttach = Nothing
        currentItem = Nothing
        'An attachment that could not be saved ends the loop and fails the whole save
        Return statusInteger <> 0 Or attachmentsCount = 0

L0:
        lastError = Err.Description
        ' The handler reports the folder and the index being processed. The function value stays
        ' False.
        tempPrompt = "Could not save attachments.  Reason: " & lastError & "; Attempting to save to " & saveFolder & " with attachment index = " & CurrentAttachment_pos
        WriteToLog("SaveAttachments.Handler", tempPrompt)
        If errorPrompt Then
            tempPrompt = "Could not save attachments.  LastLineNumber: " & nextStatementforDebug & "; Reason: " & lastError & "; Attempting to save to " & saveFolder & " with attachment index = " & CurrentAttachment_pos
            tempStatus = 0
            YSUtil_MsgBox(tempPrompt, tempStatus, "AttachmentSavePro.SaveAttachments")
        End If
        CurrentAttachment = Nothing
        currentItem = Nothing
        safeItem = Nothing
        editorFormat = Nothing

        Err.Clear()
        Exit Function

    End Function

    ''' <summary>
    ''' Produces the file name, without folder, for a saved attachment from the
    ''' AutomaticRenameKeywords template. Received time, sender name, sender address and subject
    ''' tokens are replaced as in RenameIt. Then the attachment-name token gets the attachment's
    ''' base name, and its extension is appended to the whole result. When a folder is known and
    ''' OverwriteWanted is non-zero, a numeric suffix is added until the name is free there. Returns
    ''' Nothing after an error.
    ''' </summary>
    Private Function AutomaticallyRename(ByVal olMailItem As Object, ByVal rawFileName As String, Optional ByVal wantedPath As String = "") As String
        Dim lastLineNumber As Integer = 10
        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0

        '<receivedDate> replacement
        Dim newFileName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRenameKeywords, "<attachment name>")
        WriteToLog("AutomaticallyRename", "Attachment Keywords: " & newFileName)

        Dim htmlControlString As String
        htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 308)
        If newFileName.IndexOf(htmlControlString, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim timeFormatPref As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRenameDateTimeFormat, "yyyy/MM/dd hh:mm")
            Dim receivedTime As DateTime = olMailItem.ReceivedTime
            Dim timeStr As String = receivedTime.ToString(timeFormatPref)
            timeStr = Replace(timeStr, "/", "-")        'For Windows
            timeStr = Replace(timeStr, ":", "-")        'For Windows
            newFileName = Replace(newFileName, htmlControlString, timeStr, compare:=vbTextCompare)
        End If

        lastLineNumber = 20
        htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 306)
        If InStr(1, newFileName, htmlControlString, vbTextCompare) Then
            Dim extItem As Object = CreateObject("SSOutlook.SSSafeMailItem")
            extItem.item = olMailItem
            Dim senderName As String = extItem.SenderName
            newFileName = Replace(newFileName, htmlControlString, senderName, compare:=vbTextCompare)
            extItem = Nothing
        End If

        lastLineNumber = 30
        htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 307)
        If InStr(1, newFileName, htmlControlString, vbTextCompare) Then
            Dim extprop As New CExtendedMAPIProperties
            Dim extItem As Object = CreateObject("SSOutlook.SSSafeMailItem")
            extItem.item = olMailItem
            Dim senderEmailAddress As String
            If extItem.Sender IsNot Nothing Then
                Dim sender As Object = extItem.Sender
                If sender.Type = "EX" Then
                    senderEmailAddress = extprop.GetSMTPAddress(sender)
                Else
                    senderEmailAddress = extprop.GetSenderEmailAddress(extItem)
                End If
                sender = Nothing
            Else
                senderEmailAddress = extprop.GetSenderEmailAddress(extItem)
            End If
            extItem = Nothing
            newFileName = Replace(newFileName, htmlControlString, senderEmailAddress, compare:=vbTextCompare)
            extprop = Nothing
        End If

        lastLineNumber = 40
        'Let's build the finalLength of the filename first.
        'Substitute the <subject> section correctly.
        Dim subject As String = olMailItem.Subject
        Dim finalFileNamePortion As String = YSUtil_MakeValidFileName(subject)

        'We need to trim the final string.
        Dim tempLen As Integer = Len(newFileName)
        Dim wantedLen As Integer = 127
        ' Same 127-character budget as RenameIt: the subject token is replaced only when the
        ' template, after the earlier substitutions, is shorter than 127 characters.
        If tempLen < wantedLen Then
            finalFileNamePortion = Left(finalFileNamePortion, wantedLen - tempLen)
            'Update the final filename extension portion accordingly
            htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 305)
            newFileName = Replace(newFileName, htmlControlString, finalFileNamePortion, compare:=vbTextCompare)
        End If

        WriteToLog("AutomaticallyRename", "A) Rename to " & newFileName)

        lastLineNumber = 50
        htmlControlString = YSUtil_GetHelpForControl(m_langStrings, 303)
        Dim tempFileName As String = rawFileName
        ' Example: budget.xlsx gives pos 7, base name budget and extension .xlsx. Token 303 is
        ' replaced in the template by budget and .xlsx is appended, so a template whose token
        ' follows a dash ends in -budget.xlsx. A name without a dot is substituted whole and
        ' nothing is appended.
        Dim pos As Integer = InStrRev(tempFileName, ".")
        If pos = 0 Then                     'No extension
            newFileName = Replace(newFileName, htmlControlString, tempFileName, compare:=vbTextCompare)
        Else                                'Has extension
            Dim fname As String = Mid(tempFileName, 1, pos - 1)
            fname = Replace(newFileName, htmlControlString, fname, compare:=vbTextCompare)

            Dim extname As String = Mid(tempFileName, pos, (Len(tempFileName) - pos) + 1)
            newFileName = fname & extname
        End If

        WriteToLog("AutomaticallyRename", "B) Rename to " & newFileName)

        lastLineNumber = 60
        ' # is turned into - explicitly before the general file-name cleaning.
        newFileName = Replace(newFileName, "#", "-", , , vbBinaryCompare)

        Dim shortFileName As String = YSUtil_MakeValidFileName(newFileName)
        Dim finalPath As String = ""
        If wantedPath <> "" Then
            finalPath = wantedPath          'good for only if manual, or imitateoutlookfolders are chosen
        Else
            ' With no folder given, the save-as folder stored in SaveAsMRUPath is used for the
            ' collision check. If that is empty too, no check is made.
            finalPath = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "SaveAsMRUPath", "")
        End If

        Dim finalFileName As String
        If finalPath <> "" Then
            finalFileName = finalPath & System.IO.Path.DirectorySeparatorChar & shortFileName
        Else
            finalFileName = shortFileName
        End If


        WriteToLog("AutomaticallyRename", "C) Rename to " & finalFileName)

        lastLineNumber = 70
        If finalPath <> "" Then
            'Check for overwrite compatibility
            Dim overwriteWanted As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefOverwriteWanted, "0"))
            WriteToLog("AutomaticallyRename", "Overwrite: " & overwriteWanted & " (0 = overwrite it)")
            If overwriteWanted = 0 Then         'overwrite if it exists
            Else                                'Don't overwrite if it exists
                Dim fcount As Integer = 1

                lastLineNumber = 440
                If YSUtil_FileExists(finalFileName) Then
                    lastLineNumber = 441
                    WriteToLog("AutomaticallyRename", "File exists: " & finalFileName)
                    ' Suffixes go before the last dot of the cleaned name: budget.xlsx gives
                    ' budget-1.xlsx, then budget-2.xlsx.
                    While My.Computer.FileSystem.FileExists(finalFileName)
                        lastLineNumber = 442
                        Dim tempStr1 As String = shortFileName
                        'Break the name into two bits: one, the file name; the second bit, everything after the last dot, including
                        'the dot.

                        lastLineNumber = 444
                        Dim pos1 As Integer = InStrRev(tempStr1, ".")
                        If pos1 = 0 Then
                            finalFileName = finalPath & System.IO.Path.DirectorySeparatorChar & shortFileName & "-" & fcount
                        Else
                            Dim tempFileName1 As String = Mid(tempStr1, 1, pos1 - 1)
                            Dim tempFileExtension As String = Mid(tempStr1, pos1, (Len(tempStr1) - pos1) + 1)
                            finalFileName = finalPath & System.IO.Path.DirectorySeparatorChar & tempFileName1 & "-" & fcount & tempFileExtension
                        End If

                        fcount = fcount + 1
                        WriteToLog("AutomaticallyRename", "Checking new filename: " & finalFileName)
                    End While
                End If
            End If
        End If

        lastLineNumber = 80
        ' Only the file name is returned, including any suffix; callers prepend their own folder.
        shortFileName = System.IO.Path.GetFileName(finalFileName)
        WriteToLog("AutomaticallyRename", "Rename to " & shortFileName)
        Return shortFileName

L0:
        YSUtil_MsgBox("Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.AutomaticallyRename")
        Exit Function

    End Function

    ''' <summary>
    ''' Saves one attachment to path, then applies the per-attachment options: timestamps, read-only
    ''' attribute, removal from the item, recycling the saved copy, a link in the body and the
    ''' configured command. Returns 0 for failure or abandon, 1 when handled, 2 when skipped and 3
    ''' when the save dialog was cancelled. Non-OLE attachments are saved; OLE ones are only logged,
    ''' yet they still count as handled. path must end with a separator, because the file name is
    ''' appended directly.
    ''' </summary>
    Private Function SaveAttachment(ByRef olMailItem As Object, ByRef olAttachment As Object, ByRef errorPrompt As Integer,
                                     ByRef addURL As Integer, ByRef removeAttachment As Integer, ByRef deleteAttachment As Integer, ByRef readWrite As Integer,
                                     ByRef path As String) As Integer
        Dim fileAttributes As Integer
        Dim successOrFailure As Boolean
        Dim nextstatement As Integer = 2
        Dim tempString As String
        Dim lowerName As String
        Dim localPath As String

        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0

        'Save based on criteria
        If olAttachment.Type <> Microsoft.Office.Interop.Outlook.OlAttachmentType.olOLE Then      'This would be an embedded picture for an email
            nextstatement = 4

            ' #, ? and & are replaced with - first, so the exclusion list and the icon checks see
            ' the replaced name.
            tempString = olAttachment.fileName
            tempString = Replace(tempString, "#", "-")
            tempString = Replace(tempString, "?", "-")
            tempString = Replace(tempString, "&", "-")
            ' An attachment without a file name takes its display name plus .txt.
            If Trim(tempString) = "" Then
                nextstatement = 410
                tempString = Replace(olAttachment.DisplayName, "#", "-") & ".txt"
                tempString = Replace(tempString, "?", "-")
                tempString = Replace(tempString, "&", "-")
            End If

            nextstatement = 400
            Dim exclusionList As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExclusionList, "")
            If exclusionList <> "" Then
                Dim excluded As Boolean = IsAMatch(tempString, exclusionList)
                If excluded Then
                    SaveAttachment = 2
                    Exit Function
                End If
            End If

            nextstatement = 420
            lowerName = LCase(tempString)
            ' The icon that AttachPaperclip adds is named Paperclip.ico, and this lower-cased
            ' comparison keeps it from being saved back out.
            If lowerName = "paperclip.ico" Then
                SaveAttachment = 2
                Exit Function
            End If

            nextstatement = 425
            lowerName = LCase(tempString)
            If lowerName = "sperrysoftware.ico" Then
                SaveAttachment = 2
                Exit Function
            End If

            'The attachment name must be a plain file name inside the save folder
            tempString = YSUtil_MakeValidFileName(tempString)

            'only do rename emails if unique button & opt were clicked
            nextstatement = 430
            Dim clicked As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_semiButtonClicked, "0"))
            Dim optionalRenameWanted As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefOptionalRenameWanted, "0"))
            WriteToLog("SaveAttachment", "ButtonClicked: " & clicked & "; OptionalRenameWanted: " & optionalRenameWanted)
            ' The optional rename dialog runs only when both OptionalRenameWanted and the
            ' ButtonClicked value are non-zero. Otherwise the file goes to path without asking.
            If optionalRenameWanted <> 0 And clicked <> 0 Then
                nextstatement = 431
                tempString = AutomaticallyRename(olMailItem, tempString, "")

                nextstatement = 432 'with mrupath
                Dim f As New frmSavePath
                ' The suggested full path is the folder plus the renamed file. An empty result
                ' from the dialog means the user cancelled, which returns 3 so SaveAttachments
                ' continues with the next attachment.
                localPath = f.SaveAs(path & tempString)

                f = Nothing
                nextstatement = 434
                If localPath = "" Then
                    SaveAttachment = 3
                    Exit Function
                End If
            Else

                nextstatement = 436
                WriteToLog("SaveAttachment", "Checking path: " & path)
                If Not My.Computer.FileSystem.DirectoryExists(path) Then
                    ' A failure to create the folder is only logged here; the save below then
                    ' fails and reports it.
                    successOrFailure = YSUtil_MakeFullPath(path)
                    WriteToLog("SaveAttachment", "Building path.  Success: " & successOrFailure)
                End If

                nextstatement = 438
                Dim automaticRename As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefAutomaticRename, "1"))
                If automaticRename Then
                    nextstatement = 440
                    ' AutomaticallyRename checks for collisions in path itself and returns just
                    ' the new file name.
                    tempString = AutomaticallyRename(olMailItem, tempString, path)
                    localPath = path & tempString
                Else
                    nextstatement = 450

                    'Simply delete the old file if it exists
                    On Error Resume Next
                    ' Resume Next stays in force from here until the handler is restored before
                    ' the save. A failed Kill therefore does not jump to L0, and is detected by
                    ' checking whether the file still exists.
                    localPath = path & tempString
                    If YSUtil_FileExists(localPath) Then
                        nextstatement = 452
                        Kill(localPath)


                        nextstatement = 454
                        If My.Computer.FileSystem.FileExists(localPath) Then
                            nextstatement = 456
                            ' Strings 143 to 146 build a Yes/No/Cancel prompt. Yes picks a new
                            ' name; No skips the attachment with 2; Cancel returns 0, which ends
                            ' the whole attachment loop.
                            Dim result As Microsoft.VisualBasic.MsgBoxResult = MsgBox(YSUtil_GetHelpForControl(m_langStrings, 143) & localPath &
                                                                                      YSUtil_GetHelpForControl(m_langStrings, 144) & vbCrLf &
                                                                                      YSUtil_GetHelpForControl(m_langStrings, 145), vbYesNoCancel,
                                                                                      YSUtil_GetHelpForControl(m_langStrings, 146))
                            If result = MsgBoxResult.Yes Then                   'Save as
                                ' Names over 128 characters are cut to their first 40 characters
                                ' plus the extension from the last dot. A 150-character name
                                ' ending in .pdf becomes 44 characters.
                                If Len(tempString) > 128 Then
                                    Dim pos As Integer =
                                        InStrRev(tempString, ".")
                                    If pos > 0 Then
                                        'Lop it off before the extension
                                        tempString = Left(tempString, 40) &
                                                     Right(tempString, Len(tempString) - pos + 1)
                                    Else
                                        tempString = Left(tempString, 40)
                                    End If
                                End If

                                Dim f As New frmSavePath
                                localPath = f.SaveAs(path & tempString)
                                f = Nothing

                            ElseIf result = MsgBoxResult.No Then 'Release it, don't save
                                SaveAttachment = 2
                                Exit Function
                            Else

                                'Don't remove it, abandon the rest of processing
                                SaveAttachment = 0
                                Exit Function
                            End If

                        End If
                    End If
                End If
            End If

            On Error GoTo L0
            nextstatement = 6
            tempString = "Saving attachment to: " & localPath
            WriteToLog("SaveAttachment", tempString)

            nextstatement = 8
            Err.Clear()

            ' Resume Next around the save lets the code retry and report through Err instead of
            ' the handler.
            On Error Resume Next

            olAttachment.SaveAsFile(localPath)

            If Err.Number = 0 Then
                ' WaitForFile is asked to confirm the file. If it does not, the attachment is
                ' saved once more and waited for again. Only Err, not the second wait result,
                ' decides failure below.
                successOrFailure = Files.WaitForFile(localPath, "AttachmentSavePro", "Attachment Save Pro")
                If Not successOrFailure Then
                    olAttachment.SaveAsFile(localPath)
                    successOrFailure = Files.WaitForFile(localPath, "AttachmentSavePro", "Attachment Save Pro")
                End If
            End If

            Dim displayResult As Boolean = False
            If Err.Number <> 0 Then
                displayResult = True
                tempString = "Error occurred at or near line " & nextstatement & ".  Reason: " & Err.Description & " (" & Err.LastDllError & ").  Path: " & path
                YSUtil_MsgBox(tempString, MsgBoxResult.Ok, "AttachmentSavePro.SaveAttachment")
                Return 0                        'Failure: nothing more is done with an attachment that was not saved
            End If

            On Error GoTo L0

            nextstatement = 9
            Dim emailReceivedTime As Date = olMailItem.ReceivedTime
            ' The saved file takes the item's received time.
            successOrFailure = ManipulateFileTime.ChangeDateTo(localPath, emailReceivedTime)
            If readWrite = m_optReadWrite_noChange Then
                'do nothing
            ElseIf readWrite = m_optReadWrite_readOnly Then
                nextstatement = 10
                fileAttributes = GetFileAttributes(localPath)
                ' The last decimal digit of the attribute value is odd exactly when the value is
                ' odd, that is, when the read-only bit (1) is set. Example: 32 ends in 2, so 33 is
                ' written; 33 ends in 3 and is left alone.
                tempString = Right(CStr(fileAttributes), 1)
                If tempString = "1" Or tempString = "3" Or tempString = "5" Or tempString = "7" Or tempString = "9" Then
                    'file is already read only
                Else

                    nextstatement = 12
                    WriteToLog("SaveAttachment", "Marking attachment read only")
                    SetFileAttributes(localPath, fileAttributes + 1)
                End If

                nextstatement = 14
            ElseIf readWrite = m_optReadWrite_readWrite Then
                nextstatement = 16
                fileAttributes = GetFileAttributes(localPath)
                ' The same parity test in reverse: an odd value such as 33 has its read-only bit
                ' cleared by writing 32, and even values are left alone.
                tempString = Right(CStr(fileAttributes), 1)
                If tempString = "0" Or tempString = "2" Or tempString = "4" Or tempString = "6" Or tempString = "8" Then
                Else
                    nextstatement = 18
                    SetFileAttributes(localPath, fileAttributes - 1)
                End If
            End If

            'Remove from email
            'This must be done after the save in order to retain access
            nextstatement = 20
            Dim removeAttachmentResult As Boolean = True            'assume success
            WriteToLog("SaveAttachment", "Remove attachment wanted: " & removeAttachment)
            ' Removal happens only when the saved file exists on disk. Otherwise the attachment
            ' stays and the link step below is skipped.
            If removeAttachment Then
                If My.Computer.FileSystem.FileExists(localPath) Then
                    nextstatement = 26
                    olAttachment.Delete                  'Remove the original attachment, we no longer need it
                    WriteToLog("SaveAttachment", "Removed attachment")
                Else
                    YSUtil_MsgBox("Error occurred, leaving file attached: Could not find file at '" & localPath & "'", 0, "")
                    removeAttachmentResult = False
                End If

                nextstatement = 28
                ' Because this check sits inside the removal branch, deleteAttachment takes effect
                ' only together with removeAttachment. The saved copy then goes to the Recycle
                ' Bin.
                If deleteAttachment Then
                    YSUtil_DeleteToRecycleBin(localPath)
                End If
            End If

            nextstatement = 32
            If addURL Then
                If removeAttachmentResult Then
                    nextstatement = 34
                    successOrFailure = UpdateEmailBody(olMailItem, "file:///" & localPath, "")
                    nextstatement = 36
                    If successOrFailure Then
                        nextstatement = 38
                        olMailItem.Save
                        WriteToLog("UpdateEmailBody", "Body (without removal) after save: " & olMailItem.body)
                    End If
                End If
            End If

            Dim executeWanted As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteWanted, "0"))
            ' ExecuteProgram re-checks the ExecuteOn setting, so this call does nothing when
            ' commands are set for emails only.
            If executeWanted Then
                ExecuteProgram(localPath)
            End If

        Else
            ' OLE attachments are logged and left in place, but the method still falls through to
            ' count them and return 1.
            If olAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olByValue Then
                WriteToLog("SaveAttachment", "Attachment Type: olByValue")
            ElseIf olAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olByReference Then
                WriteToLog("SaveAttachment", "Attachment Type: olByReference")
            ElseIf olAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olEmbeddeditem Then
                WriteToLog("SaveAttachment", "Attachment Type: olEmbeddedItem")
            ElseIf olAttachment.Type = Microsoft.Office.Interop.Outlook.OlAttachmentType.olOLE Then
                WriteToLog("SaveAttachment", "Attachment Type: olOLE")
            Else
                WriteToLog("SaveAttachment", "Attachment Type: " & olAttachment.Type)
            End If
            WriteToLog("SaveAttachment", "Not saving attachment (wrong type)")
        End If

        nextstatement = 40

        ' This is the counter CheckForAttachments watches. Saved and OLE attachments reach it;
        ' attachments that returned earlier as skipped, cancelled or failed do not.
        AttachmentsRemovedCount = AttachmentsRemovedCount + 1
        SaveAttachment = 1
        Exit Function

        'Clean up.
L0:
        SaveAttachment = 0                  'Failure
        Dim lastError As String = Err.Description
        WriteToLog("SaveAttachment.Handler", "Error occurred.  Could not save attachment.  LastLineNumber: " & nextstatement & "; Reason: " & lastError & "; Attempting to save to " & localPath)
        If errorPrompt Then
            ' Marker 8 selects the localised message built from strings 147 and 148; other markers
            ' get the generic text.
            If nextstatement = 8 Then
                MsgBox(YSUtil_GetHelpForControl(m_langStrings, 147) & localPath & YSUtil_GetHelpForControl(m_langStrings, 148) &
                       lastError, MsgBoxStyle.OkOnly, "Attachment Save Pro")
            Else
                YSUtil_MsgBox("Error occurred: Could not save attachment.  LastLineNumber: " & nextstatement & "; Reason: " & lastError & "; Attempting to save to " & localPath,
                              0, "AttachmentSavePro.SaveAttachment")

            End If
        End If

        Err.Clear()
        Exit Function
    End Function

    ''' <summary>
    ''' Runs a configured command on a saved email file when ExecuteOn is emails-only or both. With
    ''' DOSSelectedOption 1 it builds a cmd.exe /c line that passes the file and a destination path
    ''' with the same file name. Otherwise it takes ExecuteCommandLine and replaces %1, ignoring
    ''' case, with the file path. The command starts through Shell in a normal focused window,
    ''' without waiting. Returns True unless an error reached the handler.
    ''' </summary>
    Public Function ExecuteProgramOnEmail(ByRef pathName As String) As Boolean
        Dim commandLine As String = String.Empty
        Dim lastLineNumber As Integer = 2

        On Error GoTo L0
        Dim executeOn As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteOn, m_executeOnAttachmentsOnly))

        lastLineNumber = 4
        If My.Computer.FileSystem.FileExists(pathName) Then

            If executeOn = m_executeOnEmailsOnly Or executeOn = m_executeOnBoth Then
                lastLineNumber = 6
                Dim dosCommandSelected As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSSelectedOption, "0")
                lastLineNumber = 8
                If CInt(dosCommandSelected) = 1 Then

                    WriteToLog("ExecuteProgramOnEmail", "DOS Command Selected")
                    Dim fileName As String = System.IO.Path.GetFileName(pathName)
                    Dim destFolderPath As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSDestinationPath, "")
                    Dim dosCommandName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSCommand, "")
                    lastLineNumber = 10
                    If dosCommandName <> String.Empty AndAlso destFolderPath <> String.Empty Then
                        If System.IO.Directory.Exists(destFolderPath) Then
                            ' Example: DOSCommand copy, file C:\Mail\a.msg and destination D:\Keep
                            ' give cmd.exe /c copy "C:\Mail\a.msg" "D:\Keep\a.msg".
                            commandLine = "cmd.exe /c " & dosCommandName & " " & Chr(34) & pathName & Chr(34) & " " & Chr(34) & destFolderPath & "\" &
                                            fileName & Chr(34)
                            lastLineNumber = 12
                        Else
                            WriteToLog("ExecuteProgramOnEmail", "Directory " & destFolderPath & " does not exists")
                        End If
                    Else
                        WriteToLog("ExecuteProgramOnEmail", "dosCommandName: " & dosCommandName & " destFolderPath: " & destFolderPath)
                    End If
                Else
                    lastLineNumber = 14
                    Dim commandLineEntry As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteCommandLine, "")

                    lastLineNumber = 16
                    If Not commandLineEntry = "" Then       'Do nothing if no commands are present.
                        Dim firstPart As String = commandLineEntry

                        WriteToLog("ExecuteProgramOnEmail", "firstPart: " & firstPart)
                        lastLineNumber = 18
                        ' %1 is replaced wherever it appears. The path is inserted as is, so any
                        ' quoting must be part of the stored command line.
                        Dim secondPart As String = Replace(firstPart, "%1", pathName, , , CompareMethod.Text)
                        WriteToLog("ExecuteProgramOnEmail", "Executing " & secondPart)
                        commandLine = secondPart

                        lastLineNumber = 20
                    End If
                End If
                If Not commandLine = String.Empty Then
                    WriteToLog("ExecuteProgramOnEmail", "Executing " & commandLine)
                    lastLineNumber = 22
                    ' Wait False with a timeout of -1 starts the process and returns at once.
                    Shell(commandLine, AppWinStyle.NormalFocus, False, -1)
                End If
            End If
        Else
            WriteToLog("ExecuteOnEmail", "File not found: " & pathName)
        End If
        Return True


L0:
        YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgramOnEmail")
        Exit Function
    End Function

    ''' <summary>
    ''' The attachment counterpart of ExecuteProgramOnEmail: it runs for attachments-only or both,
    ''' in a hidden window. Its custom command line is split at the last backslash, so %1 is
    ''' replaced, case-sensitively, only in the part after the folder.
    ''' </summary>
    Private Function ExecuteProgram(ByRef pathName As String) As Boolean
        Dim commandLine As String = String.Empty
        Dim lastLineNumber As Integer = 2

        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0
        Dim executeOn As Integer = CInt(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteOn, m_executeOnAttachmentsOnly))

        lastLineNumber = 4
        If My.Computer.FileSystem.FileExists(pathName) Then

            If executeOn = m_executeOnAttachmentsOnly Or executeOn = m_executeOnBoth Then
                lastLineNumber = 6
                Dim dosCommandSelected As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSSelectedOption, "0")
                If CInt(dosCommandSelected) = 1 Then

                    WriteToLog("ExecuteProgram", "DOS Command Selected")
                    Dim fileName As String = System.IO.Path.GetFileName(pathName)

                    'Select Command
                    lastLineNumber = 8
                    Dim destFolderPath As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSDestinationPath, "")
                    Dim dosCommandName As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefDOSCommand, "")


                    lastLineNumber = 10
                    If dosCommandName <> String.Empty AndAlso destFolderPath <> String.Empty Then
                        If System.IO.Directory.Exists(destFolderPath) Then
                            commandLine = "cmd.exe /c " & dosCommandName & " " & Chr(34) & pathName & Chr(34) & " " & Chr(34) & destFolderPath & "\" &
                                            fileName & Chr(34)
                        Else
                            WriteToLog("ExecuteProgram", "Directory " & destFolderPath & " does not exists")
                        End If
                    Else
                        WriteToLog("ExecuteProgram", "dosCommandName: " & dosCommandName & " destFolderPath: " & destFolderPath)
                    End If
                Else
                    lastLineNumber = 12
                    Dim commandLineEntry As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefExecuteCommandLine, "")

                    lastLineNumber = 14
                    If Not commandLineEntry = "" Then
                        ' Example: C:\Tools\conv.exe %1 has its last backslash at 9, giving folder
                        ' C:\Tools and command conv.exe %1, which are rejoined after the
                        ' replacement. With no backslash, pos is 0, Math.Max stops Left from
                        ' receiving -1, and the whole entry is the command.
                        Dim pos As Integer = InStrRev(commandLineEntry, "\")
                        Dim tempProgramDir As String = Left(commandLineEntry, Math.Max(pos - 1, 0))
                        lastLineNumber = 16
                        Dim tempCommand As String = Right(commandLineEntry, Len(commandLineEntry) - pos)
                        tempCommand = Replace(tempCommand, "%1", pathName)
                        WriteToLog("ExecuteProgram", "Executing " & tempProgramDir & "\" & tempCommand)
                        commandLine = If(pos = 0, tempCommand, tempProgramDir & "\" & tempCommand)
                    End If
                End If
                If Not commandLine = String.Empty Then
                    WriteToLog("ExecuteProgram", "Executing " & commandLine)
                    lastLineNumber = 18
                    ' AppWinStyle.Hide runs the command without a visible window and without
                    ' waiting.
                    Shell(commandLine, AppWinStyle.Hide, False, -1)
                End If
            End If
        Else
            WriteToLog("Execute", "File not found: " & pathName)
        End If
        Return True


L0:
        YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgram")
        Exit Function
    End Function

    ''' <summary>
    ''' Adds an "Attachment saved to" line with the given path to the email body, in a form that
    ''' suits the body format: an HTML link paragraph, an escaped RTF paragraph written through
    ''' Redemption, or plain text. linkloc, or the LinkLocation setting when linkloc is blank,
    ''' chooses top or bottom for HTML and plain text; RTF always appends at the end. Returns True
    ''' when the body was changed and saved, and False after an error.
    ''' </summary>
    Public Function UpdateEmailBody(ByVal email As Object, ByVal withText As String,
                                    Optional ByVal linkloc As String = "") As Boolean
        Dim lastStatement As Integer = 2
        Dim position As Integer
        Dim openCurrentPart As String
        Dim theStr As String

        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0
        'editorType
        Dim sType As String = email.BodyFormat.ToString
        WriteToLog("UpdateEmailBody", "Format: " & sType)

        Dim addLinkLocation As String
        If String.IsNullOrWhiteSpace(linkloc) Then
            addLinkLocation = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", m_prefLinkLocation, "Bottom")
        Else
            addLinkLocation = linkloc
        End If

        Dim extItem As Object
        extItem = email

        Dim modifiedAlreadySaved As Boolean = False
        ' An unsaved item is saved first. If that save raises, the item is fetched again from the
        ' session by EntryID and saved, and only a second failure is reported. Later edits then go
        ' to the re-fetched object.
        If extItem.Saved = False Then
            'Modify it
            lastStatement = 3
            On Error Resume Next
            Err.Clear()
            extItem.Save()

            If Err.Number <> 0 Then
                'reacquire it
                Err.Clear()
                extItem = Nothing
                Dim entryId As String = email.EntryId
                Dim session1 As Microsoft.Office.Interop.Outlook.NameSpace = email.Session
                extItem = session1.GetItemFromID(entryId)
                If Not extItem Is Nothing Then
                    extItem.Save()
                    If Err.Number <> 0 Then
                        YSUtil_MsgBox("Error occurred.  Could not save the email: " & Err.Description, 0, "")
                    End If
                End If
            End If
            On Error GoTo L0
        End If

        ' Numeric forms are accepted alongside the names, since Outlook's body format uses 2 for
        ' HTML and 3 for rich text.
        If sType = "HTML" Or sType = "2" Then
            theStr = "<p>Attachment saved to <a href=" & Chr(34) & withText & Chr(34) & ">" & withText & "</a></p>"
            lastStatement = 18
            ' An empty HTML body is not edited here. The paragraph is buffered in m_HTMLBody, and
            ' SaveAttachments writes it once all attachments are done.
            If extItem.HTMLBody = "" Then
                m_HTMLBody = m_HTMLBody & theStr
            Else
                If addLinkLocation = "Bottom" Then
                    ' Only the exact value Bottom puts the paragraph before every </Body>, matched
                    ' without regard to case. Any other value puts it after every <Body>. Without
                    ' the tag, the paragraph is simply appended or prepended.
                    position = InStr(1, extItem.HTMLBody, "</Body>", vbTextCompare)
                    If position Then
                        extItem.HTMLBody = Replace(extItem.HTMLBody, "</Body>", theStr & "</Body>", compare:=vbTextCompare)
                    Else
                        extItem.HTMLBody = extItem.HTMLBody & theStr
                    End If
                Else
                    position = InStr(1, extItem.HTMLBody, "<Body>", vbTextCompare)
                    If position Then
                        extItem.HTMLBody = Replace(extItem.HTMLBody, "<Body>", "<Body>" & theStr, compare:=vbTextCompare)
                    Else
                        extItem.HTMLBody = theStr & extItem.HTMLBody
                    End If
                End If
            End If
        ElseIf sType = "RTF" Or sType = "3" Then
            theStr = "Attachment saved to <" & withText & ">"

            lastStatement = 200
            WriteToLog("UpdateEmailBody", "Typename: " & TypeName(extItem))
            WriteToLog("UpdateEmailBody", "Typename.RTFBody: " & TypeName(extItem.RTFBody))


            ' The Redemption session is made once per process from the Outlook namespace's
            ' MAPIOBJECT and kept in m_rdoSession.
            If m_rdoSession Is Nothing Then
                m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
                Dim session1 As Microsoft.Office.Interop.Outlook.NameSpace = email.Session
                m_rdoSession.MAPIOBJECT = session1.MAPIOBJECT
                session1 = Nothing
            End If
            Dim emailRTFBody As String
            Dim rdoMail As Redemption.RDOMail = m_rdoSession.GetRDOObjectFromOutlookObject(email)
            emailRTFBody = rdoMail.RTFBody
            lastStatement = 212
            ' The link goes in before the final closing brace of the RTF document.
            position = InStrRev(emailRTFBody, "}")
            lastStatement = 214
            If position Then
                lastStatement = 220
                openCurrentPart = Left(emailRTFBody, position - 1)
                lastStatement = 222
                theStr = Replace(theStr, "\", "\\")
                theStr = Replace(Replace(theStr, "{", "\{"), "}", "\}")

                lastStatement = 224
                ' The two \par control words separate the link from the existing text and end its
                ' paragraph, and the closing brace is restored.
                emailRTFBody = openCurrentPart & "\par" & vbCrLf & theStr & "\par}"
                rdoMail.RTFBody = emailRTFBody
                lastStatement = 225
                rdoMail.Save()
                ' The item was saved through the Redemption object, so the Outlook-side save at
                ' the end is skipped.
                modifiedAlreadySaved = True
                rdoMail = Nothing
            Else
                'modified because RTFBody won't update
                lastStatement = 226
                extItem.body = theStr                    'replace the current entry rather than append to it
            End If
        Else
            theStr = "Attachment saved to <" & withText & ">"

            lastStatement = 24
            If addLinkLocation = "Bottom" Then
                ' Plain text gets a blank line between the body and the link.
                extItem.body = extItem.body & vbCrLf & vbCrLf & theStr
            Else
                extItem.body = theStr & vbCrLf & vbCrLf & extItem.body
            End If
        End If

        lastStatement = 30
        If Not modifiedAlreadySaved Then
            extItem.Save()
        End If

        WriteToLog("UpdateEmailBody", "*** Body updated: " & theStr)

        extItem = Nothing
        Return True

L0:
        YSUtil_MsgBox("Error occurred at line " & lastStatement & ".  Reason: " & Err.Description, 0, "AttachmentSavePro.UpdateEmailBody")
        Exit Function

    End Function

    ''' <summary>
    ''' Returns My.User.Name, or the USERNAME environment variable when that name is empty.
    ''' </summary>
    Public Function GetLoginName() As String
        Dim newLoginName As String
        newLoginName = My.User.Name
        If newLoginName = "" Then
            newLoginName = Environ("USERNAME")
        End If
        GetLoginName = newLoginName

    End Function

    ''' <summary>
    ''' Splits the list on semicolons and compares fileName against every entry with
    ''' YSUtil_CompareFilter. Any entry with a positive result makes the function True. All entries
    ''' are compared even after a match, and the empty entries produced by a doubled or trailing
    ''' semicolon are passed to the filter too. Returns False after an error.
    ''' </summary>
    Private Function IsAMatch(ByRef fileName As String, ByRef exclusionList As String) As Boolean
        'The assumption is that Outlook behaves like VB6 and that the "On Error GoTo L0" statements are
        'for each function.
        On Error GoTo L0
        IsAMatch = False

        Dim tempExclusionArray() As String = Split(exclusionList, ";")
        Dim filterResult As Integer
        Dim x As Integer
        For x = 0 To UBound(tempExclusionArray)
            filterResult = YSUtil_CompareFilter(fileName, tempExclusionArray(x))
            If filterResult > 0 Then
                IsAMatch = True
            End If
        Next

        Exit Function

L0:
        Dim tempPrompt As String = "Error occurred detecting exclusions: " & exclusionList & "; Reason: " & Err.Description
        Dim tempStatus As Integer = 0
        YSUtil_MsgBox(tempPrompt, tempStatus, "AttachmentSavePro.IsAMatch")
        Exit Function
    End Function

End Module
End Namespace
