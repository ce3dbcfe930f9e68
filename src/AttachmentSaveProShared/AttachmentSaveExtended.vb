Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions
Imports ElnetoShared
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook

Namespace AttachmentSaveProShared
Public Module AttachmentSaveExtended
  ''' <summary>
  ''' Sequential ANSI layout matching the Win32 OFSTRUCT record that the OpenFile declaration below
  ''' takes by reference; szPathName is marshalled as a fixed 128-character buffer.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Structure OFSTRUCT
    Dim cBytes As Byte
    Dim fFixedDisk As Byte
    Dim nErrCode As Short
    Dim Reserved1 As Short
    Dim Reserved2 As Short
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128), VBFixedString(128)> Dim szPathName() As Char
  End Structure
  ''' <summary>
  ''' Returns the start of phrase at or after pos, or 0 when it is absent; with endPosWanted it
  ''' returns the position just past the phrase instead. A phrase broken by a CRLF still matches,
  ''' because each keyword hit is rechecked with line breaks turned into spaces.
  ''' </summary>
  Private Function InStrIgnoreCrLf(ByRef pos As Integer, ByRef body As String, ByRef keyword As String, ByRef phrase As String, ByRef compareMethod As CompareMethod, Optional ByRef endPosWanted As Boolean = False) As Integer

    On Error GoTo ErrorHandler
    Dim Position As Integer, pos2 As Integer
    Dim Sliceoftext As String
    Dim pos3 As Integer

    pos2 = pos

    ' Exact match first; the keyword scan below runs only when the phrase does not appear
    ' verbatim.
    Position = InStr(pos2, body, phrase, compareMethod)

    If Position > 0 Then
      If endPosWanted Then
        InStrIgnoreCrLf = Position + Len(phrase)
      Else
        InStrIgnoreCrLf = Position
      End If
      Exit Function
    End If


    While True
      Position = InStr(pos2, body, keyword, compareMethod)
      If Position > 0 Then
        ' The slice is as long as keyword plus phrase, so a phrase that starts at the keyword
        ' still fits after a CRLF is collapsed. Example: keyword "Attachment" (10) and phrase
        ' "Attachment saved to" (19) give a 29-character slice, and "Attachment" CRLF "saved to"
        ' becomes "Attachment saved to".
        Sliceoftext = Mid(body, Position, Len(keyword) + Len(phrase))
        Sliceoftext = Replace(Sliceoftext, vbCrLf, " ")
        WriteToLog("InStrIgnoreLfCr", "Slice: " & Sliceoftext)
        pos3 = InStr(1, Sliceoftext, phrase, compareMethod)
        If pos3 > 0 Then
          If endPosWanted Then
            ' One more than the direct case, since one collapsed CRLF makes the phrase one
            ' character longer in the body than in the slice.
            InStrIgnoreCrLf = Position + Len(phrase) + 1
          Else
            InStrIgnoreCrLf = Position
          End If
          Exit While
        Else
          WriteToLog("InStrIgnoreLfCr", "Phrase '" & phrase & "' not found in " & Sliceoftext)
        End If
      Else
        WriteToLog("InStrIgnoreLfCr", "keyword not found in " & body)
        Exit While
      End If
      ' Resume just after this keyword hit, so each later occurrence is tried until a slice
      ' contains the phrase or no keyword remains.
      pos2 = Position + 1
    End While

    Exit Function

