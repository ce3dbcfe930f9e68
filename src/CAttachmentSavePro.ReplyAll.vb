' Builds Reply All responses for Outlook items the class holds in numbered fields, strips their
' links through JustEraseLinks, and shows them. For index zero it instead cleans and saves the
' item open in the current Outlook window. The caller passes a slot index and a type name: the
' index picks a group of four fields (mail, post, meeting, report), and the name picks which of
' the four is read. Option Strict Off is what lets the untyped ReplyAll calls and the
' Object-to-interop assignments compile, so member and type checks happen only at run time. The
' function reports True whenever it finishes without an exception, whether or not any branch did
' work.
Option Strict Off
Option Explicit On

Imports ElnetoInterfaceEngine
Imports ElnetoTimers
Imports ElnetoShared

Partial Public Class CAttachmentSavePro
    Implements IModuleAPI

    ' Make a choke set to eliminate run time error for
    ' 10. Since we are saving flags back to the value of the 
    ' E space in Outlook item, 10 is also part of the
    ' choke set for the iteration of the running total of 
    ' attachments, index i. The root causing of this error is
    ' the 30-day Demo limit. They excess item is index of 10
    ' and has no attachments needing to be filtered.

    'We tried using a collection, but we got all kinds of
    '  issues. In the end, we used this brute force approach.

    Private Function ReplyAllItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean
        '***********************************************************************************
        '* NAME: ReplyAllItem
        '*
        '* SYNOPSIS: Function ReplyAllItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean
        '*
        '* Description: ReplyAllItem uses theIndex parameter to determine which of the 10
        '* stored items gets a Reply All with its links erased.
        '* On theIndex = 0 the Mail, Post, Meeting or Report Item is extracted from the
        '* active Inspector, its links are erased and it is saved.
        '*
        '***********************************************************************************
        ReplyAllItem = False

        ' Holds the item taken from the open window in the index-zero path. It is Object because
        ' its Outlook type is found only at run time, by name.
        Dim theReplyAllItem As Object

        ' Index zero ignores theTypeName and the stored fields entirely and acts on whatever item
        ' is open now. Every other index acts on a stored field and builds a new reply from it.
        If theIndex = 0 Then
            Dim theApp As Microsoft.Office.Interop.Outlook.Application
            Dim theInspector As Microsoft.Office.Interop.Outlook.Inspector
            ' The Outlook application comes from the shared engine rather than being created here,
            ' so this method relies on that engine having been set up before it is called.
            theApp = AttachmentSaveProShared.GlobalShared.m_engine.olApp
            ' ActiveInspector gives the topmost standalone item window, or Nothing when none is
            ' open.
            theInspector = theApp.ActiveInspector
            ' A missing inspector is not treated as an error; the code falls back to the main
            ' explorer window.
            If theInspector Is Nothing Then
                ' In this case, the reason is likely that we are sitting on the
                '  Inline Response form and the wrong API is getting it.
                Dim expl As Microsoft.Office.Interop.Outlook.Explorer
                expl = AttachmentSaveProShared.GlobalShared.m_engine.olApp.ActiveExplorer
                ' An inline response is a reply being composed inside the main window. Reading it
                ' through the explorer reaches the item that has no standalone inspector of its
                ' own.
                theReplyAllItem = expl.ActiveInlineResponse
                ' GetInspector is called late-bound on the Object variable, so the steps below can
                ' use one path for both the standalone and the inline case.
                theInspector = theReplyAllItem.GetInspector
            End If
            ' Whichever route found the inspector, the item is read again from CurrentItem, so
            ' anything the inline branch stored in theReplyAllItem is replaced here.
            theReplyAllItem = theInspector.CurrentItem
            ' Activate brings that window to the front before its content is changed and saved.
            theInspector.Activate()
            ' The type is decided from the live item, not from theTypeName, so the caller's name
            ' cannot send this path down the wrong branch. An item whose name matches none of the
            ' four cases is left untouched and is not saved.
            Dim theName As String = GALTAVELUtil.OutlookTypeName(theReplyAllItem)
            If theName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                ' Under Option Strict Off this Object-to-MailItem assignment is an implicit
                ' run-time cast. The name test above makes the two types agree.
                theMail = theReplyAllItem
                JustEraseLinks(theMail)
                ' Save writes the cleaned item back so the erased links stay gone. Unlike the
                ' numbered slots, nothing new is created or displayed here.
                theMail.Save()
                ' Setting the variable to Nothing drops this method's hold on the Outlook object;
                ' the same pattern follows every typed branch below.
                theMail = Nothing
            ElseIf theName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = theReplyAllItem
                JustEraseLinks(thePost)
                thePost.Save()
                thePost = Nothing
            ElseIf theName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = theReplyAllItem
                JustEraseLinks(theMeeting)
                theMeeting.Save()
                theMeeting = Nothing
            ElseIf theName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = theReplyAllItem
                JustEraseLinks(theReport)
                theReport.Save()
                theReport = Nothing
            End If
            ' The untyped reference is cleared too, since it points at the same item as the typed
            ' one.
            theReplyAllItem = Nothing
        ElseIf theIndex = 1 Then
            ' From here on theTypeName chooses among the four fields of the slot. It must be
            ' exactly MailItem, PostItem, MeetingItem or ReportItem; any other string skips the
            ' slot, and the function still returns True.
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                ' CObj forces a late-bound call, so ReplyAll is resolved on the stored object at
                ' run time. It returns a new reply item addressed to all recipients and leaves the
                ' stored item as it was. If the field holds nothing usable, the call raises an
                ' exception and the function never reaches its True result.
                theMail = CObj(m_olMailItem1).ReplyAll
                ' Links are erased on the new reply, not on the stored original.
                JustEraseLinks(theMail)
                ' Display opens the reply for the user to finish; this method neither saves nor
                ' sends it.
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem1).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem1).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem1).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 2 Then
            ' Slots two through nine repeat the slot-one steps exactly, each reading its own
            ' numbered set of four fields. For example, theIndex 3 with theTypeName PostItem
            ' replies to m_olPostItem3.
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem2).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem2).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem2).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem2).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 3 Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem3).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem3).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem3).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem3).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 4 Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem4).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem4).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem4).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem4).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 5 Then
            ' A change to how one slot builds its reply has to be made in every numbered slot, and
            ' in the index-zero path where it applies, because each holds its own copy of the
            ' steps.
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem5).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem5).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem5).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem5).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 6 Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem6).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem6).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem6).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem6).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 7 Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem7).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem7).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem7).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem7).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 8 Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem8).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem8).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem8).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem8).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = 9 Then
            ' Slot nine is the last one reached by a fixed number; the next branch compares
            ' against a field instead.
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                theMail = CObj(m_olMailItem9).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem9).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem9).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem9).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        ElseIf theIndex = m_demoLimit Then
            If theTypeName = "MailItem" Then
                Dim theMail As Microsoft.Office.Interop.Outlook.MailItem
                ' Same steps as the other slots, reading the fields numbered 10.
                theMail = CObj(m_olMailItem10).ReplyAll
                JustEraseLinks(theMail)
                theMail.Display()
                theMail = Nothing
            ElseIf theTypeName = "PostItem" Then
                Dim thePost As Microsoft.Office.Interop.Outlook.PostItem
                thePost = CObj(m_olPostItem10).ReplyAll
                JustEraseLinks(thePost)
                thePost.Display()
                thePost = Nothing
            ElseIf theTypeName = "MeetingItem" Then
                Dim theMeeting As Microsoft.Office.Interop.Outlook.MeetingItem
                theMeeting = CObj(m_olMeetingItem10).ReplyAll
                JustEraseLinks(theMeeting)
                theMeeting.Display()
                theMeeting = Nothing
            ElseIf theTypeName = "ReportItem" Then
                Dim theReport As Microsoft.Office.Interop.Outlook.ReportItem
                theReport = CObj(m_olReportItem10).ReplyAll
                JustEraseLinks(theReport)
                theReport.Display()
                theReport = Nothing
            End If
        End If
        ' Every normal exit passes here, so the function returns True on all paths that finish.
        ' Failures surface as exceptions, not as a False result.
        ReplyAllItem = True

    End Function


End Class
