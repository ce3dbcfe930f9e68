' Tracks up to ten open Outlook items of each kind (mail, post, meeting, report) in numbered slot
' fields and reacts to events from the mail slots. MapMeetingItem and MapReportItem place an
' inspector's current item into the lowest-numbered empty slot of its kind. The mail Forward,
' Reply and ReplyAll handlers pass the item kind, slot number and action name to ProcessClick, and
' its result decides whether Outlook cancels the action. The Send handlers empty their slot.
' PurgePendingList reads m_pendingList, a collection of slot field names, and passes each named
' item's EntryID to AddToUserSavedList, then leaves an empty list behind.
#Region "Imports"
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop.Outlook
Imports C1.Win.C1Input
Imports ElnetoShared.MODULE_Declares
Imports ElnetoShared.CYSUtil
Imports ElnetoShared.ElnetoClasses
Imports ElnetoShared.MODULE_Enums
Imports ElnetoShared.eSMTP
#End Region

Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI

#Region "Item Slots and Mail Item Events"
    ''' <summary>
    ''' Scans m_olMeetingItem1 through m_olMeetingItem10 in order and stores the item in the first
    ''' slot that is Nothing. For example, if slots 1 and 2 are filled and slot 3 is empty, the item
    ''' goes into slot 3 and later slots are not checked. The ByRef inspector is only read and never
    ''' reassigned here.
    ''' </summary>
    Private Function MapMeetingItem(ByRef olInsp As Microsoft.Office.Interop.Outlook.Inspector) As Boolean
        On Error GoTo ErrorHandler
        ' Set first so that a jump to ErrorHandler leaves the function returning False.
        MapMeetingItem = False
        If m_olMeetingItem1 Is Nothing Then
            ' CType raises an error when the inspector's current item is not a MeetingItem, so
            ' nothing is stored and control goes to ErrorHandler.
            m_olMeetingItem1 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem2 Is Nothing Then
            m_olMeetingItem2 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem3 Is Nothing Then
            m_olMeetingItem3 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem4 Is Nothing Then
            m_olMeetingItem4 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem5 Is Nothing Then
            m_olMeetingItem5 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem6 Is Nothing Then
            m_olMeetingItem6 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem7 Is Nothing Then
            m_olMeetingItem7 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem8 Is Nothing Then
            m_olMeetingItem8 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem9 Is Nothing Then
            m_olMeetingItem9 = CType(olInsp.CurrentItem, MeetingItem)
        ElseIf m_olMeetingItem10 Is Nothing Then
            m_olMeetingItem10 = CType(olInsp.CurrentItem, MeetingItem)
        End If
        ' True is returned even when all ten slots were already filled and the item was not
        ' stored, so callers cannot tell a stored item from a dropped one.
        MapMeetingItem = True
        Exit Function
