Imports System.IO
Imports System.Threading
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The registry-driven save of AttachmentSaveRoutines (L4), called as a caller of the library calls it.</summary>
Public Class RoutinesTests

    ''' <summary>The save folder of a test, written as Windows paths are (MakeValidPath turns each "/" into "-").</summary>
    Private Shared Function Target(ByVal host As TestHost, Optional ByVal name As String = "out") As String
        ' Example: a Dir of /t/x/ gives \t\x\out\. The trailing backslash matters because link
        ' texts and error messages append file names straight onto this value.
        Return host.Dir.Replace("/", "\") & name & "\"
    End Function

    ''' <summary>CheckForAttachments on the mail, with the shipped language strings and error prompts on.</summary>
    Private Shared Function Save(ByVal host As TestHost, ByVal mail As Object, Optional ByVal saveAll As Integer = 1, Optional ByVal postProcessing As Integer = 0,
                                 Optional ByVal addURL As Integer = 0, Optional ByVal remove As Integer = 0, Optional ByVal readOnlyOption As Integer = 0,
                                 Optional ByVal calledFromSend As Boolean = False, Optional ByVal folder As String = "out") As Integer
        ' The language strings are loaded and handed over before every call, so messages use the
        ' shipped texts. The fourth argument is fixed at 1, and the others come from the optional
        ' parameters. The tests expect 1 after attachments were handled and 0 when no attachment
        ' was saved, even when the email itself was written.
        Dim strings As Dictionary(Of String, String) = Nothing
        ElnetoShared.CYSUtil.YSUtil_LoadLanguageStrings(strings, "AttachmentSavePro")
        AttachmentSaveRoutines.SetLangStrings(strings)
        Return AttachmentSaveRoutines.CheckForAttachments(mail, saveAll, postProcessing, 1, addURL, remove, readOnlyOption, Target(host, folder), calledFromSend)
    End Function

    ''' <summary>The names of the files in a folder of the test, sorted.</summary>
    Private Shared Function Saved(ByVal host As TestHost, Optional ByVal name As String = "out") As String
        ' A missing folder counts as empty, so tests can compare with "" before anything was
        ' created. Ordinal order puts "-" before ".", which gives "a-1.txt a.txt" and "Invoice
        ' 7-1.msg Invoice 7.msg".
        Dim folder As String = Path.Combine(host.Dir, name)
        If Not Directory.Exists(folder) Then Return ""
        Return String.Join(" ", Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Function

    Private Shared Function Invoice(ByVal host As TestHost) As Outlook.MailItem
        ' The two attachments differ in type and size, with a.txt holding 4 bytes and b.pdf 2048.
        ' This lets the name and size filters pick b.pdf alone.
        Return host.Deliver("Inbox", "Invoice 7", "billing@shop.example", host.NewFile("a.txt", "text"), host.NewFile("b.pdf", New String("p"c, 2048)))
    End Function

    <Fact>
    Public Sub CheckForAttachmentsSavesBothAttachmentsAndMarksTheMailRead()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim mail As Outlook.MailItem = Invoice(host)
            ' With saveAll at 1 and no post-processing or removal, both files are written, the
            ' attachments stay and the mail is marked read.
            Assert.Equal(1, Save(host, mail))
            Assert.Equal("a.txt b.pdf", Saved(host))
            Assert.Equal("text", File.ReadAllText(Path.Combine(host.Dir, "out", "a.txt")))
            Assert.Equal(2, mail.Attachments.Count)
            Assert.False(mail.UnRead)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub RemovedAttachmentsLeaveALinkInTheBodyAndThePaperclipAndTheMailIsDeleted(ByVal format As Integer)
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim mail As Outlook.MailItem = Invoice(host)
            ' The values are the Outlook body formats plain (1), HTML (2) and rich text (3). Only
            ' HTML gets the link as an anchor; the others get it as text in angle brackets.
            mail.BodyFormat = format
            ' Post-processing 2 ends with the mail in Deleted Items, as asserted below, and
            ' removal leaves only the paperclip.
            Assert.Equal(1, Save(host, mail, postProcessing:=2, addURL:=1, remove:=1))
            Assert.Equal("a.txt b.pdf", Saved(host))
            Assert.Equal({"Paperclip.ico"}, mail.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName))
            Dim link As String = "file:///" & Target(host) & "a.txt"
            If format = 2 Then
                Assert.Contains("<a href=""" & link & """>" & link & "</a>", mail.HTMLBody)
            Else
                Assert.Contains("Attachment saved to <" & link & ">", mail.Body)
            End If
            Assert.Equal("Deleted Items", CType(mail.Parent, Outlook.MAPIFolder).Name)
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AnAttachmentThatCannotBeSavedStaysAndTheMailIsNotDeleted()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs("OK")
            Dim mail As Outlook.MailItem = Invoice(host)
            ' A directory named a.txt inside the target makes writing that attachment fail. The
            ' error dialog is answered OK and b.pdf is still saved and removed, while a.txt stays
            ' attached and the mail is not moved.
            Directory.CreateDirectory(Path.Combine(host.Dir, "out", "a.txt"))
            Assert.Equal(1, Save(host, mail, postProcessing:=2, remove:=1))
            Assert.Equal("b.pdf", Saved(host))
            Assert.Equal({"a.txt"}, mail.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName))
            Assert.Equal("Inbox", CType(mail.Parent, Outlook.MAPIFolder).Name)
            Assert.StartsWith("AttachmentSavePro.SaveAttachment: Error occurred at or near line 8.", Assert.Single(d.Seen))
        End Using
    End Sub

    <Fact>
    Public Sub APostsAttachmentsAreSavedAndRunThroughTheCommandLineGiven()
        ' ExecuteWanted and ExecuteOn make the command line from the registry run after the save,
        ' with %1 standing for the saved file.
        Using host As New TestHost(openExplorer:=False, settings:=New With {.ExecuteWanted = 1, .ExecuteOn = 1}), d As New Dialogs()
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "ExecuteCommandLine", "cmd.exe /c copy %1 " & Path.Combine(host.Dir, "copies"))
            Directory.CreateDirectory(Path.Combine(host.Dir, "copies"))
            ' A post item rather than a mail is passed in, since Save accepts any item object.
            Dim post As Object = host.App.CreateItem(Outlook.OlItemType.olPostItem)
            post.Subject = "Minutes"
            post.Attachments.Add(host.NewFile("m.txt", "minutes"))
            host.Folder("Inbox").Deliver(post)
            Assert.Equal(1, Save(host, post))
            Assert.Equal("m.txt", Saved(host))
            ' The command runs outside the test's control, so the copy is awaited for up to five
            ' seconds.
            Assert.True(SpinWait.SpinUntil(Function() Saved(host, "copies") = "m.txt", 5000))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub WhenSendingTheOptionsRemoveTheAttachmentsAndPutTheSavedFilesInTheRecycleBin()
        Using host As New TestHost(openExplorer:=False, settings:=New With {.SendRemoveAttachments = 1, .SendDeleteAttachments = 1, .RetainPaperclip = 0}), d As New Dialogs()
            Dim mail As Outlook.MailItem = Invoice(host)
            ' With saveAll at 0 and calledFromSend set, the send options decide the outcome.
            ' Nothing lands in the target folder, the attachments are removed without a paperclip,
            ' and the removed files go to the recycle bin.
            Assert.Equal(1, Save(host, mail, saveAll:=0, calledFromSend:=True))
            Assert.Equal("", Saved(host))
            Assert.Equal(0, mail.Attachments.Count)
            ' The recycle bin here is the desktop trash folder under HOME. The newest a*.txt is
            ' read because earlier runs may have left older copies there.
            Dim trash As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".local", "share", "Trash", "files")
            Assert.Equal("text", File.ReadAllText(Directory.GetFiles(trash, "a*.txt").OrderBy(Function(f) File.GetLastWriteTime(f)).Last()))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AFolderThatCannotBeMadeIsReportedWithTheShippedTextsAndNothingIsSaved()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs("OK")
            Dim mail As Outlook.MailItem = Invoice(host)
            ' NewFile placed a.txt in the input folder "in", so a target of in\a.txt names an
            ' existing file and cannot become a folder. The shipped message is shown, 0 is
            ' returned, and both attachments stay even though removal was asked for.
            Assert.Equal(0, Save(host, mail, remove:=1, folder:="in\a.txt"))
            Assert.Equal({"AttachmentSavePro: Could not create the folder " & Target(host, "in\a.txt") & vbCrLf & "The attachment was not saved."}, d.Seen)
            Assert.Equal(2, mail.Attachments.Count)
        End Using
    End Sub

    <Theory>
    <InlineData("SubjectLine", "invoice", "a.txt b.pdf")>
    <InlineData("EmailFrom", "shop.example", "a.txt b.pdf")>
    <InlineData("ReceivedDate", "30 days", "a.txt b.pdf")>
    <InlineData("AttachmentName", "*.pdf", "b.pdf")>
    <InlineData("AttachmentSize", "1", "b.pdf")>
    Public Sub EachFilterSavesOnlyWhatItMatches(ByVal filter As String, ByVal value As String, ByVal expected As String)
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            ' Each filter is switched on by its "Enabled" setting plus a value. The other mail
            ' fails the filter and returns 0. The invoice is backdated 40 days so that the "30
            ' days" value also admits it, and it saves only what the filter lets through.
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", filter & "Enabled", "1")
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", filter, value)
            Dim other As Outlook.MailItem = host.Deliver("Inbox", "Hello", "friend@home.example", host.NewFile("c.txt", "hi"))
            Assert.Equal(0, Save(host, other, saveAll:=0))
            Assert.Equal("", Saved(host))
            Dim mail As Outlook.MailItem = Invoice(host)
            mail.ReceivedTime = Now.AddDays(-40)
            Assert.Equal(1, Save(host, mail, saveAll:=0))
            Assert.Equal(expected, Saved(host))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub SavingTheEmailOnlyWritesItInBothFormatsAndCopiesItWithTheCommand()
        Using host As New TestHost(openExplorer:=False, settings:=New With {.SaveEmailsWanted = 1, .SaveAttachmentsWanted = 0, .SaveEmailsAs1 = 2, .SaveEmailsAs2 = 3,
                                   .ExecuteWanted = 1, .ExecuteOn = 0, .DOSSelectedOption = 1, .DOSCommand = "copy"}), d As New Dialogs()
            ' The email is written twice, as .eml and as .txt, following the two SaveEmailsAs
            ' settings. 0 is returned because no attachment was saved, yet EmailsSavedCount is 2.
            ' The copy command from DOSCommand takes only the .txt into DOSDestinationPath.
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "DOSDestinationPath", Path.Combine(host.Dir, "copies"))
            Directory.CreateDirectory(Path.Combine(host.Dir, "copies"))
            Dim mail As Outlook.MailItem = Invoice(host)
            Assert.Equal(0, Save(host, mail))
            Assert.Equal(2, AttachmentSaveRoutines.EmailsSavedCount)
            Assert.Equal("Invoice 7.eml Invoice 7.txt", Saved(host))
            Assert.StartsWith("From:" & vbTab & "billing", File.ReadAllText(Path.Combine(host.Dir, "out", "Invoice 7.txt")))
            Assert.Contains("Content-Disposition: attachment; filename=""b.pdf""", File.ReadAllText(Path.Combine(host.Dir, "out", "Invoice 7.eml")))
            Assert.Equal(2, mail.Attachments.Count)
            Assert.True(SpinWait.SpinUntil(Function() Saved(host, "copies") = "Invoice 7.txt", 5000))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteProgramOnEmailMovesTheFileIntoTheFolderThroughCmd()
        Using host As New TestHost(openExplorer:=False, settings:=New With {.ExecuteOn = 2, .DOSSelectedOption = 1, .DOSCommand = "Move"}), d As New Dialogs()
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "DOSDestinationPath", Path.Combine(host.Dir, "moved"))
            Directory.CreateDirectory(Path.Combine(host.Dir, "moved"))
            ' NewFile writes into the folder "in". After the Move command runs through cmd, that
            ' folder must be empty and the file must be present in "moved".
            Dim file As String = host.NewFile("Invoice 7.msg", "mail")
            Assert.True(AttachmentSaveRoutines.ExecuteProgramOnEmail(file))
            Assert.True(SpinWait.SpinUntil(Function() Saved(host, "moved") = "Invoice 7.msg" AndAlso Saved(host, "in") = "", 5000))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Theory>
    <InlineData(0, "Invoice 7.msg a.txt b.pdf")>
    <InlineData(1, "Invoice 7-1.msg Invoice 7.msg a-1.txt a.txt b-1.pdf b.pdf")>
    Public Sub ASecondSaveOverwritesOrNumbersTheFiles(ByVal numbering As Integer, ByVal expected As String)
        ' With OverwriteWanted at 0 the second save replaces each file; with 1 it writes numbered
        ' copies with a -1 suffix. SaveEmailsWanted adds the mail itself as Invoice 7.msg in both
        ' outcomes.
        Using host As New TestHost(openExplorer:=False, settings:=New With {.SaveEmailsWanted = 1, .OverwriteWanted = numbering}), d As New Dialogs()
            Dim mail As Outlook.MailItem = Invoice(host)
            Assert.Equal(1, Save(host, mail))
            Assert.Equal(1, Save(host, mail))
            Assert.Equal(expected, Saved(host))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub AnExcludedAttachmentIsNeitherSavedNorRemoved()
        ' The exclusion list holds semicolon-separated wildcard patterns. b.pdf matches one of
        ' them and is neither saved nor removed, while a.txt is saved and removed.
        Using host As New TestHost(openExplorer:=False, settings:=New With {.ExclusionList = "*.exe;*.pdf"}), d As New Dialogs()
            Dim mail As Outlook.MailItem = Invoice(host)
            Assert.Equal(1, Save(host, mail, remove:=1))
            Assert.Equal("a.txt", Saved(host))
            Assert.Equal({"b.pdf"}, mail.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName))
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub TheReadOnlyOptionMarksTheSavedFilesReadOnly()
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Assert.Equal(1, Save(host, Invoice(host), readOnlyOption:=1))
            For Each f In {"a.txt", "b.pdf"}
                ' Bit 1 of the file attributes is the read-only flag.
                Assert.Equal(1, AttachmentSaveRoutines.GetFileAttributes(Path.Combine(host.Dir, "out", f)) And 1)
            Next
            Assert.Empty(d.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub TheOptionalRenameSavesWhereTheSaveAsDialogSaysOrNothingWhenCancelled()
        ' ButtonClicked and OptionalRenameWanted send each attachment through a Save As dialog
        ' that starts at SaveAsMRUPath. Two dialogs are seen: one ends with b.pdf in chosen, and
        ' the other is cancelled. As a result a.txt is neither saved nor removed, and the target
        ' folder stays empty.
        Using host As New TestHost(openExplorer:=False, settings:=New With {.ButtonClicked = 1, .OptionalRenameWanted = 1}), d As New Dialogs("Save")
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "SaveAsMRUPath", Path.Combine(host.Dir, "chosen"))
            Directory.CreateDirectory(Path.Combine(host.Dir, "chosen"))
            Dim mail As Outlook.MailItem = Invoice(host)
            Assert.Equal(1, Save(host, mail, remove:=1))
            Assert.Equal("", Saved(host))
            Assert.Equal("b.pdf", Saved(host, "chosen"))
            Assert.Equal({"a.txt"}, mail.Attachments.Cast(Of Outlook.Attachment).Select(Function(a) a.FileName))
            Assert.Equal(2, d.Seen.Count)
        End Using
    End Sub
End Class
