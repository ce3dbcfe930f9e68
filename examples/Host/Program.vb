' The start: does the host's part. It creates the Outlook and engine stand-ins, loads the module
' by its ProgId, starts it and opens the explorer, then runs one command a line from standard
' input until "quit". The commands run on the UI thread, whose message loop keeps the module's
' timer and windows alive.
Imports System.Threading
Imports ElnetoInterfaceEngine
Imports Microsoft.Office.Interop.Outlook

Module Program
    Private ReadOnly olApp As New Microsoft.Office.Interop.Outlook.Application
    Private engine As Engine
    ''' <summary>
    ''' Main assigns these fields on the UI thread, and Run reads them there too, because every
    ''' command reaches Run through ui.Invoke.
    ''' </summary>
    Private ui As Control

    <STAThread>
    Sub Main()
        ' The programs the module starts by name (the cmd.exe stand-in) lie beside the host: on the path, as on Windows.
        Environment.SetEnvironmentVariable("PATH", AppDomain.CurrentDomain.BaseDirectory & IO.Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        ' Creating the control's handle on this thread binds it to the thread that later runs
        ' Application.Run, so Invoke from the reader thread has a handle to marshal through and
        ' runs each command here.
        ui = New Control
        ui.CreateControl()
        engine = New Engine(olApp)
        engine.LoadModule("CAttachmentSavePro_NET.CAttachmentSavePro")
        engine.OpenExplorer()
        ' The reader is a background thread, so once the message loop ends it does not keep the
        ' process alive.
        Dim reader As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        reader.Start()
        ' With no form, this loop runs until ExitThread is called by the quit command.
        System.Windows.Forms.Application.Run()
    End Sub

    Private Sub ReadCommands()
        Console.WriteLine("ready")
        Dim line As String
        Do
            ' When input ends, ReadLine gives Nothing, which is read as "quit", so closing
            ' standard input still shuts the module down.
            line = If(Console.ReadLine(), "quit").Trim()
            ' Invoke waits until Run returns, so commands run one at a time and in input order,
            ' and blank lines are skipped.
            If line <> "" Then ui.Invoke(Sub() Run(line))
        Loop Until line = "quit"
    End Sub

    Private Sub Run(ByVal line As String)
        Dim args As List(Of String) = Split(line)
        ' rest joins the words after the command with single spaces and without quotes, so a
        ' folder name can be given unquoted: goto Inbox\Clients gives "Inbox\Clients".
        Dim rest As String = String.Join(" ", args.Skip(1))
        Try
            ' A missing argument or a non-numeric index throws inside this block and is reported
            ' by the Catch below rather than ending the host.
            Select Case args(0).ToLowerInvariant()
                Case "folder"
                    Dim f As MAPIFolder = FindFolder(rest, True)
                    Console.WriteLine("folder " & f.FolderPath & " (entry id " & f.EntryID & ", store id " & f.StoreID & ")")
                ' The mail command's words are: mail FOLDER SUBJECT SENDER, then any number of
                ' attachment files.
                Case "mail" : Deliver(args)
                Case "goto"
                    olApp.ActiveExplorer().CurrentFolder = FindFolder(rest, False)
                    Console.WriteLine("in " & olApp.ActiveExplorer().CurrentFolder.FolderPath)
                Case "select"
                    olApp.ActiveExplorer().ClearSelection()
                    For Each n In args.Skip(1)
                        olApp.ActiveExplorer().AddToSelection(Item(n))
                    Next
                    Console.WriteLine("selected " & olApp.ActiveExplorer().Selection.Count)
                Case "button" : Console.WriteLine("button " & args(1) & " returned " & engine.PressButton(CInt(args(1))))
                Case "open"
                    CType(Item(args(1)), OutlookItem).Display()
                    Console.WriteLine("opened " & Describe(olApp.ActiveInspector().CurrentItem))
                Case "forward" : Console.WriteLine("forward: " & Describe(Target().UserForward()))
                Case "reply" : Console.WriteLine("reply: " & Describe(Target().UserReply()))
                Case "replyall" : Console.WriteLine("replyall: " & Describe(Target().UserReplyAll()))
                Case "save" : Console.WriteLine("saved: " & Target().UserSave())
                Case "send" : Console.WriteLine("sent: " & Target().UserSend())
                Case "close" : Console.WriteLine("closed: " & Target().UserClose())
                Case "delete"
                    CType(Item(args(1)), OutlookItem).Delete()
                    Console.WriteLine("deleted")
                Case "list" : List(If(rest = "", olApp.ActiveExplorer().CurrentFolder, FindFolder(rest, False)))
                Case "show" : Show(CType(Item(args(1)), OutlookItem))
                ' Shutdown runs while the message loop is still alive; ExitThread then ends
                ' Application.Run, and Main returns.
                Case "quit"
                    engine.Shutdown()
                    Console.WriteLine("bye")
                    System.Windows.Forms.Application.ExitThread()
                Case Else : Console.WriteLine("unknown command: " & args(0))
            End Select
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Splits a command line at blanks, keeping "quoted text" together.</summary>
    Private Function Split(ByVal line As String) As List(Of String)
        Return Text.RegularExpressions.Regex.Matches(line, """([^""]*)""|(\S+)").Cast(Of Text.RegularExpressions.Match).
            Select(Function(m) If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)).ToList()
    End Function

    ''' <summary>A folder by its path: "Inbox\Clients" or "\\Mailbox\Inbox\Clients"; created when asked.</summary>
    Private Function FindFolder(ByVal path As String, ByVal create As Boolean) As MAPIFolder
        Dim folders As Folders = olApp.Session.Folders
        Dim folder As MAPIFolder = Nothing
        ' The leading backslashes are trimmed, and the leading "Mailbox" segments are skipped only
        ' when the path began with \\, so "\\Mailbox\Inbox\Clients" and "Inbox\Clients" both walk
        ' Inbox, then Clients, from the session's top folders.
        For Each name In path.TrimStart("\"c).Split("\"c).SkipWhile(Function(n) n = "Mailbox" AndAlso path.StartsWith("\\"))
            Dim nextFolder As MAPIFolder = folders(name)
            If nextFolder Is Nothing Then
                If Not create Then Throw New ArgumentException("no folder " & path)
                ' Each missing level is added under the one found so far, so folder A\B\C can
                ' create three folders at once.
                nextFolder = folders.Add(name)
            End If
            folder = nextFolder
            folders = folder.Folders
        Next
        ' If every segment was skipped, as with "\\Mailbox", this returns Nothing.
        Return folder
    End Function

    Private Sub Deliver(ByVal args As List(Of String))
        Dim mail As OutlookItem = CType(olApp.CreateItem(OlItemType.olMailItem), OutlookItem)
        mail.Subject = args(2)
        mail.SenderEmailAddress = args(3)
        mail.SenderName = args(3).Split("@"c)(0)
        mail.Recipients.Add("me@mailbox.example")
        mail.Body = "Message: " & args(2)
        For Each file In args.Skip(4)
            ' Relative file names are resolved against the host's current directory.
            mail.Attachments.Add(IO.Path.GetFullPath(file))
        Next
        ' The target folder is looked up without creating it, so the folder command must have made
        ' it first.
        Dim folder As MAPIFolder = FindFolder(args(1), False)
        folder.Deliver(mail)
        Console.WriteLine("mail " & folder.Items.Count & " in " & folder.FolderPath)
    End Sub

    Private Function Item(ByVal n As String) As Object
        ' The position is 1-based, matching the numbers that List prints, so List output can feed
        ' select, open, show and delete.
        Return olApp.ActiveExplorer().CurrentFolder.Items(CInt(n))
    End Function

    ''' <summary>The open inspector's item, else the first selected item.</summary>
    Private Function Target() As OutlookItem
        Dim insp As Inspector = olApp.ActiveInspector()
        ' An open inspector takes precedence, so open followed by reply acts on the opened item
        ' even if something else is selected.
        If insp IsNot Nothing Then Return CType(insp.CurrentItem, OutlookItem)
        Return CType(olApp.ActiveExplorer().Selection(1), OutlookItem)
    End Function

    Private Function Describe(ByVal item As Object) As String
        ' Nothing shows as "(none)", for example when a reply or forward call gives back no item.
        If item Is Nothing Then Return "(none)"
        Dim i As OutlookItem = CType(item, OutlookItem)
        Return """" & i.Subject & """ with " & i.Attachments.Count & " attachment(s)"
    End Function

    Private Sub List(ByVal folder As MAPIFolder)
        Console.WriteLine(folder.FolderPath & ": " & folder.Items.Count & " item(s)")
        For n As Integer = 1 To folder.Items.Count
            Dim i As OutlookItem = CType(folder.Items(n), OutlookItem)
            Console.WriteLine(n & ". " & Describe(i) & " from " & i.SenderEmailAddress & If(i.UnRead, " (unread)", ""))
        Next
    End Sub

    Private Sub Show(ByVal i As OutlookItem)
        Console.WriteLine("Subject: " & i.Subject)
        Console.WriteLine("From: " & i.SenderName & " <" & i.SenderEmailAddress & ">")
        ' UnRead is negated so the line reports whether the item has been read.
        Console.WriteLine("Read: " & (Not i.UnRead) & "; Categories: " & i.Categories)
        For Each a As Attachment In i.Attachments
            Console.WriteLine("Attachment: " & a.FileName & " (" & a.Size & " bytes)")
        Next
        Console.WriteLine("Body:" & vbCrLf & i.Body)
    End Sub
End Module
