Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports AttachmentSavePro.AttachmentSaveProShared.AttachmentSaveExtended
Imports AttachmentSavePro.AttachmentSaveProShared.Mapi
Imports ElnetoShared
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.COMAddinUtils
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.CompilerServices
Imports ElnetoTimers

Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI


#Region "Save Url"

    Private Function ReplaceLinksWithAttachments(ByRef olItem As Object) As Boolean
        On Error GoTo ErrHandler

        Const procName As String = "ReplaceLinksWithAttachments"

        ' lineNum is only a breadcrumb: its values are not sequential and exist so the error
        ' message can report which step failed.
        Dim lineNum As Integer = 2

        Dim body As String = ""
        Dim url As String = ""
        Dim depth As Integer
        Dim htmlBody As String = ""

        Dim bodyFormat As String
        Dim objFormat As New CEditorFormat

        lineNum = 4

        Dim olAttachments As Object
        Dim olAttachment As Object
        Dim i As Integer

        ' The format string from CEditorFormat ("TEXT", "RTF" or "HTML") decides which body
        ' property is read and how links are erased below; any other value leaves body empty.
        bodyFormat = objFormat.GetEditorFormat(olItem)

        objFormat = Nothing

        WriteToLog(procName, "Starting (with format " & bodyFormat & ")")
        WriteToLog(procName, "Raw format " & olItem.BodyFormat.ToString & " (HTML=2)")

        lineNum = 6

        'Erase the links and files
        lineNum = 14
        olAttachments = olItem.Attachments

        lineNum = 16
        ' Counts down from Count to 1 because the Outlook collection is 1-based and deleting an
        ' attachment shifts the indexes after it; a forward loop would skip the attachment
        ' following each deleted one.
        For i = olAttachments.Count To 1 Step -1

            lineNum = 18
            olAttachment = olAttachments.item(i)

            lineNum = 200
            WriteToLog(procName, "attachment.Type: " & olAttachment.Type)

            Dim attachmentFileName As String

            lineNum = 206
            Dim displayName As String = olAttachment.DisplayName


            lineNum = 208
            ' For an OLE attachment in an RTF item, FileName is not read and the name is left
            ' empty, so only the DisplayName test below can match it.
            If olAttachment.Type = Outlook.OlAttachmentType.olOLE AndAlso _
            bodyFormat = "RTF" Then
                attachmentFileName = ""
            Else
                lineNum = 210
                attachmentFileName = olAttachment.FileName
            End If

            lineNum = 202
            WriteToLog(procName, "attachment.DisplayName: " & displayName)

            lineNum = 204
            WriteToLog(procName, "attachment.FileName: " & attachmentFileName)

            lineNum = 20
            ' Either marker is enough to delete the attachment: the retained-paperclip display
            ' name or the Paperclip.ico file name; Or evaluates both comparisons.
            If displayName = "Paperclip retained by Attachment Save" Or _
            attachmentFileName = "Paperclip.ico" Then
                WriteToLog(procName, "Before displaying, removing " & olAttachment.fileName)

                olAttachment.Delete()
            End If

            olAttachment = Nothing 'Release COM object

        Next i

        olAttachments = Nothing


        lineNum = 22
        'Attempt to save an unsaved item
        On Error Resume Next

        olItem.Save() ' this saves a draft email
        Err.Clear()

        On Error GoTo ErrHandler

        Select Case bodyFormat

            Case "TEXT"
                lineNum = 26
                body = olItem.Body


            Case "RTF"
                lineNum = 28
                body = olItem.Body


            Case "HTML"
                lineNum = 30
                body = olItem.HTMLBody
                htmlBody = olItem.HTMLBody
        End Select

        lineNum = 32
        depth = 1

        Dim rtnVal As Boolean

        ' Takes the first two characters of the Outlook version, so "9.0" gives "9.", "10.0" gives
        ' "10" and "16.0" gives "16"; later branches compare against exactly these two-character
        ' strings.
        Dim majorVersion As String = Left(m_olApp.Version, 2)
        Dim testCid As Boolean

        ' testCid is False only for a "9." version and True for every other version; it is passed
        ' through to CheckForLink.
        If majorVersion = "9." Then
            testCid = False
        Else
            testCid = True
        End If

        WriteToLog("Connect.SendItem", "WORKING WITH: " & body)

        ' body is not reread inside the loop, so CheckForLink always scans the snapshot taken
        ' before it. Each pass acts on the url left by the call, and the loop ends when
        ' CheckForLink returns False.
        While CheckForLink(body, depth, bodyFormat, url, testCid)
            lineNum = 34
            rtnVal = TestAttachmentLink(olItem, url)

            lineNum = 36
            ' The item is saved after TestAttachmentLink reports True and before the link text is
            ' erased.
            If rtnVal Then
                olItem.Save()
            End If

            If bodyFormat = "TEXT" Then
                WriteToLog(procName, "Erasing url text '" & url & "'")

                htmlBody = olItem.Body

                ' First removes the notice together with its line break, then any remaining copy
                ' without one, such as a notice at the very end of the body; vbTextCompare makes
                ' both matches case-insensitive.
                htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">" & vbCrLf, "", 1, -1, vbTextCompare)
                htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">", "", 1, -1, vbTextCompare)

                ' For a "10" version only, leading CrLf pairs left after the removal are trimmed:
                ' "\r\n\r\nHello" becomes "Hello" after two passes.
                If majorVersion = "10" Then
                    While Left(htmlBody, 2) = vbCrLf
                        htmlBody = Right(htmlBody, Len(htmlBody) - 2)
                    End While

                End If
                olItem.Body = htmlBody

                olItem.Save()

            ElseIf bodyFormat = "RTF" Then
                WriteToLog(procName, "Erasing url rtf '" & url & "'")
                ' A "9." version edits the plain Body text; other versions rewrite RTFBody through
                ' EraseString so the RTF formatting is kept.
                If majorVersion = "9." Then

                    htmlBody = olItem.Body

                    htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">" & vbCrLf, "", 1, -1, vbTextCompare)
                    htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">", "", 1, -1, vbTextCompare)

                    olItem.Body = htmlBody

                    olItem.Save()
                Else
                    htmlBody = olItem.RTFBody

                    htmlBody = EraseString(htmlBody, "RTF")

                    olItem.RTFBody = htmlBody
                    olItem.Save()
                End If

            Else
                If bodyFormat = "HTML" Then

                    ' htmlBody was read once before the loop, so each pass applies EraseString to
                    ' the already-edited string and writes the accumulated result back.
                    htmlBody = EraseString(htmlBody, "HTML")

                    olItem.HTMLBody = htmlBody
                    olItem.Save()
                End If
            End If

            lineNum = 38

        End While

        ReplaceLinksWithAttachments = True

        Exit Function
