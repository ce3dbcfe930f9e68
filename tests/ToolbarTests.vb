Imports System.IO
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The toolbar buttons Save Attachments (M3) and Save Emails (M4), and the rule branches of one save (L3).</summary>
Public Class ToolbarTests

    ''' <summary>Changes the toolbar rule with this index in the rules file the module wrote.</summary>
    Private Shared Sub ChangeToolbarRule(ByVal index As Integer, ByVal change As Action(Of CRule))
        ' Index 0 is the Save Attachments rule and index 1 the Save Emails rule, as written on
        ' explorer open. The whole file is loaded and saved back, so the change is already in the
        ' file when a button is pressed.
        Dim rules As New CRules
        rules.Load()
        change(rules.Item(index))
        rules.Save()
    End Sub

    <Fact>
    Public Sub SaveAttachmentsWritesTheAttachmentsIntoTheChosenFolderAndLinksThem()
        ' PromptBeforeFolderSaveWanted makes the button ask first. The scripted answers give Yes
        ' to that prompt and OK to each later message.
        Using host As New TestHost(settings:=New With {.PromptBeforeFolderSaveWanted = "True"})
            Dim chosen As String = host.Dir & "chosen"
            ChangeToolbarRule(0, Sub(r) r.SaveOptionsRootSaveFolder = chosen)
            Dim first = host.Deliver("Inbox", "Invoice", "bob@example.com", host.NewFile("a.txt", "amount 12"), host.NewFile("b.csv", "1;2"))
            Dim second = host.Deliver("Inbox", "Receipt", "ann@example.com", host.NewFile("c.txt", "paid"))
            host.SelectItems("Inbox", first, second)

            Using d As New Dialogs("Yes", "OK", "OK", "OK", "OK")
                ' Two selected mails make the progress form report 1/2, and the last message
                ' counts both saved emails.
                Assert.Equal(1, host.Engine.PressButton(1))
                Assert.Contains("frmProgress 1/2", d.Shown)
                Assert.Equal("Attachment Save Pro: Successfully saved 2 emails", d.Seen.Last())
            End Using

            Assert.Equal("amount 12", File.ReadAllText(Path.Combine(chosen, "a.txt")))
            Assert.Equal("1;2", File.ReadAllText(Path.Combine(chosen, "b.csv")))
            Assert.Equal("paid", File.ReadAllText(Path.Combine(chosen, "c.txt")))
            ' Only the first mail is checked for links. Its attachments are replaced by the
            ' paperclip, and each saved path appears in the body as a file URL.
            Assert.Equal({"Paperclip.ico"}, first.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName))
            Assert.Contains("Attachment saved to file:///" & Path.Combine(chosen, "a.txt"), first.Body)
            Assert.Contains("Attachment saved to file:///" & Path.Combine(chosen, "b.csv"), first.Body)
            Assert.False(first.UnRead Or second.UnRead)
            ' The queue returns to Ready when the run ends, and the chosen folder stays in the
            ' rules file.
            Assert.Equal("EngineQueue: AttachmentSavePro; Status:Ready", host.Engine.Messages.Last())
            Assert.Contains("<SaveOptionsRootSaveFolder>" & chosen & "</SaveOptionsRootSaveFolder>", File.ReadAllText(TestHost.RulesFile))
        End Using
    End Sub

    <Fact>
    Public Sub SaveEmailsWritesEachMailAsAFileInTheRulesFormat()
        Using host As New TestHost(settings:=New With {.ExceptionSuppressSuccessWanted = "True"})
            ChangeToolbarRule(1, Sub(r) r.SaveOptionsRootSaveFolder = host.Dir)
            Dim mail = host.Deliver("Inbox", "Report: May", "bob@example.com", host.NewFile("r.txt", "figures"))
            host.SelectItems("Inbox", mail)

            Using d As New Dialogs("Yes", "OK")
                ' The Save Emails button still shows its prompt and the success message here, each
                ' answered by the scripted replies.
                Assert.Equal(1, host.Engine.PressButton(3))
                Assert.Equal({"Attachment Save Pro: Do you want to save the selected emails in this folder?",
                              "Attachment Save Pro: Successfully saved 1 emails"}, d.Seen)
            End Using

            ' The colon in the subject becomes an underscore in the file name. The file is a MIME
            ' message holding the header, the body and the attachment in base64.
            Dim saved As String = File.ReadAllText(host.Dir & "Report_ May.msg")
            Assert.Contains("Subject: Report: May", saved)
            Assert.Contains("From: bob <bob@example.com>", saved)
            Assert.Contains("Message: Report: May", saved)
            Assert.Contains("filename=""r.txt""", saved)
            Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("figures")), saved)
        End Using
    End Sub

    <Fact>
    Public Sub DeclinedPromptSavesNothingAndFreesTheQueue()
        Using host As New TestHost()
            ChangeToolbarRule(0, Sub(r) r.SaveOptionsRootSaveFolder = host.Dir & "out")
            Dim mail = host.Deliver("Inbox", "Invoice", "bob@example.com", host.NewFile("a.txt", "x"))
            host.SelectItems("Inbox", mail)
            Using d As New Dialogs("No")
                ' Answering No returns 0, creates no folder and leaves the attachment in place,
                ' yet it still frees the engine queue.
                Assert.Equal(0, host.Engine.PressButton(1))
            End Using
            Assert.False(Directory.Exists(host.Dir & "out"))
            Assert.Equal(1, mail.Attachments.Count)
            Assert.Equal("EngineQueue: AttachmentSavePro; Status:Ready", host.Engine.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub EachConditionOfARuleDecidesTheMatch()
        ' This test builds its own application and mail without a TestHost. The attachment is 2048
        ' bytes, and the mail arrived three days and one hour ago.
        Dim app As New Outlook.Application
        Dim mail As Outlook.MailItem = CType(app.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        mail.Subject = "Invoice 42"
        mail.SenderName = "Bob Smith"
        mail.SenderEmailAddress = "bob@example.com"
        mail.Recipients.Add("me@mailbox.example")
        Dim scan As String = Path.Combine(Path.GetTempPath(), "scan.pdf")
        File.WriteAllBytes(scan, New Byte(2047) {})
        mail.Attachments.Add(scan)
        mail.ReceivedTime = Now.AddDays(-3).AddHours(-1)
        Dim d As New Dialogs()

        ' Each case: the condition, its value, the size quantifier, and whether the mail matches.
        For Each c In {("Subject", "invoice", "", True), ("Subject", "receipt", "", False), ("To", "me@mailbox", "", True), ("To", "someone", "", False),
                       ("SenderName", "bob", "", True), ("SenderName", "ann", "", False), ("SenderAddress", "*@example.com", "", True),
                       ("SenderAddress", "*@example.org", "", False), ("Filename", "*.pdf", "", True), ("Filename", "*.doc", "", False),
                       ("AttachmentSize", "1", "Greater", True), ("AttachmentSize", "2", "Greater", False), ("AttachmentSize", "3", "Less", True),
                       ("AttachmentSize", "2", "Less", False), ("EmailAgeOver", "2", "", True), ("EmailAgeOver", "3", "", False),
                       ("EmailAgeUnder", "4", "", True), ("EmailAgeUnder", "3", "", False)}
            ' Each case sets one condition on a fresh rule. The 2048 bytes sit exactly on the
            ' value 2, so both Greater 2 and Less 2 fail. The age counts as 3, so Over 3 and Under
            ' 3 fail while Over 2 and Under 4 match.
            Dim rule As New CRule With {.Enabled = True, .ConditionAttachmentSizeQuantifierValue = c.Item3}
            ' CallByName builds property names such as ConditionTypeSubjectWanted and
            ' ConditionSubjectValue from the case.
            CallByName(rule, "ConditionType" & c.Item1 & "Wanted", CallType.Let, True)
            CallByName(rule, "Condition" & c.Item1 & "Value", CallType.Let, c.Item2)
            Assert.True(c.Item4 = rule.IsAMatch(mail), c.Item1 & " " & c.Item2)
        Next
        ' A rule with ConditionTypeAllWanted matches any mail, but only while it is enabled.
        Assert.True(New CRule With {.Enabled = True, .ConditionTypeAllWanted = True}.IsAMatch(mail))
        Assert.False(New CRule With {.Enabled = False, .ConditionTypeAllWanted = True}.IsAMatch(mail))
        ' The plain Dialogs is disposed before the scripted one opens, and nothing may have been
        ' shown during the cases.
        d.Dispose()
        Assert.Empty(d.Seen)
        ' A size whose bytes overflow cannot be compared: the error is shown and the mail does not match.
        Using failed As New Dialogs("OK")
            Assert.False(New CRule With {.Enabled = True, .ConditionTypeAttachmentSizeWanted = True, .ConditionAttachmentSizeValue = 3000000}.IsAMatch(mail))
            Assert.StartsWith("AttachmentSavePro.CRule.IsAMatch: Error occurred.", Assert.Single(failed.Seen))
        End Using
    End Sub

    <Fact>
    Public Sub SavedNamesFollowTheRenameKeywordsNumberingOverwriteAndExclusions()
        Using host As New TestHost()
            ' The rename keywords build names from the sender name, the subject and the attachment
            ' name. With overwrite off, a clash gets a number, and tool.exe is excluded by the
            ' list.
            Dim rule As New CRule With {.Enabled = True, .ConditionTypeAllWanted = True, .SaveOptionsRootSaveFolder = host.Dir,
                .SaveOptionsAutomaticRenameWanted = True, .SaveOptionsRenameKeywords = "<sender name> <subject> <attachment name>",
                .SaveOptionsRenameOverwriteWanted = False, .SaveOptionsRemoveAttachmentWanted = False, .SaveOptionsAddURLWanted = False,
                .SaveOptionsRetainPaperclipWanted = False, .SaveOptionsExclusionList = "*.exe;*.bat"}
            Dim mail = host.Deliver("Inbox", "Q2", "bob@example.com", host.NewFile("report.txt", "first"), host.NewFile("tool.exe", "MZ"))

            Using d As New Dialogs()
                Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))
                ' The input report.txt is rewritten with "second" and attached again, so the mail
                ' now holds two report.txt attachments.
                File.WriteAllText(host.Dir & "in/report.txt", "second")
                mail.Attachments.Add(host.Dir & "in/report.txt")
                Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))
                rule.SaveOptionsRenameOverwriteWanted = True
                Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))
                Assert.Empty(d.Seen)
            End Using

            ' Trace: the first save writes "bob Q2 report.txt" with "first". The second, with
            ' overwrite off, writes the two report.txt attachments as -1 and -2. The third, with
            ' overwrite on, writes both onto "bob Q2 report.txt", and the later one leaves
            ' "second". Nothing is removed, so the mail keeps 3 attachments.
            Assert.Equal({"bob Q2 report-1.txt", "bob Q2 report-2.txt", "bob Q2 report.txt"},
                         Directory.GetFiles(host.Dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
            Assert.Equal("second", File.ReadAllText(host.Dir & "bob Q2 report.txt"))
            Assert.Equal(3, mail.Attachments.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MimickedFoldersCategoriesAndReadStateFollowTheRule()
        Using host As New TestHost(settings:=New With {.SaveEmailsAs2 = 2})
            ' Mimic recreates the mail's folder path under the root folder. SaveEmailsAs2 at 2
            ' adds the mail as Plan.txt beside its attachment.
            Dim rule As New CRule With {.Enabled = True, .ConditionTypeAllWanted = True, .SaveOptionsRootSaveFolder = host.Dir, .SaveOptionsSaveEmailsWanted = True,
                .SaveOptionsMimicWanted = True, .SaveOptionsRemoveAttachmentWanted = False, .SaveOptionsRetainPaperclipWanted = False,
                .ActionsCategorySuccessfulWanted = True, .ActionsCategoriesSuccessful = "Saved", .ActionsPostProcessEmail = 1}
            Dim mail = host.Deliver("Inbox\Clients", "Plan", "bob@example.com", host.NewFile("plan.txt", "p"))
            ' The mail starts out read, so the UnRead assert proves that ActionsPostProcessEmail 1
            ' marked it unread.
            mail.UnRead = False

            Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))
            rule.SaveOptionsIncludeMailboxNameWanted = True
            ' The second save adds the mailbox level, which gives Mailbox/Inbox/Clients.
            Assert.True(rule.SaveEmailAndAttachments(Nothing, mail))

            Assert.True(File.Exists(host.Dir & "Inbox/Clients/plan.txt"))
            Assert.StartsWith("From:" & vbTab & "bob", File.ReadAllText(host.Dir & "Inbox/Clients/Plan.txt"))
            Assert.True(File.Exists(host.Dir & "Mailbox/Inbox/Clients/plan.txt"))
            ' A successful save adds the category from ActionsCategoriesSuccessful.
            Assert.Contains("Saved", mail.Categories)
            Assert.True(mail.UnRead)
            Assert.Contains("Attachment saved to file:///" & host.Dir & "\Inbox\Clients/plan.txt", mail.Body)
        End Using
    End Sub
End Class
