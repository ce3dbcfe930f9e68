Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal
Imports ElnetoCommon
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI

#Region "Post, Meeting and Report Item Events"

    ''' <summary>
    ''' Close handler for the post item in slot 9. Cancel starts True, so the close stays blocked
    ''' unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olPostItem9_Close(ByRef Cancel As Boolean) Handles m_olPostItem9.Close
        ' Cancel is passed ByRef, so Outlook reads whatever value it holds when this handler
        ' returns, and setting it True first makes a blocked close the starting state before
        ' CloseItem runs.
        Cancel = True
        ' A CloseItem result of 1 keeps the field. Any other result drops it. Only 0 lets the
        ' close go ahead, so a result such as 2 releases the reference but still cancels the
        ' close.
        Dim returnOfCloseItem As Integer = CloseItem(m_olPostItem9)
        ' Assigning Nothing to a WithEvents field also detaches the Handles bindings for that
        ' field, so after this line the old item no longer raises events through this slot's
        ' handlers.
        If returnOfCloseItem <> 1 Then m_olPostItem9 = Nothing
        ' Forcing a collection right after the field is cleared lets the runtime wrapper for the
        ' item be finalized, which releases its COM reference sooner.
        System.GC.Collect()
        ' The finalizers of what was collected run before the close goes on.
        GC.WaitForPendingFinalizers()

        ' Cancel ends False only for a result of 0. Every other result leaves the close cancelled.
        If returnOfCloseItem = 0 Then
            ' This is the only place Cancel becomes False, so Outlook then goes on closing the
            ' item. For example, a result of 0 has already cleared the field above, so the slot is
            ' empty once the close completes.
            Cancel = False
        Else
            ' This repeats the True set at the top, so results such as 1, 2 or -1 leave the close
            ' cancelled even if that first assignment were taken out.
            Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' This uses the same return mapping as slot 9, but no collection is forced after the field is
    ''' cleared.
    ''' </summary>
    Private Sub m_olPostItem10_Close(ByRef Cancel As Boolean) Handles m_olPostItem10.Close
        ' As in slot 9, Cancel begins True, so any path that does not reach the 0 case returns
        ' with the close blocked.
        Cancel = True
        ' CloseItem receives the field itself. Its integer result is read twice below, once to
        ' decide whether the slot keeps its reference and once to decide whether the close goes
        ' ahead.
        Dim returnOfCloseItem As Integer = CloseItem(m_olPostItem10)
        ' Because nothing forces a collection after this, the wrapper for a cleared item is
        ' released only when the runtime next collects on its own schedule.
        If returnOfCloseItem <> 1 Then m_olPostItem10 = Nothing

        ' Traced through: a result of 0 clears the field and allows the close, 1 keeps the field
        ' and blocks the close, and 2 clears the field but still blocks the close.
        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' For the forward, reply and reply-all handlers, a True result from ProcessClick cancels the
    ''' action and False lets it proceed. Slots 1 to 9 pass their own slot number as the index.
    ''' </summary>
    Private Sub m_olMeetingItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.Forward
        ' The type text and the index together identify the field that raised the event, because
        ' the slot numbers 1 to 10 repeat across mail, meeting and report items.
        Cancel = ProcessClick("MeetingItem", 1, "Forward")
    End Sub

    ''' <summary>
    ''' The Forward argument is not passed on, so ProcessClick decides from the type text, the index
    ''' and the action alone.
    ''' </summary>
    Private Sub m_olMeetingItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.Forward
        Cancel = ProcessClick("MeetingItem", 2, "Forward")
    End Sub

    ''' <summary>
    ''' Slots 2 to 9 differ only in the index they pass. If one index is changed without its field,
    ''' ProcessClick would act on a different slot than the one that raised the event.
    ''' </summary>
    Private Sub m_olMeetingItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.Forward
        Cancel = ProcessClick("MeetingItem", 3, "Forward")
    End Sub

    Private Sub m_olMeetingItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.Forward
        Cancel = ProcessClick("MeetingItem", 4, "Forward")
    End Sub

    Private Sub m_olMeetingItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.Forward
        Cancel = ProcessClick("MeetingItem", 5, "Forward")
    End Sub

    Private Sub m_olMeetingItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.Forward
        Cancel = ProcessClick("MeetingItem", 6, "Forward")
    End Sub

    Private Sub m_olMeetingItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.Forward
        Cancel = ProcessClick("MeetingItem", 7, "Forward")
    End Sub

    Private Sub m_olMeetingItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.Forward
        Cancel = ProcessClick("MeetingItem", 8, "Forward")
    End Sub

    Private Sub m_olMeetingItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.Forward
        Cancel = ProcessClick("MeetingItem", 9, "Forward")
    End Sub

    Private Sub m_olMeetingItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.Forward
        ' Slot 10 passes m_demoLimit instead of the literal 10, so whatever that field holds is
        ' the index ProcessClick receives for this slot.
        Cancel = ProcessClick("MeetingItem", m_demoLimit, "Forward")
    End Sub


    ''' <summary>
    ''' The Response argument is ignored here as well. The action text "Reply" is what lets the
    ''' shared handler tell this apart from a forward on the same slot.
    ''' </summary>
    Private Sub m_olMeetingItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.Reply
        Cancel = ProcessClick("MeetingItem", 1, "Reply")
    End Sub

    Private Sub m_olMeetingItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.Reply
        Cancel = ProcessClick("MeetingItem", 2, "Reply")
    End Sub

    Private Sub m_olMeetingItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.Reply
        Cancel = ProcessClick("MeetingItem", 3, "Reply")
    End Sub

    Private Sub m_olMeetingItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.Reply
        Cancel = ProcessClick("MeetingItem", 4, "Reply")
    End Sub

    Private Sub m_olMeetingItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.Reply
        Cancel = ProcessClick("MeetingItem", 5, "Reply")
    End Sub

    Private Sub m_olMeetingItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.Reply
        Cancel = ProcessClick("MeetingItem", 6, "Reply")
    End Sub

    Private Sub m_olMeetingItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.Reply
        Cancel = ProcessClick("MeetingItem", 7, "Reply")
    End Sub

    Private Sub m_olMeetingItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.Reply
        Cancel = ProcessClick("MeetingItem", 8, "Reply")
    End Sub

    Private Sub m_olMeetingItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.Reply
        Cancel = ProcessClick("MeetingItem", 9, "Reply")
    End Sub

    Private Sub m_olMeetingItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.Reply
        ' Like the other slot 10 handlers, this passes m_demoLimit as the index.
        Cancel = ProcessClick("MeetingItem", m_demoLimit, "Reply")
    End Sub


    ''' <summary>
    ''' The action text passed is "ReplyToAll", not the event name ReplyAll, so ProcessClick sees a
    ''' different spelling from the handler name.
    ''' </summary>
    Private Sub m_olMeetingItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem1.ReplyAll
        Cancel = ProcessClick("MeetingItem", 1, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem2.ReplyAll
        Cancel = ProcessClick("MeetingItem", 2, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem3.ReplyAll
        Cancel = ProcessClick("MeetingItem", 3, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem4.ReplyAll
        Cancel = ProcessClick("MeetingItem", 4, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem5.ReplyAll
        Cancel = ProcessClick("MeetingItem", 5, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem6.ReplyAll
        Cancel = ProcessClick("MeetingItem", 6, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem7.ReplyAll
        Cancel = ProcessClick("MeetingItem", 7, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem8.ReplyAll
        Cancel = ProcessClick("MeetingItem", 8, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem9.ReplyAll
        Cancel = ProcessClick("MeetingItem", 9, "ReplyToAll")
    End Sub

    Private Sub m_olMeetingItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMeetingItem10.ReplyAll
        ' Like the other slot 10 handlers, this passes m_demoLimit as the index.
        Cancel = ProcessClick("MeetingItem", m_demoLimit, "ReplyToAll")
    End Sub


    ''' <summary>
    ''' Cancel is never assigned, so the send always goes ahead. Only the tracked reference is
    ''' dropped, and the slot holds Nothing afterwards.
    ''' </summary>
    Private Sub m_olMeetingItem1_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Send
        ' Once this slot is Nothing, MapMeetingItem treats it as free and may fill it with the
        ' next meeting item, because it takes the lowest empty slot first.
        m_olMeetingItem1 = Nothing
    End Sub

    Private Sub m_olMeetingItem2_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Send
        m_olMeetingItem2 = Nothing
    End Sub

    Private Sub m_olMeetingItem3_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Send
        m_olMeetingItem3 = Nothing
    End Sub

    Private Sub m_olMeetingItem4_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Send
        m_olMeetingItem4 = Nothing
    End Sub

    Private Sub m_olMeetingItem5_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Send
        m_olMeetingItem5 = Nothing
    End Sub

    Private Sub m_olMeetingItem6_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Send
        m_olMeetingItem6 = Nothing
    End Sub

    Private Sub m_olMeetingItem7_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Send
        m_olMeetingItem7 = Nothing
    End Sub

    Private Sub m_olMeetingItem8_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Send
        m_olMeetingItem8 = Nothing
    End Sub

    Private Sub m_olMeetingItem9_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Send
        m_olMeetingItem9 = Nothing
    End Sub

    Private Sub m_olMeetingItem10_Send(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Send
        m_olMeetingItem10 = Nothing
    End Sub


    ''' <summary>
    ''' Write handlers never cancel the save. An item with an EntryID is recorded by that ID. An
    ''' item with an empty EntryID, such as a new item not yet stored, is queued under its field
    ''' name instead.
    ''' </summary>
    Private Sub m_olMeetingItem1_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Write
        ' The field must still hold the item at this point, because reading EntryID through
        ' Nothing would throw.
        If m_olMeetingItem1.EntryID <> "" Then
            ' An entry added here counts at once. A name queued by the Else branch waits until
            ' PurgePendingList reads EntryID again from this same field, so the slot must still
            ' hold the item, not Nothing, when the purge runs.
            AddToUserSavedList(m_olMeetingItem1.EntryID)
        Else
            ' This literal must match the field name, so renaming the field means changing the
            ' string here too.
            AddToPendingList("m_olMeetingItem1")
        End If
    End Sub

    ''' <summary>
    ''' Traced through: a new meeting item in slot 2 that is saved before it is stored has an empty
    ''' EntryID, so "m_olMeetingItem2" is queued. A later save after storing finds a non-empty
    ''' EntryID and adds it directly.
    ''' </summary>
    Private Sub m_olMeetingItem2_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Write
        ' Visual Basic treats a Nothing string as equal to "" in this comparison, so an item that
        ' reports no EntryID at all also takes the pending branch.
        If m_olMeetingItem2.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem2.EntryID)
        Else
            AddToPendingList("m_olMeetingItem2")
        End If
    End Sub

    Private Sub m_olMeetingItem3_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Write
        If m_olMeetingItem3.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem3.EntryID)
        Else
            AddToPendingList("m_olMeetingItem3")
        End If
    End Sub

    Private Sub m_olMeetingItem4_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Write
        If m_olMeetingItem4.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem4.EntryID)
        Else
            AddToPendingList("m_olMeetingItem4")
        End If
    End Sub

    Private Sub m_olMeetingItem5_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Write
        If m_olMeetingItem5.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem5.EntryID)
        Else
            AddToPendingList("m_olMeetingItem5")
        End If
    End Sub

    Private Sub m_olMeetingItem6_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Write
        If m_olMeetingItem6.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem6.EntryID)
        Else
            AddToPendingList("m_olMeetingItem6")
        End If
    End Sub

    Private Sub m_olMeetingItem7_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Write
        If m_olMeetingItem7.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem7.EntryID)
        Else
            AddToPendingList("m_olMeetingItem7")
        End If
    End Sub

    Private Sub m_olMeetingItem8_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Write
        If m_olMeetingItem8.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem8.EntryID)
        Else
            AddToPendingList("m_olMeetingItem8")
        End If
    End Sub

    Private Sub m_olMeetingItem9_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Write
        If m_olMeetingItem9.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem9.EntryID)
        Else
            AddToPendingList("m_olMeetingItem9")
        End If
    End Sub

    ''' <summary>
    ''' Unlike the slot 10 forward and reply handlers, this write handler queues the literal field
    ''' name, so m_demoLimit plays no part in what PurgePendingList looks up for this slot.
    ''' </summary>
    Private Sub m_olMeetingItem10_Write(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Write
        If m_olMeetingItem10.EntryID <> "" Then
            AddToUserSavedList(m_olMeetingItem10.EntryID)
        Else
            AddToPendingList("m_olMeetingItem10")
        End If
    End Sub


    ''' <summary>
    ''' Meeting item close handlers follow the post item pattern. Only a CloseItem result of 0
    ''' allows the close, and any result other than 1 releases the field before the forced
    ''' collection.
    ''' </summary>
    Private Sub m_olMeetingItem1_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem1.Close
        ' Nothing in this handler catches errors, so if CloseItem raises one, the handler exits
        ' with Cancel still holding this True.
        Cancel = True
        ' The field is read before anything clears it, so CloseItem receives the item this slot
        ' held when Close fired.
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem1)
        ' A cleared slot counts as free for MapMeetingItem, so after any result other than 1 the
        ' next meeting item can be stored here. A result of 1 keeps the slot occupied.
        If returnOfCloseItem <> 1 Then m_olMeetingItem1 = Nothing
        ' The collection and the finalizer wait run on the thread that raised Close, so the close
        ' decision below is made only after both finish.
        System.GC.Collect()
        ' The finalizers of what was collected run before the close goes on.
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem2_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem2.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem2)
        If returnOfCloseItem <> 1 Then m_olMeetingItem2 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        ' A result of 1 leaves slot 2 occupied and the close blocked, so the same item stays
        ' tracked and its handlers keep firing.
        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem3_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem3.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem3)
        If returnOfCloseItem <> 1 Then m_olMeetingItem3 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem4_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem4.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem4)
        If returnOfCloseItem <> 1 Then m_olMeetingItem4 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem5_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem5.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem5)
        If returnOfCloseItem <> 1 Then m_olMeetingItem5 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem6_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem6.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem6)
        If returnOfCloseItem <> 1 Then m_olMeetingItem6 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem7_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem7.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem7)
        If returnOfCloseItem <> 1 Then m_olMeetingItem7 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem8_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem8.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem8)
        If returnOfCloseItem <> 1 Then m_olMeetingItem8 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    Private Sub m_olMeetingItem9_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem9.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem9)
        If returnOfCloseItem <> 1 Then m_olMeetingItem9 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The slot 10 close handler works on the field directly, so unlike the slot 10 forward and
    ''' reply handlers, nothing here depends on m_demoLimit.
    ''' </summary>
    Private Sub m_olMeetingItem10_Close(ByRef Cancel As Boolean) Handles m_olMeetingItem10.Close
        Cancel = True
        Dim returnOfCloseItem As Integer = CloseItem(m_olMeetingItem10)
        If returnOfCloseItem <> 1 Then m_olMeetingItem10 = Nothing
        System.GC.Collect()
        GC.WaitForPendingFinalizers()

        If returnOfCloseItem = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If
    End Sub


    ''' <summary>
    ''' Report item handlers follow the meeting item pattern. A True result from ProcessClick blocks
    ''' the forward, reply or reply-all.
    ''' </summary>
    Private Sub m_olReportItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.Forward
        ' Report slots pass "ReportItem" as the type text, which keeps their indexes apart from
        ' mail and meeting slots that use the same numbers.
        Cancel = ProcessClick("ReportItem", 1, "Forward")
    End Sub

    Private Sub m_olReportItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.Forward
        Cancel = ProcessClick("ReportItem", 2, "Forward")
    End Sub

    Private Sub m_olReportItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.Forward
        Cancel = ProcessClick("ReportItem", 3, "Forward")
    End Sub

    Private Sub m_olReportItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.Forward
        Cancel = ProcessClick("ReportItem", 4, "Forward")
    End Sub

    Private Sub m_olReportItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.Forward
        Cancel = ProcessClick("ReportItem", 5, "Forward")
    End Sub

    Private Sub m_olReportItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.Forward
        Cancel = ProcessClick("ReportItem", 6, "Forward")
    End Sub

    Private Sub m_olReportItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.Forward
        Cancel = ProcessClick("ReportItem", 7, "Forward")
    End Sub

    Private Sub m_olReportItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.Forward
        Cancel = ProcessClick("ReportItem", 8, "Forward")
    End Sub

    Private Sub m_olReportItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.Forward
        Cancel = ProcessClick("ReportItem", 9, "Forward")
    End Sub

    Private Sub m_olReportItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.Forward
        ' Slot 10 passes m_demoLimit as the index instead of the literal 10.
        Cancel = ProcessClick("ReportItem", m_demoLimit, "Forward")
    End Sub


    ''' <summary>
    ''' Report reply handlers pass "Reply" and ignore the Response argument, so whether the reply is
    ''' blocked depends only on what ProcessClick returns for this type, slot and action.
    ''' </summary>
    Private Sub m_olReportItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.Reply
        Cancel = ProcessClick("ReportItem", 1, "Reply")
    End Sub

    Private Sub m_olReportItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.Reply
        Cancel = ProcessClick("ReportItem", 2, "Reply")
    End Sub

    Private Sub m_olReportItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.Reply
        Cancel = ProcessClick("ReportItem", 3, "Reply")
    End Sub

    Private Sub m_olReportItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.Reply
        Cancel = ProcessClick("ReportItem", 4, "Reply")
    End Sub

    Private Sub m_olReportItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.Reply
        Cancel = ProcessClick("ReportItem", 5, "Reply")
    End Sub

    Private Sub m_olReportItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.Reply
        Cancel = ProcessClick("ReportItem", 6, "Reply")
    End Sub

    Private Sub m_olReportItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.Reply
        Cancel = ProcessClick("ReportItem", 7, "Reply")
    End Sub

    Private Sub m_olReportItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.Reply
        Cancel = ProcessClick("ReportItem", 8, "Reply")
    End Sub

    Private Sub m_olReportItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.Reply
        Cancel = ProcessClick("ReportItem", 9, "Reply")
    End Sub

    Private Sub m_olReportItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.Reply
        ' Slot 10 passes m_demoLimit as the index instead of the literal 10.
        Cancel = ProcessClick("ReportItem", m_demoLimit, "Reply")
    End Sub


    ''' <summary>
    ''' As with meeting items, the action text is "ReplyToAll", not the event name.
    ''' </summary>
    Private Sub m_olReportItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem1.ReplyAll
        Cancel = ProcessClick("ReportItem", 1, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem2.ReplyAll
        Cancel = ProcessClick("ReportItem", 2, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem3.ReplyAll
        Cancel = ProcessClick("ReportItem", 3, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem4.ReplyAll
        Cancel = ProcessClick("ReportItem", 4, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem5.ReplyAll
        Cancel = ProcessClick("ReportItem", 5, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem6.ReplyAll
        Cancel = ProcessClick("ReportItem", 6, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem7.ReplyAll
        Cancel = ProcessClick("ReportItem", 7, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem8.ReplyAll
        Cancel = ProcessClick("ReportItem", 8, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem9.ReplyAll
        Cancel = ProcessClick("ReportItem", 9, "ReplyToAll")
    End Sub

    Private Sub m_olReportItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olReportItem10.ReplyAll
        ' Slot 10 passes m_demoLimit as the index instead of the literal 10.
        Cancel = ProcessClick("ReportItem", m_demoLimit, "ReplyToAll")
    End Sub


    ''' <summary>
    ''' Cancel is left untouched, so the send proceeds and only the reference in this slot is
    ''' cleared.
    ''' </summary>
    Private Sub m_olReportItem1_Send(ByRef Cancel As Boolean) Handles m_olReportItem1.Send
        ' With this field cleared, MapReportItem counts slot 1 as free and fills it before any
        ' higher slot, because it scans upward from slot 1.
        m_olReportItem1 = Nothing
    End Sub

    Private Sub m_olReportItem2_Send(ByRef Cancel As Boolean) Handles m_olReportItem2.Send
        m_olReportItem2 = Nothing
    End Sub

    Private Sub m_olReportItem3_Send(ByRef Cancel As Boolean) Handles m_olReportItem3.Send
        m_olReportItem3 = Nothing
    End Sub

    Private Sub m_olReportItem4_Send(ByRef Cancel As Boolean) Handles m_olReportItem4.Send
        m_olReportItem4 = Nothing
    End Sub

    Private Sub m_olReportItem5_Send(ByRef Cancel As Boolean) Handles m_olReportItem5.Send
        m_olReportItem5 = Nothing
    End Sub

    Private Sub m_olReportItem6_Send(ByRef Cancel As Boolean) Handles m_olReportItem6.Send
        m_olReportItem6 = Nothing
    End Sub

    Private Sub m_olReportItem7_Send(ByRef Cancel As Boolean) Handles m_olReportItem7.Send
        m_olReportItem7 = Nothing
    End Sub

    Private Sub m_olReportItem8_Send(ByRef Cancel As Boolean) Handles m_olReportItem8.Send
        m_olReportItem8 = Nothing
    End Sub

    Private Sub m_olReportItem9_Send(ByRef Cancel As Boolean) Handles m_olReportItem9.Send
        m_olReportItem9 = Nothing
    End Sub

    ''' <summary>
    ''' This is the highest report slot. Clearing it frees slot 10, which MapReportItem fills only
    ''' when slots 1 to 9 are all occupied.
    ''' </summary>
    Private Sub m_olReportItem10_Send(ByRef Cancel As Boolean) Handles m_olReportItem10.Send
        m_olReportItem10 = Nothing
    End Sub


    ''' <summary>
    ''' The save is never cancelled here. A stored item is recorded by EntryID, and an item without
    ''' one is queued by field name.
    ''' </summary>
    Private Sub m_olReportItem1_Write(ByRef Cancel As Boolean) Handles m_olReportItem1.Write
        ' Report items use the same split as meeting items, but they are queued under
        ' "m_olReportItem" names, which PurgePendingList matches against its report branches by
        ' exact text.
        If m_olReportItem1.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem1.EntryID)
        Else
            ' This literal has to match the field name exactly, so keep it in step with any
            ' rename.
            AddToPendingList("m_olReportItem1")
        End If
    End Sub

    ''' <summary>
    ''' For example, if slot 2 is saved after it already has an EntryID, that ID goes to the saved
    ''' list at once and nothing is queued for this slot.
    ''' </summary>
    Private Sub m_olReportItem2_Write(ByRef Cancel As Boolean) Handles m_olReportItem2.Write
        If m_olReportItem2.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem2.EntryID)
        Else
            AddToPendingList("m_olReportItem2")
        End If
    End Sub

    Private Sub m_olReportItem3_Write(ByRef Cancel As Boolean) Handles m_olReportItem3.Write
        If m_olReportItem3.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem3.EntryID)
        Else
            AddToPendingList("m_olReportItem3")
        End If
    End Sub

    ''' <summary>
    ''' Slot 4 keeps the same rule. A pending "m_olReportItem4" entry is resolved only when
    ''' PurgePendingList runs, by reading EntryID from this field at that time.
    ''' </summary>
    Private Sub m_olReportItem4_Write(ByRef Cancel As Boolean) Handles m_olReportItem4.Write
        If m_olReportItem4.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem4.EntryID)
        Else
            AddToPendingList("m_olReportItem4")
        End If
    End Sub

#End Region

End Class
