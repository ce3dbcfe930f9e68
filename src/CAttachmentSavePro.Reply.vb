' Handles a reply request for one of ten numbered sets of cached Outlook items, or for the item in
' the current editor when the index is zero. For indexes one to ten, the code picks the cached
' field that matches the given type name and asks Outlook for a reply through a late-bound call.
' It then strips links from the new reply with JustEraseLinks and shows it. Index zero instead
' takes the editor's current item, strips its links and saves it. Any failure at any step drops to
' a single handler that shows a message box and returns False.
Imports System.Runtime.InteropServices
Imports ElnetoShared
Imports Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine
Imports ElnetoTimers
Imports System.Windows.Forms
Imports AttachmentSavePro.AttachmentSaveProShared
Imports HookLibrary

Partial Public Class CAttachmentSavePro
    Implements IModuleAPI




    ''' <summary>
    ''' Returns True when the chosen branch finishes. That includes the case where theIndex is
    ''' outside 0 to 10, or theTypeName matches none of the four names, and nothing is done. Both
    ''' parameters are passed ByRef but are only read. theTypeName is ignored when theIndex is zero,
    ''' because the type is then read from the item itself.
    ''' </summary>
    Private Function ReplyItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean
        ' Every runtime error jumps to EmergencyExit, including a late-bound call the target
        ' object does not support. Steps done before the failure are not undone, so links may
        ' already be erased on an item that was never saved or shown.
        On Error GoTo EmergencyExit

        If theIndex = 0 Then 'current item deleted while in the cache.  Avoid error by force saving the item.
            ' The Outlook application comes from the engine object. A popped-out compose window is
            ' looked for first, through ActiveInspector.
            Dim olApp = m_engine.olApp
            Dim olInspector = olApp.ActiveInspector
            ' With no separate window open, the compose form may be an inline response in the
            ' reading pane, so its inspector is fetched instead. If the explorer has no inline
            ' response either, olItem is Nothing and the GetInspector call raises an error that
            ' goes to EmergencyExit.
            If olInspector Is Nothing Then
                Dim olExplorer As Explorer = m_engine.olApp.ActiveExplorer
                Dim olItem = olExplorer.ActiveInlineResponse
                olInspector = olItem.GetInspector
            End If

            Dim olTarget As Object = olInspector.CurrentItem
            ' Activate brings the editor window to the front before its item is changed and saved.
            olInspector.Activate()

            ' The type is read from the item itself through OutlookTypeName rather than taken from
            ' theTypeName. Any type other than the four listed falls through with no save.
            Dim targetTypeName As String = OutlookTypeName(olTarget)
            If targetTypeName = "MailItem" Then
                Dim olMailItem As MailItem = olTarget
                ' Links are removed before Save so that the saved copy does not keep them. The
                ' same erase-then-save pair repeats for each of the four types, each through its
                ' own typed variable.
                JustEraseLinks(olMailItem)
                olMailItem.Save()
                ' Clearing the local variable drops this method's reference to the Outlook object
                ' as soon as the branch is done.
                olMailItem = Nothing
            ElseIf targetTypeName = "PostItem" Then
                Dim olPostItem As PostItem = olTarget
                JustEraseLinks(olPostItem)
                olPostItem.Save()
                olPostItem = Nothing
            ElseIf targetTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = olTarget
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Save()
                olMeetingItem = Nothing
            ElseIf targetTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = olTarget
                JustEraseLinks(olReportItem)
                olReportItem.Save()
                olReportItem = Nothing
            End If
            ' olTarget still pointed at the same item as the typed variable, so it is cleared as
            ' well.
            olTarget = Nothing

        ElseIf theIndex = 1 Then 'Reply
            ' For slot 1, the reply is built from the cached field whose type matches theTypeName.
            ' If that field is Nothing, the late-bound Reply call fails and control goes to
            ' EmergencyExit.
            If theTypeName = "MailItem" Then
                ' CObj forces a late-bound Reply call, resolved at run time on whatever object the
                ' field holds. The result is converted to MailItem on assignment, and a result of
                ' another type raises a cast error.
                Dim olMailItem As MailItem = CObj(m_olMailItem1).Reply
                ' Links are erased on the new reply, not on the cached original. This happens
                ' before Display, so the window opens with the links already removed.
                JustEraseLinks(olMailItem)
                ' Display opens the reply for editing without saving or sending it, unlike the
                ' index-zero branch, which saves.
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                ' The PostItem, MeetingItem and ReportItem branches differ from MailItem only in
                ' the field they read and the type the reply is converted to.
                Dim olPostItem As PostItem = CObj(m_olPostItem1).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem1).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem1).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 2 Then '----- Reply
            ' Indexes 2 through 10 repeat the slot-1 pattern, each reading the four fields with
            ' its own numeric suffix. For example, index 2 with PostItem replies to m_olPostItem2.
            ' Adding a slot means adding another ElseIf block and its four fields.
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem2).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem2).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem2).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem2).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 3 Then
            ' Index 3 with MeetingItem, for example, replies to m_olMeetingItem3 and leaves the
            ' other three slot-3 fields untouched.
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem3).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem3).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem3).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem3).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 4 Then
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem4).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem4).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem4).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem4).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 5 Then
            ' A type name that matches none of the four strings, at this or any other slot, skips
            ' every inner branch and still returns True.
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem5).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem5).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem5).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem5).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 6 Then
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem6).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem6).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem6).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem6).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 7 Then
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem7).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem7).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem7).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem7).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 8 Then
            ' The fields read here are only used, never cleared, so calling again with index 8
            ' builds another reply from the same cached item.
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem8).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem8).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem8).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem8).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 9 Then
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem9).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem9).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem9).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem9).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        ElseIf theIndex = 10 Then
            ' Index 10 is the last slot handled. Values of 11 or higher, and negative values,
            ' match no branch, and the method returns True without doing anything.
            If theTypeName = "MailItem" Then
                Dim olMailItem As MailItem = CObj(m_olMailItem10).Reply
                JustEraseLinks(olMailItem)
                olMailItem.Display()
                olMailItem = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim olPostItem As PostItem = CObj(m_olPostItem10).Reply
                JustEraseLinks(olPostItem)
                olPostItem.Display()
                olPostItem = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim olMeetingItem As MeetingItem = CObj(m_olMeetingItem10).Reply
                JustEraseLinks(olMeetingItem)
                olMeetingItem.Display()
                olMeetingItem = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim olReportItem As ReportItem = CObj(m_olReportItem10).Reply
                JustEraseLinks(olReportItem)
                olReportItem.Display()
                olReportItem = Nothing
            End If
        End If

        ' Reached only when no error occurred. The explicit return keeps the normal path from
        ' running into the error handler below it.
        Return True
EmergencyExit:
        ' Err.Description carries the text of whatever failed. The message box is the only report
        ' of the failure, and the caller gets no detail beyond the False result.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ReplyItem")
        ' Leaving here without setting a return value yields the Boolean default, False, which
        ' tells the caller that the reply or save did not complete.
        Exit Function
    End Function


End Class
