Imports AttachmentSavePro.AttachmentSaveProShared
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word

''' <summary>L9: CInspectorText edits the body of a mail opened in an inspector through its Word editor.</summary>
Public Class InspectorTextTests

    ''' <summary>A mail with this body arrives and is opened in an inspector.</summary>
    Private Shared Function OpenMail(ByVal host As TestHost, ByVal body As String) As Outlook.MailItem
        ' Delivers a mail, overwrites its body and marks it saved before showing it, so a later
        ' True from Saved can only come from the insert call saving the item again.
        Dim mail As Outlook.MailItem = host.Deliver("Inbox", "Note", "a@example.com")
        mail.Body = body
        mail.Saved = True
        mail.Display()
        Return mail
    End Function

    <Fact>
    Public Sub InsertTextAtCurrentPositionPutsTheTextAtTheCursorAndSaves()
        Using host As New TestHost(openExplorer:=False)
            Dim mail = OpenMail(host, "Dear Ann")
            ' Selects an empty Word range at character offset 5, just after "Dear ", so the text
            ' goes in between "Dear " and "Ann".
            CType(mail.GetInspector.WordEditor, Word.Document).Range(5, 5).Select()
            Assert.True(New CInspectorText().InsertTextAtCurrentPosition(mail, "Mrs "))
            Assert.Equal("Dear Mrs Ann", mail.Body)
            Assert.True(mail.Saved)
        End Using
    End Sub

    <Fact>
    Public Sub InsertTextAtStartPutsTheTextAheadOfTheBody()
        Using host As New TestHost(openExplorer:=False)
            Dim mail = OpenMail(host, "Body")
            ' The first call goes through the active inspector and the second through the mail
            ' item. Each inserts at the very start, so the later text ends up first: "One Two
            ' Body".
            Assert.True(New CInspectorText().InsertTextAtStart(host.App.ActiveInspector(), "Two "))
            Assert.True(New CInspectorText().InsertTextAtStart(mail, "One "))
            Assert.Equal("One Two Body", mail.Body)
            Assert.True(mail.Saved)
        End Using
    End Sub

    <Fact>
    Public Sub InsertTextAtEndAppendsClosesWithSaveAndKeepsTheClipboard()
        Using host As New TestHost(openExplorer:=False)
            Dim mail = OpenMail(host, "Hello" & vbCrLf & "Bye")
            ' Seeds the clipboard with known text so the last assertion shows InsertTextAtEnd
            ' leaves its content as it was.
            Clipboard.SetText("kept")
            Assert.True(New CInspectorText().InsertTextAtEnd(mail, " now"))
            Assert.Equal("Hello" & vbCrLf & "Bye now", mail.Body)
            Assert.True(mail.Saved)
            ' The inspector is expected to be closed after the save, so none remains active.
            Assert.Null(host.App.ActiveInspector())
            Assert.Equal("kept", Clipboard.GetText())
        End Using
    End Sub

    ''' <summary>Paragraphs are written with "|" for a line break.</summary>
    <Theory>
    <InlineData("From: b|Hi", "Note||From: b|Hi")>
    <InlineData("Thanks|From: b|Hi", "Note||Thanks|From: b|Hi")>
    <InlineData("Hi|Thanks||From: b|-----Original Message", "Hi|Thanks|Note|||From: b|-----Original Message")>
    <InlineData("Thanks|Sent: today", "Thanks|Sent: todayNote")>
    Public Sub InsertTextBeforeNextEmailHeaderPutsTheTextAboveTheFirstHeaderElseAtTheEnd(ByVal body As String, ByVal expected As String)
        ' d.Seen collects every message shown, and the final empty check requires the insert to
        ' run without any prompt.
        Using host As New TestHost(openExplorer:=False), d As New Dialogs()
            Dim mail = OpenMail(host, body.Replace("|", vbCrLf))
            ' The cases expect this: a body opening with "From:" gets the note and two line breaks
            ' at the top, and so does "Thanks" above a "From:" line. Where a blank line comes
            ' before "From:", the note and two breaks go at that blank line. With only a "Sent:"
            ' line, the note is appended at the end with no break.
            Assert.True(New CInspectorText().InsertTextBeforeNextEmailHeader(mail, "Note"))
            ' Maps CRLF back to "|" so the stored body can be compared with the readable expected
            ' form.
            Assert.Equal(expected, mail.Body.Replace(vbCrLf, "|"))
            Assert.True(mail.Saved)
            Assert.Null(host.App.ActiveInspector())
            Assert.Empty(d.Seen)
        End Using
    End Sub
End Class