ErrHandler:

        YSUtil_MsgBox("Error occurred at line " & lineNum & ".  Reason: " & Err.Description, vbOK, "AttachmentSavePro." & procName)

    End Function

    'Erases links by calling EraseString
    '*********************************************************
    Private Function JustEraseLinks(ByVal olItem As Object) As Boolean
        ' Unlike ReplaceLinksWithAttachments, leaves the attachments alone and does not call
        ' TestAttachmentLink. It only removes link notices and, for RTF, turns the paperclip
        ' placeholder text back into the linked file name.
        On Error GoTo ErrHandler

        Const procName As String = "JustEraseLinks"

        Dim lineNum As Integer = 2

        Dim body As String = ""
        Dim url As String = ""
        Dim depth As Integer
        Dim htmlBody As String = ""
        Dim objFormat As New CEditorFormat
        Dim bodyFormat As String

        lineNum = 4

        bodyFormat = objFormat.GetEditorFormat(olItem)

        objFormat = Nothing
        WriteToLog(procName, "Starting (with format & " & bodyFormat & "): " & Len(olItem.body))
        lineNum = 6

        'Erase the links and files

        'Attempt to save an unsaved item
        On Error Resume Next

        olItem.Save() ' this saves a draft email
        Err.Clear()

        On Error GoTo ErrHandler

        Select Case bodyFormat
            Case "TEXT"
                lineNum = 26
                body = olItem.body


            Case "RTF"
                lineNum = 28
                body = olItem.body

            Case "HTML"
                lineNum = 30
                body = olItem.HTMLBody
                htmlBody = olItem.HTMLBody
        End Select

        lineNum = 8

        depth = 1

        Dim isItemModified As Boolean = False

        Dim majorVersion As String = Left(m_olApp.Version, 2)
        Dim testCid As Boolean
        ' Here testCid is True only for a "10" version, whereas in ReplaceLinksWithAttachments
        ' only "9." gives False.
        If majorVersion = "10" Then
            testCid = True
        Else
            testCid = False
        End If
        While CheckForLink(body, depth, bodyFormat, url, testCid)
            ' StripPath reduces the link to a file name, which is used in the log and as the
            ' replacement text for the paperclip placeholder.
            Dim justFileName As String = StripPath(url)

            WriteToLog(procName, "Replacing links of " & justFileName)
            If bodyFormat = "TEXT" Then

                'Just edit line in text or html body
                htmlBody = olItem.body
                ' Only the form without a trailing line break is removed here, and the match is
                ' case-sensitive (vbBinaryCompare).
                htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">", "", 1, -1, vbBinaryCompare)

                If majorVersion = "10" Then
                    While Left(htmlBody, 2) = vbCrLf
                        htmlBody = Right(htmlBody, Len(htmlBody) - 2)
                    End While

                End If
                olItem.body = htmlBody
                olItem.Save()
            ElseIf bodyFormat = "RTF" Then
                'Edit line in html body
                'Replace indicated file with fileName in Attachment Save comment

                If majorVersion = "9." Then
                    htmlBody = olItem.body

                    ' The placeholder "<< File: Paperclip retained by Attachment Save Pro >>"
                    ' becomes, for example, "<< File: report.pdf >>" when url ends in report.pdf.
                    htmlBody = Replace(htmlBody, "<< File: Paperclip retained by Attachment Save Pro >>", "<< File: " & justFileName & " >>", 1, -1, vbBinaryCompare)
                    htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">" & vbCrLf, "", 1, -1, vbTextCompare)
                    htmlBody = Replace(htmlBody, "Attachment saved to <file:///" & url & ">", "", 1, -1, vbTextCompare)

                    olItem.body = htmlBody

                    olItem.Save()
                Else
                    htmlBody = olItem.RTFBody

                    htmlBody = EraseString(htmlBody, "RTF")

                    ' The placeholder replacement runs after EraseString, on the RTF source text,
                    ' and matches only where the placeholder appears there literally.
                    htmlBody = Replace(htmlBody, "<< File: Paperclip retained by Attachment Save Pro >>", "<< File: " & justFileName & " >>", 1, -1, vbBinaryCompare)

                    olItem.RTFBody = htmlBody
                    olItem.Save()
                End If

            Else
                If bodyFormat = "HTML" Then

                    htmlBody = EraseString(htmlBody, "HTML")

                    ' HTML changes are only flagged here and saved once after the loop, unlike the
                    ' text and RTF branches, which save once per link.
                    olItem.HTMLBody = htmlBody
                    isItemModified = True
                End If
            End If
            lineNum = 38

        End While

        If isItemModified Then
            WriteToLog(procName, "Saving email without links")
            olItem.Save()
        End If

        JustEraseLinks = True

        Exit Function
