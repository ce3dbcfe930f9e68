' Test helpers: the host's part (the Outlook and engine stand-ins, the module created by its
' ProgId and started), a clean state of settings and files for each test, and the answers to
' the module's dialogs.
Imports System.IO
Imports System.Reflection
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestHost
    Implements IDisposable

    Public ReadOnly App As New Outlook.Application
    Public ReadOnly Engine As Engine
    Public ReadOnly [Module] As IModuleAPI
    ''' <summary>A fresh folder for the files of one test.</summary>
    Public ReadOnly Dir As String

    Public Shared ReadOnly Property AppTitle As String = ElnetoShared.CYSUtil.YSUtil_GetAppTitle()
    Public Shared ReadOnly Property RulesFile As String = ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder() & "AttachmentSaveProRules.xml"

    ''' <summary>Starts the module as the host does; settings are written first, rules (XML) too when given.</summary>
    Public Sub New(Optional ByVal openExplorer As Boolean = True, Optional ByVal rules As String = Nothing, Optional ByVal settings As Object = Nothing)
        Try
            DeleteSetting(AppTitle)
        Catch ex As ArgumentException
        End Try
        File.Delete(RulesFile)
        Dir = Path.Combine(Path.GetTempPath(), "asp-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Dir)
        If settings IsNot Nothing Then
            For Each p In settings.GetType().GetProperties()
                SaveSetting(AppTitle, "AttachmentSavePro", p.Name, CStr(p.GetValue(settings)))
            Next
        End If
        If rules IsNot Nothing Then File.WriteAllText(RulesFile, rules)
        Engine = New Engine(App)
        [Module] = Engine.LoadModule("CAttachmentSavePro_NET.CAttachmentSavePro")
        If openExplorer Then Engine.OpenExplorer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Engine.Modules.Count > 0 Then Engine.Shutdown()
    End Sub

    Public Function Folder(ByVal name As String) As Outlook.MAPIFolder
        Dim f As Outlook.MAPIFolder = App.Session.Folders(name.Split("\"c)(0))
        For Each n In name.Split("\"c).Skip(1)
            f = If(f.Folders(n), f.Folders.Add(n))
        Next
        Return f
    End Function

    Public Function NewFile(ByVal name As String, ByVal content As String) As String
        Dim p As String = Path.Combine(Dir, "in", name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, content)
        Return p
    End Function

    ''' <summary>A mail from sender arrives in the folder, with these files attached.</summary>
    Public Function Deliver(ByVal folderName As String, ByVal subject As String, ByVal sender As String, ParamArray files As String()) As Outlook.MailItem
        Dim mail As Outlook.MailItem = CType(App.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
        mail.Subject = subject
        mail.SenderEmailAddress = sender
        mail.SenderName = sender.Split("@"c)(0)
        mail.Recipients.Add("me@mailbox.example")
        mail.Body = "Message: " & subject
        For Each f In files
            mail.Attachments.Add(f)
        Next
        Folder(folderName).Deliver(mail)
        Return mail
    End Function

    Public Sub SelectItems(ByVal folderName As String, ParamArray items As Object())
        App.ActiveExplorer().CurrentFolder = Folder(folderName)
        For Each i In items
            App.ActiveExplorer().AddToSelection(i)
        Next
    End Sub

    Public Function Setting(ByVal key As String, Optional ByVal section As String = "AttachmentSavePro") As String
        Return GetSetting(AppTitle, section, key, "")
    End Function
End Class

''' <summary>
''' Answers the module's modal dialogs, in order, from a timer on the test's thread: each answer is
''' the text of the button to press ("Yes", "OK", ...), "[x]" before it first ticks every check box.
''' Every dialog seen is recorded as "caption: message"; one with no answer left is cancelled. The
''' other windows shown meanwhile are recorded by name, with the values of their progress bars.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Private WithEvents m_timer As New Timer With {.Interval = 50}
    Private ReadOnly m_answers As Queue(Of String)
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Shown As New HashSet(Of String)

    Public Sub New(ParamArray answers As String())
        m_answers = New Queue(Of String)(answers)
        m_timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
        For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList()
            If f.Visible AndAlso Not f.Modal Then Shown.Add(f.Name & String.Concat(Controls(f).OfType(Of ProgressBar).Select(Function(p) " " & p.Value & "/" & p.Maximum)))
            If Not (f.Modal AndAlso f.Visible) Then Continue For
            Seen.Add(f.Text & ": " & Message(f))
            Dim answer As String = If(m_answers.Count > 0, m_answers.Dequeue(), Nothing)
            If answer Is Nothing Then
                f.DialogResult = DialogResult.Cancel
                Continue For
            End If
            If answer.StartsWith("[x]") Then
                answer = answer.Substring(3)
                For Each c In Controls(f).OfType(Of CheckBox)()
                    c.Checked = True
                Next
            End If
            Dim b As Button = Controls(f).OfType(Of Button).FirstOrDefault(Function(x) String.Equals(x.Text.Replace("&", ""), answer, StringComparison.OrdinalIgnoreCase))
            If b Is Nothing Then Throw New InvalidOperationException("No button " & answer & " on " & Seen.Last())
            b.PerformClick()
        Next
    End Sub

    Private Shared Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    ''' <summary>The text of the dialog: its labels, or the message of a message box.</summary>
    Private Shared Function Message(ByVal f As Form) As String
        Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        If field IsNot Nothing Then Return CStr(field.GetValue(f))
        Return String.Join(" ", Controls(f).OfType(Of Label).Select(Function(l) l.Text))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Stop()
        m_timer.Dispose()
    End Sub
End Class
