Imports System.IO
Imports System.Text.RegularExpressions
Imports AttachmentSavePro.AttachmentSaveProShared

''' <summary>The shared library's public calls, with these tests as their callers (L1, L2, L5-L8).</summary>
Public Module Library
    ''' <summary>The host (settings and rules file reset, module started) and a Redemption session over its store.</summary>
    Public Function NewHost(Optional ByVal settings As Object = Nothing) As TestHost
        Dim host As New TestHost(openExplorer:=False, settings:=settings)
        ' Sets the shared folder-list check flag, so rule loads in every test built on this host
        ' run with it on.
        GlobalShared.m_CheckFolderList = True
        ' Opens a Redemption session on the host's own MAPI session, so Redemption lookups see the
        ' folders and items the host creates. The FetchRDOFolder test reads the session back from
        ' this field.
        AttachmentSaveRoutines.m_rdoSession = New Redemption.RDOSession With {.MAPIOBJECT = host.App.Session.MAPIOBJECT}
        Return host
    End Function

    Public Function Monitored(ByVal host As TestHost, ByVal path As String) As COutlookFolder
        Dim f = host.Folder(path)
        ' Copies the live folder's path, entry id and store id: the three values a monitored
        ' folder keeps in the rules file.
        Return New COutlookFolder With {.FullPathName = f.FolderPath, .EntryId = f.EntryID, .StoreId = f.StoreID}
    End Function
End Module

