Imports System.IO
Imports AttachmentSavePro
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Forward, reply and reply all of a processed mail from an opened mail (M7) and from the explorer
''' (M8), and the tracking of opened mails: write, send and close (M9).
''' </summary>
Public Class ResponseTests

    ''' <summary>A mail whose attachments a rule saved, removed and linked, leaving the paperclip.</summary>
    Private Shared Function SavedMail(ByVal host As TestHost, ByVal subject As String, ParamArray names As String()) As Outlook.MailItem
        ' Each name becomes an input file whose text is "content of" plus the name. The rule
        ' matches every mail and saves into the test folder, so later tests find the saved files
        ' directly under host.Dir.
        Dim mail = host.Deliver("Inbox", subject, "bob@example.com", names.Select(Function(n) host.NewFile(n, "content of " & n)).ToArray())
        Dim rule As New CRule With {.Enabled = True, .ConditionTypeAllWanted = True, .SaveOptionsRootSaveFolder = host.Dir}
        Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))
        Return mail
    End Function

    ''' <summary>
    ''' Names keeps the attachment order, so asserts on it also check the order in which files were
    ''' reattached.
    ''' </summary>
    Private Shared Function Names(ByVal item As Outlook.OutlookItem) As String()
        Return item.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName).ToArray()
    End Function

    Private Shared Function Shown(ByVal host As TestHost) As Outlook.OutlookItem
        ' After a handled forward or reply, the add-in shows its own draft, and the only way to
        ' reach that draft is the current item of the active inspector.
        Return CType(host.App.ActiveInspector().CurrentItem, Outlook.OutlookItem)
    End Function

    <Fact>
    Public Sub ForwardOfAnOpenedMailReattachesTheSavedFilesAndShowsTheDraft()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt", "b.txt")
            mail.Display()

            ' UserForward gives Nothing here because the add-in takes over the forward of a
            ' tracked open mail; the eleventh-mail test shows that an untracked mail gets a
            ' response back instead.
            Assert.Null(mail.UserForward())

            Dim draft = Shown(host)
            Assert.Equal("FW: Invoice", draft.Subject)
            Assert.Same(host.Folder("Drafts"), draft.Parent)
            Assert.Equal({"a.txt", "b.txt"}, Names(draft))
            ' Reading back the first attachment proves it was attached from the saved file and not
            ' copied from the paperclip.
            Dim copy As String = Path.Combine(host.Dir, "copy.txt")
            draft.Attachments(1).SaveAsFile(copy)
            Assert.Equal("content of a.txt", File.ReadAllText(copy))
            ' The links are stripped from the draft only, while the original mail keeps them.
            Assert.DoesNotContain("Attachment saved to", draft.Body)
            Assert.Contains("Attachment saved to", mail.Body)
            ' No message box may appear anywhere in the flow.
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ReplyOfAnOpenedMailShowsItWithoutTheLinks()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt")
            mail.Display()

            Assert.Null(mail.UserReply())

            Dim reply = Shown(host)
            Assert.Equal("RE: Invoice", reply.Subject)
            ' The reply goes to the original sender and quotes the original header, but none of
            ' the save links.
            Assert.Equal("bob@example.com", reply.To)
            Assert.Contains("Message: Invoice", reply.Body)
            Assert.DoesNotContain("Attachment saved to", reply.Body)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ForwardFromTheExplorerEditsTheInlineResponse()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt")
            host.SelectItems("Inbox", mail)

            ' From the explorer the forward is not taken over: the response is the explorer's
            ' inline response, and the add-in edits it afterwards.
            Dim response As Outlook.MailItem = mail.UserForward()
            Assert.Same(response, host.App.ActiveExplorer().ActiveInlineResponse)
            ' The edit runs on a timer, so the test pumps the Windows Forms message queue for up
            ' to ten seconds until the response has been saved. Without DoEvents the timer could
            ' not fire on this thread.
            Dim until As Date = Now.AddSeconds(10)
            While Not response.Saved AndAlso Now < until
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While

            Assert.Equal({"a.txt"}, Names(response))
            Assert.DoesNotContain("Attachment saved to", response.Body)
            Assert.Same(host.Folder("Drafts"), response.Parent)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AResponseSentBeforeTheTimerTicksLeavesNothingToDo()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt")
            host.SelectItems("Inbox", mail)

            Dim response As Outlook.MailItem = mail.UserForward()
            ' Sending at once moves the response to Sent Items before the deferred edit runs.
            ' Pumping for a second lets the timer fire, and it must then do nothing and show no
            ' message.
            Assert.True(response.UserSend())
            Dim until As Date = Now.AddSeconds(1)
            While Now < until
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While

            Assert.Same(host.Folder("Sent Items"), response.Parent)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub WriteSendAndCloseOfOpenedMailsAreTracked()
        Using host As New TestHost(), d As New Dialogs()
            ' The module is cast to its concrete class so the tracking lists can be read.
            Dim tracker = CType(host.Module, CAttachmentSavePro)
            Dim mail = host.Deliver("Inbox", "Note", "bob@example.com")
            mail.Display()
            Dim draft = CType(host.App.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
            draft.Display()

            ' Saving an opened received mail puts its EntryID on the user-saved list. Saving the
            ' new draft, which was opened second, puts it on the pending list under the name
            ' m_olMailItem2.
            Assert.True(mail.UserSave())
            Assert.True(tracker.IsOnUserSavedList(mail.EntryID))
            Assert.True(draft.UserSave())
            Assert.True(tracker.IsOnPendingList("m_olMailItem2"))
            ' Send must still work for a tracked draft and must file it in Sent Items.
            Assert.True(draft.UserSend())
            Assert.Same(host.Folder("Sent Items"), draft.Parent)
            Assert.True(mail.UserClose())
            ' Closing the mail leaves no inspector open, so the draft's inspector is also gone
            ' after sending.
            Assert.Null(host.App.ActiveInspector())
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AnEleventhOpenedMailIsNotTrackedUntilASlotIsFreed()
        Using host As New TestHost(), d As New Dialogs()
            ' Twelve mails are delivered and eleven are opened. The eleventh, mails(10), finds no
            ' free slot, so its forward comes back as a normal response.
            Dim mails = Enumerable.Range(1, 12).Select(Function(i) host.Deliver("Inbox", "Mail " & i, "bob@example.com")).ToList()
            For Each m In mails.Take(11)
                m.Display()
            Next

            Assert.NotNull(mails(10).UserForward())
            ' Closing the first mail frees its slot. The twelfth mail, opened afterwards, is
            ' therefore tracked, and its forward is taken over and gives Nothing.
            Assert.True(mails(0).UserClose())
            mails(11).Display()
            Assert.Null(mails(11).UserForward())
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ForwardLeavesOutAFileThatIsGone()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt", "b.txt")
            ' The saved files lie directly in host.Dir, so deleting b.txt there leaves the forward
            ' only a.txt to reattach, with no error shown.
            File.Delete(host.Dir & "b.txt")
            mail.Display()

            mail.UserForward()

            Assert.Equal({"a.txt"}, Names(Shown(host)))
            Assert.DoesNotContain("Attachment saved to", Shown(host).Body)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Theory>
    <InlineData("TEXT")>
    <InlineData("RTF")>
    <InlineData("HTML")>
    Public Sub ReplyErasesTheLinksInEachBodyFormat(ByVal format As String)
        Using host As New TestHost(), d As New Dialogs()
            ' Each body format gets a mail with two links. Reply all must keep the original text
            ' while removing those links.
            Dim mail = DeletedItemsTests.LinkedMail(host, format, host.NewFile("a.txt", "a"), host.NewFile("b.txt", "b"))
            mail.Display()

            mail.UserReplyAll()

            Assert.Equal("RE: Linked", Shown(host).Subject)
            Assert.Contains("Hi", Shown(host).Body)
            Assert.DoesNotContain("Attachment saved to", Shown(host).Body)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub MailsOfTheOutboxAreLeftAsTheyAre()
        Using host As New TestHost(), d As New Dialogs()
            Dim mail = SavedMail(host, "Invoice", "a.txt")
            ' Moving the mail to the Outbox and showing that folder makes the add-in leave the
            ' forward alone, so the response keeps the paperclip and the link text.
            mail.Move(host.Folder("Outbox"))
            host.App.ActiveExplorer().CurrentFolder = host.Folder("Outbox")
            mail.Display()

            Dim response As Outlook.MailItem = mail.UserForward()

            Assert.Equal({"Paperclip.ico"}, Names(response))
            Assert.Contains("Attachment saved to", response.Body)
            Assert.Empty(d.Seen)
        End Using
    End Sub
End Class
