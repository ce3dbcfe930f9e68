' Saves one Outlook mail item to disk using the settings of a CRule. The message itself can be
' written in a chosen format, and then its attachments, each under a root folder that can mirror
' the item's Outlook folder path. SaveItem is the entry point, and Rule must be set before it is
' called because every step reads m_rule directly. The message and attachment steps each build the
' target folder, trim and rename the base name through RenameIt, pick an overwritable or numbered
' file name, write the file and stamp it with the received time. The attachment step can also
' strip saved attachments, link the saved files in the body through UpdateEmailBody and re-add a
' paperclip icon through AttachPaperclip, saving the item after each change.
Imports ElnetoShared
Imports Redemption
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel
Imports System.IO

Namespace AttachmentSaveProShared
''' <summary>
''' Per-item state is limited to the rule, the application and the paths from the latest attachment
''' run, so one instance can serve several items if NewFileNames is read after each SaveItem call.
''' </summary>
Public Class CSaveItem
    ''' <summary>
    ''' Calls Finalize directly and nothing more; the application, rule and file-name list stay in
    ''' their fields.
    ''' </summary>
    Public Sub Dispose()
        Finalize()
    End Sub

    ' ======================================================================================
    ' Perform the save
    ' ======================================================================================

    Private m_olApp As Outlook.Application
    Private m_langStrings As Dictionary(Of String, String)

    ''' <summary>
    ''' Raised once per attachment that passes the OLE check, with text of the form 'Attachment:
    ''' name'. It is raised before the icon, file-name, size and exclusion checks, so listeners also
    ''' see attachments that are skipped later.
    ''' </summary>
    Public Event Progress(ByVal workingOnFilename As String)

    ''' <summary>
    ''' Kept only to be handed to CRealAttachments during attachment saving.
    ''' </summary>
    Public WriteOnly Property OutlookApplication() As Outlook.Application
        Set(ByVal value As Outlook.Application)
            m_olApp = value
        End Set
    End Property

    Public WriteOnly Property LangStrings() As Dictionary(Of String, String)
        Set(ByVal value As Dictionary(Of String, String))
            m_langStrings = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before SaveItem, since every save step reads its options straight from m_rule;
    ''' with no rule the first read raises an error that SaveItem's handler reports and turns into
    ''' False.
    ''' </summary>
    Public WriteOnly Property Rule() As CRule
        Set(ByVal value As CRule)
            ' Clearing the old reference first ends the same as a plain assignment; the previous
            ' rule is only dropped.
            If Not m_rule Is Nothing Then
                m_rule = Nothing
            End If
            m_rule = value
        End Set
    End Property

    Private m_rule As CRule

    ''' <summary>
    ''' Replaced by a new empty collection at the start of every attachment run, so it lists only
    ''' the latest item's files; it stays Nothing until the first attachment run and is untouched by
    ''' message-only saves.
    ''' </summary>
    Private m_newFileNames As Collection(Of String)
    Public ReadOnly Property NewFileNames As Collection(Of String)
        Get
            Return m_newFileNames
        End Get
    End Property

    ''' <summary>
    ''' Saves the message first and the attachments second, so a message file written here still
    ''' carries every attachment even when the later step strips them from the item. A failed
    ''' message save returns False at once and skips the attachments. With neither option on, hr
    ''' keeps its default of False.
    ''' </summary>
    Public Function SaveItem(ByRef olItem As Object) As Boolean

        On Error GoTo HandleError

        Dim hr As Boolean

        If m_rule.SaveOptionsSaveEmailsWanted Then

            hr = SaveEmailToWindowsFolder(olItem)

            If hr Then
                ' good
            Else
                ' Not good
                Return False
            End If

        End If

        ' When attachments are wanted their result overwrites hr, so an item with no attachments
        ' returns False even after its message file was written.
        If m_rule.SaveOptionsSaveAttachmentsWanted Then

            ' Email has 1+ attachments
            hr = SaveAttachmentsToWindowsFolder(olItem)

        End If

        Return hr