ErrHandler:

        YSUtil_MsgBox("Error occurred at line " & lineNum & ".  Reason: " & Err.Description, vbOK, "AttachmentSavePro." & procName)

    End Function

#End Region


    '*********************************************************

    ''' <summary>
    ''' Offers to delete the saved attachment files linked from an item added to the Deleted Items folder.
    ''' </summary>
    ''' <param name="item">The item added to the folder.</param>
    Private Function HandleDeletedItemsFolderAdd(ByVal item As Object) As Boolean
        ' For a mail item added to Deleted Items, scans the body for saved-file links and handles
        ' each linked file that exists on disk. For each such file it either prompts or applies a
        ' stored choice before passing the file to YSUtil_DeleteToRecycleBin. Yes/No-to-all
        ' answers are kept in m_yesToAllWanted, m_noToAllWanted, m_resetCount and m_resetNeeded,
        ' so they carry across the items of one multi-item deletion.
        On Error GoTo ErrHandler

        Dim lineNum As Integer

        Const procedureName As String = "HandleDeletedItemsFolderAdd"
        Dim bodyFormat As String
        Dim body As String = ""
        Dim fileName As String = ""
        Dim depth As Integer
        Dim objMailItem As Object

        'Do not execute this process while deletion is temporarily disabled
        If CBool(GetSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", CStr(False))) Then
            SaveSetting(YSUtil_GetAppTitle(), YSUtil_GetAppTitle(), "YPTemporarilyDisabled", CStr(False))
            WriteToLog("Connect.DeletedItems_ItemAdd", "Delete action is temporarily disabled")
            Exit Function
        End If

        LoadSettings()

        depth = 1

        ' Only MailItem objects are processed; other item types exit before any file is touched.
        If OutlookTypeName(item) <> "MailItem" Then
            Exit Function
        End If

        WriteToLog("Connect.DeletedItems_ItemAdd", "Deleting Item...")

        lineNum = 0

        Dim objFormat As New CEditorFormat
        bodyFormat = objFormat.GetEditorFormat(item)

        objFormat = Nothing


        ' The body is read through an SSOutlook.SSSafeMailItem wrapper created by its COM ProgID;
        ' if CreateObject fails, control lands in ErrHandler.
        objMailItem = CreateObject("SSOutlook.SSSafeMailItem")
        objMailItem.item = item

        lineNum = 2

        Select Case bodyFormat
            Case "TEXT"
                lineNum = 4
                body = objMailItem.body


            Case "RTF"
                lineNum = 6
                body = objMailItem.body


            Case "HTML"
                lineNum = 8
                body = objMailItem.HTMLBody


        End Select

        lineNum = 10

        WriteToLog("Connect.DeletedItems_ItemAdd", "Item: " & bodyFormat)

        Dim itemOK As Boolean = False



        lineNum = 11

        'DO DELETION HERE
        Dim objExplorer As Outlook.Explorer = m_olApp.ActiveExplorer()

        ' With no active explorer, no link is scanned and no file is deleted.
        If Not objExplorer Is Nothing Then

            Dim dontAsk As Boolean = False
            ' At the start of a batch (m_resetNeeded True), and when the current folder is not
            ' named "Personal Folders", the selection count is stored, prompting is switched on
            ' and earlier to-all answers are cleared. When this branch does not run, dontAsk stays
            ' False, so files are deleted only while Yes to All is in effect.
            If m_resetNeeded Then
                lineNum = 12

                Dim f As Outlook.Folder = objExplorer.CurrentFolder
                If f.Name <> "Personal Folders" Then
                    lineNum = 13

                    Dim resetSelection As Outlook.Selection = objExplorer.Selection
                    m_resetCount = resetSelection.Count


                    dontAsk = True
                    m_yesToAllWanted = False
                    m_noToAllWanted = False


                    resetSelection = Nothing
                End If
                f = Nothing

            End If


            lineNum = 14

            ' itemOK is always False here and is passed as CheckForLink's testCid argument;
            ' fileName holds the linked path after each call.
            While CheckForLink(body, depth, bodyFormat, fileName, itemOK)
                Dim deleteIsOK As Boolean = False
                lineNum = 16
                Dim fileFound As Boolean = My.Computer.FileSystem.FileExists(fileName)
                lineNum = 18
                If fileFound Then

                    If dontAsk Then
                        lineNum = 20

                        ' A stored PredefinedDeleteOption other than "0" is used as the answer
                        ' without showing the prompt; "0", which is also the default, shows
                        ' frmYesNoPrompt and takes its Response.
                        Dim response As Integer = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "PredefinedDeleteOption", "0")

                        If response = 0 Then
                            'Ask for the deletion
                            Dim frmD As New frmYesNoPrompt
                            frmD.LangStrings = m_langStrings
                            frmD.FileToBeDeletedPath = fileName

                            frmD.ShowDialog()
                            response = frmD.Response
                        End If
                        ' Response 3 deletes this file only. Response 4 deletes it, sets Yes to
                        ' All and turns prompting off, so later files rely on m_yesToAllWanted.
                        ' Response 2 sets No to All and turns prompting off. Any other value
                        ' deletes nothing, and the next file is asked about again.
                        If response = 3 Then
                            deleteIsOK = True
                        End If

                        If response = 4 Then
                            deleteIsOK = True
                            m_yesToAllWanted = True

                            dontAsk = False
                        End If

                        If response = 2 Then
                            deleteIsOK = False
                            m_noToAllWanted = True
                            dontAsk = False
                        End If


                    End If
                    lineNum = 22
                    If deleteIsOK Or m_yesToAllWanted Then
                        WriteToLog("Connect.DeletedItems_ItemAdd", "Calling FileExists: " & fileName)

                        If fileFound Then
                            WriteToLog("Connect.DeletedItems_ItemAdd", "File: " & fileName & " was found and is being deleted.")

                            YSUtil_DeleteToRecycleBin(fileName)
                        Else
                            WriteToLog("Connect.DeletedItems_ItemAdd", "FileExists returned not found: '" & My.Computer.FileSystem.FileExists(fileName) & "'")
                        End If

                    End If
                Else
                    WriteToLog("Connect.DeletedItems_ItemAdd", "FileExists returned not found: '" & My.Computer.FileSystem.FileExists(fileName) & "'")
                End If
            End While

        End If

        lineNum = 24

        ' Once a to-all answer is active, each processed item counts m_resetCount down. With 3
        ' selected items the count goes 2, 1, 0, and only at 0 is m_resetNeeded set True, so the
        ' next batch reads a new selection. Without a to-all answer, m_resetNeeded keeps its
        ' value.
        If m_yesToAllWanted Or m_noToAllWanted Then
            m_resetCount = m_resetCount - 1
            If m_resetCount <= 0 Then
                m_resetNeeded = True
            Else
                m_resetNeeded = False
            End If
        End If

        WriteToLog("Connect.DeletedItems_ItemAdd", "Deleting Item Finished")

        objMailItem = Nothing

        Exit Function

ErrHandler:

        ' The description is captured once so the message box and the log receive the same text.
        Dim reason As String = Err.Description
        YSUtil_MsgBox("Error occurred at line " & lineNum & ".  Reason: " & reason, vbOKOnly, "AttachmentSavePro." & procedureName)
        WriteToLog(procedureName, "Error occurred at line " & lineNum & ".  Reason: " & reason)

    End Function


End Class