''' <summary>L1 rules store and L2 rule texts and copy.</summary>
Public Class RulesTests

    <Fact>
    Public Sub SaveWritesARulesFileThatLoadReadsBackToTheSameRules()
        Using host = NewHost()
            Dim rules As New CRules
            ' The tag holds &, < and >, so the saved file must escape them. The other properties
            ' cover booleans, strings, an enum, numbers, a date and a path for the round trip.
            Dim rule As New CRule With {.Tag = "R & D <x>", .Enabled = True, .ConditionTypeSubjectWanted = True, .ConditionSubjectValue = "Invoice",
                .SaveOptionsEmailFormat = Redemption.rdoSaveAsType.olHTML, .ActionsPostProcessEmail = 1, .ConditionAttachmentSizeValue = 500,
                .DateLastUsed = #5/6/2024 7:08:09 AM#, .SaveOptionsRootSaveFolder = host.Dir}
            rule.MonitoredFolderList.Add(Monitored(host, "Inbox\Clients"))
            rule.MonitoredFolderList.Add(Monitored(host, "Inbox"))
            rules.Add(rule)
            Dim second As New CRule With {.RuleId = 1, .Tag = "Second"}
            ' The second rule also watches Inbox, giving a folder shared by two rules for the
            ' unique-folder check below.
            second.MonitoredFolderList.Add(Monitored(host, "Inbox"))
            rules.Add(second)
            Assert.True(rules.Save())
            ' The tag must appear escaped as an XML element in the file.
            Assert.Contains("<Tag>R &amp; D &lt;x&gt;</Tag>", File.ReadAllText(TestHost.RulesFile))

            Dim loaded As New CRules
            Assert.True(loaded.Load())
            Assert.Equal(2, loaded.Count())
            ' Comparing each rule's XML form checks every stored property at once.
            Assert.Equal(rules.Item(0).AsXML(), loaded.Item(0).AsXML())
            Assert.Equal(rules.Item(1).AsXML(), loaded.Item(1).AsXML())
            ' Inbox is watched by both rules but is listed once, and each entry is the folder's
            ' last path element.
            Assert.Equal("Clients; Inbox", loaded.UniqueMonitoredFolders().AsAList())
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndLoadUseTheConfiguredLocationOrTheBackupGiven()
        Using host = NewHost()
            ' Points the rules-location setting at a file in the test directory, and
            ' FetchRulesLocation must return it.
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "FileSettingsLocation", host.Dir & "rules.xml")
            Assert.Equal(host.Dir & "rules.xml", CRules.FetchRulesLocation())
            Dim rules As New CRules
            rules.Add(New CRule With {.Tag = "One"})
            Assert.True(rules.Save())
            ' Saving with a path writes a backup there without moving the configured location, so
            ' the default rules file is never created.
            Assert.True(rules.Save(host.Dir & "backup.xml"))
            Assert.False(File.Exists(TestHost.RulesFile))
            rules.Add(New CRule With {.Tag = "Two"})
            ' After this save the configured file holds two rules while the backup still holds
            ' one.
            rules.Save()
            Dim configured As New CRules, backup As New CRules
            Assert.True(configured.Load())
            Assert.True(backup.Load(host.Dir & "backup.xml"))
            Assert.Equal(2, configured.Count())
            Assert.Equal(1, backup.Count())
            ' Loading a file that does not exist still reports success.
            Assert.True(New CRules().Load(host.Dir & "none.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub LoadReportsAMissingFolderAndKeepsItsIds()
        ' Three queued OK answers match the three messages this load raises.
        Using host = NewHost(), d As New Dialogs("OK", "OK", "OK")
            Dim rule As New CRule With {.Tag = "Watch"}
            ' A folder whose ids match nothing in the store.
            rule.MonitoredFolderList.Add(New COutlookFolder With {.FullPathName = "\\Mailbox\Gone", .EntryId = "gone", .StoreId = "old"})
            Dim rules As New CRules
            rules.Add(rule)
            rules.Save()

            Dim loaded As New CRules
            Assert.True(loaded.Load())
            ' The unresolved folder keeps the entry id it was saved with.
            Assert.Equal("gone", loaded.Item(0).MonitoredFolderList.Item(0).EntryId)
            ' The first two messages name the folder and the rule. The third is a generic error
            ' from the same check, so only its start is compared.
            Assert.Equal({"AttachmentSavePro.CheckAndFixFolder: Folder \\Mailbox\Gone in rule Watch missing.",
                          "Folder Path Not found: Folder \\Mailbox\Gone in rule Watch missing."}, d.Seen.Take(2))
            Assert.StartsWith("AttachmentSavePro.CheckAndFixFolder: Error occurred.", d.Seen(2))
        End Using
    End Sub

    <Fact>
    Public Sub AMalformedFileIsReportedAndLoadsNothingPastTheFault()
        ' Five OK answers cover the messages from both broken loads.
        Using host = NewHost(), d As New Dialogs("OK", "OK", "OK", "OK", "OK")
            ' Truncated XML: Load returns False and adds no rule.
            File.WriteAllText(TestHost.RulesFile, "<AttachmentSaveRules><Rule>")
            Dim broken As New CRules
            Assert.False(broken.Load())
            Assert.Equal(0, broken.Count())

            ' Rule A has a folder with stale ids. Rule B has an Enabled value that is not a
            ' boolean, and C follows it.
            Dim text As String = "<AttachmentSaveRules><Rule><Tag>A</Tag><MonitoredFolders><MonitoredFolder0 entryId=""stale"" storeId=""old"">\\Mailbox\Inbox</MonitoredFolder0></MonitoredFolders></Rule>" &
                "<Rule><Tag>B</Tag><Enabled>maybe</Enabled></Rule><Rule><Tag>C</Tag></Rule></AttachmentSaveRules>"
            File.WriteAllText(TestHost.RulesFile, text)
            Dim partly As New CRules
            Assert.False(partly.Load())
            ' Only A is kept, so the load stops at B and never reaches C.
            Assert.Equal(1, partly.Count())
            Assert.Equal("A", partly.Item(0).Tag)
            ' A failed load leaves the file on disk exactly as written.
            Assert.Equal(text, File.ReadAllText(TestHost.RulesFile))
            Assert.Equal(5, d.Seen.Count)
            ' The first message comes from the truncated file and the fourth from the load that
            ' stops at B. Only their starts are compared.
            Assert.StartsWith("AttachmentSavePro.ReadSettingsFromXML: Error occurred at line 2.", d.Seen(0))
            Assert.StartsWith("AttachmentSavePro.ReadSettingsFromXML: Error occurred at line 500.", d.Seen(3))
        End Using
    End Sub

    <Fact>
    Public Sub RulesAreFoundByIdOrTagAndRemovedById()
        Dim rules As New CRules
        For i = 0 To 2
            rules.Add(New CRule With {.RuleId = i, .Tag = "T" & i})
        Next
        Assert.Equal(3, rules.Count())
        Assert.Equal("T1", rules.Item(1).Tag)
        ' Find looks up by RuleId and returns the stored object itself, or Nothing for an unknown
        ' id.
        Assert.Same(rules.Item(2), rules.Find(2))
        Assert.Null(rules.Find(7))
        Assert.Same(rules.Item(0), rules.FindByTag("T0"))
        ' FindByTag is case-sensitive: "t0" does not match "T0".
        Assert.Null(rules.FindByTag("t0"))
        rules.RemoveByRuleId(1)
        ' Removing an absent id changes nothing. After removing id 1 two rules remain, so index 2
        ' throws.
        rules.RemoveByRuleId(9)
        Assert.Equal({"T0", "T2"}, {rules.Item(0).Tag, rules.Item(1).Tag})
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() rules.Item(2))
    End Sub

    <Fact>
    Public Sub LoadButtonRuleReadsTheFileAndReportsAMissingRule()
        Using host = NewHost(), d As New Dialogs("OK", "OK")
            Dim rules As New CRules
            rules.Add(New CRule With {.Tag = "Other"})
            ' The button rule is added second and comes back from the file with RuleId 1.
            rules.Add(New CRule With {.Tag = "Save Attachments (toolbar button)"})
            rules.Save()
            Dim button = New CRules().LoadButtonRule("Save Attachments (toolbar button)")
            Assert.Equal(1, button.RuleId)
            Assert.Null(New CRules().LoadButtonRule("Save Emails (toolbar button)"))
            ' A missing rule returns Nothing, and the message names the rule and the rule count of
            ' 2. A second message follows, whose text is not checked.
            Assert.Equal("Attachment Save Pro: Error: Rule Save Emails (toolbar button) was not found in 2 rules.  Create a rule with this name and try again.", d.Seen(0))
            Assert.Equal(2, d.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RuleTextsDescribeItsConditionsActionsAndFolders()
        Using host = NewHost()
            Dim rule As New CRule With {.ConditionTypeSubjectWanted = True, .ConditionSubjectValue = "Invoice", .ConditionTypeAttachmentSizeWanted = True,
                .ConditionAttachmentSizeQuantifierValue = "Greater", .ConditionAttachmentSizeValue = 500, .ConditionTypeEmailAgeUnderWanted = True, .ConditionEmailAgeUnderValue = 3}
            ' Conditions are joined with AND in the order subject, attachment size, email age,
            ' with size in KB and age in days.
            Assert.Equal("Subject contains 'Invoice' AND Attachment is Greater than 500 KB AND Email is under 3 days old", rule.ConditionsAsText())
            rule.ConditionTypeAllWanted = True
            ' The all-emails flag replaces the whole condition text.
            Assert.Equal("All emails", rule.ConditionsAsText())
            ' A rule with no conditions gives an empty string.
            Assert.Equal("", New CRule().ConditionsAsText())

            ' With no action flags set, the text still describes saving all attachments and
            ' marking the email read. It begins with a space.
            Assert.Equal(" all attachments and mark the email as read", rule.ActionsAsText())
            Dim acting As New CRule With {.SaveOptionsSaveEmailsWanted = True, .ActionsExecuteProgramWanted = True, .ActionsCategorySuccessfulWanted = True,
                .ActionsCategoriesSuccessful = "Saved", .ActionsPostProcessEmail = 2, .ActionsMoveToFolderWanted = True, .ActionsMoveToFolderName = "Done", .ActionsDeleteWanted = True}
            ' With ActionsPostProcessEmail = 2 the text speaks of a successful conversion. The
            ' program part reads 'Copy' though no program is set on this rule.
            Assert.Equal(" the email and all attachments and execute 'Copy' and give the email the category 'Saved' if successful conversion and move the email to folder Done and delete the email", acting.ActionsAsText())

            rule.MonitoredFolderList.Add(Monitored(host, "Inbox"))
            rule.MonitoredFolderList.Add(Monitored(host, "Inbox\Clients"))
            ' Folder names come out in insertion order, Inbox before Clients, not sorted.
            Assert.Equal("Inbox; Clients", rule.MonitoredFolderListAsText())
        End Using
    End Sub

    <Fact>
    Public Sub CopyRuleToCopiesAllButTheIdAndDatesIntoNewFolders()
        Using host = NewHost()
            Dim source As New CRule With {.RuleId = 3, .Tag = "Source", .Enabled = True, .ConditionTypeToWanted = True, .ConditionToValue = "me",
                .SaveOptionsRenameKeywords = "<subject>", .ActionsExecuteBuiltInFolder = host.Dir, .DateCreated = #1/2/2020#, .DateModified = #1/2/2020#}
            source.MonitoredFolderList.Add(Monitored(host, "Inbox"))
            Dim target As New CRule With {.RuleId = 7}
            ' The target keeps its own RuleId of 7 and receives newer creation dates than the
            ' source.
            Assert.True(source.CopyRuleTo(target))
            Assert.Equal(7, target.RuleId)
            Assert.True(target.DateCreated > source.DateCreated)
            ' Monitored folders are copied as new objects, so editing one rule's folders does not
            ' touch the other's.
            Assert.NotSame(source.MonitoredFolderList.Item(0), target.MonitoredFolderList.Item(0))
            ' Drops the two-space-indented RuleId and Date... elements, so every other part of the
            ' two XML forms must match.
            Dim strip = Function(xml As String) Regex.Replace(xml, "  <(RuleId|Date\w+)>.*\r?\n", "")
            Assert.Equal(strip(source.AsXML()), strip(target.AsXML()))
        End Using
    End Sub

    <Fact>
    Public Sub ASuccessfulSaveMakesTheRuleDirty()
        Using host = NewHost()
            Dim rule As New CRule With {.Enabled = True, .ConditionTypeAllWanted = True, .SaveOptionsRootSaveFolder = host.Dir}
            Assert.False(rule.IsDirty())
            ' The first argument is Nothing. The rule is clean before and dirty after a save that
            ' succeeds.
            Assert.True(rule.SaveEmailAndAttachments(Nothing, host.Deliver("Inbox", "Report", "a@example.com", host.NewFile("a.txt", "data"))))
            Assert.True(rule.IsDirty())
        End Using
    End Sub
End Class

''' <summary>L5 GlobalShared helpers.</summary>
Public Class GlobalSharedTests

    <Fact>
    Public Sub MakeValidPathReplacesIllegalCharactersKeepsTheDriveAndCollapsesDoubledBackslashes()
        ' Illegal characters become "-" by default, and the colon after the drive letter is kept.
        Assert.Equal("C:\a-b-c", GlobalShared.MakeValidPath("C:\a:b?c"))
        ' With "_" as replacement, '#' and '/' are replaced and the doubled backslash after the
        ' drive collapses to one.
        Assert.Equal("C:\dir_1\a_b.txt", GlobalShared.MakeValidPath("C:\\dir#1\a/b.txt", "_"))
        ' The leading double backslash of a UNC path is kept.
        Assert.Equal("\\server\share\a-b", GlobalShared.MakeValidPath("\\server\share\a*b"))
    End Sub

    <Fact>
    Public Sub PathsSplitAndXmlTextRoundTrips()
        Dim folder As String = Nothing, name As String = Nothing
        ' Splits at the last separator and keeps it on the folder part.
        Assert.True(GlobalShared.PathParsing("C:\dir\a.pdf", folder, name))
        Assert.Equal({"C:\dir\", "a.pdf"}, {folder, name})
        ' Forward slashes split too, and a trailing separator leaves an empty name.
        GlobalShared.PathParsing("/tmp/dir/", folder, name)
        Assert.Equal({"/tmp/dir/", ""}, {folder, name})
        ' '&' is escaped even where it already starts an entity, so "&lt;" becomes "&amp;lt;".
        Assert.Equal("a&amp;lt;b &lt;c&gt; &amp; d", GlobalShared.XMLEncode("a&lt;b <c> & d"))
        ' Decoding reverses the &lt;, &gt; and &amp; entities.
        Assert.Equal("a<b> & c", GlobalShared.XMLDecode("a&lt;b&gt; &amp; c"))
    End Sub

    <Fact>
    Public Sub MyDeleteFileRemovesAFileAndReportsAMissingOne()
        Using host = NewHost()
            Dim file = host.NewFile("a.txt", "x")
            Assert.True(GlobalShared.MyDeleteFile(file))
            Assert.False(IO.File.Exists(file))
            ' Deleting a file that is already gone returns False instead of throwing.
            Assert.False(GlobalShared.MyDeleteFile(file))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteProgramReplacesAnExistingCopyAndSkipsAMissingFolder()
        Using host = NewHost()
            Dim target = Directory.CreateDirectory(host.Dir & "target").FullName
            Dim copied = host.NewFile("copied.txt", "new")
            File.WriteAllText(Path.Combine(target, "copied.txt"), "old")
            ' Copying over an existing file replaces its content and leaves the source in place.
            GlobalShared.ExecuteProgram(copied, target, "Copy")
            Assert.True(File.Exists(copied))
            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "copied.txt")))
            Dim kept = host.NewFile("kept.txt", "k")
            ' A Move into a folder that does not exist does nothing, and the source stays.
            GlobalShared.ExecuteProgram(kept, host.Dir & "none", "Move")
            Assert.True(File.Exists(kept))
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteProgramStartsTheProgramWithTheFile()
        Using host = NewHost(), d As New Dialogs("OK")
            ' The script writes its first argument to ran.txt, which the test then reads next to
            ' the script.
            Dim program = host.NewFile("run.sh", "#!/bin/sh" & vbLf & "echo ""$1"" > ran.txt" & vbLf)
            Process.Start("chmod", "+x " & program).WaitForExit()
            ' "%1" marks where the saved file's path goes. The path contains a space and must
            ' arrive as one argument, since the script echoes "$1" whole.
            GlobalShared.ExecuteProgram(program & "%1", host.Dir & "saved file.txt", "")
            Dim ran = Path.Combine(Path.GetDirectoryName(program), "ran.txt")
            ' The program is not awaited, so the test polls for its output for up to five seconds.
            Dim waited = Stopwatch.StartNew()
            While Not File.Exists(ran) AndAlso waited.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal(host.Dir & "saved file.txt", File.ReadAllText(ran).TrimEnd())
            ' A program that does not exist yields exactly one error message.
            GlobalShared.ExecuteProgram(host.Dir & "missing.sh", "x", "")
            Assert.StartsWith("AttachmentSavePro.ProcessStart: Error occurred.", Assert.Single(d.Seen))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsReturnsTheChosenPdfAndRemembersItsFolder()
        Using host = NewHost(), d As New Dialogs("Save", "Save", "Cancel")
            Dim other = Directory.CreateDirectory(host.Dir & "other").FullName
            ' The first dialog accepts the proposed path. Its folder is stored as SaveAsMRUPath
            ' without the trailing slash.
            Assert.Equal(host.Dir & "report.pdf", GlobalShared.SaveAs(host.Dir & "report.pdf"))
            Assert.Equal(host.Dir.TrimEnd("/"c), host.Setting("SaveAsMRUPath"))
            ' The dialog opens in the remembered folder rather than "other", so the returned path
            ' is in host.Dir.
            Assert.Equal(host.Dir & "next.pdf", GlobalShared.SaveAs(Path.Combine(other, "next.pdf")))
            ' Cancel returns an empty string and leaves the remembered folder as it was.
            Assert.Equal("", GlobalShared.SaveAs(Path.Combine(other, "last.pdf")))
            Assert.Equal(host.Dir.TrimEnd("/"c), host.Setting("SaveAsMRUPath"))
            Assert.Equal(3, d.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FetchSaveFolderReturnsTheRootOrTheFolderChosenAndKeepsTheRootOnCancel()
        Using host = NewHost(), d As New Dialogs("OK", "Cancel")
            Dim root = Directory.CreateDirectory(host.Dir & "root").FullName
            Dim rule As New CRule With {.SaveOptionsRootSaveFolder = root}
            ' Without the prompt setting, the rule's root folder is returned and no dialog opens.
            Assert.Equal(root, GlobalShared.FetchSaveFolder(rule))
            Assert.Empty(d.Seen)
            ' With prompting on, OK returns the root and Cancel returns an empty string. The
            ' rule's root folder stays unchanged either way.
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "PromptBeforeFolderSaveWanted", "True")
            Assert.Equal(root, GlobalShared.FetchSaveFolder(rule))
            Assert.Equal("", GlobalShared.FetchSaveFolder(rule))
            Assert.Equal(root, rule.SaveOptionsRootSaveFolder)
            Assert.Equal(2, d.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FetchSaveFolderReportsABadSettingAndExecuteProgramOnPdfItsMessage()
        Using host = NewHost(New With {.PromptBeforeFolderSaveWanted = "maybe"}), d As New Dialogs("OK", "OK")
            ' A prompt setting that is not a boolean makes FetchSaveFolder report an error and
            ' return Nothing.
            Assert.Null(GlobalShared.FetchSaveFolder(New CRule))
            ' ExecuteProgramOnPDF shows a not-implemented message naming the path, yet returns
            ' True.
            Assert.True(GlobalShared.ExecuteProgramOnPDF("a.pdf"))
            Assert.StartsWith("AttachmentSavePro.FetchSaveFolder: Error occurred.", d.Seen(0))
            Assert.Equal("AttachmentSavePro.ExecuteProgramOnPDF: Error occurred.  Command not implemented: a.pdf", d.Seen(1))
        End Using
    End Sub
End Class

''' <summary>L6 links to saved attachments in a mail's body (the module's forward, reply and delete take the rest).</summary>
Public Class LinkTests

    <Fact>
    Public Sub CheckForLinkFindsALinkWhosePhraseIsBrokenOverLines()
        ' The phrase before the link is split across a line break, and the link must still be
        ' found.
        Dim text = "Hi" & vbCrLf & "Attachment" & vbCrLf & "saved to <file:///C:\out\a.txt>" & vbCrLf & "Bye"
        Dim pos = 1, file = ""
        ' pos starts at 1 and afterwards equals text.IndexOf(">") + 1, so a second search from
        ' there finds no more links.
        Assert.True(CheckForLink(text, pos, "TEXT", file, False))
        Assert.Equal("C:\out\a.txt", file)
        Assert.Equal(text.IndexOf(">") + 1, pos)
        Assert.False(CheckForLink(text, pos, "TEXT", file, False))
        pos = 1
        ' In "OTHER" mode a bare link is accepted, and its doubled backslashes become single ones.
        Assert.True(CheckForLink("<file:///C:\\out\\b.txt>", pos, "OTHER", file, False))
        Assert.Equal("C:\out\b.txt", file)
    End Sub

    <Fact>
    Public Sub LinkedFilesAreAttachedAndTheItemSaved()
        Using host = NewHost()
            Dim mail = host.Deliver("Inbox", "Report", "a@example.com")
            Dim file = host.NewFile("a b.txt", "data")
            ' The path arrives with spaces written as %20, and the file is attached under its real
            ' name "a b.txt".
            Assert.True(TestAttachmentLink(mail, file.Replace(" ", "%20")))
            ' Changing the subject unsaves the item, so the final Saved check shows
            ' AddAttachmentFromLink saves it.
            mail.Subject = "Changed"
            Assert.True(AddAttachmentFromLink(mail, host.NewFile("c.txt", "data")))
            ' A path to no file returns False and attaches nothing, leaving two attachments.
            Assert.False(AddAttachmentFromLink(mail, host.Dir & "none.txt"))
            Assert.Equal({"a b.txt", "c.txt"}, mail.Attachments.Cast(Of Microsoft.Office.Interop.Outlook.Attachment).Select(Function(a) a.FileName))
            Assert.True(mail.Saved)
        End Using
    End Sub

    <Fact>
    Public Sub StripPathLeavesTheFileName()
        ' Both '/' and '\' act as separators, and a bare name comes back unchanged.
        Assert.Equal("a.txt", StripPath("file:///C:/out/a.txt"))
        Assert.Equal("b.txt", StripPath("C:\out\b.txt"))
        Assert.Equal("c.txt", StripPath("c.txt"))
    End Sub
End Class

''' <summary>L7 waiting for a file and setting its dates.</summary>
Public Class FileTests

    <Fact>
    Public Sub WaitForFileOpensAnExistingFileAndGivesUpOnAMissingOne()
        Using host = NewHost()
            ' An existing file opens at once, while a missing one makes the wait return False.
            Assert.True(WaitForFile(host.NewFile("a.txt", "x"), "AttachmentSavePro", "Attachment Save Pro"))
            Assert.False(WaitForFile(host.Dir & "none.txt", "AttachmentSavePro", "Attachment Save Pro"))
        End Using
    End Sub

    <Fact>
    Public Sub WaitForFileByTheOtherMethodWaitsWhileAnotherHandleHoldsTheFile()
        ' Selects the "Old" wait method through the settings.
        Using host = NewHost(New With {.WaitForFileMethod = "Old"})
            Dim file = host.NewFile("held.txt", "x")
            ' flock holds a lock on the file for three seconds and creates the ".held" marker once
            ' it has the lock. The loop waits for that marker so the check runs while the lock is
            ' held.
            Using holder = Process.Start("flock", file & " -c ""touch " & file & ".held; sleep 3""")
                While Not IO.File.Exists(file & ".held")
                    Threading.Thread.Sleep(20)
                End While
                ' While the lock is held the wait returns False. Once the holder exits it returns
                ' True.
                Assert.False(WaitForFile(file, "AttachmentSavePro", "Attachment Save Pro"))
                holder.WaitForExit()
            End Using
            Assert.True(WaitForFile(file, "AttachmentSavePro", "Attachment Save Pro"))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeDateToSetsTheFileTimesAndReportsABadDate()
        Using host = NewHost(), d As New Dialogs("OK")
            Dim file = host.NewFile("a.txt", "x")
            ' The date string sets both the last-write and last-access times.
            Assert.True(ChangeDateTo(file, "2020-01-02 03:04:05"))
            Assert.Equal(#1/2/2020 3:04:05 AM#, IO.File.GetLastWriteTime(file))
            Assert.Equal(#1/2/2020 3:04:05 AM#, IO.File.GetLastAccessTime(file))
            ' An unparsable date returns False with a single message about the creation time.
            Assert.False(ChangeDateTo(file, "someday"))
            Assert.StartsWith("AttachmentSavePro.ChangeDateTo: Error occurred changing file creation time.", Assert.Single(d.Seen))
        End Using
    End Sub
End Class

''' <summary>L8 Outlook folders of the rules.</summary>
Public Class FolderTests

    <Fact>
    Public Sub FetchOutlookFolderFindsTheFolderByIdOrTheInboxByName()
        Using host = NewHost(), d As New Dialogs("OK")
            Dim clients = host.Folder("Inbox\Clients")
            Dim byId As New COutlookFolder With {.EntryId = clients.EntryID}
            ' With only an entry id, the lookup returns that same folder object and fills in path,
            ' name and store id.
            Assert.Same(clients, byId.FetchOutlookFolder(host.App))
            Assert.Equal({"\\Mailbox\Inbox\Clients", "Clients", clients.StoreID}, {byId.FullPathName, byId.Name, byId.StoreId})
            ' With only a name, "Inbox" resolves to the Inbox.
            Dim byName As New COutlookFolder With {.Name = "Inbox"}
            Assert.Same(host.Folder("Inbox"), byName.FetchOutlookFolder(host.App))
            Assert.Equal("\\Mailbox\Inbox", byName.FullPathName)
            ' An unknown id returns Nothing and shows one error naming the folder's path.
            Assert.Null(New COutlookFolder With {.EntryId = "none", .FullPathName = "\\Mailbox\Gone"}.FetchOutlookFolder(host.App))
            Assert.StartsWith("AttachmentSavePro.COutlookFolder.FetchOutlookFolder: Error occurred fetching folder \\Mailbox\Gone.", Assert.Single(d.Seen))
        End Using
    End Sub

    <Fact>
    Public Sub FetchRDOFolderFindsTheFolderByIdPathOrDefaultName()
        Using host = NewHost()
            Dim session = AttachmentSaveRoutines.m_rdoSession
            Dim clients = host.Folder("Inbox\Clients")
            Dim byId As New COutlookFolder With {.EntryId = clients.EntryID}
            Assert.Equal(clients.EntryID, byId.FetchRDOFolder(session).EntryID)
            Assert.Equal({"\\Mailbox\Inbox\Clients", "Clients", clients.StoreID}, {byId.FullPathName, byId.Name, byId.StoreId})
            ' With a stale entry id, the path finds the folder, and the stored id stays "moved".
            Dim byPath As New COutlookFolder With {.EntryId = "moved", .FullPathName = "\\Mailbox\Inbox\Clients"}
            Assert.Equal(clients.EntryID, byPath.FetchRDOFolder(session).EntryID)
            Assert.Equal("moved", byPath.EntryId)
            ' A default folder name such as "Sent Items" resolves, and its entry id is written
            ' back.
            Dim byName As New COutlookFolder With {.Name = "Sent Items"}
            Assert.Equal("Sent Items", byName.FetchRDOFolder(session).Name)
            Assert.Equal(host.Folder("Sent Items").EntryID, byName.EntryId)
            ' An unknown name and path give Nothing.
            Assert.Null(New COutlookFolder With {.Name = "Elsewhere", .FullPathName = "\\Mailbox\Gone"}.FetchRDOFolder(session))
        End Using
    End Sub

    <Fact>
    Public Sub FolderListsFindListWriteAndClearTheirFolders()
        Using host = NewHost(), d As New Dialogs("OK")
            Dim clients = host.Folder("Inbox\Clients")
            Dim list As New COutlookFolders With {.olApp = host.App}
            Assert.True(list.Add(Monitored(host, "Inbox")))
            ' This folder has only ids. Its name and path are filled in, as the XML and list text
            ' below show.
            Assert.True(list.Add(New COutlookFolder With {.EntryId = clients.EntryID, .StoreId = clients.StoreID}))
            Assert.Equal(2, list.Count)
            ' Find matches on entry id and store id together, so a different store id does not
            ' match.
            Assert.True(list.Find(New COutlookFolder With {.EntryId = clients.EntryID, .StoreId = clients.StoreID}))
            Assert.False(list.Find(New COutlookFolder With {.EntryId = clients.EntryID, .StoreId = "other"}))
            ' Each folder becomes an element named by its index, with the ids as attributes and
            ' the full path as text, indented one step deeper than the wrapper.
            Assert.Equal(" <MonitoredFolders>" & vbCrLf &
                         "   <MonitoredFolder0 entryId=""" & host.Folder("Inbox").EntryID & """ storeId=""" & clients.StoreID & """>\\Mailbox\Inbox</MonitoredFolder0>" & vbCrLf &
                         "   <MonitoredFolder1 entryId=""" & clients.EntryID & """ storeId=""" & clients.StoreID & """>\\Mailbox\Inbox\Clients</MonitoredFolder1>" & vbCrLf &
                         " </MonitoredFolders>" & vbCrLf, list.ToXML(" "))
            Assert.Equal("Inbox; Clients", list.AsAList())
            Assert.Equal("Clients", list.Item(1).Name)
            ' An index past the end returns Nothing and reports one error instead of throwing.
            Assert.Null(list.Item(2))
            ' Clear empties the list, and its text becomes an empty string.
            list.Clear()
            Assert.Equal(0, list.Count)
            Assert.Equal("", list.AsAList())
            Assert.StartsWith("AttachmentSavePro.COutlookFolders.Item: Error occurred.", Assert.Single(d.Seen))
        End Using
    End Sub
End Class
