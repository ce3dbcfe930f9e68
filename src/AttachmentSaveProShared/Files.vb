' Checks whether a file can be opened for reading, retrying for a short time, so callers can wait
' until a file that another process still holds becomes available. WaitForFile picks one of two
' probes from the WaitForFileMethod setting: a managed OpenRead, or a Win32 CreateFile request
' with no sharing. On success it closes whatever it opened and returns True, and on timeout it
' returns False. Each step is logged through WriteToLog, and the lastLineNumber checkpoints tell
' the error message box where a failure happened.
Imports System.IO
Imports System.IO.File
Imports ElnetoShared

Namespace AttachmentSaveProShared
Public Module Files

    Private Const FILE_ATTRIBUTE_NORMAL = &H80
    Private Const GENERIC_READ = &H80000000
    Private Const NO_SHARING = 0

    'Sharing types
    Private Const FILE_SHARE_READ As Integer = &H1

    'Creation methods
    Private Const OPEN_EXISTING As Short = 3

    ' Function invalid handle
    Private Const FILE_INVALID_HANDLE As Integer = -1

    ''' <summary>
    ''' On failure CreateFileW returns -1, which the loop compares with FILE_INVALID_HANDLE.
    ''' </summary>
    Private Declare Unicode Function CreateFile Lib "kernel32" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    Function WaitForFile(ByRef strPath As String, ByRef section As String, ByRef friendlyName As String) As Boolean
        On Error GoTo ErrHandler

        Dim hFile As Integer
        Dim secatt As SECURITY_ATTRIBUTES
        Dim repeatFlag As Boolean
        Dim myFileStream As FileStream = Nothing
        Dim secondsExpired As Integer
        Dim startTime As Date
        Dim methodUsed As String
        Dim lastLineNumber As Integer

        WaitForFile = False

        ' Any stored value other than "New" selects the CreateFile probe.
        methodUsed = GetSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "WaitForFileMethod", "New")

        'Initialize
        lastLineNumber = 2

        secatt.bInheritHandle = 0
        secatt.lpSecurityDescriptor = 0

        lastLineNumber = 4
        ' Byte size of SECURITY_ATTRIBUTES, which is three 4-byte Integers.
        secatt.nLength = 12

        repeatFlag = True
        lastLineNumber = 6

        startTime = Now

        WriteToLog(section, "WaitForFile", "Entering with " & strPath)
        WriteToLog(section, "WaitForFile", "Using " & methodUsed & " method to wait for file")

        lastLineNumber = 8

        'Loop until the file is open
        Do While repeatFlag

            lastLineNumber = 10
            If methodUsed = "New" Then
                ' This switch stays in effect for the rest of the call, so later errors continue
                ' at the next line instead of reaching ErrHandler.
                On Error Resume Next
                Err.Clear()
                myFileStream = OpenRead(strPath)
                If Err.Number <> 0 Then
                    hFile = FILE_INVALID_HANDLE
                Else
                    ' Zero only marks success here; it is never used as a handle in this branch.
                    hFile = 0
                End If
            Else
                'Otherwise Use the Windows API to check if the file can be opened
                'NOTES:  GENERIC_READ = &H80000000, NO_SHARING = 0; OPEN_EXISTING = 3
                hFile = CreateFile(strPath, GENERIC_READ, NO_SHARING, secatt, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, 0)
            End If


            If hFile = FILE_INVALID_HANDLE Then 'can't open file, keep trying for a short while


                lastLineNumber = 12
                ' Seconds since startTime; once DateDiff reports more than one, the wait gives up
                ' with hFile still -1.
                secondsExpired = CInt(Math.Abs(DateDiff(DateInterval.Second, startTime, Now)))
                If secondsExpired > 1 Then

                    lastLineNumber = 14
                    repeatFlag = False
                    Exit Do

                End If
            Else

                WriteToLog(section, "WaitForFile", "File opened normally")
                repeatFlag = False

                lastLineNumber = 16
                Exit Do

            End If

            'Allow message pump to run so queue doesn't fill up
            lastLineNumber = 18
            ' The loop does not sleep, so this keeps the caller's window processing messages
            ' between retries.
            Application.DoEvents()

            lastLineNumber = 19
        Loop

        If hFile <> FILE_INVALID_HANDLE Then 'file opened

            lastLineNumber = 20
            WaitForFile = True

            If methodUsed = "New" Then

                If Not myFileStream Is Nothing Then

                    lastLineNumber = 21
                    myFileStream.Close()

                    myFileStream.Dispose()

                    myFileStream = Nothing

                End If

            Else
                lastLineNumber = 22
                CloseHandle(hFile)
            End If
        Else

            lastLineNumber = 23
            ' LastDllError is the Win32 code of the last failing declared API call, such as
            ' CreateFile.
            WriteToLog(section, "WaitForFile", "File never opened: " & Err.LastDllError)
            myFileStream = Nothing

        End If

        lastLineNumber = 24
        WriteToLog(section, "WaitForFile", "Leaving")

        Exit Function

ErrHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred. LastLineNumber: " & lastLineNumber & vbCrLf & " Reason: " & Err.Description, MsgBoxResult.Ok, section & ".WaitForFile")
    End Function


    ''' <summary>
    ''' Creates a new CLog for every message and writes it under the caller's section.
    ''' </summary>
    Private Sub WriteToLog(ByRef section As String, ByRef functionName As String, ByRef msg As String)
        Dim okToLog As Boolean = False
        Dim myLog As New CLog

        myLog.SaveMessage(section, functionName, msg, okToLog)
        myLog = Nothing

    End Sub
End Module
End Namespace
