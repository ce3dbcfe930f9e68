Imports System.IO
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>M6: a deleted mail's saved files are offered for deletion and go to the trash.</summary>
Public Class DeletedItemsTests

    ''' <summary>
    ''' This follows the freedesktop trash layout: an info folder holding .trashinfo files and a
    ''' files folder holding the trashed files themselves.
    ''' </summary>
    Private Shared ReadOnly Trash As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".local", "share", "Trash")

    ''' <summary>The file was moved to the trash, with the .trashinfo that tells where it was.</summary>
    Private Shared Function Trashed(ByVal file As String) As Boolean
        ' Dropping the .trashinfo extension gives the name under files. For example,
        ' info/a.txt.trashinfo pairs with files/a.txt. The Path= line must match the path exactly
        ' and end with a line feed.
        Return Directory.GetFiles(Path.Combine(Trash, "info")).Any(Function(info) IO.File.ReadAllText(info).Contains("Path=" & file & vbLf) AndAlso
            IO.File.Exists(Path.Combine(Trash, "files", Path.GetFileNameWithoutExtension(info))))
    End Function

    ''' <summary>A mail whose body links these files as the saves write it, in the given body format.</summary>
    Friend Shared Function LinkedMail(ByVal host As TestHost, ByVal format As String, ParamArray files As String()) As Outlook.MailItem
        Dim mail = host.Deliver("Inbox", "Linked", "bob@example.com")
        Select Case format
            Case "HTML" : mail.HTMLBody = "<html><body>Hi" & String.Concat(files.Select(Function(f) "<p>Attachment saved to <a href=""file:///" & f & """>file:///" & f & "</a></p>")) & "</body></html>"
            ' VB strings have no escapes, so each slash becomes two backslashes. RTF reads that
            ' pair as one literal backslash, giving a path such as \tmp\asp-x\in\r.txt.
            Case "RTF" : mail.RTFBody = "{\rtf1\ansi Hi\par " & String.Concat(files.Select(Function(f) "Attachment saved to <file:///" & f.Replace("/", "\\") & ">\par ")) & "}"
            ' In plain text, each link sits on its own line after a CRLF.
            Case Else : mail.Body = "Hi" & String.Concat(files.Select(Function(f) vbCrLf & "Attachment saved to <file:///" & f & ">"))
        End Select
        Return mail
    End Function

    <Fact>
    Public Sub DeletingASavedMailOffersEachSavedFileForTheTrash()
        Using host As New TestHost()
            Dim rules As New CRules
            ' The rules file was deleted when the host started, so Load yields at least the one
            ' default rule, which is then pointed at Dir.
            rules.Load()
            rules.Item(0).SaveOptionsRootSaveFolder = host.Dir
            rules.Save()
            Dim mail = host.Deliver("Inbox", "Invoice", "bob@example.com", host.NewFile("a.txt", "a"), host.NewFile("b.txt", "b"))
            host.SelectItems("Inbox", mail)
            ' Three answers are queued for the dialogs raised by pressing button 1. The files are
            ' saved directly under Dir, while the originals stay under Dir\in.
            Using New Dialogs("Yes", "OK", "OK")
                host.Engine.PressButton(1)
            End Using

            ' One question is asked per saved file: "Yes" trashes a.txt and "No" keeps b.txt,
            ' which makes two dialogs.
            Using d As New Dialogs("Yes", "No")
                mail.Delete()
                Assert.Equal("Delete Saved Attachment?: The attachment was saved to " & host.Dir & "a.txt" & vbCrLf & "Would you like to delete it as well?", d.Seen(0))
                Assert.Equal(2, d.Seen.Count)
            End Using
            Assert.True(Trashed(host.Dir & "a.txt"))
            Assert.False(File.Exists(host.Dir & "a.txt"))
            Assert.True(File.Exists(host.Dir & "b.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub YesToAllHoldsForTheRestOfTheSelection()
        Using host As New TestHost()
            Dim first = LinkedMail(host, "HTML", host.NewFile("1.txt", "1"), host.NewFile("2.txt", "2"))
            Dim second = LinkedMail(host, "HTML", host.NewFile("3.txt", "3"))
            host.SelectItems("Inbox", first, second)
            ' One "Yes to All" covers both mails in the selection, so there is only one dialog
            ' even though three files are trashed.
            Using d As New Dialogs("Yes to All")
                first.Delete()
                second.Delete()
                Assert.Equal(1, d.Seen.Count)
            End Using
            Assert.True(Trashed(host.Dir & "in/1.txt") AndAlso Trashed(host.Dir & "in/2.txt") AndAlso Trashed(host.Dir & "in/3.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ARememberedAnswerOrAHoldIsNotAskedAgain()
        Using host As New TestHost()
            ' "[x]" ticks the remember box before pressing "No". The second deletion is then not
            ' asked at all, and the stored option becomes "1".
            Using d As New Dialogs("[x]No")
                LinkedMail(host, "TEXT", host.NewFile("1.txt", "1")).Delete()
                LinkedMail(host, "TEXT", host.NewFile("2.txt", "2")).Delete()
                Assert.Equal(1, d.Seen.Count)
            End Using
            Assert.Equal("1", host.Setting("PredefinedDeleteOption"))
            Assert.True(File.Exists(host.Dir & "in/1.txt") AndAlso File.Exists(host.Dir & "in/2.txt"))

            ' No Dialogs object is active from here on, so these deletions must raise no dialog.
            ' With option "3" and the temporary hold set, 3.txt is kept and the hold is cleared.
            ' 4.txt is then trashed without asking.
            SaveSetting(TestHost.AppTitle, "AttachmentSavePro", "PredefinedDeleteOption", "3")
            SaveSetting(TestHost.AppTitle, TestHost.AppTitle, "YPTemporarilyDisabled", "True")
            LinkedMail(host, "TEXT", host.NewFile("3.txt", "3")).Delete()
            Assert.False(Trashed(host.Dir & "in/3.txt"))
            Assert.Equal("False", host.Setting("YPTemporarilyDisabled", TestHost.AppTitle))
            LinkedMail(host, "TEXT", host.NewFile("4.txt", "4")).Delete()
            Assert.True(Trashed(host.Dir & "in/4.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub LinksAreFoundInEachBodyFormatAndOnlyExistingFilesAreOffered()
        Using host As New TestHost()
            Using d As New Dialogs("Yes", "Yes")
                ' gone.txt never existed, so only r.txt is offered. The plain mail has no links
                ' and is not offered. That leaves two dialogs in total.
                LinkedMail(host, "RTF", host.NewFile("r.txt", "r"), host.Dir & "gone.txt").Delete()
                LinkedMail(host, "TEXT", host.NewFile("t.txt", "t")).Delete()
                host.Deliver("Inbox", "Plain", "bob@example.com").Delete()
                Assert.Equal(2, d.Seen.Count)
            End Using
            Assert.True(Trashed(host.Dir & "in/r.txt") AndAlso Trashed(host.Dir & "in/t.txt"))
        End Using
    End Sub
End Class