HandleError:

        Dim sMsg As String

        ' Any COM or file error in either step lands here; the user sees the error text in a
        ' message box and the caller gets False.
        sMsg = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, MsgBoxResult.Ok, "AttachmentSavePro.CSaveItem.SaveItem")

        Return False

    End Function

    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Writes the item in the rule's format, optionally a second copy in a format chosen in the
    ''' registry, then sets the read flag and saves the item. On error it returns its own name,
    ''' which is never assigned here, so the result is False.
    ''' </summary>
    Private Function SaveEmailToWindowsFolder(ByVal olMailItem As Object) As Boolean

        On Error GoTo HandleError

        ' Limit on folder plus base name plus extension; when it is reached only the base name is
        ' cut, never the folder or the extension.
        Const REMAINING_PATH_POSITIONS As Integer = 248

        ' This will end up being the complete email path and filename,
        ' Example: C:\Temp\Folder 2\[unique random filename].oft,
        '  or C:\Temp\Folder 2\This is the email subject.msg
        '  if user requested to rename it using a keyword.
        Dim FullPathFilename As String = ""
        Dim emailExtension As String = ""
        Dim outlookFolderPath As String = ""
        Dim emailPath As String = ""

        Dim retBool As Boolean
        Dim returnPath As Boolean
        Dim pathLength As Integer
        Dim emailSubject As String
        Dim emailBaseName As String
        Dim haveRenamed As Boolean

        retBool = False

        ' Get simple file path for email, not needed for attachments.
        FullPathFilename = m_rule.SaveOptionsRootSaveFolder
        ' Starts from the root save folder; with mirroring on, the Outlook folder path is appended
        ' below.
        emailPath = FullPathFilename

        ' Mimic using Outlook Folder Name
        If m_rule.SaveOptionsMimicWanted Then

            Dim olParent As Outlook.Folder

            ' Only a parent that is not itself a mail item is read as an Outlook folder; otherwise
            ' outlookFolderPath stays empty and only the root folder is used.
            If Not olMailItem.Parent Is Nothing Then
                If CYSUtil.OutlookTypeName(olMailItem.Parent) <> "MailItem" Then
                    olParent = olMailItem.Parent
                    outlookFolderPath = olParent.FolderPath()

                    ' Outlook folder paths start with two backslashes and the store name. Without
                    ' the mailbox option the path is cut at the next backslash found from index 3
                    ' on, so '\\Mailbox\Inbox\Sub' becomes '\Inbox\Sub'. A path with no further
                    ' backslash is kept whole.
                    If Not m_rule.SaveOptionsIncludeMailboxNameWanted AndAlso outlookFolderPath.StartsWith("\\") Then
                        Dim ix As Integer = outlookFolderPath.IndexOf("\"c, 3)
                        If ix <> -1 Then
                            outlookFolderPath = outlookFolderPath.Substring(ix)
                        End If
                    End If
                End If

                ' Characters not allowed in Windows paths become '-' before the Outlook path is
                ' joined to the root.
                outlookFolderPath = GlobalShared.MakeValidPath(outlookFolderPath, "-")

                emailPath &= outlookFolderPath

                returnPath = False
                ' Collapsing doubled backslashes would also shrink a leading UNC '\\' to one
                ' backslash, so that prefix is noted and restored. Example: root '\\server\share\'
                ' plus '\Inbox' gives '\\server\share\\Inbox'. That collapses to
                ' '\server\share\Inbox' and is restored to '\\server\share\Inbox'.
                If emailPath.StartsWith("\\") Then
                    returnPath = True
                End If

                emailPath = emailPath.Replace("\\", "\")

                If returnPath Then
                    emailPath = "\" & emailPath
                End If

            End If

        End If


        ' After normalising, the folder is created along with any missing parents, and nothing
        ' happens if it already exists. The folder is then joined straight to the file name with
        ' no separator added here.
        emailPath = CYSUtil.YSUtil_FixPath(emailPath)

        ' Created subfolder if it does not exist.
        My.Computer.FileSystem.CreateDirectory(emailPath)

        'determine extension
        If m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olDoc Then
            ' The extension follows the rule's Redemption save type, and both MSG variants share
            ' '.msg'. A type not listed leaves the extension empty.
            emailExtension = ".docx"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olHTML Then
            emailExtension = ".html"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olMHTML Then
            emailExtension = ".mht"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olMSG Or m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olMSGUnicode Then
            emailExtension = ".msg"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olRTF Then
            emailExtension = ".rtf"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olTemplate Then
            emailExtension = ".oft"
        ElseIf m_rule.SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olTXT Then
            emailExtension = ".txt"
        End If

        ' The format is copied so the second save below can switch it to an Outlook save type
        ' without touching the rule.
        Dim fmat As Object = m_rule.SaveOptionsEmailFormat

        emailSubject = olMailItem.Subject
        ' The file-name-safe subject is the default base name. With automatic rename it goes to
        ' RenameIt, where it fills any <attachment name> keyword.
        emailBaseName = CYSUtil.YSUtil_MakeValidFileName(emailSubject)

        ' Check automatic rename wanted
        haveRenamed = m_rule.SaveOptionsAutomaticRenameWanted
        If haveRenamed Then
            ' rename from options... basically the subject line
            emailBaseName = RenameIt(olMailItem, emailBaseName)
        End If

        'makes sure length is within path restrictions
        pathLength = Len(emailPath) + Len(emailBaseName)

        ' Example: a 100-character folder and a 160-character name with '.msg' give 260, which is
        ' not below 248 - 4 = 244. The name is therefore cut to 248 - 100 - 4 = 144 characters.
        If Not pathLength < REMAINING_PATH_POSITIONS - Len(emailExtension) Then
            ' Too many characters in subject line.
            pathLength = REMAINING_PATH_POSITIONS - Len(emailPath) - Len(emailExtension)
            emailBaseName = Microsoft.VisualBasic.Left(emailBaseName, pathLength)
        End If

        FullPathFilename = emailPath & emailBaseName & emailExtension

        ' With overwrite on, an existing file of the same name is deleted. Otherwise a counter
        ' suffix is tried until a free name turns up, for example 'Report.msg', then
        ' 'Report-1.msg', then 'Report-2.msg'.
        If m_rule.SaveOptionsRenameOverwriteWanted Then
            ' Check file vs options, delete if true
            If My.Computer.FileSystem.FileExists(FullPathFilename) Then
                ' delete it
                My.Computer.FileSystem.DeleteFile(FullPathFilename)
            End If
        Else
            Dim counter As Integer = 0
            Do Until Not My.Computer.FileSystem.FileExists(FullPathFilename)
                counter += 1
                FullPathFilename = emailPath & emailBaseName & "-" & CStr(counter) & emailExtension
            Loop

        End If

        GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveEmailToWindowsFolder", "Saving to " & FullPathFilename)

        ' SaveAs is late-bound on the item, so the Redemption format value in fmat is passed
        ' through as it is.
        olMailItem.SaveAs(FullPathFilename, fmat)

        ' A shared counter in AttachmentSaveRoutines that is raised once per file written, so a
        ' second copy counts again.
        AttachmentSaveRoutines.EmailsSavedCount = AttachmentSaveRoutines.EmailsSavedCount + 1

        ' Set the file timestamp to the received date/time
        Dim recTime As String = olMailItem.ReceivedTime
        ' The file time is set from ReceivedTime passed as text, so the saved file carries the
        ' arrival time rather than the save time.
        ManipulateFileTime.ChangeDateTo(FullPathFilename, recTime)

        ' ExecuteProgramOnEmail runs before the post processing of the email, as that process may delete the email.
        If m_rule.ActionsExecuteProgramWanted Then
            AttachmentSaveRoutines.ExecuteProgramOnEmail(FullPathFilename)
        End If


        ' Check if an additional item is wanted
        Dim saveItemTwice As Boolean = False
        FullPathFilename = ""
        ' The second format comes from the per-user VB registry settings, not from the rule. The
        ' stored value is converted to Integer with the 'none' index as default, and any index
        ' other than MSG, HTML or text leaves saveItemTwice False.
        Dim choice As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "SaveEmailsAs2", AttachmentSaveRoutines.m_formatIndexNone)
        If choice = AttachmentSaveRoutines.m_formatIndexMSG Then
            saveItemTwice = True
            ' The second copy uses Outlook's own save types, unlike the Redemption type of the
            ' first save.
            fmat = Outlook.OlSaveAsType.olMSG
            emailExtension = ".msg"
        ElseIf choice = AttachmentSaveRoutines.m_formatIndexHTML Then
            saveItemTwice = True
            fmat = Outlook.OlSaveAsType.olHTML
            emailExtension = ".html"
        ElseIf choice = AttachmentSaveRoutines.m_formatIndexTEXT Then
            saveItemTwice = True
            fmat = Outlook.OlSaveAsType.olTXT
            emailExtension = ".txt"
        End If

        If saveItemTwice Then
            ' The base name is rebuilt the same way as for the first copy, so both copies share it
            ' and differ only by extension and any counter suffix.
            emailSubject = olMailItem.Subject
            emailBaseName = CYSUtil.YSUtil_MakeValidFileName(emailSubject)

            haveRenamed = m_rule.SaveOptionsAutomaticRenameWanted
            If haveRenamed Then
                ' rename from options... basically the subject line
                emailBaseName = RenameIt(olMailItem, emailBaseName)
            End If

            pathLength = Len(emailPath) + Len(emailBaseName)

            If Not pathLength < REMAINING_PATH_POSITIONS - Len(emailExtension) Then
                ' Too many characters in subject line.
                pathLength = REMAINING_PATH_POSITIONS - Len(emailPath) - Len(emailExtension)
                emailBaseName = Microsoft.VisualBasic.Left(emailBaseName, pathLength)
            End If

            FullPathFilename = emailPath & emailBaseName & emailExtension

            If m_rule.SaveOptionsRenameOverwriteWanted Then
                ' Check file vs options, delete if true
                If My.Computer.FileSystem.FileExists(FullPathFilename) Then
                    ' delete it
                    My.Computer.FileSystem.DeleteFile(FullPathFilename)
                End If
            Else
                'helps with auto-numbering
                Dim counter As Integer = 0
                Do Until Not My.Computer.FileSystem.FileExists(FullPathFilename)
                    counter += 1
                    FullPathFilename = emailPath & emailBaseName & "-" & CStr(counter) & emailExtension
                Loop
            End If

            GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveEmailToWindowsFolder", "Saving 2nd to " & FullPathFilename)

            olMailItem.SaveAs(FullPathFilename, fmat)

            AttachmentSaveRoutines.EmailsSavedCount = AttachmentSaveRoutines.EmailsSavedCount + 1

        End If

        ' Success is set before the read flag is changed, but an error in the flag change or the
        ' save still goes to the handler, which returns False.
        retBool = True

        '*** change email properties:
        If m_rule.ActionsPostProcessEmail = GlobalShared.m_optPostProcessing_read Then
            ' Only the 'read' post-processing choice marks the item read, and every other choice
            ' marks it unread. The item is then saved so the flag persists.
            olMailItem.UnRead = False
        Else
            olMailItem.UnRead = True
        End If
        olMailItem.Save
        Return retBool

HandleError:
        Dim sMsg As String

        sMsg = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, MsgBoxResult.Ok, "AttachmentSavePro.CSaveItem.SaveItem.SaveEmailToWindowsFolder")

        ' The function name is never assigned in this method, so this returns False.
        Return SaveEmailToWindowsFolder

    End Function

    ''' <summary>
    ''' Saves each attachment that passes the OLE, icon, file-name, size and exclusion checks. It
    ''' can also remove saved attachments, link them in the body and finally re-add a paperclip
    ''' icon. Returns True whenever the item has at least one attachment, even if every one was
    ''' skipped, and False when there are none or on error.
    ''' </summary>
    Private Function SaveAttachmentsToWindowsFolder(ByRef olMailItem As Object) As Boolean

        On Error GoTo HandleError

        ' Returns True when the email has attachments, False when it has none
        Dim retBool As Boolean
        Dim attCount As Integer
        Dim curAttachIndex As Integer

        Dim sAttachmentName As String = ""

        Dim pathLength As Integer

        Dim sMsg As String

        Dim sFilterFilename As String
        Dim proceedFilter As Boolean
        Const REMAINING_PATH_POSITIONS As Integer = 248

        Dim FullPathFilename As String = ""
        Dim baseWindowsFolder As String = ""
        Dim attachmentPath As String = ""
        Dim returnPath As Boolean
        Dim attachmentList As CRealAttachments
        Dim olAtt As Outlook.Attachment

        Dim retainedPaperclip As Boolean
        Dim retainedPaperclipSaved As Boolean

        Dim AttachmentNameWithoutExtension As String = ""
        Dim AttachmentExtension As String = ""

        Dim filterSizeKB As Integer
        Dim nFilterQuantifier As String

        retBool = False
        'Email Filters SHOULD be against subject lines.
        'Filters for attachments MUST be for attachment name of the Attachment, NOT the Renamed attachment

        Dim curLineNumber As Integer = 2
        ' curLineNumber is only a step marker that the error handler prints to show where a
        ' failure happened.
        FullPathFilename = m_rule.SaveOptionsRootSaveFolder

        ' Store filenames here
        m_newFileNames = New Collection(Of String)

        attachmentPath = FullPathFilename

        ' Mimic using Outlook Folder Name
        If m_rule.SaveOptionsMimicWanted Then
            curLineNumber = 4
            ' The mirroring steps match the message save: the store name is stripped unless
            ' wanted, invalid characters are replaced and a leading UNC prefix survives the
            ' backslash collapse.
            If Not olMailItem.Parent Is Nothing Then
                curLineNumber = 8
                Dim olParent As Outlook.Folder

                If Not CYSUtil.OutlookTypeName(olMailItem.Parent) = "MailItem" Then
                    olParent = olMailItem.Parent
                    baseWindowsFolder = olParent.FolderPath()
                    curLineNumber = 10
                    If Not m_rule.SaveOptionsIncludeMailboxNameWanted AndAlso baseWindowsFolder.StartsWith("\\") Then
                        Dim ix As Integer = baseWindowsFolder.IndexOf("\"c, 3)
                        If ix <> -1 Then
                            baseWindowsFolder = baseWindowsFolder.Substring(ix)
                        End If
                    End If
                End If
                curLineNumber = 12
                baseWindowsFolder = GlobalShared.MakeValidPath(baseWindowsFolder, "-")
                attachmentPath &= baseWindowsFolder

                returnPath = False
                If attachmentPath.StartsWith("\\") Then
                    returnPath = True
                End If

                attachmentPath = attachmentPath.Replace("\\", "\")

                If returnPath Then
                    attachmentPath = "\" & attachmentPath
                End If

            End If
        End If

        ' Created subfolder if it does not exist.
        curLineNumber = 14
        ' Same folder rules as the message save: normalised, created with any missing parents,
        ' then joined straight to each file name.
        attachmentPath = CYSUtil.YSUtil_FixPath(attachmentPath)
        My.Computer.FileSystem.CreateDirectory(attachmentPath)

        'collect the attachments here.
        attachmentList = New CRealAttachments()
        ' CRealAttachments supplies both the count and each attachment, and the loop below indexes
        ' it from 0 to attCount - 1 instead of using the item's own collection.
        attachmentList.Section = "AttachmentSavePro"

        attachmentList.olApp = m_olApp
        'attachcount & make sure exist
        attCount = attachmentList.Count(olMailItem)
        FullPathFilename = attachmentPath
        curLineNumber = 16

        If attCount > 0 Then
            'limit the number of times we access the rule properties
            Dim exclusions As String = m_rule.SaveOptionsExclusionList
            ' These options are read once. retainP and addURL are then changed inside the loop, so
            ' their final values depend on what happened to each attachment.
            Dim retainP As Boolean = m_rule.SaveOptionsRetainPaperclipWanted
            Dim removeAtt As Boolean = m_rule.SaveOptionsRemoveAttachmentWanted
            Dim addURL As Boolean = m_rule.SaveOptionsAddURLWanted

            'begin loop to save attachments
            For curAttachIndex = 0 To attCount - 1

                'sets the revised path back to the folder for multiple downloads
                proceedFilter = True
                curLineNumber = 18
                ' Reset on each pass, so every attachment starts as allowed and with the bare
                ' folder as its target.
                FullPathFilename = attachmentPath
                ' Get filename of attachment.
                olAtt = attachmentList.OutlookAttachment(curAttachIndex)
                ' OLE objects get an empty name unless the rule saves them, and an empty name
                ' skips all processing so the object is only released at the end of the pass.
                If olAtt.Type = Outlook.OlAttachmentType.olOLE Then
                    'removes noname ole objects from notification value
                    curLineNumber = 20
                    If m_rule.SaveOptionsSaveOLEAttachments Then
                        sAttachmentName = "Attachment: " & olAtt.DisplayName
                    Else
                        sAttachmentName = ""
                    End If
                Else
                    sAttachmentName = "Attachment: " & olAtt.FileName
                End If

                curLineNumber = 22
                ' The length is used as a Boolean, so any non-empty name goes on.
                If sAttachmentName.Length Then
                    'post results to the working on screen, blank writes to screen will clear it

                    RaiseEvent Progress(sAttachmentName)

                    GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveAttachmentsToWindowsFolder", "Working on " & sAttachmentName)

                    ' Skip the attachment if it is the paperclip image. DO NOT CONTINUE
                    curLineNumber = 24
                    ' An attachment named like either icon file is not saved.
                    ' retainedPaperclipSaved records that the item already carries one, which
                    ' stops the icon from being added again after the loop. Continue For skips the
                    ' release at the bottom, so the object is released just before it.
                    If olAtt.FileName.ToLower = "paperclip.ico" Or olAtt.FileName.ToLower = "sperrysoftware.ico" Then

                        retainedPaperclipSaved = True
                        CYSUtil.YSUtil_DestroyComObject(olAtt)
                        Continue For

                    Else

                        Dim filenameCheck, filterSize As Integer

                        ' CInt turns True into -1 and False into 0, and the If tests below treat
                        ' any non-zero value as set.
                        filenameCheck = CInt(m_rule.ConditionTypeFilenameWanted)
                        filterSize = CInt(m_rule.ConditionTypeAttachmentSizeWanted)

                        sFilterFilename = m_rule.ConditionFilenameValue
                        sFilterFilename = LCase(sFilterFilename)

                        filterSizeKB = m_rule.ConditionAttachmentSizeValue
                        nFilterQuantifier = m_rule.ConditionAttachmentSizeQuantifierValue 'greater than or less than
                        nFilterQuantifier = LCase(nFilterQuantifier)

                        curLineNumber = 26
                        ' Both names are lower-cased before comparing, and a CompareFilter result
                        ' of 0 is treated as no match, which skips the attachment.
                        If filenameCheck Then
                            sFilterFilename = LCase(sFilterFilename)

                            Dim emailFileName As String = olAtt.FileName
                            emailFileName = LCase(emailFileName)

                            GlobalShared.WriteToLog("CheckSave", "emailFileName (.DisplayName): " & emailFileName)

                            Dim filterResult As Integer = CYSUtil.YSUtil_CompareFilter(emailFileName, sFilterFilename)

                            ' A skipped attachment clears retainP unless an earlier attachment was
                            ' already removed from the item, in which case the rule's setting is
                            ' restored. The size and exclusion checks repeat this pattern.
                            If filterResult = 0 Then
                                proceedFilter = False
                                If retainedPaperclip Then
                                    retainP = m_rule.SaveOptionsRetainPaperclipWanted
                                Else
                                    retainP = False
                                End If
                            Else
                                retainP = m_rule.SaveOptionsRetainPaperclipWanted
                            End If
                        End If

                        curLineNumber = 28
                        ' The size is in bytes and the limit is KB times 1024. With 'less',
                        ' anything above the limit is skipped, and with any other quantifier
                        ' anything below it is skipped. Example: a limit of 500 gives 512000
                        ' bytes, so a 600000-byte file is skipped under 'less' and kept otherwise.
                        If filterSize Then
                            If nFilterQuantifier = "less" Then
                                If olAtt.Size > filterSizeKB * 1024 Then
                                    proceedFilter = False
                                    If retainedPaperclip Then
                                        retainP = m_rule.SaveOptionsRetainPaperclipWanted
                                    Else
                                        retainP = False
                                    End If
                                End If
                            Else
                                If olAtt.Size < filterSizeKB * 1024 Then
                                    proceedFilter = False
                                    If retainedPaperclip Then
                                        retainP = m_rule.SaveOptionsRetainPaperclipWanted
                                    Else
                                        retainP = False
                                    End If
                                End If
                            End If
                            GlobalShared.WriteToLog("AttachmentSavePro", "Attachment Size Filter: " & proceedFilter.ToString)
                        End If

                        'Exclusions: checks the exclusion list for the attachment AFTER all standard checks were performed.
                        'An excluded attachment is neither saved nor removed.

                        curLineNumber = 30
                        ' Entries are split on ';' and compared with the original file name, not
                        ' the lower-cased or renamed one. The first entry with a result above 0
                        ' skips the attachment and ends the scan.
                        If Not String.IsNullOrWhiteSpace(exclusions) Then
                            Dim valueArray As String() = Split(exclusions, ";")
                            Dim arrayCount As Integer = UBound(valueArray)
                            Dim j As Integer

                            For j = 0 To arrayCount

                                Dim filterResult As Integer = CYSUtil.YSUtil_CompareFilter(olAtt.FileName, valueArray(j))
                                If filterResult > 0 Then
                                    If retainedPaperclip Then
                                        retainP = m_rule.SaveOptionsRetainPaperclipWanted
                                    Else
                                        retainP = False
                                    End If

                                    proceedFilter = False
                                    Exit For
                                End If
                            Next
                        End If

                        'Check filter rule
                        curLineNumber = 32
                        If proceedFilter Then
                            ' The name is split at its last dot, so 'report.final.pdf' gives
                            ' 'report.final' and '.pdf'. A name with no dot keeps the whole name
                            ' and an empty extension, and only the part before the extension goes
                            ' through RenameIt.
                            Dim attFileName As String = CYSUtil.YSUtil_MakeValidFileName(olAtt.FileName)
                            Dim fnPuncPos As Integer = attFileName.LastIndexOf(".")
                            If fnPuncPos = -1 Then fnPuncPos = attFileName.Length
                            AttachmentNameWithoutExtension = attFileName.Substring(0, fnPuncPos)
                            AttachmentExtension = attFileName.Substring(fnPuncPos)

                            ' Check automatic rename wanted
                            If m_rule.SaveOptionsAutomaticRenameWanted Then
                                ' rename from options... 
                                AttachmentNameWithoutExtension = RenameIt(olMailItem, AttachmentNameWithoutExtension)
                            End If
                            ' Ensure that the rename keywords included in the filename do not push the path over 248 characters,
                            ' which would get the filename truncated by Windows.

                            curLineNumber = 34
                            ' The same 248-character rule as the message save applies: only the
                            ' base name is shortened and the extension stays whole.
                            pathLength = Len(attachmentPath) + Len(AttachmentNameWithoutExtension)
                            If Not pathLength < REMAINING_PATH_POSITIONS - Len(AttachmentExtension) Then
                                ' Too many characters in folder name
                                pathLength = REMAINING_PATH_POSITIONS - Len(attachmentPath) - Len(AttachmentExtension)
                                AttachmentNameWithoutExtension = Microsoft.VisualBasic.Left(AttachmentNameWithoutExtension, pathLength)
                            End If


                            FullPathFilename = attachmentPath & AttachmentNameWithoutExtension & AttachmentExtension

                            curLineNumber = 36
                            ' With overwrite off, the counter loop rebuilds the name from the
                            ' folder of the current path, giving 'data.csv', then 'data-1.csv',
                            ' then 'data-2.csv'.
                            If m_rule.SaveOptionsRenameOverwriteWanted Then
                                'make sure file doesn't exist, if so delete it as user wants to overwrite always.
                                curLineNumber = 38
                                If My.Computer.FileSystem.FileExists(FullPathFilename) Then
                                    My.Computer.FileSystem.DeleteFile(FullPathFilename)
                                End If
                            Else
                                ' make file number on each loop
                                curLineNumber = 40
                                Dim counter As Integer = 0
                                Do Until Not My.Computer.FileSystem.FileExists(FullPathFilename)
                                    Dim sPath As String
                                    sPath = Path.GetDirectoryName(FullPathFilename)
                                    counter += 1
                                    FullPathFilename = sPath & Path.DirectorySeparatorChar & AttachmentNameWithoutExtension & "-" & CStr(counter) & AttachmentExtension
                                Loop
                            End If

                            GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveAttachmentsToWindowsFolder", "Saving to " & FullPathFilename)

                            ' save the attachment to the save folder
                            m_newFileNames.Add(FullPathFilename)
                            ' The path is added to NewFileNames before the write, so the list also
                            ' holds it when SaveAsFile raises an error.
                            olAtt.SaveAsFile(FullPathFilename)


                            ' Set the file timestamp to the received date/time
                            Dim recTime As String = olMailItem.ReceivedTime
                            ' Like the message file, the saved attachment is stamped with the
                            ' item's received time.
                            ManipulateFileTime.ChangeDateTo(FullPathFilename, recTime)

                            ' remove attachment code goes here
                            curLineNumber = 42
                            If removeAtt Then

                                'do just delete if wanted
                                curLineNumber = 43
                                ' The attachment is removed only when the file is found on disk
                                ' after the save. A removal sets retainedPaperclip, which changes
                                ' how later skipped attachments treat retainP, and the item is
                                ' saved right away.
                                If My.Computer.FileSystem.FileExists(FullPathFilename) Then
                                    retainedPaperclip = True
                                    retainP = m_rule.SaveOptionsRetainPaperclipWanted

                                    curLineNumber = 44
                                    olAtt.Delete()
                                    curLineNumber = 45
                                    olMailItem.Save()


                                    GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveAttachmentsToWindowsFolder", "Removed attachment")

                                Else
                                    curLineNumber = 46 'line number where top of sentence is
                                    ' When the file is missing, the attachment stays and addURL is
                                    ' turned off, which also stops links for every later
                                    ' attachment of this item.
                                    sMsg = "Error occurred, leaving file attached: Could not find file at '" & FullPathFilename & "'"
                                    CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "")

                                    addURL = False

                                End If
                            End If

                            ' URL
                            If addURL Then
                                curLineNumber = 48
                                retBool = UpdateEmailBody(olMailItem, "file:///" & FullPathFilename, m_rule.SaveOptionsLinkLocation)


                                If retBool Then
                                    olMailItem.Save()
                                    GlobalShared.WriteToLog("AttachmentSavePro.CSaveItem.SaveItem.SaveAttachmentsToWindowsFolder", "Body (without removal) after save: " & olMailItem.Body)
                                End If
                            End If
                        Else
                            ' Filtered-out attachments are released here because Continue For
                            ' bypasses the release at the end of the pass.
                            CYSUtil.YSUtil_DestroyComObject(olAtt)
                            Continue For
                        End If

                    End If
                End If

                'Release the Attachment COM Object to avoid unreleased ports and odd file artifact issues at networked locations.
                CYSUtil.YSUtil_DestroyComObject(olAtt)
                olAtt = Nothing

                curLineNumber = 50
            Next curAttachIndex

            ' retainP holds whatever the last change left: the rule's value, or False when a
            ' skipped attachment cleared it before any removal. The icon is added only when no
            ' icon attachment was met, and forceRetain True stops AttachPaperclip from checking
            ' the rule again.
            If retainP Then

                If Not retainedPaperclipSaved Then
                    curLineNumber = 52
                    retBool = AttachPaperclip(olMailItem, True, m_olApp)
                    If retBool Then
                        olMailItem.Save()
                    End If
                End If
            End If

            ' Any item with attachments reports True here, whatever the paperclip step returned.
            retBool = True

        Else
            ' No attachments
            retBool = False
        End If

        Return retBool

HandleError:

        sMsg = "Error occurred at line " & curLineNumber & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "AttachmentSavePro.CSaveItem.SaveItem.SaveAttachmentsToWindowsFolder")

        ' The function name is never assigned in this method, so an error returns False.
        Return SaveAttachmentsToWindowsFolder

    End Function
    ''' <summary>
    ''' Inserts a paragraph linking to withText at the top or bottom of the item's HTML body, first
    ''' making sure the item is saved and turning non-HTML bodies into HTML. Returns True after the
    ''' final save, and any error shows a message and returns False.
    ''' </summary>
    Private Function UpdateEmailBody(ByRef olMailItem As Object, ByVal withText As String, Optional ByVal linkloc As String = "") As Boolean

        Dim linkHtml As String = String.Empty

        On Error GoTo HandleError

        Dim X As Integer
        Dim stringLoc As String
        Dim noWrite As Boolean
        Dim sMsg As String


        UpdateEmailBody = False

        Dim lineNumber As Integer = 2

        Dim fmat As String
        Dim ed As New CEditorFormat()
        ' The editor format string picks the branch: 'HTML' edits the body as it is, while 'RTF'
        ' and any other value first switch the item to HTML.
        fmat = ed.GetEditorFormat(olMailItem)
        ed = Nothing
        GlobalShared.WriteToLog("UpdateEmailBody", "Format: " & fmat)

        ' An explicit link location wins; otherwise the registry setting is used with 'Bottom' as
        ' default. Any value other than 'Bottom' places the link at the top.
        If String.IsNullOrWhiteSpace(linkloc) Then
            stringLoc = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "LinkLocation", "Bottom")
        Else
            stringLoc = linkloc
        End If

        ' If not saved then Save to work around locked item bug in Outlook 2000
        noWrite = False
        ' An unsaved item is first saved with errors ignored. If that fails, the item is fetched
        ' again from its session by EntryID and saved once more. Because olMailItem is ByRef, the
        ' caller's reference then points to the refetched item. A second failure only shows a
        ' message, and processing goes on.
        If olMailItem.Saved = False Then
            lineNumber = 3
            On Error Resume Next
            Err.Clear()

            ' Problem this resets savedOn property to current time???
            olMailItem.Save()

            If Err.Number Then
                Err.Clear()
                Dim entryId As String = olMailItem.EntryID
                Dim ns As Outlook.NameSpace = olMailItem.Session
                olMailItem = Nothing
                olMailItem = ns.GetItemFromID(entryId)
                If Not olMailItem Is Nothing Then

                    olMailItem.Save()

                    If Err.Number Then
                        sMsg = "Error occurred.  Could not save the email: " & Err.Description
                        CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "")
                    End If
                End If

            End If

            ' Normal error handling resumes, so any failure in the body edits below goes to the
            ' handler.
            On Error GoTo HandleError
        End If

        ' Non-HTML items are saved before their body format is switched.
        If Not fmat = "HTML" Then
            olMailItem.save()
        End If

        '///////////////////HTML PROCESSING
        If fmat = "HTML" Then
            ' The same text serves as link target and visible text, giving a paragraph of the form
            ' 'Attachment saved to' followed by the file URL.
            linkHtml = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"

            lineNumber = 18

            ' An empty HTML body becomes the link alone.
            If olMailItem.HTMLBody = "" Then

                olMailItem.HTMLBody = linkHtml

            Else
                ' Determine before <Body> or last </body>
                If stringLoc = "Bottom" Then
                    ' InStr and Replace compare as text, so '</body>' matches in any casing. Every
                    ' occurrence gets the link and each matched tag is rewritten as '</Body>'.
                    ' Without a closing tag, the link is appended at the end.
                    X = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "</Body>",
                            (linkHtml & "</Body>"),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on end
                        olMailItem.HTMLBody = olMailItem.HTMLBody & linkHtml
                    End If
                Else
                    ' Top after <body> tag
                    X = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)

                    ' The top case matches only a bare '<body>' tag. A tag with attributes, such
                    ' as '<body lang=en>', is not found, and the link is placed before the whole
                    ' HTML instead.
                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "<Body>",
                            ("<Body>" & linkHtml),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on at the beginning
                        olMailItem.HTMLBody = linkHtml & olMailItem.HTMLBody
                    End If
                End If
            End If
        ElseIf fmat = "RTF" Then '///////////RTF Processing
            ' Switching rich text to HTML lets the same HTML insertion serve this branch; it
            ' differs from the HTML branch only in this step.
            olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
            linkHtml = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"

            lineNumber = 18

            If olMailItem.HTMLBody = "" Then

                olMailItem.HTMLBody = linkHtml

            Else
                ' Determine before <Body> or last </body>
                If stringLoc = "Bottom" Then
                    X = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "</Body>",
                            (linkHtml & "</Body>"),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on end
                        olMailItem.HTMLBody = olMailItem.HTMLBody & linkHtml
                    End If
                Else
                    ' Top after <body> tag
                    X = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)

                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "<Body>",
                            ("<Body>" & linkHtml),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on at the beginning
                        olMailItem.HTMLBody = linkHtml & olMailItem.HTMLBody
                    End If
                End If
            End If

        Else

            ' Plain text and any other format are turned into HTML the same way before the link
            ' goes in.
            olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
            linkHtml = "<p>Attachment saved to <a href=""" & withText & """>" & withText & "</a></p>"

            lineNumber = 18

            If olMailItem.HTMLBody = "" Then

                olMailItem.HTMLBody = linkHtml

            Else
                ' Determine before <Body> or last </body>
                If stringLoc = "Bottom" Then
                    X = InStr(1, olMailItem.HTMLBody, "</Body>", CompareMethod.Text)

                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "</Body>",
                            (linkHtml & "</Body>"),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on end
                        olMailItem.HTMLBody = olMailItem.HTMLBody & linkHtml
                    End If
                Else
                    ' Top after <body> tag
                    X = InStr(1, olMailItem.HTMLBody, "<Body>", CompareMethod.Text)

                    If X Then
                        'found
                        olMailItem.HTMLBody = Replace(
                            olMailItem.HTMLBody,
                            "<Body>",
                            ("<Body>" & linkHtml),
                            1, -1,
                            CompareMethod.Text
                            )
                    Else
                        ' Not found, just plop on at the beginning
                        olMailItem.HTMLBody = linkHtml & olMailItem.HTMLBody
                    End If
                End If
            End If

        End If
        '//////////////////END
        lineNumber = 30

        ' noWrite is set False above and never changed, so the item is saved here every time.
        If Not noWrite Then
            olMailItem.Save
        End If
        GlobalShared.WriteToLog("UpdateEmailBody", "*** Body updated: " & linkHtml)

        UpdateEmailBody = True
        Exit Function
HandleError:

        sMsg = "Error occurred at line " & lineNumber & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "AttachmentSave.UpdateEmailBody")

        ' UpdateEmailBody was set False at the start, so an error returns False.
        Return UpdateEmailBody

    End Function

    ''' <summary>
    ''' Adds Paperclip.ico from the application folder as an attachment and saves the item.
    ''' forceRetain True adds it whatever the rule says; otherwise the rule's retain option decides,
    ''' and with it off nothing changes and True is returned. Any error shows a message with the
    ''' last step marker and returns False.
    ''' </summary>
    Public Function AttachPaperclip(ByRef olMailItem As Object, Optional ByVal forceRetain As Boolean = False, Optional ByVal olApp As Outlook.Application = Nothing) As Boolean

        ' Attach the paperclip icon when the rule wants it retained

        Dim retainP As Boolean = False

        On Error GoTo HandleError

        Dim linePosition As Integer

        linePosition = 300

        If Not forceRetain Then
            If m_rule.SaveOptionsRetainPaperclipWanted Then retainP = True


        Else
            'if called from bypass routine, we want to retain the paperclip at all times
            retainP = True

        End If

        GlobalShared.WriteToLog("AttachPaperclip", "Retain Paperclip: " & retainP)

        linePosition = 310
        If retainP Then
            Dim fmat As String
            Dim bodyEnd As Integer

            linePosition = 312
            linePosition = 316

            GlobalShared.WriteToLog("AttachPaperclip", "Attachment Count: " & olMailItem.Attachments.Count)

            linePosition = 318
            ' BodyFormat is turned into text and compared with numbers; in Outlook's body format
            ' values, 2 is HTML and 3 is rich text. HTML bodies are left alone, and every other
            ' format is switched to HTML and saved before the icon is added. bodyEnd is only
            ' written to the log.
            fmat = olMailItem.BodyFormat.ToString

            If fmat = 3 Then
                olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                olMailItem.Save
                bodyEnd = (Len(olMailItem.HTMLBody) - 1)
            ElseIf fmat = 2 Then
                bodyEnd = (Len(olMailItem.HTMLBody) - 1)
            Else
                olMailItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML
                olMailItem.Save
                bodyEnd = (Len(olMailItem.HTMLBody) - 1)
            End If
            linePosition = 320

            GlobalShared.WriteToLog("AttachPaperclip", "Adding paperclip to " & fmat & " email at " & bodyEnd)


            ' The last argument is the attachment's display name; the type and position are left
            ' to Outlook's defaults.
            olMailItem.Attachments.Add(My.Application.Info.DirectoryPath & "\Paperclip.ico", , , "Paperclip retained by Attachment Save Pro")

            linePosition = 330

            GlobalShared.WriteToLog("AttachPaperclip", "Retained paperclip with " & My.Application.Info.DirectoryPath & "\Paperclip.ico")


            linePosition = 340
            olMailItem.Save()

        End If

        Return True

HandleError:

        Dim sMsg As String

        sMsg = "Error occurred at line " & linePosition & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, MsgBoxResult.Ok, "AttachmentSavePro.AttachPaperclip")

        Return AttachPaperclip

    End Function

    ''' <summary>
    ''' Builds a base name from the rule's keyword template by filling in received date, sender
    ''' name, sender address, recipients, subject and attachment name, each matched without regard
    ''' to case, then makes the result file-name safe. The tokens are filled in that order, so the
    ''' subject's length budget counts the text already inserted. On error it shows a message and
    ''' returns an empty string.
    ''' </summary>
    Private Function RenameIt(ByVal olMailItem As Outlook.MailItem, Optional ByVal attachmentNameWithoutExtension As String = "") As String

        Const procname As String = "RenameIt"

        On Error GoTo HandleError

        RenameIt = ""

        Dim renameStr As String

        Dim rDate As String
        Dim rTo As String

        Dim linenumber As Integer
        Dim dtFormat As String
        Dim rDateTime As DateTime

        renameStr = m_rule.SaveOptionsRenameKeywords

        GlobalShared.WriteToLog(procname, "Rename Keywords: " & renameStr)

        ' Replace <received date> with actual filename if "<received>" included in savename name
        If renameStr.IndexOf("<received date>", StringComparison.InvariantCultureIgnoreCase) < 0 Then
            'All OK
        Else
            ' The date is formatted with the rule's format, and '/' and ':' are replaced by '-' so
            ' the text can sit in a file name; a time part formatted 'HH:mm' as '14:05' becomes
            ' '14-05'.
            dtFormat = m_rule.SaveOptionsRenameDateTimeFormat
            rDateTime = olMailItem.ReceivedTime
            GlobalShared.WriteToLog(procname, "Replacement Date: " & rDateTime.ToString(dtFormat))

            'This handles delay processed and read items by switching to the sent date
            'when read items under the processing interval have a record made for now
            'skewing received time to 4500 AD
            If rDateTime.Year = 4501 Then
                ' A received year of 4501 is taken as the placeholder described above, and the
                ' sent time is used instead.
                rDateTime = olMailItem.SentOn
                GlobalShared.WriteToLog(procname, "New Replacement Date: " & rDateTime.ToString(dtFormat))
            End If


            rDate = rDateTime.ToString(dtFormat)
            rDate = Replace(rDate, "/", "-")
            rDate = Replace(rDate, ":", "-")

            renameStr = Replace(
                renameStr,
                "<received date>",
                rDate,
                1, -1,
                CompareMethod.Text
                )
        End If

        ' Replace <sender name> with actual filename if "<sender name>" included in savename name
        If InStr(1, renameStr, "<sender name>", CompareMethod.Text) Then
            Dim senderName As String

            senderName = olMailItem.SenderName

            renameStr = Replace(
                renameStr,
                "<sender name>",
                senderName,
                1, -1,
                CompareMethod.Text
                )
        End If

        Dim rSenderAddr As String
        ' Replace <sender address> with  filename if "<sender address>" included in savename name
        If InStr(1, renameStr, "<sender address>", CompareMethod.Text) Then

            ' Both branches take the address from GetSenderSMTPAddress, which returns an empty
            ' string after an error.
            If Not olMailItem.Sender Is Nothing Then
                Dim ae As Outlook.AddressEntry = olMailItem.Sender
                rSenderAddr = GetSenderSMTPAddress(olMailItem)
                ae = Nothing
            Else
                rSenderAddr = GetSenderSMTPAddress(olMailItem)
            End If

            renameStr = Replace(
                renameStr,
                "<sender address>",
                rSenderAddr,
                1, -1,
                CompareMethod.Text
                )

        End If

        ' Replace <to> with   filename if "<to>" included in savename name
        If InStr(1, renameStr, "<to>", CompareMethod.Text) Then

            ' Include up to three recipients
            rTo = ""
            ' To is split on '; ' and at most three entries are kept, so four or more give 'A; B;
            ' C (and others)' with the first three entries. An empty To replaces the token with
            ' nothing.
            If Not olMailItem.To = "" Then
                rTo = olMailItem.To
                Dim toStrings() As String = rTo.Split(New String() {"; "}, System.StringSplitOptions.RemoveEmptyEntries)

                If toStrings.GetUpperBound(0) = 0 Then
                    'Only 1 recipient found so no "; " chars should be found
                    rTo = toStrings(0)
                ElseIf toStrings.GetUpperBound(0) = 1 Then
                    rTo = toStrings(0) & "; " & toStrings(1)
                ElseIf toStrings.GetUpperBound(0) = 2 Then
                    rTo = toStrings(0) & "; " & toStrings(1) & "; " & toStrings(2)
                ElseIf toStrings.GetUpperBound(0) > 2 Then
                    rTo = toStrings(0) & "; " & toStrings(1) & "; " & toStrings(2) & " (and others)"
                End If
            End If
            renameStr = Replace(
                renameStr,
                "<to>",
                rTo,
                1, -1,
                CompareMethod.Text
                )
        End If

        linenumber = 4380

        Dim subject As String
        Dim keywordsLength As Integer
        Dim maxLength As Integer
        If Not olMailItem.Subject Is Nothing Then
            subject = olMailItem.Subject
            subject = CYSUtil.YSUtil_MakeValidFileName(subject)

            'check length
            linenumber = 4382
            ' The subject budget is 127 minus the template length after the earlier replacements,
            ' which still includes the 9-character '<subject>' token. Example: a 40-character
            ' template cuts the subject to 87 characters. With 127 or more characters, or no
            ' subject, the token is left in the text and only goes through the final cleanup.
            keywordsLength = Len(renameStr)
            maxLength = 127

            ' Still room?
            If keywordsLength < maxLength Then
                linenumber = 4384
                ' Cut down subject line if necessary
                subject = Microsoft.VisualBasic.Left(subject, maxLength - keywordsLength)
                linenumber = 4386
                ' Replace <subject> with actual filename in target name
                renameStr = Replace(
                    renameStr,
                    "<subject>",
                    subject,
                    1, -1,
                    CompareMethod.Text
                    )
            End If
        End If

        Dim attachNameClean As String

        ' With a name given but no <attachment name> token, Done is reached with the text
        ' unchanged, and with no name given the token is removed. The message save passes its
        ' subject-based name here, so in a message file name the token becomes the subject.
        If attachmentNameWithoutExtension <> "" Then
            attachNameClean = CYSUtil.YSUtil_MakeValidFileName(attachmentNameWithoutExtension)

            GlobalShared.WriteToLog(procname, "Replacement attachment save: " & attachNameClean)

            Dim attachmentNamePos As Integer

            attachmentNamePos = renameStr.IndexOf("<attachment name>", System.StringComparison.OrdinalIgnoreCase)          'find <attachment name>

            If attachmentNamePos = -1 Then
                GoTo Done
            Else
                renameStr = Replace(
                   renameStr,
                   "<attachment name>",
                   attachNameClean,
                   1, -1,
                   CompareMethod.Text
                   )
            End If
        Else
            renameStr = Replace(
                   renameStr,
                   "<attachment name>",
                   "",
                   1, -1,
                   CompareMethod.Text
                   )
        End If

Done:

        ' The filled-in template is cleaned again as a whole, since sender names, addresses and
        ' recipients are inserted without cleanup.
        Return CYSUtil.YSUtil_MakeValidFileName(renameStr)

HandleError:

        Dim sMsg As String

        sMsg = "Error occurred at line " & linenumber & ".  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "AttachmentSavePro.RenameIt")

        ' RenameIt was set to an empty string at the start, so an error returns empty text, which
        ' the callers then use as the base name.
        Return RenameIt


    End Function

    ''' <summary>
    ''' Returns the sender's SMTP address. For Exchange senders it asks the Exchange user for the
    ''' primary address, or reads the SMTP property for other Exchange entry types; for any other
    ''' sender it returns SenderEmailAddress. It gives Nothing when the Exchange sender or user
    ''' cannot be resolved, and an empty string after any error, including a Nothing item.
    ''' </summary>
    Private Function GetSenderSMTPAddress(ByVal mail As Object) As String
        ' The MAPI property tag for the SMTP address, read through PropertyAccessor for Exchange
        ' entries that are neither user nor remote-user entries.
        Dim PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"

        Try
            If mail Is Nothing Then
                Throw New ArgumentNullException()
            End If
            If mail.SenderEmailType = "EX" Then
                Dim sender As Outlook.AddressEntry = mail.Sender
                If sender IsNot Nothing Then
                    If sender.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry OrElse sender.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                        Dim exchUser As Outlook.ExchangeUser = sender.GetExchangeUser()
                        If exchUser IsNot Nothing Then
                            Return exchUser.PrimarySmtpAddress
                        Else
                            Return Nothing
                        End If
                    Else
                        ' TryCast yields Nothing when the property value is not a string.
                        Return TryCast(sender.PropertyAccessor.GetProperty(PR_SMTP_ADDRESS), String)
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return mail.SenderEmailAddress
            End If
        Catch ex As Exception
            Dim sMsg As String

            sMsg = "Error occurred.  Reason: " & ex.Message
            CYSUtil.YSUtil_MsgBox(sMsg, vbOKOnly, "AttachmentSavePro.CRule.GetSenderSMTPAddress")

            Return String.Empty
        End Try

    End Function

End Class
End Namespace
