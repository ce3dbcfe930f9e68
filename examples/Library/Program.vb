' One short example of the shared library's public calls that the other modules of the suite make:
' the registry-driven save of a mail's attachments, a line put at the start of an opened mail, and
' the rules store with the texts of each rule. It loads the module as the host does, so the
' library's session objects exist. Usage: Library.exe SAVEFOLDER FILE...
Imports AttachmentSavePro.AttachmentSaveProShared
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Interop.Outlook

Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim olApp As New Microsoft.Office.Interop.Outlook.Application
        Dim engine As New Engine(olApp)
        engine.LoadModule("CAttachmentSavePro_NET.CAttachmentSavePro")
        engine.OpenExplorer()

        ' A mail with the files attached arrives in the Inbox.
        Dim mail As OutlookItem = CType(olApp.CreateItem(OlItemType.olMailItem), OutlookItem)
        mail.Subject = "Files"
        mail.SenderEmailAddress = "sender@example.com"
        mail.Body = "Message: Files"
        For Each file In args.Skip(1)
            mail.Attachments.Add(IO.Path.GetFullPath(file))
        Next
        olApp.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Deliver(mail)

        ' Saved with the shipped language strings, links added and the attachments removed; the
        ' save path is written as on Windows.
        Dim strings As Dictionary(Of String, String) = Nothing
        ElnetoShared.CYSUtil.YSUtil_LoadLanguageStrings(strings, "AttachmentSavePro")
        AttachmentSaveRoutines.SetLangStrings(strings)
        Dim folder As String = IO.Path.GetFullPath(args(0))
        Dim result As Integer = AttachmentSaveRoutines.CheckForAttachments(mail, 1, 0, 1, 1, 1, 0, folder.Replace("/", "\") & "\")
        Console.WriteLine("CheckForAttachments returned " & result)
        For Each file In IO.Directory.GetFiles(folder)
            Console.WriteLine("saved " & file)
        Next
        Console.WriteLine("Body:" & vbCrLf & mail.Body)

        mail.Display()
        Console.WriteLine("InsertTextAtStart returned " & New CInspectorText().InsertTextAtStart(mail, "Filed by the library. "))
        Console.WriteLine("Body:" & vbCrLf & mail.Body)

        Dim rules As New CRules
        rules.Load()
        For i As Integer = 0 To rules.Count() - 1
            Dim rule As CRule = rules.Item(i)
            Console.WriteLine("rule " & rule.Tag & ": " & rule.ConditionsAsText() & "; Save" & rule.ActionsAsText())
        Next
        engine.Shutdown()
    End Sub
End Module
