' Stand-in for ElnetoShared, the suite's shared utility library, which is not available here.
' Only the members the module calls, each doing its work for real on this machine: settings
' paths, language strings read from the file shipped beside the module, message boxes, the
' folder chooser, wildcard compare, file-name cleaning, the freedesktop trash as the recycle bin,
' and a log file. YSUtil_GetUserNameFromVolumeLicenses stands for a licence server: it always
' refuses (there is no licensed user).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoShared

    Public Module CYSUtil

        ''' <summary>The suite's title: the application name of its settings (VB GetSetting/SaveSetting).</summary>
        Public Function YSUtil_GetAppTitle() As String
            Return "Elneto"
        End Function

        ''' <summary>The per-user data folder of the suite, created when missing, ending in a separator.</summary>
        Public Function YSUtil_GetAppDataFolder() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), YSUtil_GetAppTitle())
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>The licence server: it refuses every request, so there is no licensed user.</summary>
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function

        ''' <summary>Reads "id=text" lines from the file "section.lang" beside the module.</summary>
        Public Sub YSUtil_LoadLanguageStrings(ByRef strings As Dictionary(Of String, String), ByVal section As String)
            strings = New Dictionary(Of String, String)
            Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, section & ".lang")
            If Not IO.File.Exists(file) Then Return
            For Each line In IO.File.ReadAllLines(file)
                Dim at As Integer = line.IndexOf("="c)
                If at > 0 AndAlso Not line.StartsWith("#") Then strings(line.Substring(0, at).Trim()) = line.Substring(at + 1).Replace("\n", vbCrLf)
            Next
        End Sub

        ''' <summary>The text of string id, or "" when there is none.</summary>
        Public Function YSUtil_GetHelpForControl(ByVal strings As Dictionary(Of String, String), ByVal id As Integer) As String
            Dim text As String = Nothing
            If strings IsNot Nothing AndAlso strings.TryGetValue(CStr(id), text) Then Return text
            Return ""
        End Function

        ''' <summary>Logs the message, then shows it in a box with an OK button.</summary>
        Public Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As Integer = 0, Optional ByVal title As String = "") As MsgBoxResult
            Call New CLog().SaveMessage("Message", title, prompt, False)
            Return MsgBox(prompt, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, title)
        End Function

        Public Sub YSUtil_DestroyComObject(ByRef obj As Object)
            If obj IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(obj) Then Runtime.InteropServices.Marshal.FinalReleaseComObject(obj)
            obj = Nothing
        End Sub

        ''' <summary>The Outlook class name of an item ("MailItem", "PostItem", ...), that of the wrapped item for a SafeMailItem.</summary>
        Public Function OutlookTypeName(ByVal obj As Object) As String
            If TypeOf obj Is Redemption.SafeMailItem Then Return OutlookTypeName(CType(obj, Redemption.SafeMailItem).Item)
            If TypeOf obj Is Outlook.OutlookItem Then Return CType(obj, Outlook.OutlookItem).TypeName
            Return TypeName(obj)
        End Function

        Public Function YSUtil_GetMD5FromStringConvertToGUID(ByVal text As String) As Guid
            Using md5 As MD5 = MD5.Create()
                Return New Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(text)))
            End Using
        End Function

        ''' <summary>The user's documents folder, ending in a separator.</summary>
        Public Function YSUtil_GetUserDefaultFolder(ByVal create As Boolean) As String
            Return YSUtil_FixPath(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        End Function

        ''' <summary>Creates the folder and every missing parent.</summary>
        Public Function YSUtil_MakeFullPath(ByVal folder As String) As Boolean
            Try
                Directory.CreateDirectory(folder)
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function YSUtil_ExpandEnvironmentStrings(ByVal text As String) As String
            Return Environment.ExpandEnvironmentVariables(text)
        End Function

        Public Function YSUtil_FileExists(ByVal file As String) As Boolean
            Return IO.File.Exists(file)
        End Function

        ''' <summary>Ends the folder path with a separator, so a file name can be appended.</summary>
        Public Function YSUtil_FixPath(ByVal folder As String) As String
            If folder.EndsWith("\") OrElse folder.EndsWith("/") Then Return folder
            Return folder & Path.DirectorySeparatorChar
        End Function

        ''' <summary>Replaces each character that a file name cannot hold, path separators included, with "_".</summary>
        Public Function YSUtil_MakeValidFileName(ByVal name As String) As String
            Dim sb As New StringBuilder(name)
            For Each c In Path.GetInvalidFileNameChars().Concat("\/:*?""<>|".ToCharArray())
                sb.Replace(c, "_"c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Compares text with one filter, ignoring case: with * or ? the whole text must fit the
        ''' pattern, else the filter must occur in it. Returns 1 on a match, 0 otherwise (also for an
        ''' empty filter).
        ''' </summary>
        Public Function YSUtil_CompareFilter(ByVal text As String, ByVal filter As String) As Integer
            filter = If(filter, "").Trim().ToLowerInvariant()
            text = If(text, "").ToLowerInvariant()
            If filter = "" Then Return 0
            If filter.IndexOfAny({"*"c, "?"c}) >= 0 Then Return If(text Like filter, 1, 0)
            Return If(text.Contains(filter), 1, 0)
        End Function

        ''' <summary>Moves the file to the user's freedesktop trash, with its .trashinfo.</summary>
        Public Sub YSUtil_DeleteToRecycleBin(ByVal file As String)
            Dim dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
            If String.IsNullOrEmpty(dataHome) Then dataHome = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".local", "share")
            Dim trash As String = Path.Combine(dataHome, "Trash")
            Directory.CreateDirectory(Path.Combine(trash, "files"))
            Directory.CreateDirectory(Path.Combine(trash, "info"))
            Dim full As String = Path.GetFullPath(file)
            Dim name As String = Path.GetFileName(full), n As Integer = 1
            While IO.File.Exists(Path.Combine(trash, "files", name)) OrElse IO.File.Exists(Path.Combine(trash, "info", name & ".trashinfo"))
                n += 1
                name = Path.GetFileNameWithoutExtension(full) & "." & n & Path.GetExtension(full)
            End While
            IO.File.WriteAllText(Path.Combine(trash, "info", name & ".trashinfo"),
                "[Trash Info]" & vbLf & "Path=" & Uri.EscapeUriString(full) & vbLf & "DeletionDate=" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & vbLf)
            IO.File.Move(full, Path.Combine(trash, "files", name))
        End Sub

        ''' <summary>The folder chooser, owned by the window given; the chosen folder, or "" on Cancel.</summary>
        Public Function YSUtil_ChooseFolder_Display(ByVal ownerHwnd As Integer, ByVal prompt As String, ByVal newFolderButton As Boolean, ByVal startFolder As String) As String
            Using dialog As New FolderBrowserDialog With {.Description = prompt, .ShowNewFolderButton = newFolderButton, .SelectedPath = startFolder}
                If dialog.ShowDialog(Control.FromHandle(New IntPtr(ownerHwnd))) = DialogResult.OK Then Return dialog.SelectedPath
            End Using
            Return ""
        End Function

        ''' <summary>The suite's look: its font on the form and every control.</summary>
        Public Sub YSUtil_SetTheme(ByVal form As Form)
            form.Font = SystemFonts.MessageBoxFont
        End Sub

        Public Sub YSUtil_CenterForm(ByVal form As Form)
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            form.StartPosition = FormStartPosition.Manual
            form.Location = New Point(area.Left + (area.Width - form.Width) \ 2, area.Top + (area.Height - form.Height) \ 2)
        End Sub

        Friend Function LogFile() As String
            Return YSUtil_GetAppDataFolder() & "Engine.log"
        End Function
    End Module

    ''' <summary>The older home of OutlookTypeName.</summary>
    Public Class GALTAVELUtil
        Public Shared Function OutlookTypeName(ByVal obj As Object) As String
            Return CYSUtil.OutlookTypeName(obj)
        End Function
    End Class

    ''' <summary>Appends lines to the suite's log file.</summary>
    Public Class CLog
        Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal show As Boolean)
            SyncLock GetType(CLog)
                File.AppendAllText(LogFile(), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & section & " " & functionName & ": " & message & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    ''' <summary>A list of phrases held in one string with a delimiter.</summary>
    Public Class CKeywords
        Public Property KeywordListDelimiter As String = ";"
        Public Property KeywordList As String = ""

        Public Function PhraseCount() As Integer
            Return Phrases().Length
        End Function

        Public Function PhraseItem(ByVal index As Integer) As String
            Return Phrases()(index)
        End Function

        Private Function Phrases() As String()
            Return KeywordList.Split({KeywordListDelimiter}, StringSplitOptions.RemoveEmptyEntries)
        End Function
    End Class

    ''' <summary>The body format of an item: "TEXT", "HTML" or "RTF".</summary>
    Public Class CEditorFormat
        Public Function GetEditorFormat(ByVal item As Object) As String
            Select Case CInt(item.BodyFormat)
                Case Outlook.OlBodyFormat.olFormatHTML : Return "HTML"
                Case Outlook.OlBodyFormat.olFormatRichText : Return "RTF"
                Case Else : Return "TEXT"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' The attachments of an item that are real files: those not hidden in the body. Count takes
    ''' the list once; OutlookAttachment(0 .. Count - 1) then reads it, whatever is removed meanwhile.
    ''' </summary>
    Public Class CRealAttachments
        Private m_list As New List(Of Outlook.Attachment)

        Public Property Section As String
        Public Property olApp As Outlook.Application

        Public Function Count(ByVal item As Object) As Integer
            m_list = CType(item.Attachments, Outlook.Attachments).Cast(Of Outlook.Attachment).Where(Function(a) Not a.Hidden).ToList()
            Return m_list.Count
        End Function

        Public Function OutlookAttachment(ByVal index As Integer) As Outlook.Attachment
            Return m_list(index)
        End Function
    End Class

    ''' <summary>Addresses read from an item's MAPI properties.</summary>
    Public Class CExtendedMAPIProperties
        ''' <summary>The SMTP address of an Exchange address entry.</summary>
        Public Function GetSMTPAddress(ByVal entry As Object) As String
            Return If(CStr(entry.SMTPAddress), "")
        End Function

        Public Function GetSenderEmailAddress(ByVal item As Object) As String
            Return If(CStr(item.SenderEmailAddress), "")
        End Function
    End Class

End Namespace
