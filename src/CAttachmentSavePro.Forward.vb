' Forwards an Outlook item after passing it through ReplaceLinksWithAttachments. It acts either on
' the item already open on screen or on one of ten stored item slots held in fields of this
' partial class. For index 0 it finds the active inspector, or the inspector of the explorer's
' inline response, activates it, then rewrites and saves the current item in place. For indexes 1
' to 9, and the index equal to m_demoLimit, it creates a forward of the stored item of the named
' type, rewrites it, and saves it so it gets an EntryID. That ID goes to DisplayFromDrafts, whose
' result becomes the return value. The Outlook application comes from GlobalShared.m_engine, and
' the stored items are fields named by type and slot number, such as m_olMailItem3 or
' m_olReportItem10.
Imports System.Net.Mail
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Win32
Imports AttachmentSavePro.AttachmentSaveProShared
Imports ElnetoShared.GALTAVELUtil
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ElnetoInterfaceEngine


Partial Public Class CAttachmentSavePro
    Implements IModuleAPI


#Region " Forward Item "

    ''' <summary>
    ''' Dispatches on theIndex first and theTypeName second, and theTypeName must match "MailItem",
    ''' "PostItem", "MeetingItem" or "ReportItem" as written. A negative index, an index above 9
    ''' that is not m_demoLimit, or any other type name falls through every branch, and the function
    ''' returns False, the default for an unassigned Boolean result, without touching Outlook. Both
    ''' parameters are ByRef, but neither is assigned here, so the caller's variables come back
    ''' unchanged.
    ''' </summary>
    Private Function ForwardItem(ByRef theIndex As Integer, ByRef theTypeName As String) As Boolean

        ' Index 0 means the item already being composed on screen: it is edited and saved where it
        ' is, and no new forward is created. No value is assigned to ForwardItem on this path, so
        ' callers get False from it even when the save goes through.
        If theIndex = 0 Then ' Forward Currently selected item, not a new item

            ' The Outlook application object is taken from the engine shared through GlobalShared
            ' rather than created here, so this method works on the same Outlook session as the
            ' rest of the add-in.
            Dim app As Outlook.Application = GlobalShared.m_engine.olApp

            ' ActiveInspector is Nothing when no separate item window is active, which is the case
            ' for a reply or forward being written inline in the reading pane of the main window.
            Dim insp As Outlook.Inspector = app.ActiveInspector

            If (insp Is Nothing) Then ' on Explorer form response window
                ' Precondition for this path: the active explorer must have an inline response
                ' open, because ActiveInlineResponse returns Nothing when there is none and the
                ' GetInspector call below then has no object to act on.
                Dim exp As Outlook.Explorer = GlobalShared.m_engine.olApp.ActiveExplorer()

                Dim inlineResponse = exp.ActiveInlineResponse

                ' GetInspector pops the inline response out into its own inspector window, so from
                ' here on both the separate-window case and the inline case share one inspector
                ' variable.
                insp = inlineResponse.GetInspector

                ' Activate brings the popped-out window forward; per the note below, the body of
                ' an inline response is only reachable once this has happened.
                insp.Activate()

            End If

            ' DoEvents pumps the Windows message queue so the activation just requested can
            ' complete before CurrentItem and its Body are read.
            System.Windows.Forms.Application.DoEvents()

            ' Note that you cannot access the body of an inline response inspector until after it has been activated.

            Dim theSelectedObject = insp.CurrentItem

            Dim selitem As String = TypeName(theSelectedObject)

            ' Both the COM TypeName and the OutlookTypeName result are logged so the two can be
            ' compared when an item is not recognised. Only the OutlookTypeName value drives the
            ' branches below.
            WriteToLog("ForwardItem", "Explorer Typename(selItem): " & selitem)

            WriteToLog("ForwardItem", "Explorer MyTypename(selItem): " & OutlookTypeName(theSelectedObject))


            ' selitem is overwritten here, so the TypeName value computed above ends up only in
            ' the log.
            selitem = OutlookTypeName(theSelectedObject)

            ' The four branches differ only in the cast. An item whose type name matches none of
            ' them is left unchanged and unsaved, and the method still returns False.
            If selitem = "MailItem" Then

                ' CType raises an InvalidCastException if the object does not implement MailItem,
                ' so the type-name test just above is what keeps this cast valid.
                Dim m = CType(theSelectedObject, MailItem)

                Dim strBody As String
                ' The body is read only after the inspector was activated above, which is the
                ' ordering the earlier note calls for.
                strBody = m.Body

                ' The item goes through an Object variable and is read back afterwards. If
                ' ReplaceLinksWithAttachments takes its argument by reference and swaps in a
                ' different object, the Save below then acts on that object.
                Dim tempMail As Object = m
                ReplaceLinksWithAttachments(tempMail)
                m = tempMail

                ' Save writes the rewritten item back to its store while it stays open on screen.
                ' m is then cleared so this method keeps no reference to the COM item.
                m.Save()
                m = Nothing

            ElseIf selitem = "PostItem" Then
                ' Same steps as the mail branch for a post, cast to PostItem so that Body and Save
                ' are called early-bound.
                Dim m = CType(theSelectedObject, PostItem)

                Dim strBody As String
                strBody = m.Body

                Dim tempMail As Object = m
                ReplaceLinksWithAttachments(tempMail)
                m = tempMail

                m.Save()
                m = Nothing
            ElseIf selitem = "MeetingItem" Then
                ' Same steps for a meeting request or response, cast to MeetingItem.
                Dim m = CType(theSelectedObject, MeetingItem)
                Dim strBody As String
                strBody = m.Body

                Dim tempMail As Object = m
                ReplaceLinksWithAttachments(tempMail)
                m = tempMail

                m.Save()
                m = Nothing

            ElseIf selitem = "ReportItem" Then
                ' Same steps for a report item such as a delivery report, cast to ReportItem.
                Dim m = CType(theSelectedObject, ReportItem)
                Dim strBody As String
                strBody = m.Body

                Dim tempMail As Object = m
                ReplaceLinksWithAttachments(tempMail)
                m = tempMail

                m.Save()
                m = Nothing
            End If

            ' Clearing the local reference leaves the inspector and its item to Outlook; nothing
            ' else in this method refers to them afterwards.
            theSelectedObject = Nothing


        Else

            ' Each of indexes 1 to 9 reads its own set of four fields; for index 1 these are
            ' m_olMailItem1, m_olPostItem1, m_olMeetingItem1 and m_olReportItem1. The field for
            ' the chosen type must already hold an item before this call.
            If theIndex = 1 Then

                If theTypeName = "MailItem" Then

                    ' CObj makes the Forward call late-bound, so it is resolved on the COM object
                    ' at run time. It returns a new, unsent forward that is separate from the
                    ' stored original.
                    Dim fwdMsgMailItem = CObj(m_olMailItem1).Forward

                    ' Only the new forward is passed to ReplaceLinksWithAttachments, so the stored
                    ' original in m_olMailItem1 is not rewritten by this method.
                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    ' Save must come before EntryID is read, because Outlook assigns an EntryID to
                    ' a new item only once it has been saved. New items are saved to the Drafts
                    ' folder by default.
                    fwdMsgMailItem.Save()

                    ' The EntryID string is the only thing about the new forward that is passed on
                    ' from here.
                    Dim newmailid = fwdMsgMailItem.EntryID

                    ' The reference is dropped before the call below, so only the saved item's ID,
                    ' not this in-memory object, reaches DisplayFromDrafts.
                    fwdMsgMailItem = Nothing

                    ' Whatever DisplayFromDrafts returns becomes the result of ForwardItem.
                    ' Execution then runs to End Function with no further work, since every
                    ' remaining branch is skipped.
                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    ' Unlike the mail and meeting branches, the post forward is cast to PostItem
                    ' with CType. The variable is therefore early-bound, and a result that is not
                    ' a PostItem raises a cast error on this line.
                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem1).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ' Same ending as the mail branch: the saved forward's EntryID decides what
                    ' DisplayFromDrafts opens and what this method returns.
                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    ' The meeting forward stays an Object from the late-bound call, so Save and
                    ' EntryID below are also resolved at run time.
                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem1).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    ' Declaring the variable As ReportItem converts the late-bound Forward result
                    ' on assignment, so the result must be a ReportItem for this line to succeed.
                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem1).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If
            ElseIf theIndex = 2 Then

                ' Index 2 repeats the index 1 steps exactly on the slot 2 fields. Any change to
                ' the forward, rewrite, save and display sequence has to be copied into every
                ' index block to keep them alike.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem2).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem2).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem2).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem2).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = 3 Then

                ' Index 3 follows the same forward, rewrite, save, EntryID and DisplayFromDrafts
                ' sequence on the slot 3 fields.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem3).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem3).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem3).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem3).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = 4 Then

                ' Index 4 works the same way. For example, theIndex 4 with theTypeName "PostItem"
                ' forwards m_olPostItem4, rewrites and saves the forward, reads its EntryID, and
                ' returns DisplayFromDrafts of that ID.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem4).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem4).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem4).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem4).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If


            ElseIf theIndex = 5 Then

                ' Index 5 uses the slot 5 fields with the same sequence of steps.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem5).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem5).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem5).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem5).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = 6 Then

                ' Index 6 uses the slot 6 fields with the same sequence of steps.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem6).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem6).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem6).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem6).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = 7 Then

                ' Index 7 uses the slot 7 fields with the same sequence of steps.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem7).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem7).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem7).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem7).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = 8 Then

                ' Index 8 uses the slot 8 fields with the same sequence of steps.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem8).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem8).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem8).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem8).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If
            ElseIf theIndex = 9 Then

                ' Index 9 uses the slot 9 fields with the same sequence of steps; it is the last
                ' slot selected by a literal number.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem9).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem9).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem9).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem9).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                End If

            ElseIf theIndex = m_demoLimit Then

                ' The tenth slot is chosen by comparing theIndex with m_demoLimit rather than with
                ' a literal. Because the If/ElseIf chain stops at the first match, an m_demoLimit
                ' from 0 to 9 sends that index to the earlier block, and these slot 10 fields are
                ' not reached.
                If theTypeName = "MailItem" Then

                    Dim fwdMsgMailItem = CObj(m_olMailItem10).Forward

                    Dim tempMail As Object = fwdMsgMailItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMailItem = tempMail

                    fwdMsgMailItem.Save()

                    Dim newmailid = fwdMsgMailItem.EntryID

                    fwdMsgMailItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "PostItem" Then

                    Dim fwdMsgPostItem = CType(CObj(m_olPostItem10).Forward, PostItem)

                    Dim tempMail As Object = fwdMsgPostItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgPostItem = tempMail

                    fwdMsgPostItem.Save()

                    Dim newmailid = fwdMsgPostItem.EntryID

                    fwdMsgPostItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "MeetingItem" Then

                    Dim fwdMsgMeetingItem = CObj(m_olMeetingItem10).Forward

                    Dim tempMail As Object = fwdMsgMeetingItem
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgMeetingItem = tempMail

                    fwdMsgMeetingItem.Save()

                    Dim newmailid = fwdMsgMeetingItem.EntryID

                    fwdMsgMeetingItem = Nothing

                    ForwardItem = DisplayFromDrafts(newmailid)

                ElseIf theTypeName = "ReportItem" Then

                    Dim fwdMsgReport As ReportItem = CObj(m_olReportItem10).Forward

                    Dim tempMail As Object = fwdMsgReport
                    ReplaceLinksWithAttachments(tempMail)
                    fwdMsgReport = tempMail

                    fwdMsgReport.Save()

                    Dim newmailid = fwdMsgReport.EntryID

                    fwdMsgReport = Nothing

                    ' This is the last branch; the DisplayFromDrafts result for the slot 10 report
                    ' forward returns straight to the caller.
                    ForwardItem = DisplayFromDrafts(newmailid)

                End If
            End If
        End If

    End Function

#End Region

End Class