ErrorHandler:
        ' The error is shown to the user and the function then ends, returning the False set at
        ' the start.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(MsgBoxStyle.OkOnly, MsgBoxResult), "AttachmentSavePro.MapMeetingItem")
    End Function

    ''' <summary>
    ''' Uses the same first-empty-slot rule as MapMeetingItem, applied to the ten ReportItem slots.
    ''' A current item that cannot be cast to ReportItem goes to the error handler and returns
    ''' False. When all ten slots are full, the item is not stored but True is still returned.
    ''' </summary>
    Private Function MapReportItem(ByRef olInsp As Microsoft.Office.Interop.Outlook.Inspector) As Boolean
        On Error GoTo ErrorHandler
        ' Default result for the error path.
        MapReportItem = False
        If m_olReportItem1 Is Nothing Then
            m_olReportItem1 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem2 Is Nothing Then
            m_olReportItem2 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem3 Is Nothing Then
            m_olReportItem3 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem4 Is Nothing Then
            m_olReportItem4 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem5 Is Nothing Then
            m_olReportItem5 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem6 Is Nothing Then
            m_olReportItem6 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem7 Is Nothing Then
            m_olReportItem7 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem8 Is Nothing Then
            m_olReportItem8 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem9 Is Nothing Then
            m_olReportItem9 = CType(olInsp.CurrentItem, ReportItem)
        ElseIf m_olReportItem10 Is Nothing Then
            m_olReportItem10 = CType(olInsp.CurrentItem, ReportItem)
        End If
        ' Reached after a store, and also when every slot was already taken.
        MapReportItem = True
        Exit Function
ErrorHandler:
        ' Reports the failure and exits with the False set at the start.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, CType(MsgBoxStyle.OkOnly, MsgBoxResult), "AttachmentSavePro.MapReportItem")
    End Function

#Region "Forward"
    ''' <summary>
    ''' ProcessClick's Boolean result is written to the ByRef Cancel, so a True result stops Outlook
    ''' from creating the forward. The slot number tells ProcessClick which of the ten fields raised
    ''' the event. The Forward argument, which is the new item, is not used.
    ''' </summary>
    Private Sub m_olMailItem1_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.Forward
        Cancel = ProcessClick("MailItem", 1, "Forward")
    End Sub
    Private Sub m_olMailItem2_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.Forward
        Cancel = ProcessClick("MailItem", 2, "Forward")
    End Sub
    Private Sub m_olMailItem3_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.Forward
        Cancel = ProcessClick("MailItem", 3, "Forward")
    End Sub
    Private Sub m_olMailItem4_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.Forward
        Cancel = ProcessClick("MailItem", 4, "Forward")
    End Sub
    Private Sub m_olMailItem5_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.Forward
        Cancel = ProcessClick("MailItem", 5, "Forward")
    End Sub
    Private Sub m_olMailItem6_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.Forward
        Cancel = ProcessClick("MailItem", 6, "Forward")
    End Sub
    Private Sub m_olMailItem7_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.Forward
        Cancel = ProcessClick("MailItem", 7, "Forward")
    End Sub
    Private Sub m_olMailItem8_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.Forward
        Cancel = ProcessClick("MailItem", 8, "Forward")
    End Sub
    Private Sub m_olMailItem9_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.Forward
        Cancel = ProcessClick("MailItem", 9, "Forward")
    End Sub
    Private Sub m_olMailItem10_Forward(ByVal Forward As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.Forward
        ' This handler passes the value of m_demoLimit as the slot number rather than the literal
        ' 10, so ProcessClick receives whatever that field holds at the time of the event.
        Cancel = ProcessClick("MailItem", m_demoLimit, "Forward")
    End Sub
#End Region

#Region "Reply"
    ''' <summary>
    ''' The reply handlers follow the same pattern as the forward ones: slot number plus the action
    ''' "Reply" go to ProcessClick, and its result sets Cancel. The Response object is ignored.
    ''' </summary>
    Private Sub m_olMailItem1_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.Reply
        Cancel = ProcessClick("MailItem", 1, "Reply")
    End Sub
    Private Sub m_olMailItem2_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.Reply
        Cancel = ProcessClick("MailItem", 2, "Reply")
    End Sub
    Private Sub m_olMailItem3_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.Reply
        Cancel = ProcessClick("MailItem", 3, "Reply")
    End Sub
    Private Sub m_olMailItem4_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.Reply
        Cancel = ProcessClick("MailItem", 4, "Reply")
    End Sub
    Private Sub m_olMailItem5_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.Reply
        Cancel = ProcessClick("MailItem", 5, "Reply")
    End Sub
    Private Sub m_olMailItem6_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.Reply
        Cancel = ProcessClick("MailItem", 6, "Reply")
    End Sub
    Private Sub m_olMailItem7_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.Reply
        Cancel = ProcessClick("MailItem", 7, "Reply")
    End Sub
    Private Sub m_olMailItem8_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.Reply
        Cancel = ProcessClick("MailItem", 8, "Reply")
    End Sub
    Private Sub m_olMailItem9_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.Reply
        Cancel = ProcessClick("MailItem", 9, "Reply")
    End Sub
    Private Sub m_olMailItem10_Reply(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.Reply
        ' As with Forward, slot 10 passes m_demoLimit instead of a fixed number.
        Cancel = ProcessClick("MailItem", m_demoLimit, "Reply")
    End Sub
#End Region

#Region "Reply All"
    ''' <summary>
    ''' The action string passed here is "ReplyToAll", not the event name ReplyAll, so any code in
    ''' ProcessClick that matches on the action must use this exact spelling.
    ''' </summary>
    Private Sub m_olMailItem1_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem1.ReplyAll
        Cancel = ProcessClick("MailItem", 1, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem2_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem2.ReplyAll
        Cancel = ProcessClick("MailItem", 2, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem3_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem3.ReplyAll
        Cancel = ProcessClick("MailItem", 3, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem4_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem4.ReplyAll
        Cancel = ProcessClick("MailItem", 4, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem5_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem5.ReplyAll
        Cancel = ProcessClick("MailItem", 5, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem6_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem6.ReplyAll
        Cancel = ProcessClick("MailItem", 6, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem7_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem7.ReplyAll
        Cancel = ProcessClick("MailItem", 7, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem8_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem8.ReplyAll
        Cancel = ProcessClick("MailItem", 8, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem9_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem9.ReplyAll
        Cancel = ProcessClick("MailItem", 9, "ReplyToAll")
    End Sub
    Private Sub m_olMailItem10_ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean) Handles m_olMailItem10.ReplyAll
        ' Slot 10 again passes m_demoLimit as the slot number.
        Cancel = ProcessClick("MailItem", m_demoLimit, "ReplyToAll")
    End Sub
#End Region

#Region "Send"
    ''' <summary>
    ''' Releasing the slot lets MapMeetingItem-style fill logic reuse it for the next item. Because
    ''' the field is bound through a Handles clause, setting it to Nothing also detaches these event
    ''' handlers from the sent item. Cancel is left untouched, so the send always proceeds.
    ''' </summary>
    Private Sub m_olMailItem1_Send(ByRef Cancel As Boolean) Handles m_olMailItem1.Send
        m_olMailItem1 = Nothing
    End Sub
    Private Sub m_olMailItem2_Send(ByRef Cancel As Boolean) Handles m_olMailItem2.Send
        m_olMailItem2 = Nothing
    End Sub
    Private Sub m_olMailItem3_Send(ByRef Cancel As Boolean) Handles m_olMailItem3.Send
        m_olMailItem3 = Nothing
    End Sub
    Private Sub m_olMailItem4_Send(ByRef Cancel As Boolean) Handles m_olMailItem4.Send
        m_olMailItem4 = Nothing
    End Sub
    Private Sub m_olMailItem5_Send(ByRef Cancel As Boolean) Handles m_olMailItem5.Send
        m_olMailItem5 = Nothing
    End Sub
    Private Sub m_olMailItem6_Send(ByRef Cancel As Boolean) Handles m_olMailItem6.Send
        m_olMailItem6 = Nothing
    End Sub
    Private Sub m_olMailItem7_Send(ByRef Cancel As Boolean) Handles m_olMailItem7.Send
        m_olMailItem7 = Nothing
    End Sub
    Private Sub m_olMailItem8_Send(ByRef Cancel As Boolean) Handles m_olMailItem8.Send
        m_olMailItem8 = Nothing
    End Sub
    Private Sub m_olMailItem9_Send(ByRef Cancel As Boolean) Handles m_olMailItem9.Send
        m_olMailItem9 = Nothing
    End Sub
    Private Sub m_olMailItem10_Send(ByRef Cancel As Boolean) Handles m_olMailItem10.Send
        ' The same release applies to slot 10. After this, a pending-list entry naming
        ' "m_olMailItem10" would refer to a Nothing field.
        m_olMailItem10 = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Walks m_pendingList in index order. For each entry, it finds the slot field whose name
    ''' exactly matches the string and records that item's EntryID through AddToUserSavedList. Names
    ''' that match no slot are skipped silently. A name that appears twice is recorded twice. On
    ''' success or failure, the list ends up as a new empty collection.
    ''' </summary>
    Private Sub PurgePendingList()
        On Error GoTo ErrorHandler
        Dim i As Integer
        ' Progress marker shown in the error message. It is 2 before the loop, 4 while matching an
        ' entry, 6 only inside the m_olMailItem1 branch, and 20 after an entry is handled. For
        ' example, a failure while reading m_olMailItem3.EntryID reports 4, while the same failure
        ' on m_olMailItem1 reports 6.
        Dim jErr As Integer = 2
        Dim entryID As String
        ' A Nothing list skips the loop entirely and falls through to create a fresh empty list.
        If Not (m_pendingList Is Nothing) Then
            ' With an empty collection, Count - 1 is -1, so the loop body does not run.
            For i = 0 To m_pendingList.Count - 1
                jErr = 4
                ' Matching is by exact string equality against the field names, so entries must be
                ' written exactly as the field is named, including case.
                If m_pendingList.Item(i) = "m_olMailItem1" Then
                    jErr = 6
                    ' If the named slot is Nothing, for example because its Send handler already
                    ' cleared it, reading EntryID raises an error. That jumps to ErrorHandler and
                    ' abandons every remaining entry.
                    entryID = m_olMailItem1.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem2" Then
                    entryID = m_olMailItem2.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem3" Then
                    entryID = m_olMailItem3.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem4" Then
                    entryID = m_olMailItem4.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem5" Then
                    entryID = m_olMailItem5.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem6" Then
                    entryID = m_olMailItem6.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem7" Then
                    entryID = m_olMailItem7.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem8" Then
                    entryID = m_olMailItem8.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem9" Then
                    entryID = m_olMailItem9.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMailItem10" Then
                    entryID = m_olMailItem10.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem1" Then
                    entryID = m_olPostItem1.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem2" Then
                    entryID = m_olPostItem2.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem3" Then
                    entryID = m_olPostItem3.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem4" Then
                    entryID = m_olPostItem4.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem5" Then
                    entryID = m_olPostItem5.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem6" Then
                    entryID = m_olPostItem6.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem7" Then
                    entryID = m_olPostItem7.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem8" Then
                    entryID = m_olPostItem8.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem9" Then
                    entryID = m_olPostItem9.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olPostItem10" Then
                    entryID = m_olPostItem10.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem1" Then
                    entryID = m_olMeetingItem1.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem2" Then
                    entryID = m_olMeetingItem2.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem3" Then
                    entryID = m_olMeetingItem3.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem4" Then
                    entryID = m_olMeetingItem4.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem5" Then
                    entryID = m_olMeetingItem5.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem6" Then
                    entryID = m_olMeetingItem6.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem7" Then
                    entryID = m_olMeetingItem7.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem8" Then
                    entryID = m_olMeetingItem8.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem9" Then
                    entryID = m_olMeetingItem9.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olMeetingItem10" Then
                    entryID = m_olMeetingItem10.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem1" Then
                    entryID = m_olReportItem1.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem2" Then
                    entryID = m_olReportItem2.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem3" Then
                    entryID = m_olReportItem3.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem4" Then
                    entryID = m_olReportItem4.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem5" Then
                    entryID = m_olReportItem5.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem6" Then
                    entryID = m_olReportItem6.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem7" Then
                    entryID = m_olReportItem7.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem8" Then
                    entryID = m_olReportItem8.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem9" Then
                    entryID = m_olReportItem9.EntryID
                    Call AddToUserSavedList(entryID)
                ElseIf m_pendingList.Item(i) = "m_olReportItem10" Then
                    entryID = m_olReportItem10.EntryID
                    Call AddToUserSavedList(entryID)
                End If
                ' Marks that this entry finished without error, so a later failure on the next
                ' entry resets the marker to 4.
                jErr = 20
            Next i
            ' Dropping the old list here has no further effect, because it is replaced by a new
            ' collection immediately after the If block.
            m_pendingList = Nothing
        End If
        ' Reached both after a processed list and when the list was Nothing. This guarantees that
        ' m_pendingList is an empty, non-null collection whenever the method returns normally.
        m_pendingList = New Collection(Of String)
        Exit Sub
ErrorHandler:
        ' The message includes the jErr marker so the failing stage can be located.
        YSUtil_MsgBox("Error occurred at line " & jErr & ".  Reason: " & Err.Description, CType(MsgBoxStyle.OkOnly, MsgBoxResult), "AttachmentSavePro.PurgePendingList")
        ' Clears the error state before the list is reset and the method exits.
        Call Err.Clear()
        ' Resets the list on the error path too, so entries after the failing one are discarded
        ' and not retried on a later call.
        m_pendingList = Nothing
        m_pendingList = New Collection(Of String)
    End Sub

#End Region

End Class
