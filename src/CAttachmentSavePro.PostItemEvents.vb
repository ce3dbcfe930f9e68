' Tracks saving and closing for ten mail items and ten post items held in the class's WithEvents
' fields, and routes forward and reply actions on post items to a shared decision routine. Each
' Write handler records the item on one of two string lists: on m_userSavedList under its EntryID
' once it has one, otherwise on m_pendingList under its own field name. Each list skips duplicates
' through its matching IsOn check. Close handlers get a result code from CloseItem, drop the field
' unless the code is 1, force a garbage collection with finalizers, and let the close proceed only
' for code 0. Forward, Reply and ReplyAll handlers make ProcessClick's answer their Cancel value,
' and Send handlers only drop their field.
Imports ElnetoShared.CYSUtil
Imports ElnetoInterfaceEngine.CModuleAPI

Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Records an unsaved item under its field name. It returns True on every path, including the
    ''' error path, because the result is assigned before anything that can fail. The argument is
    ''' passed ByRef but is never changed here.
    ''' </summary>
    Public Function AddToPendingList(ByRef itemName As String) As Boolean
        On Error GoTo Err1

        AddToPendingList = True

        ' if not already on the list
        If Not IsOnPendingList(itemName) Then
            ' The scan above filters duplicates, so repeated Write events for the same unsaved
            ' slot add nothing. If m_pendingList is Nothing, this Add raises and control jumps to
            ' Err1.
            m_pendingList.Add(itemName)
        End If

Exit Function

Err1:
        ' Failures are only reported in a message box. The caller still gets True and carries on.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSavePro.AddToPendingList")
    End Function


    ' Check to see if item is on list of
    ' known saved items.  The list is
    ' built when the user saves the item.
    Public Function IsOnPendingList(ByRef itemName As String) As Boolean
        On Error GoTo Err1
        Dim i As Integer

        ' Set before the check so that a Nothing list, an empty list and any error caught by Err1
        ' all report the name as absent.
        IsOnPendingList = False

        ' if there is anything on the list
        If Not (m_pendingList Is Nothing) Then
            ' With an empty list the range is 0 To -1, so the loop body never runs and the answer
            ' stays False.
            For i = 0 To m_pendingList.Count - 1
                ' Matching is plain string equality with the = operator, so case sensitivity
                ' follows the Option Compare setting. For example, "m_olMailItem3" does not match
                ' "m_olMailItem30".
                If itemName = m_pendingList.Item(i) Then
                    IsOnPendingList = True
                    ' Leaves at the first match. Each name is stored at most once, so scanning
                    ' further could not change the answer.
                    Exit Function
                End If
            Next
        End If

Exit Function

Err1:
        ' The error path leaves the False assigned above, so the item is treated as not pending.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSavePro.IsOnPendingList")
    End Function

    '-----------------------
    ' Frame Event Methods
    '-----------------------


    Public Function AddToUserSavedList(ByRef itemEntryId As String) As Boolean
        ' if not already on the list then add it
        If Not IsOnUserSavedList(itemEntryId) Then
            ' Keys here are EntryID strings, which are separate from the field names kept on the
            ' pending list. Nothing in this file removes entries, so an item first recorded as
            ' pending can also appear here once it has an EntryID. This method has no error
            ' handler, so an exception from Add reaches the Write handler that called it.
            m_userSavedList.Add(itemEntryId)
        End If
    End Function

    ''' <summary>
    ''' Linear search of m_userSavedList for an exact EntryID match. Returns True on the first hit
    ''' and False otherwise.
    ''' </summary>
    Public Function IsOnUserSavedList(ByRef itemEntryId As String) As Boolean

        On Error GoTo Err1
        Dim i As Integer

        ' Assigned before the loop so that if m_userSavedList is Nothing, the error raised by
        ' Count lands in Err1 with the answer still False.
        IsOnUserSavedList = False

        For i = 0 To m_userSavedList.Count - 1
            ' Same equality rules as IsOnPendingList. EntryIDs are compared as whole strings, with
            ' no trimming or normalising.
            If (itemEntryId = m_userSavedList.Item(i)) Then
                IsOnUserSavedList = True
                Exit Function
            End If
        Next

Exit Function

Err1:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSavePro.IsOnUserSavedList")
    End Function

    ''' <summary>
    ''' Supplies the result code that every Close handler acts on. 0 means clear the field and let
    ''' the close proceed. 1 means keep the field and cancel the close. Any other value clears the
    ''' field but still cancels. As shown, the body only assigns 0, so callers take the first
    ''' branch.
    ''' </summary>
    Private Function CloseItem(ByRef olItem As Object) As Integer
        On Error GoTo Err1

        ' The code is set before anything else, so the error path also returns 0.
        CloseItem = 0

        Exit Function

Err1:
        Dim lineNum As Int32
        YSUtil_MsgBox("Error occurred at line " & lineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.CloseItem")
    End Function

    '-----------------------------------
    ' DisplayEvent
    ' MailItem Write
    ' ==========================
    ' If item was saved by user, EntryID will not be "" so add it to
    ' list of saved items.  Otherwise, add it to pending list.
    Private Sub m_olMailItem1_Write(ByRef Cancel As Boolean) Handles m_olMailItem1.Write
        ' Write is raised while the item is being saved. The EntryID test separates an item that
        ' already has a store identity from one that does not.
        Dim itemName As String

        ' Worked case: for a new draft in slot 1 the EntryID is "", so "m_olMailItem1" goes on the
        ' pending list. Once the item carries an EntryID, that value goes on the user-saved list
        ' instead.
        If (m_olMailItem1.EntryID <> "") Then
            itemName = m_olMailItem1.EntryID
            AddToUserSavedList(itemName)
        Else
            ' The literal must match this slot's field name. If two slots used the same text,
            ' their pending entries would merge into one.
            itemName = "m_olMailItem1"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem2_Write(ByRef Cancel As Boolean) Handles m_olMailItem2.Write
        Dim itemName As String

        ' Cancel is left untouched here and in every Write handler, so recording the save never
        ' stops it.
        If (m_olMailItem2.EntryID <> "") Then
            itemName = m_olMailItem2.EntryID
            AddToUserSavedList(itemName)
        Else
            ' Pending entries are keyed by slot and not by item. An item later placed in this slot
            ' is therefore already seen as pending if "m_olMailItem2" was recorded earlier.
            itemName = "m_olMailItem2"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem3_Write(ByRef Cancel As Boolean) Handles m_olMailItem3.Write
        Dim itemName As String

        ' Reading EntryID needs the field to hold an object. The field is only cleared in the
        ' Close handler, after which this handler no longer fires.
        If (m_olMailItem3.EntryID <> "") Then
            itemName = m_olMailItem3.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem3"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem4_Write(ByRef Cancel As Boolean) Handles m_olMailItem4.Write
        Dim itemName As String

        ' Same rule as slot 1: a non-empty EntryID goes to m_userSavedList, an empty one puts the
        ' slot name on m_pendingList.
        If (m_olMailItem4.EntryID <> "") Then
            itemName = m_olMailItem4.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem4"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem5_Write(ByRef Cancel As Boolean) Handles m_olMailItem5.Write
        Dim itemName As String

        If (m_olMailItem5.EntryID <> "") Then
            itemName = m_olMailItem5.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem5"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem6_Write(ByRef Cancel As Boolean) Handles m_olMailItem6.Write
        Dim itemName As String

        If (m_olMailItem6.EntryID <> "") Then
            itemName = m_olMailItem6.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem6"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem7_Write(ByRef Cancel As Boolean) Handles m_olMailItem7.Write
        Dim itemName As String

        If (m_olMailItem7.EntryID <> "") Then
            itemName = m_olMailItem7.EntryID
            AddToUserSavedList(itemName)
        Else
            ' Because the duplicate check runs first, saving the same unsaved draft several times
            ' still leaves exactly one "m_olMailItem7" entry.
            itemName = "m_olMailItem7"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem8_Write(ByRef Cancel As Boolean) Handles m_olMailItem8.Write
        Dim itemName As String

        If (m_olMailItem8.EntryID <> "") Then
            itemName = m_olMailItem8.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem8"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem9_Write(ByRef Cancel As Boolean) Handles m_olMailItem9.Write
        Dim itemName As String

        If (m_olMailItem9.EntryID <> "") Then
            itemName = m_olMailItem9.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem9"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olMailItem10_Write(ByRef Cancel As Boolean) Handles m_olMailItem10.Write
        Dim itemName As String

        If (m_olMailItem10.EntryID <> "") Then
            itemName = m_olMailItem10.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olMailItem10"
            ' For slot 10, the pending name is "m_olMailItem10". Exact equality keeps it distinct
            ' from "m_olMailItem1".
            AddToPendingList(itemName)
        End If
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' MailItem Close
    ' ==========================
    Private Sub m_olMailItem1_Close(ByRef Cancel As Boolean) Handles m_olMailItem1.Close

        Dim result As Integer

        ' Cancel starts True, so the close stays cancelled unless the code below clears it. Only a
        ' result of 0 turns it back to False.
        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem1)

        ' if no action was taken
        If result <> 1 Then
            ' Assigning Nothing to a WithEvents field also unhooks the Handles bindings from the
            ' old object. No further Write or Close events from this item reach the class.
            m_olMailItem1 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        ' The finalizers of what was collected run before the close goes on.
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            ' Worked case: CloseItem returns 0, so the field was cleared above and Cancel ends
            ' False, letting the item close. A result of 1 would instead keep both the field and
            ' Cancel = True.
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem2_Close(ByRef Cancel As Boolean) Handles m_olMailItem2.Close

        Dim result As Integer

        ' The early Cancel = True applies while CloseItem runs. The final value is set again at
        ' the end of the handler.
        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem2)

        ' if no action was taken
        If result <> 1 Then
            ' Cleared before the collection below. If the field still held the item, it would keep
            ' the wrapper reachable and GC.Collect could not reclaim it.
            m_olMailItem2 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        ' Dropping the last managed reference does not release the COM object right away.
        ' Collecting and then waiting for finalizers lets the runtime callable wrapper release it
        ' before the close continues.
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem3_Close(ByRef Cancel As Boolean) Handles m_olMailItem3.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem3)

        ' if no action was taken
        If result <> 1 Then
            ' Values other than 1, including unexpected codes such as 2, take this branch and drop
            ' the reference.
            m_olMailItem3 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            ' For result 0, the close goes ahead with the reference already released.
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem4_Close(ByRef Cancel As Boolean) Handles m_olMailItem4.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem4)

        ' if no action was taken
        If result <> 1 Then
            ' The test is "<> 1" here but "= 0" when setting Cancel. Any code other than 0 and 1
            ' therefore both clears the field and cancels the close.
            m_olMailItem4 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem5_Close(ByRef Cancel As Boolean) Handles m_olMailItem5.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem5)

        ' if no action was taken
        If result <> 1 Then
            m_olMailItem5 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        ' A full blocking collection runs on every close, even when the field was kept because the
        ' result was 1.
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem6_Close(ByRef Cancel As Boolean) Handles m_olMailItem6.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem6)

        ' if no action was taken
        If result <> 1 Then
            m_olMailItem6 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            ' Cancel is written on both branches, so the initial True only matters if the handler
            ' stops partway.
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem7_Close(ByRef Cancel As Boolean) Handles m_olMailItem7.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem7)

        ' if no action was taken
        If result <> 1 Then
            m_olMailItem7 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem8_Close(ByRef Cancel As Boolean) Handles m_olMailItem8.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem8)

        ' if no action was taken
        If result <> 1 Then
            ' Same sequence as the other Close handlers: cancel, get the code, maybe clear,
            ' collect, then decide.
            m_olMailItem8 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem9_Close(ByRef Cancel As Boolean) Handles m_olMailItem9.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem9)

        ' if no action was taken
        If result <> 1 Then
            m_olMailItem9 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olMailItem10_Close(ByRef Cancel As Boolean) Handles m_olMailItem10.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olMailItem10)

        ' if no action was taken
        If result <> 1 Then
            m_olMailItem10 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        ' Finalizers run on their own thread. This call blocks the event handler until that queue
        ' is empty.
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem Forward
    ' ==========================
    Private Sub m_olPostItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.Forward
        ' ProcessClick's Boolean becomes Cancel, so True blocks the forward and False lets it
        ' proceed. The Forward argument is not examined.
        Cancel = ProcessClick("PostItem", 1, "Forward")
    End Sub

    Private Sub m_olPostItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.Forward
        ' The second argument is this slot's number. Slots 1 to 9 pass their literal index.
        Cancel = ProcessClick("PostItem", 2, "Forward")
    End Sub

    Private Sub m_olPostItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.Forward
        Cancel = ProcessClick("PostItem", 3, "Forward")
    End Sub

    Private Sub m_olPostItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.Forward
        Cancel = ProcessClick("PostItem", 4, "Forward")
    End Sub

    Private Sub m_olPostItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.Forward
        Cancel = ProcessClick("PostItem", 5, "Forward")
    End Sub

    Private Sub m_olPostItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.Forward
        Cancel = ProcessClick("PostItem", 6, "Forward")
    End Sub

    Private Sub m_olPostItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.Forward
        Cancel = ProcessClick("PostItem", 7, "Forward")
    End Sub

    Private Sub m_olPostItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.Forward
        Cancel = ProcessClick("PostItem", 8, "Forward")
    End Sub

    Private Sub m_olPostItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.Forward
        Cancel = ProcessClick("PostItem", 9, "Forward")
    End Sub

    Private Sub m_olPostItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.Forward
        ' Slot 10 passes the value of m_demoLimit instead of the literal 10, so ProcessClick
        ' receives whatever that field holds at the time.
        Cancel = ProcessClick("PostItem", m_demoLimit, "Forward")
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem Reply
    ' ==========================
    Private Sub m_olPostItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.Reply
        ' Reply uses the same decision path as Forward but with the action label "Reply". The
        ' Response item is not used.
        Cancel = ProcessClick("PostItem", 1, "Reply")
    End Sub

    Private Sub m_olPostItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.Reply
        Cancel = ProcessClick("PostItem", 2, "Reply")
    End Sub

    Private Sub m_olPostItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.Reply
        Cancel = ProcessClick("PostItem", 3, "Reply")
    End Sub

    Private Sub m_olPostItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.Reply
        Cancel = ProcessClick("PostItem", 4, "Reply")
    End Sub

    Private Sub m_olPostItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.Reply
        Cancel = ProcessClick("PostItem", 5, "Reply")
    End Sub

    Private Sub m_olPostItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.Reply
        Cancel = ProcessClick("PostItem", 6, "Reply")
    End Sub

    Private Sub m_olPostItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.Reply
        Cancel = ProcessClick("PostItem", 7, "Reply")
    End Sub

    Private Sub m_olPostItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.Reply
        Cancel = ProcessClick("PostItem", 8, "Reply")
    End Sub

    Private Sub m_olPostItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.Reply
        Cancel = ProcessClick("PostItem", 9, "Reply")
    End Sub

    Private Sub m_olPostItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.Reply
        ' As in the Forward handler for this slot, m_demoLimit is passed instead of 10.
        Cancel = ProcessClick("PostItem", m_demoLimit, "Reply")
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem ReplyToAll
    ' ==========================
    Private Sub m_olPostItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem1.ReplyAll
        ' The action label is "ReplyToAll", not the event name ReplyAll. Any string matching
        ' inside ProcessClick must use this spelling.
        Cancel = ProcessClick("PostItem", 1, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem2.ReplyAll
        Cancel = ProcessClick("PostItem", 2, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem3.ReplyAll
        Cancel = ProcessClick("PostItem", 3, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem4.ReplyAll
        Cancel = ProcessClick("PostItem", 4, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem5.ReplyAll
        Cancel = ProcessClick("PostItem", 5, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem6.ReplyAll
        Cancel = ProcessClick("PostItem", 6, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem7.ReplyAll
        Cancel = ProcessClick("PostItem", 7, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem8.ReplyAll
        Cancel = ProcessClick("PostItem", 8, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem9.ReplyAll
        Cancel = ProcessClick("PostItem", 9, "ReplyToAll")
    End Sub

    Private Sub m_olPostItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olPostItem10.ReplyAll
        ' Slot 10 again passes m_demoLimit, together with the "ReplyToAll" label.
        Cancel = ProcessClick("PostItem", m_demoLimit, "ReplyToAll")
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem Send
    ' ==========================
    Private Sub m_olPostItem1_Send(ByRef Cancel As Boolean) Handles m_olPostItem1.Send
        ' Only drops the reference, which detaches this slot's WithEvents handlers. Cancel is not
        ' touched, so the send goes ahead.
        m_olPostItem1 = Nothing
    End Sub

    Private Sub m_olPostItem2_Send(ByRef Cancel As Boolean) Handles m_olPostItem2.Send
        m_olPostItem2 = Nothing
    End Sub

    Private Sub m_olPostItem3_Send(ByRef Cancel As Boolean) Handles m_olPostItem3.Send
        m_olPostItem3 = Nothing
    End Sub

    Private Sub m_olPostItem4_Send(ByRef Cancel As Boolean) Handles m_olPostItem4.Send
        m_olPostItem4 = Nothing
    End Sub

    Private Sub m_olPostItem5_Send(ByRef Cancel As Boolean) Handles m_olPostItem5.Send
        m_olPostItem5 = Nothing
    End Sub

    Private Sub m_olPostItem6_Send(ByRef Cancel As Boolean) Handles m_olPostItem6.Send
        m_olPostItem6 = Nothing
    End Sub

    Private Sub m_olPostItem7_Send(ByRef Cancel As Boolean) Handles m_olPostItem7.Send
        m_olPostItem7 = Nothing
    End Sub

    Private Sub m_olPostItem8_Send(ByRef Cancel As Boolean) Handles m_olPostItem8.Send
        m_olPostItem8 = Nothing
    End Sub

    Private Sub m_olPostItem9_Send(ByRef Cancel As Boolean) Handles m_olPostItem9.Send
        m_olPostItem9 = Nothing
    End Sub

    Private Sub m_olPostItem10_Send(ByRef Cancel As Boolean) Handles m_olPostItem10.Send
        ' After this, later Write or Close events from the sent item no longer reach this class
        ' through slot 10.
        m_olPostItem10 = Nothing
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem Write
    ' ==========================
    ' If item was saved by user, EntryID will not be "" so add it to
    ' list of saved items.  Otherwise, add it to pending list.
    Private Sub m_olPostItem1_Write(ByRef Cancel As Boolean) Handles m_olPostItem1.Write
        Dim itemName As String

        ' Post items share both lists with mail items. The field-name literal is what keeps a
        ' pending post entry, such as "m_olPostItem1", apart from pending mail entries.
        If (m_olPostItem1.EntryID <> "") Then
            itemName = m_olPostItem1.EntryID
            AddToUserSavedList(itemName)
        Else
            ' Worked case: an unsaved post in slot 1 adds "m_olPostItem1" once. Later Write events
            ' with an empty EntryID find it already listed and add nothing.
            itemName = "m_olPostItem1"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem2_Write(ByRef Cancel As Boolean) Handles m_olPostItem2.Write
        Dim itemName As String

        If (m_olPostItem2.EntryID <> "") Then
            ' An EntryID taken from a post item lands in the same m_userSavedList as mail
            ' EntryIDs, so one IsOnUserSavedList call covers both item types.
            itemName = m_olPostItem2.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem2"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem3_Write(ByRef Cancel As Boolean) Handles m_olPostItem3.Write
        Dim itemName As String

        If (m_olPostItem3.EntryID <> "") Then
            itemName = m_olPostItem3.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem3"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem4_Write(ByRef Cancel As Boolean) Handles m_olPostItem4.Write
        Dim itemName As String

        If (m_olPostItem4.EntryID <> "") Then
            itemName = m_olPostItem4.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem4"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem5_Write(ByRef Cancel As Boolean) Handles m_olPostItem5.Write
        Dim itemName As String

        If (m_olPostItem5.EntryID <> "") Then
            itemName = m_olPostItem5.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem5"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem6_Write(ByRef Cancel As Boolean) Handles m_olPostItem6.Write
        Dim itemName As String

        If (m_olPostItem6.EntryID <> "") Then
            itemName = m_olPostItem6.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem6"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem7_Write(ByRef Cancel As Boolean) Handles m_olPostItem7.Write
        Dim itemName As String

        If (m_olPostItem7.EntryID <> "") Then
            itemName = m_olPostItem7.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem7"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem8_Write(ByRef Cancel As Boolean) Handles m_olPostItem8.Write
        Dim itemName As String

        If (m_olPostItem8.EntryID <> "") Then
            itemName = m_olPostItem8.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem8"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem9_Write(ByRef Cancel As Boolean) Handles m_olPostItem9.Write
        Dim itemName As String

        If (m_olPostItem9.EntryID <> "") Then
            itemName = m_olPostItem9.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem9"
            AddToPendingList(itemName)
        End If
    End Sub
    Private Sub m_olPostItem10_Write(ByRef Cancel As Boolean) Handles m_olPostItem10.Write
        Dim itemName As String

        If (m_olPostItem10.EntryID <> "") Then
            itemName = m_olPostItem10.EntryID
            AddToUserSavedList(itemName)
        Else
            itemName = "m_olPostItem10"
            ' As with every slot, the pending key is the field's own name, here "m_olPostItem10".
            AddToPendingList(itemName)
        End If
    End Sub

    '-----------------------------------
    ' DisplayEvent
    ' PostItem Close
    ' ==========================
    Private Sub m_olPostItem1_Close(ByRef Cancel As Boolean) Handles m_olPostItem1.Close

        Dim result As Integer

        ' Post items close through the same CloseItem codes as mail items. CloseItem takes an
        ' Object, so both item types fit.
        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem1)

        ' if no action was taken
        If result <> 1 Then
            ' Besides dropping the reference, this unhooks the Forward, Reply, ReplyAll, Send,
            ' Write and Close handlers bound to this slot.
            m_olPostItem1 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            ' Result 0 lets the post item close normally once its wrapper has been released.
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem2_Close(ByRef Cancel As Boolean) Handles m_olPostItem2.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem2)

        ' if no action was taken
        If result <> 1 Then
            m_olPostItem2 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem3_Close(ByRef Cancel As Boolean) Handles m_olPostItem3.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem3)

        ' if no action was taken
        If result <> 1 Then
            m_olPostItem3 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem4_Close(ByRef Cancel As Boolean) Handles m_olPostItem4.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem4)

        ' if no action was taken
        If result <> 1 Then
            ' Clearing the field must happen before GC.Collect so that the wrapper is no longer
            ' reachable when the collection runs.
            m_olPostItem4 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem5_Close(ByRef Cancel As Boolean) Handles m_olPostItem5.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem5)

        ' if no action was taken
        If result <> 1 Then
            m_olPostItem5 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem6_Close(ByRef Cancel As Boolean) Handles m_olPostItem6.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem6)

        ' if no action was taken
        If result <> 1 Then
            m_olPostItem6 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem7_Close(ByRef Cancel As Boolean) Handles m_olPostItem7.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem7)

        ' if no action was taken
        If result <> 1 Then
            m_olPostItem7 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    Private Sub m_olPostItem8_Close(ByRef Cancel As Boolean) Handles m_olPostItem8.Close

        Dim result As Integer

        Cancel = True

        ' close current item
        result = CloseItem(m_olPostItem8)

        ' if no action was taken
        If result <> 1 Then
            ' Same rule for slot 8: any code except 1 drops the reference before the collection.
            m_olPostItem8 = Nothing
        End If

        ' wait for a complete garbage collection cycle
        ' to complete
        GC.Collect()
        ' Waiting here means the close event does not return until pending finalizers, including
        ' the released item's wrapper, have run.
        GC.WaitForPendingFinalizers()

        ' if we did notsave
        If result = 0 Then
            ' Only an exact 0 allows the close. Every other code, including 1, leaves Cancel True.
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

End Class