' Any runtime error ends the function with its default result of 0, which callers read as not
' found.
ErrorHandler:

  End Function
  Public Function CheckForLink(ByVal body As String, ByRef pos As Integer, ByRef param As String, ByRef filePath As String, ByRef useSecondPath As Boolean) As Boolean
    'Reason for trimming the [file://] is because we assume that it may not be the actual address that outlook saves the attachment to

    Dim pos2 As Integer
    Dim found As Boolean = False

    On Error GoTo ErrorHandler
    Dim helper As New CLog
    helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Checking For Link...Pos: " & CStr(pos) & "; Param: " & param, False)
    Dim stage As Integer
    stage = 0

    If param = "HTML" Then
      stage = 2
      pos = InStrIgnoreCrLf(pos, body, "Attachment", "Attachment saved to", CompareMethod.Text)
      stage = 4
      If pos > 0 Then
        found = True
        stage = 6

        Dim Pattern As New Regex("file:///([^><""]+?)(?=>|</|"")")
        Dim result As Match
        result = Pattern.Match(body, pos)
        If result.Success Then
          filePath = result.Groups(1).Value
          pos = result.Index + result.Length
          stage = 40
        End If
      End If

    Else
      If param = "RTF" Or param = "TEXT" Then
        stage = 60
        pos = InStrIgnoreCrLf(pos, body, "Attachment", "Attachment saved to", CompareMethod.Text)
        If pos > 0 Then
          pos = InStr(pos, body, "file:///", CompareMethod.Text)
          If pos > 0 Then
            helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Found file indicator at pos: " & CStr(pos), False)
          Else
            helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Failed to find file indicator in body", False)
          End If

          stage = 70
          If pos > 0 Then
            stage = 80
            pos2 = InStr(pos, body, ">", CompareMethod.Binary)
            stage = 90
            If pos2 > 0 Then
              stage = 100
              filePath = Mid(body, pos + 8, pos2 - (pos + 8))
              ' RTF escapes each backslash, so doubled backslashes are collapsed back to single
              ' ones.
              If param = "RTF" Then
                filePath = Replace(filePath, "\\", "\")
              End If
              stage = 110
              pos = pos2
              found = True
              helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Found ending file indicator at pos2: " & CStr(pos2) & " (file name): " & filePath, False)
            Else
              helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Failed to find ending file indicator", False)
            End If
            stage = 120
          End If
        End If
      Else
        stage = 61
        pos = InStr(pos, body, "file:///", CompareMethod.Text)
        If pos > 0 Then
          ' With useSecondPath the path ends at a quote followed by "}" or, if none exists, at the
          ' next quote, and quadruple backslashes are collapsed.
          If useSecondPath Then
            pos2 = InStr(pos, body, """}", CompareMethod.Text)
            If pos2 = 0 Then
              pos2 = InStr(pos, body, """", CompareMethod.Text)
            End If
            filePath = Mid(body, pos + 8, pos2 - (pos + 8))
            filePath = Replace(filePath, "\\\\", "\")

            pos = InStr(pos2, body, ">", CompareMethod.Text)
          Else
            pos2 = InStr(pos, body, ">", CompareMethod.Text)
            filePath = Mid(body, pos + 8, pos2 - (pos + 8))
            filePath = Replace(filePath, "\\", "\")

            pos = pos2 + 1
          End If
          found = True
        End If
      End If
      stage = 130
    End If

    ' filePath can still hold the value passed in, so this log may report a path from an earlier
    ' call.
    If filePath <> "" Then
      helper.SaveMessage("AttachmentSavePro", "CheckForLink", "URL Found: " & filePath, False)
    Else
      helper.SaveMessage("AttachmentSavePro", "CheckForlink", "File Not Found", False)
    End If
    helper.SaveMessage("AttachmentSavePro", "CheckForLink", "Done Checking For Link.", False)
    CheckForLink = found
    helper = Nothing
    Exit Function
ErrorHandler:
    Dim errText As String = Err.Description
    WriteToLog("CheckForLink", "Error on Line Number: " & stage & "; Reason: " & errText)
    If stage = 20 Then
      YSUtil_MsgBox("Error in CheckForLink on Line Number: " & stage & "; Reason: " & errText & vbCrLf & "Pos: " & pos & "; Pos2: " & pos2, 0, "")
      WriteToLog("CheckForLink", "HTMLBody: " & body)
    Else
      YSUtil_MsgBox("Error in CheckForLink on Line Number: " & stage & "; Reason: " & errText, 0, "AttachmentSavePro")
    End If
    helper = Nothing
  End Function

  ''' <summary>
  ''' Attaches the file named by inFilePath to o_Item by value when the file exists, returning True
  ''' only after Add succeeds. Files on a UNC or mapped network path are copied to the temp folder
  ''' first, and that copy is deleted afterwards.
  ''' </summary>
  Public Function TestAttachmentLink(ByVal o_Item As Object, ByVal inFilePath As String) As Boolean
    On Error GoTo ErrorHandler

    Dim oAttachments As Attachments
    Dim slashPos As Integer
    Dim stage As Integer = 2
    Dim result As Boolean = False
    Dim helper As New CLog
    Dim oDir As System.IO.DriveInfo

    'Set the Attachment collection.
    oAttachments = o_Item.Attachments

    ' Only the encoded space is decoded; other URL escapes stay in the path.
    Dim filePath As String = Replace(inFilePath, "%20", " ")

    ' With no backslash slashPos is 0, and Mid from 1 uses the whole path as the display name.
    slashPos = InStrRev(filePath, "\", -1, CompareMethod.Binary)

    Dim localFile As String

    stage = 4
    If My.Computer.FileSystem.FileExists(filePath) Then

      localFile = filePath

      ' A UNC path (\\server\share) has no drive; it is on the network
      If Not filePath.StartsWith("\\") Then oDir = New System.IO.DriveInfo(IO.Path.GetPathRoot(filePath))
      stage = 6
      ' oDir stays Nothing for a UNC path, so both UNC and network-drive files take the local-copy
      ' route.
      If oDir Is Nothing OrElse oDir.DriveType = IO.DriveType.Network Then
        Dim shortName As String = IO.Path.GetFileName(filePath)
        ' File.Copy overwrites any earlier temp file that has the same name.
        localFile = IO.Path.GetTempPath() & Path.DirectorySeparatorChar & shortName

        stage = 8
        File.Copy(filePath, localFile, True)
        helper.SaveMessage("AttachmentSavePro", "TestAttachmentLink", "Copying to local folder: " & localFile, False)
      End If

      stage = 10
      ' The attachment is read from localFile but is shown under the original file name.
      oAttachments.Add(localFile, OlAttachmentType.olByValue, System.Reflection.Missing.Value, Mid(filePath, slashPos + 1))
      helper.SaveMessage("AttachmentSavePro", "TestAttachmentLink", "Found and added " & filePath, False)
      result = True

      stage = 12
      ' The local copy is removed only once Add has finished with it.
      If oDir Is Nothing OrElse oDir.DriveType = IO.DriveType.Network Then
        File.Delete(localFile)
      End If

      oDir = Nothing
    Else
      helper.SaveMessage("AttachmentSavePro", "TestAttachmentLink", "Did not find " & filePath, False)
    End If

    helper = Nothing

    'Clear memory.
    oAttachments = Nothing

    Return result

ErrorHandler:

    oAttachments = Nothing
    ' Only a failed Add at stage 10 cleans up here; the temp copy is deleted if one was made.
    If stage = 10 AndAlso localFile <> filePath Then File.Delete(localFile)
    TestAttachmentLink = result
    YSUtil_MsgBox("Error occurred at line " & stage & ". Reason: " & Err.Description, 0, "AttachmentSavePro.TestAttachmentLink")
    Exit Function
  End Function
  ''' <summary>
  ''' Returns the text after the last "/"; only when there is no "/" does it cut at the last "\".
  ''' Example: "a/b\c.txt" gives "b\c.txt", and a string with neither separator comes back whole.
  ''' </summary>
  Public Function StripPath(ByRef filePath As Object) As String
    Dim DirPos As Integer = InStrRev(CStr(filePath), "/")

    If DirPos = 0 Then
      DirPos = InStrRev(CStr(filePath), "\")
    End If

    StripPath = Right(CStr(filePath), Len(filePath) - DirPos)
  End Function
  ''' <summary>
  ''' Win32 OpenFile flag, passed as wStyle, that asks only whether the file exists.
  ''' </summary>
  Public Const OF_EXIST As Integer = &H4000
  Declare Function OpenFile Lib "kernel32" (ByVal lpFileName As String, ByRef lpReOpenBuff As OFSTRUCT, ByVal wStyle As Integer) As Integer
  ''' <summary>
  ''' Adds the file at attachmentURL by value when it exists and returns whether it did. The item is
  ''' saved either way, and an error shows a message and returns False.
  ''' </summary>
  Public Function AddAttachmentFromLink(ByRef olItem As Object, ByVal attachmentURL As String) As Boolean
    On Error GoTo ErrorHandler

    Dim Attachments As Object
    Dim slashPos As Integer
    Dim success As Boolean = False

    ' Return the Attachments collection
    Attachments = olItem.Attachments
    slashPos = InStrRev(attachmentURL, "\")

    If My.Computer.FileSystem.FileExists(attachmentURL) Then
      Attachments.Add(attachmentURL, OlAttachmentType.olByValue, , Mid(attachmentURL, slashPos + 1))
      success = True
    End If
    olItem.Save()
    AddAttachmentFromLink = success
    Exit Function
ErrorHandler:
    YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSavePro.AttachmentSaveExtended.AddAttachmentFromLink")
    Exit Function
  End Function
  ''' <summary>
  ''' Returns newBody with the "Attachment saved to" link line removed. It returns an empty string
  ''' when the marker is missing or the format is neither HTML nor RTF, and the unchanged body on
  ''' error, so callers must check for empty.
  ''' </summary>
  Public Function EraseString(ByRef newBody As String, Optional ByRef bodyFormat As String = "HTML") As String
    ' Final Cleanup
    On Error GoTo ErrorHandler
    ' Retrieve file name
    EraseString = ""
    Dim Start As Integer, EndIt As Integer
    Dim FirstPart As String, LastPart As String
    Dim pos As Integer

    If bodyFormat = "HTML" Then
      pos = InStrIgnoreCrLf(1, newBody, "Attachment", "Attachment saved to", CompareMethod.Text)

      If pos > 0 Then
        ' Backs up to the paragraph that holds the marker, then ends after the first "</A>" and
        ' "</P>" that follow, dropping the whole paragraph.
        Start = InStrRev(newBody, "<P", pos, CompareMethod.Text)

        EndIt = InStr(Start, newBody, "</A>", CompareMethod.Text)
        EndIt = InStr(EndIt, newBody, "</P>", CompareMethod.Text)
        FirstPart = Left(newBody, Start - 1)
        ' EndIt points at "<" of "</P>", so 3 more characters close the tag. Example: length 100
        ' with "</P>" at 50 keeps the last 47 characters, from 54 on.
        LastPart = Right(newBody, Len(newBody) - EndIt - Len("/P>"))
        WriteToLog("EraseString", "FirstPart: " & FirstPart)
        WriteToLog("EraseString", "LastPart: " & LastPart)
        EraseString = FirstPart & LastPart
      End If
    ElseIf bodyFormat = "RTF" Then
      Dim pos1 As Integer 'pos1 is where '">' begins
      Dim pos2 As Integer 'pos2 is where '">\par' ends, not really the 'end' of pos 1, but it is the end of the attachment line
      pos = InStrIgnoreCrLf(1, newBody, "Attachment", "Attachment saved to", CompareMethod.Text)

      If pos > 0 Then
        ' Ending markers are tried in order; each of the first three, with endPosWanted, gives the
        ' position just after the marker, so it is removed along with the link.
        pos1 = InStrIgnoreCrLf(pos, newBody, ">", ">\par", CompareMethod.Text, True)
        If pos1 = 0 Then
          pos1 = InStrIgnoreCrLf(pos, newBody, ">", "> \par", CompareMethod.Text, True)
          If pos1 = 0 Then
            pos1 = InStrIgnoreCrLf(pos, newBody, ">", ">{", CompareMethod.Text, True)
            If pos1 = 0 Then
              ' Last fallback: adding 1 makes the cut end after ">" so the "}" is kept.
              pos1 = InStr(pos, newBody, ">}", CompareMethod.Text)
              If pos1 > 0 Then
                pos1 = pos1 + 1
              End If
            End If
          End If
        End If
        If pos1 > 0 Then
          FirstPart = Left(newBody, pos - 1)
          ' Keeps everything from pos1 to the end. Example: length 200 and pos1 150 keep 51
          ' characters; the text before the marker's start at pos stays in FirstPart.
          LastPart = Right(newBody, Len(newBody) - pos1 + 1)
          WriteToLog("EraseString", "FirstPart: " & FirstPart)
          WriteToLog("EraseString", "LastPart: " & LastPart)
          EraseString = FirstPart & LastPart
        Else
          WriteToLog("EraseString", "Failed to find ending file marker")
        End If
      End If
    End If


    Exit Function

' The error handler hands back the body unchanged, unlike the empty result given when no marker is
' found.
ErrorHandler:

    WriteToLog("EraseString.ErrorHandler", "Error occurred: " & Err.Description & vbCrLf & "Body: " & newBody)
    EraseString = newBody
    Exit Function
  End Function
End Module
End Namespace
