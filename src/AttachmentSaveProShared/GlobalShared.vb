Option Explicit On

Imports System.IO
Imports ElnetoShared

Namespace AttachmentSaveProShared
Public Module GlobalShared

#Region "Variables"

    'Delayed engine intialization for performance

    Public m_engine As ElnetoInterfaceEngine.IEngineAPI
    Public Const m_section As String = "AttachmentSavePro"
    Public Const m_friendlyName As String = "Attachment Save Pro"

    ' Email formats
    Public Const m_defaultEmailFormatMSG As String = "Outlook format (.msg)"
    Public Const m_defaultEmailFormatHTML As String = "HTML format (.htm)"
    Public Const m_defaultEmailFormatTEXT As String = "Text format (*.txt)"
    Public Const m_defaultEmailFormatEML As String = "EML format (*.eml)"
    Public Const m_defaultEmailFormatTNEF As String = "TNEF format (*.tnef)"

    'Preference names
    Public Const m_prefPromptBeforeFolderSaveWanted As String = "PromptBeforeFolderSaveWanted"
    Public Const m_prefExceptionSuppressWarningsWanted As String = "ExceptionSuppressWarningsWanted"
    Public Const m_prefExceptionSuppressSuccessWanted As String = "ExceptionSuppressSuccessWanted"

    'POST PROCESSING options
    Public Const m_optPostProcessing_read As Integer = 0
    Public Const m_optPostProcessing_unread As Integer = 1

    Public Const m_ruleNameSaveAttachmentsToolbarButton As String = "Save Attachments (toolbar button)"
    Public Const m_ruleNameSaveEmailsToolbarButton As String = "Save Emails (toolbar button)"
    Public Const m_ruleNameProcessNowButton As String = "Process Now (options button)"

    Private Declare Function GetActiveWindow Lib "user32" () As Integer

    Public m_CheckFolderList As Boolean = True

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Replaces NTFS-illegal characters and those from Path.GetInvalidPathChars with
    ''' replacementChar, collapses doubled backslashes past a UNC path's leading pair and keeps a
    ''' drive colon. Example: "C:\a:b?c" becomes "C-\a-b-c", then "C:\a-b-c" once the colon is
    ''' restored. Errors are skipped, so the result is whatever was built so far.
    ''' </summary>
    Public Function MakeValidPath(ByRef newDir As String, Optional ByRef replacementChar As String = "-") As String
        On Error Resume Next

        Dim i As Integer
        Dim InvalidChars As String
        Dim CurrentChar As Char
        Dim CurrentPath As String = newDir
        Dim start As Boolean = False

        'Save the drive if necessary
        If Mid(CurrentPath, 2, 1) = ":" Then
            start = True
        End If

        'Remove unwanted characters (including :) from string
        InvalidChars = "#/:*?<>|""" 'note:  These are illegal characters for Windows NTFS path
        For i = 1 To Len(InvalidChars)
            CurrentPath = Replace(CurrentPath, Mid(InvalidChars, i, 1), replacementChar)
        Next

        'Remove any characters .net thinks are invalid
        For Each CurrentChar In Path.GetInvalidPathChars 'note: this does not include ? or /
            CurrentPath = Replace(CurrentPath, CurrentChar, replacementChar)
        Next

        'Remove any occurrences of \\ past the first character, which keeps the leading pair of a UNC path
        CurrentPath = Left(CurrentPath, 1) & Mid(CurrentPath, 2).Replace("\\", "\")

        'Replace the drive with the correct character
        If start = True Then
            ' The Mid statement overwrites the single character at position 2 in place, putting
            ' back the colon the loop replaced.
            Mid(CurrentPath, 2, 1) = ":"
        End If

        'Return the globally formatted path
        Return CurrentPath
    End Function
    ''' <summary>
    ''' With dosCommand set, commandLine is a target folder and filepath is copied or moved into it
    ''' under its own file name. With dosCommand empty, filepath is the program to launch and
    ''' commandLine is its argument.
    ''' </summary>
    Public Function ExecuteProgram(ByVal filepath As String, ByVal commandLine As String, ByVal dosCommand As String) As Boolean
        Dim lastLineNumber = 2
        On Error GoTo errHandler:

        If dosCommand.Length > 0 Then
            lastLineNumber = 4
            Dim filename As String = Path.GetFileName(filepath)
            lastLineNumber = 6
            If Directory.Exists(commandLine) Then
                ' Contains is case-sensitive, so only "Copy" copies. Any other non-empty
                ' dosCommand, including "copy", moves the file.
                If dosCommand.Contains("Copy") Then
                    ExecuteProgram = CopyFileWithLogging(filepath, commandLine + "\" + filename, lastLineNumber)
                Else
                    ExecuteProgram = MoveFileWithLogging(filepath, commandLine + "\" + filename, lastLineNumber)
                End If
            Else
                WriteToLog("ExecuteProgram", "Executing  Directory not found " & commandLine)
            End If
        Else
            WriteToLog("ExecuteProgram", "Executing " & filepath & " " & commandLine)

            ' Drops a "%1" placeholder, as used in shell command strings, so the rest can be
            ' started directly.
            filepath = filepath.Replace("%1", "")
            Return ProcessStart(filepath, commandLine, True)
        End If

        Exit Function
errHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgram")
        Return False
    End Function

    ''' <summary>
    ''' Uses the shell, so fn may be a program or a document opened by its associated program.
    ''' ErrorDialog lets Windows show its own message if the start fails.
    ''' </summary>
    Private Function ProcessStart(ByRef fn As String, ByRef commandline As String, ByRef Hidden As Boolean) As Boolean
        Dim workingFolder As String = String.Empty 'folder where file resides
        Dim workingFileName As String = String.Empty 'filename (no path)
        Dim strQuote As String = Chr(34) 'double-quote char
        Dim openProcess As New Process

        'Get path to random file for formating of em-bedded value; so calling object can have basic knowledge of it's working folder.
        PathParsing(fn, workingFolder, workingFileName)

        Try
            If Hidden Then
                openProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            End If
            openProcess.StartInfo.FileName = fn
            openProcess.StartInfo.UseShellExecute = True
            openProcess.StartInfo.ErrorDialog = True
            ' The whole commandline is wrapped in one pair of quotes, so a path with spaces
            ' reaches the program as a single argument.
            openProcess.StartInfo.Arguments = strQuote & commandline & strQuote
            ' workingFolder keeps the trailing separator left by PathParsing.
            openProcess.StartInfo.WorkingDirectory = workingFolder
            openProcess.Start()
        Catch e As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ProcessStart")
            openProcess.Dispose()
            Return False
        End Try

        ' Dispose releases only the Process object; the started program keeps running.
        openProcess.Dispose()
        Return True
    End Function


    Private Function CopyFileWithLogging(ByVal source As String, ByVal destination As String, ByVal lastLineNumber As Integer) As Boolean

        Try
            WriteToLog("ExecuteProgram", "Executing Copy " & source & " " & destination)
            ' CopyFile without the overwrite flag throws when the destination exists, so an
            ' existing file is deleted first. If that delete fails because the file is in use, the
            ' copy fails and is reported here.
            If File.Exists(destination) Then
                MyDeleteFile(destination)
            End If
            My.Computer.FileSystem.CopyFile(source, destination)
        Catch e As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgram")
            Return False
        End Try
        Return True
    End Function
    Private Function MoveFileWithLogging(ByVal source As String, ByVal destination As String, ByVal lastLineNumber As Integer) As Boolean

        Try
            WriteToLog("ExecuteProgram", "Executing Copy " & source & " " & destination)
            ' MoveFile also throws on an existing destination, so that file is removed first.
            If File.Exists(destination) Then
                MyDeleteFile(destination)
            End If
            My.Computer.FileSystem.MoveFile(source, destination)
        Catch e As Exception
            CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgram")
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Splits at the last "\" or "/", and strPath keeps the separator. Example: "C:\dir\a.pdf"
    ''' gives "C:\dir\" and "a.pdf", while "C:\dir\" gives "C:\dir\" and "". Always returns True.
    ''' </summary>
    Public Function PathParsing(ByRef Path As String, ByRef strPath As String, ByRef strName As String) As Boolean
        ' This function will parse the path to get just the filename
        ' It scans from the end until it hits a "\"
        Dim intPos As Integer

        ' Find the last "\"
        For intPos = Path.Length - 1 To 0 Step -1
            If Path.Substring(intPos, 1) = "/" Or Path.Substring(intPos, 1) = "\" Then
                Exit For
            End If
        Next intPos

        ' Get the pieces
        strPath = Path.Substring(0, intPos + 1)
        Try            'The works around actions when using save as and copying the path in explorer does not include a file name
            'Following Copy path only in clipboard
            strName = Path.Substring(intPos + 1)
        Catch ex As Exception
            strName = ""
        End Try

        Return 1
    End Function

    Public Function ExecuteProgramOnPDF(ByVal pathName As String) As Boolean
        Dim savePath As String = String.Empty
        Dim lastLineNumber = 2
        On Error GoTo errHandler:
        'This is probably more complicate than I would have hoped.  In fact, it may not be possible.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Command not implemented: " & pathName, , "AttachmentSavePro.ExecuteProgramOnPDF")
        Return True
errHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.ExecuteProgram")
        Return False

    End Function

    ''' <summary>
    ''' Shows a PDF save dialog and returns the chosen full path, or "" on Cancel or error. The last
    ''' folder used is kept under SaveAsMRUPath and is only updated after OK.
    ''' </summary>
    Public Function SaveAs(ByVal savePath As String) As String

        On Error GoTo errHandler

        Dim strPath As String
        Dim strFilename As String
        Dim oldSaveAsPath As String
        Dim dlg As DialogResult
        Dim MyDialog As New SaveFileDialog

        SaveAs = ""

        'Get the old path
        oldSaveAsPath = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "SaveAsMRUPath", "")

        'Get the default
        strPath = System.IO.Path.GetDirectoryName(savePath)
        strFilename = System.IO.Path.GetFileName(savePath)

        'Use the dialog class to get the true path of the configuration file
        With MyDialog
            .AddExtension = True
            .CheckPathExists = True
            ' With AddExtension on, a name typed without an extension gets ".pdf".
            .DefaultExt = "pdf"
            .FileName = strFilename
            .Filter = "PDF Files (*.pdf)|*.pdf"
            .Title = "Choose where to save the PDF file"

            'Start in the user's current directory
            If oldSaveAsPath <> "" Then
                ' The remembered folder wins over the folder of savePath, so savePath then only
                ' supplies the suggested file name.
                .InitialDirectory = oldSaveAsPath
            Else
                .InitialDirectory = strPath
            End If

            'Display the dialog and return the full path (including CLT)
            dlg = MyDialog.ShowDialog()

            If dlg = DialogResult.OK Then
                SaveAs = MyDialog.FileName

                'Save the MRU path for SaveAs next time
                oldSaveAsPath = System.IO.Path.GetDirectoryName(MyDialog.FileName)
                SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "SaveAsMRUPath", oldSaveAsPath)

            End If

            'Exit the function
            Exit Function
        End With
errHandler:
        SaveAs = ""
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSavePro.SaveAs")

    End Function

    ''' <summary>
    ''' With prompting on, the user picks a folder starting at the rule's root. Without it, the root
    ''' is returned unchanged, even if empty. After an error a message is shown and the result is
    ''' Nothing.
    ''' </summary>
    Public Function FetchSaveFolder(ByVal rule As CRule) As String
        On Error GoTo errHandler

        Dim userchoosenInputHwnd As Integer
        Dim strDirFullPath As String
        Dim myDirPath As String
        Dim isPromptBeforeFolderSaveWanted As Boolean

        myDirPath = rule.SaveOptionsRootSaveFolder

        ' GetSetting returns the text "True" or "False", which is converted to Boolean on
        ' assignment. A stored value that does not convert jumps to errHandler.
        isPromptBeforeFolderSaveWanted = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefPromptBeforeFolderSaveWanted, CStr(False))

        WriteToLog("FetchSaveFolder", "PromptBeforeFolderSaveWanted: " & isPromptBeforeFolderSaveWanted)

        If isPromptBeforeFolderSaveWanted Then
            ' This applies only when prompting; the non-prompt branch returns an empty root as it
            ' is.
            If myDirPath = "" Then 'this used to get an error, so default to My Documents (Description said: Value specified uses characters that aren't allowed on this computer)
                myDirPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

            userchoosenInputHwnd = GetActiveWindow()
            strDirFullPath = CYSUtil.YSUtil_ChooseFolder_Display(userchoosenInputHwnd, "Choose the folder where item(s) should be saved:", True, myDirPath)
            ' On Cancel the result is "" and the rule keeps its old root.
            If strDirFullPath <> "" Then    'User could choose a path OR press Cancel
                ' The choice is written back into the rule, so the next prompt for this rule
                ' starts at that folder.
                rule.SaveOptionsRootSaveFolder = strDirFullPath
            End If
        Else
            strDirFullPath = myDirPath
        End If

        WriteToLog("FetchSaveFolder", "SaveFolder: " & strDirFullPath)
        Return strDirFullPath

