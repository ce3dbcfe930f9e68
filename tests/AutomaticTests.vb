Imports System.IO
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>M5: a mail arriving in a monitored folder is saved by every matching rule, with the rule's actions.</summary>
Public Class AutomaticTests

    ''' <summary>A rule saving every mail's attachments into folder, monitoring these Outlook folders.</summary>
    Private Shared Function NewRule(ByVal folder As String, ParamArray monitored As Outlook.MAPIFolder()) As CRule
        ' ConditionTypeAllWanted makes every mail match. Paperclip, URL and attachment removal are
        ' all off, so saving leaves the mail's body and attachments as they were. Dir ends with a
        ' separator, so the Tag is just the last folder name. For example, Dir & "saved" gives
        ' "saved", the rule name that appears in the fix message checked further down.
        Dim rule As New CRule With {.Enabled = True, .ConditionTypeAllWanted = True, .SaveOptionsRootSaveFolder = folder,
            .SaveOptionsRetainPaperclipWanted = False, .SaveOptionsAddURLWanted = False, .SaveOptionsRemoveAttachmentWanted = False,
            .Tag = Path.GetFileName(folder)}
        For Each f In monitored
            ' Each monitored folder is stored by entry id, store id and path. The stale-id test
            ' depends on the path alone still finding the folder.
            rule.MonitoredFolderList.Add(New COutlookFolder With {.EntryId = f.EntryID, .StoreId = f.StoreID, .FullPathName = f.FolderPath})
        Next
        Return rule
    End Function

    ''' <summary>Writes the rules file as the module writes it, then opens the explorer.</summary>
    Private Shared Sub Start(ByVal host As TestHost, ParamArray rules As CRule())
        Dim all As New CRules
        For Each r In rules
            all.Add(r)
        Next
        ' The rules file is written before the explorer opens. That is why every caller builds its
        ' TestHost with openExplorer:=False.
        all.Save()
        host.Engine.OpenExplorer()
    End Sub

    <Fact>
    Public Sub ArrivingMailIsSavedByEveryMatchingRuleOfItsFolder()
        ' The Dialogs object has no answers, so any dialog that appears is cancelled and recorded.
        ' The final Assert.Empty then shows that none appeared.
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim inbox = host.Folder("Inbox"), clients = host.Folder("Inbox\Clients")
            Dim invoices = NewRule(host.Dir & "invoices", clients)
            invoices.ConditionTypeAllWanted = False
            invoices.ConditionTypeSubjectWanted = True
            invoices.ConditionSubjectValue = "invoice"
            Dim disabled = NewRule(host.Dir & "disabled", clients)
            disabled.Enabled = False
            ' Four rules are set up. "all" watches Inbox and Clients. "invoices" watches Clients
            ' but needs "invoice" in the subject. "inbox" watches Inbox only, not its Clients
            ' subfolder. "disabled" watches Clients but is switched off.
            Start(host, NewRule(host.Dir & "all", inbox, clients), invoices, NewRule(host.Dir & "inbox", inbox), disabled)

            ' Traced through the rules: "Invoice 7" in Clients is saved by "all" and "invoices".
            ' "Hello" is saved by "all" only. "Invoice 8" lands in Sent Items, which no rule
            ' watches.
            Dim mail = host.Deliver("Inbox\Clients", "Invoice 7", "bob@example.com", host.NewFile("i7.txt", "seven"))
            host.Deliver("Inbox\Clients", "Hello", "ann@example.com", host.NewFile("hello.txt", "hi"))
            host.Deliver("Sent Items", "Invoice 8", "me@example.com", host.NewFile("i8.txt", "eight"))

            ' The subject "Invoice 7" matches the condition "invoice" despite the different case,
            ' and the test relies on that.
            Assert.Equal("seven", File.ReadAllText(host.Dir & "invoices/i7.txt"))
            Assert.True(File.Exists(host.Dir & "all/i7.txt") AndAlso File.Exists(host.Dir & "all/hello.txt"))
            Assert.False(File.Exists(host.Dir & "invoices/hello.txt"))
            ' Neither of these rules ever saved anything, so their root folders must not have been
            ' created at all.
            Assert.False(Directory.Exists(host.Dir & "inbox") OrElse Directory.Exists(host.Dir & "disabled"))
            Assert.False(File.Exists(host.Dir & "all/i8.txt"))
            Assert.Empty(d.Seen)

            ' This is the job id seen in the queue messages: an MD5-based GUID built from the
            ' module name, the folder's entry id, the subject, the received time and the mail's
            ' entry id, in that order.
            Dim guid As String = ElnetoShared.CYSUtil.YSUtil_GetMD5FromStringConvertToGUID("AttachmentSavePro" & clients.EntryID & mail.Subject & mail.ReceivedTime.ToString() & mail.EntryID).ToString()
            ' Only the first four messages are checked, which are the ones for the first delivered
            ' mail. The queue prefix is stripped before comparing.
            Assert.Equal({"Status:Processing; " & guid, "Status:Busy", "Status:Done; " & guid & "; Complete", "Status:Ready"},
                         host.Engine.Messages.Take(4).Select(Function(m) m.Replace("EngineQueue: AttachmentSavePro; ", "")))
            Dim saved As New CRules
            saved.Load()
            ' Indexes start at 0, as rules.Item(0) in the deleted-items tests shows. Item(1) is
            ' "invoices", which saved i7.txt and so got a last-used date. Item(2) is "inbox",
            ' which matched nothing and so keeps Date.MinValue.
            Assert.NotEqual(Date.MinValue, saved.Item(1).DateLastUsed)
            Assert.Equal(Date.MinValue, saved.Item(2).DateLastUsed)
        End Using
    End Sub

    <Fact>
    Public Sub RuleActionsFollowTheSave()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim done = host.Folder("Inbox\Done")
            Dim moving = NewRule(host.Dir & "saved", host.Folder("Inbox"))
            moving.ActionsCategorySuccessfulWanted = True
            moving.ActionsCategoriesSuccessful = "Filed"
            moving.ActionsPostProcessEmail = 1
            moving.ActionsMoveToFolderWanted = True
            moving.ActionsMoveToFolderEntryId = done.EntryID
            moving.ActionsMoveToFolderStoreId = done.StoreID
            moving.ActionsExecuteProgramWanted = True
            ' "Copy" copies the saved file into the copies folder, so plan.txt ends up in both
            ' "saved" and "copies".
            moving.ActionsExecuteBuiltInCommand = "Copy"
            moving.ActionsExecuteBuiltInFolder = host.Dir & "copies"
            ' The test creates the target folder of the built-in commands itself; the rules only
            ' name it.
            Directory.CreateDirectory(host.Dir & "copies")
            Dim deleting = NewRule(host.Dir & "deleted", host.Folder("Inbox\Old"))
            deleting.ActionsDeleteWanted = True
            deleting.ActionsExecuteProgramWanted = True
            ' "Move" takes old.txt out of "deleted" into "copies", which is why the asserts below
            ' find it only in copies.
            deleting.ActionsExecuteBuiltInCommand = "Move"
            deleting.ActionsExecuteBuiltInFolder = host.Dir & "copies"
            Start(host, moving, deleting)

            Dim mail = host.Deliver("Inbox", "Plan", "bob@example.com", host.NewFile("plan.txt", "p"))
            Dim old = host.Deliver("Inbox\Old", "Old", "bob@example.com", host.NewFile("old.txt", "o"))

            ' The moving rule's move action put the mail in Inbox\Done. The deleting rule's delete
            ' action put the other mail in Deleted Items.
            Assert.Same(done, mail.Parent)
            Assert.Equal("Filed", mail.Categories)
            Assert.True(mail.UnRead)
            Assert.True(File.Exists(host.Dir & "saved/plan.txt") AndAlso File.Exists(host.Dir & "copies/plan.txt"))
            Assert.Same(host.App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems), old.Parent)
            Assert.False(File.Exists(host.Dir & "deleted/old.txt"))
            Assert.Equal("o", File.ReadAllText(host.Dir & "copies/old.txt"))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub FailedSaveMarksTheMailAndLeavesTheRulesFileAsItWas()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim rule = NewRule(host.Dir & "saved", host.Folder("Inbox"))
            rule.ActionsCategoryFailureWanted = True
            rule.ActionsCategoriesFailure = "Not saved"
            Start(host, rule)
            Dim before As String = File.ReadAllText(TestHost.RulesFile)

            ' The mail has no attachments, so the rule saves nothing and its failure category is
            ' applied instead.
            Dim mail = host.Deliver("Inbox", "No files", "bob@example.com")
            mail.UnRead = False

            Assert.Equal("Not saved", mail.Categories)
            ' A failed save must not rewrite the rules file, for example with a new last-used
            ' date.
            Assert.Equal(before, File.ReadAllText(TestHost.RulesFile))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub StaleFolderIdIsFixedOnLoadFromItsPath()
        ' The single "OK" answers the message that reports the folder fix.
        Using host As New TestHost(openExplorer:=False), d As New Dialogs("OK")
            ' No folder is passed here. The only monitored folder added is one whose entry and
            ' store ids are wrong but whose path is right.
            Dim rule = NewRule(host.Dir & "saved")
            rule.MonitoredFolderList.Add(New COutlookFolder With {.EntryId = "stale", .StoreId = "old", .FullPathName = "\\Mailbox\Inbox\Clients"})
            ' The folder is created so that the stored path resolves when the rule is checked.
            host.Folder("Inbox\Clients")
            ' This flag turns on the check that repairs folder ids while the rules are loaded.
            GlobalShared.m_CheckFolderList = True
            Start(host, rule)

            host.Deliver("Inbox\Clients", "Plan", "bob@example.com", host.NewFile("plan.txt", "p"))

            Assert.Equal({"AttachmentSavePro.CheckAndFixFolder: Folder \\Mailbox\Inbox\Clients in rule saved fixed."}, d.Seen)
            Assert.True(File.Exists(host.Dir & "saved/plan.txt"))
            ' The repaired entry id is written back to the rules file.
            Assert.Contains("entryId=""" & host.Folder("Inbox\Clients").EntryID & """", File.ReadAllText(TestHost.RulesFile))
        End Using
    End Sub

    <Fact>
    Public Sub StorageItemIsReportedAsAnErrorAndSkipped()
        Using host As New TestHost()
            Dim inbox = host.Folder("Inbox")
            ' The StorageItem goes straight to YSItemEvent, bypassing delivery. The module is
            ' expected to report its type as unsupported and then return the queue to Ready.
            Dim item As Object = New Outlook.StorageItem(host.App) With {.Subject = "settings"}
            host.Module.YSItemEvent(ElnetoInterfaceEngine.EventSelectors.EventSelectorType.ItemEvent, item, False, inbox.EntryID, inbox.StoreID)
            Assert.Contains(host.Engine.Messages, Function(m) m.Contains("Status:Error; ") AndAlso m.EndsWith("; Not Support type: StorageItem"))
            Assert.Equal("EngineQueue: AttachmentSavePro; Status:Ready", host.Engine.Messages.Last())
        End Using
    End Sub
End Class
