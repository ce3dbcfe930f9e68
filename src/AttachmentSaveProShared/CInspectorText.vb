' Writes text into an Outlook item's body through the Word document that the item's inspector
' exposes. The text can go at the selection, at the very start, just before the final paragraph
' mark, or ahead of the first quoted-reply header. The MailItem overloads open the item's
' inspector and save the item after editing, while the Inspector overloads only edit.
' InsertTextAtEnd and InsertTextBeforeNextEmailHeader also close the inspector with save, so that
' inspector cannot be reused after them. Every method traps its own errors and shows a message box
' with a progress marker rather than throwing.
Imports Microsoft.Office.Interop
Imports System.Windows.Forms

Namespace AttachmentSaveProShared
Partial Public Class CInspectorText


    ''' <summary>
    ''' Opens the item's inspector and lets the Inspector overload do the insertion and report its
    ''' own errors. It then saves the item even when that overload returned False, and its result is
    ''' whatever that overload returned.
    ''' </summary>
    Public Function InsertTextAtCurrentPosition(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim insp As Outlook.Inspector
        Dim lngLineNum As Long

        lngLineNum = 2
        insp = olMailItem.GetInspector()
        lngLineNum = 2
        ' Because insp is typed as Inspector, this call binds to the Inspector overload rather
        ' than recursing into this one.
        InsertTextAtCurrentPosition = InsertTextAtCurrentPosition(insp, textToInsert)
        olMailItem.Save()

        insp = Nothing
        Exit Function
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "CInspectorText.InsertTextAtCurrentPosition(mailitem)")
    End Function

    ''' <summary>
    ''' Puts the text in place of the editor's current selection, which is the insertion point when
    ''' nothing is selected.
    ''' </summary>
    Public Function InsertTextAtCurrentPosition(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim wDoc As Word.Document
        Dim lngLineNum As Long

        lngLineNum = 2
        ' WordEditor exposes the body as a Word document; when it cannot be obtained, the handler
        ' reports it and the function returns False.
        wDoc = insp.WordEditor
        lngLineNum = 4
        ' Nothing is saved here; the MailItem overload saves the item after this returns.
        wDoc.Application.Selection.Range.Text = textToInsert
        InsertTextAtCurrentPosition = True

        wDoc = Nothing
        Exit Function
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "CInspectorText.InsertTextAtCurrentPosition(inspector)")
    End Function

    ''' <summary>
    ''' Puts the text ahead of everything else in the open inspector's body.
    ''' </summary>
    Public Function InsertTextAtStart(ByRef insp As Outlook.Inspector, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim wDoc As Word.Document
        Dim textRange As Word.Range
        Dim lngLineNum As Long

        lngLineNum = 2
        wDoc = insp.WordEditor
        ' Range(0, 0) is an empty range at position zero, so setting its Text inserts before the
        ' first character without replacing any. Unlike the MailItem overload, the item is not
        ' saved.
        textRange = wDoc.Range(0, 0)
        textRange.Text = textToInsert
        lngLineNum = 9
        textRange = Nothing
        wDoc = Nothing
        Return True

PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "CInspectorText.InsertTextAtStart")
    End Function

    ''' <summary>
    ''' Does the same insertion as the Inspector overload, directly rather than by delegating, and
    ''' then saves the item so the new text persists.
    ''' </summary>
    Public Function InsertTextAtStart(ByRef olMailItem As Outlook.MailItem, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim insp As Outlook.Inspector
        Dim wDoc As Word.Document
        Dim textRange As Word.Range
        Dim lngLineNum As Integer

        lngLineNum = 2
        insp = olMailItem.GetInspector
        lngLineNum = 4
        wDoc = insp.WordEditor
        lngLineNum = 4
        With wDoc
            textRange = .Range(0, 0)
        End With
        lngLineNum = 6
        'Move the selection point to the start of the document:
        lngLineNum = 7
        textRange.Text = textToInsert
        olMailItem.Save()
        InsertTextAtStart = True

        insp = Nothing
        Exit Function
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "CInspectorText.InsertTextAtEnd(MailItem)")
    End Function
    ''' <summary>
    ''' Takes the item as Object, so GetInspector is late-bound and any item whose inspector has a
    ''' Word editor will do. It inserts just before the document's final paragraph mark, rewrites
    ''' the clipboard, and closes the inspector with save. It returns True only when all of that
    ''' finishes.
    ''' </summary>
    Public Function InsertTextAtEnd(ByRef olMailItem As Object, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim lngLineNum As Integer
        Dim insp As Outlook.Inspector
        Dim wDoc As Word.Document
        Dim oNewRange As Word.Range
        Dim strCallLocation As String

        Dim strMessage As String

        lngLineNum = 2
        insp = olMailItem.GetInspector
        wDoc = insp.WordEditor
        lngLineNum = 3

        oNewRange = wDoc.Content
        ' Content normally spans the whole body; this branch is a fallback that reaches the same
        ' spot through the selection instead.
        If (oNewRange Is Nothing) Then
            strCallLocation = "InsertTextAtEnd"
            strMessage = "Warning: WordDoc.Content is nothing!"
            GlobalShared.WriteToLog(strCallLocation, strMessage)
            lngLineNum = 5

            ' Selecting the last character and collapsing the selection to its start, Word's
            ' default direction, leaves an insertion point just before the final paragraph mark.
            wDoc.Characters.Last.Select()
            lngLineNum = 7

            wDoc.Application.Selection.Collapse()
            lngLineNum = 9
            oNewRange = wDoc.Application.Selection.Range
            If (oNewRange Is Nothing) Then
                strMessage = "Warning: Range not found!"
                GlobalShared.WriteToLog(strCallLocation, strMessage)
            End If
        Else
            Dim txtLen As Object = oNewRange.End
            strCallLocation = "InsertTextAtEnd"
            strMessage = "TextLen: " & CInt(txtLen)
            GlobalShared.WriteToLog(strCallLocation, strMessage)
            lngLineNum = 6
            ' Every Word document ends with a paragraph mark, so End - 1 is the position just
            ' before it. For example, a body of "Hi" plus its mark has End = 3, which gives 2, so
            ' the text lands right after "Hi".
            txtLen = wDoc.Content.End - 1
            lngLineNum = 7
            oNewRange = wDoc.Range(txtLen, txtLen)
            If (oNewRange Is Nothing) Then
                strMessage = "Warning: Range not found"
                GlobalShared.WriteToLog(strCallLocation, strMessage)
            End If
            lngLineNum = 8
            ' Selecting the empty range puts the caret at the insertion point, as the fallback
            ' branch does through the selection.
            oNewRange.Select()
        End If
        ' Setting Text on an empty range inserts without overwriting anything.
        oNewRange.Text = textToInsert
        'Save the state of the clipboard
        lngLineNum = 10
        Dim blnSave As Boolean = False
        Dim strSave As String = ""
        Dim _ClipFormat As String = DataFormats.UnicodeText
        ' Formats are tried in this fixed order and only the first one present is kept. For
        ' example, when both HTML and plain text are on the clipboard, only the HTML is read back.
        If Clipboard.ContainsData(DataFormats.Html) Then
            _ClipFormat = DataFormats.Html
            blnSave = True
        Else
            If Clipboard.ContainsData(DataFormats.Rtf) Then
                _ClipFormat = DataFormats.Rtf
                blnSave = True
            Else
                If Clipboard.ContainsData(DataFormats.StringFormat) Then
                    _ClipFormat = DataFormats.StringFormat
                    blnSave = True
                Else
                    If Clipboard.ContainsData(DataFormats.Text) Then
                        _ClipFormat = DataFormats.Text
                        blnSave = True
                    Else
                        If Clipboard.ContainsData(DataFormats.UnicodeText) Then
                            _ClipFormat = DataFormats.UnicodeText
                            blnSave = True
                        Else
                            If Clipboard.ContainsData(DataFormats.OemText) Then
                                _ClipFormat = DataFormats.OemText
                                blnSave = True
                            End If
                        End If
                    End If
                End If
            End If

        End If

        If blnSave Then
            lngLineNum = 1000
            ' The data is read as a string through CStr, so a missing value becomes an empty
            ' string.
            strSave = CStr(Clipboard.GetData(_ClipFormat))
        End If
        Clipboard.Clear()

        ' After Clear, the clipboard holds just the one saved format; if nothing was saved or the
        ' saved string is empty, it stays cleared.
        If Not (strSave = "") Then
            Clipboard.SetData(_ClipFormat, strSave)
        End If
        ' Closing with olSave writes the edit to the item and closes the window, so insp cannot be
        ' used by callers afterwards; InsertTextBeforeNextEmailHeader relies on this when it falls
        ' back here.
        insp.Close(Outlook.OlInspectorClose.olSave)

        insp = Nothing
        wDoc = Nothing
        Return True

PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "InsertTextAtEnd")
    End Function

    'updated 11-12-2018 to insert the text after the last text string from the email, before the last header was inserted.
    Public Function InsertTextBeforeNextEmailHeader(ByRef olMailItem As Object, ByVal textToInsert As String) As Boolean
        On Error GoTo PROC_ERR

        Dim lngLineNum As Integer
        Dim insp As Outlook.Inspector
        Dim wDoc As Word.Document
        Dim oNewRange As Word.Range
        Dim strText As String
        Dim foundLocation As Boolean
        Dim i As Integer
        Dim parIndex As Integer
        lngLineNum = 2
        insp = olMailItem.GetInspector
        wDoc = insp.WordEditor
        lngLineNum = 4


        ' Scans paragraphs from the top and acts only on the first one starting with "From:" or
        ' "-----Original Message". The match is case-sensitive and exactly one insertion is made.
        foundLocation = False
        ' The loop bound is read once on entry; the paragraphs added below do not matter because
        ' the loop exits straight after inserting.
        For i = 1 To wDoc.Paragraphs.Count
            oNewRange = wDoc.Paragraphs(i).Range
            strText = oNewRange.Text
            If strText.StartsWith("From:") Or strText.StartsWith("-----Original Message") Then
                ' The paragraph two before the header is the anchor. With the header at paragraph
                ' 5, the text goes after paragraph 3, followed by a blank line.
                If i >= 3 Then
                    parIndex = i - 2
                    oNewRange = wDoc.Paragraphs(parIndex).Range
                    oNewRange.InsertParagraphAfter()
                    oNewRange.InsertParagraphAfter()
                    ' The range has grown over the new paragraphs, so the first new one is fetched
                    ' to take the text and the anchor keeps its own.
                    oNewRange = wDoc.Paragraphs(parIndex + 1).Range
                    ' Assigning Text to a whole paragraph range also replaces its paragraph mark,
                    ' so InsertParagraphAfter restores the break. The second new paragraph stays
                    ' blank, giving anchor, text, blank line, then the paragraph that followed the
                    ' anchor.
                    oNewRange.Text = textToInsert
                    oNewRange.InsertParagraphAfter()
                Else
                    ' With the header in paragraph 1 or 2 there is no anchor two back. The text
                    ' therefore goes at the very top of the body, followed by a blank line, ahead
                    ' of everything already there.
                    parIndex = 1
                    oNewRange = wDoc.Paragraphs(parIndex).Range
                    oNewRange.InsertParagraphBefore()
                    oNewRange.InsertParagraphBefore()
                    oNewRange = Nothing
                    ' After the two inserts, paragraph 1 is the first new empty paragraph; its
                    ' mark is replaced by the text and restored by InsertParagraphAfter.
                    oNewRange = wDoc.Paragraphs(1).Range
                    oNewRange.Text = textToInsert
                    oNewRange.InsertParagraphAfter()
                End If
                foundLocation = True
                oNewRange = Nothing
                Exit For
            End If
            oNewRange = Nothing
        Next
        If Not foundLocation Then
            ' With no header found, the text goes before the final paragraph mark through
            ' InsertTextAtEnd, and that call's result is returned.
            InsertTextBeforeNextEmailHeader = InsertTextAtEnd(olMailItem, textToInsert)
        Else
            InsertTextBeforeNextEmailHeader = True
        End If

        ' The inspector is closed with save, so the edit persists without the user saving;
        ' InsertTextAtEnd has closed it already when no header was found.
        If foundLocation Then insp.Close(Outlook.OlInspectorClose.olSave)
        insp = Nothing
        wDoc = Nothing
        Exit Function

PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "CInspectorText.InsertTextBeforeNextEmailHeader")
    End Function

End Class
End Namespace