ExitHandler:
        Exit Function

errHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "AttachmentSavePro.FetchSaveFolder")
        Resume ExitHandler

    End Function

    ''' <summary>
    ''' "&amp;" must be replaced first, or the "&amp;" in "&amp;lt;" and "&amp;gt;" would be escaped
    ''' again. Example: "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Quotes are left unchanged.
    ''' </summary>
    Public Function XMLEncode(ByVal expression As String) As String
        Dim s As String = expression
        s = s.Replace("&", "&amp;")
        s = s.Replace("<", "&lt;")
        s = s.Replace(">", "&gt;")
        Return s
    End Function

    Public Function XMLDecode(ByVal expression As String) As String
        Dim s As String = expression
        s = s.Replace("&lt;", "<")
        s = s.Replace("&gt;", ">")
        s = s.Replace("&amp;", "&")
        Return s
    End Function

    ''' <summary>
    ''' Returns True only when the file existed and is gone afterwards, so a missing file returns
    ''' False. Errors from DeleteFile are swallowed and the existence check decides the result.
    ''' </summary>
    Public Function MyDeleteFile(ByVal myFileName As String) As Boolean
        'Delete a file if it exists; returns true if it was removed
        On Error Resume Next

        MyDeleteFile = False 'assume error unless proven otherwise

        If My.Computer.FileSystem.FileExists(myFileName) Then
            My.Computer.FileSystem.DeleteFile(myFileName)
            ' Clears the error left by a failed delete so the caller's Err does not see it.
            Err.Clear()

            If My.Computer.FileSystem.FileExists(myFileName) Then
                'This can mainly fail because the file is in use; whatever, it failed...complain nicely and return false
                WriteToLog("MyDeleteFile", "Failed to remove " & myFileName)
            Else
                MyDeleteFile = True
            End If
        End If
    End Function

    Public Sub WriteToLog(ByRef moduleName As String, ByRef message As String)
        Dim okToLog As Boolean = False
        Dim myLog As New CLog

        myLog.SaveMessage(m_section, moduleName, message, okToLog)
        myLog = Nothing

    End Sub

#End Region

End Module
End Namespace
