' Sets all three of a file's timestamps to one date given as a string, and reports errors in a
' message box.
Option Explicit On

Imports ElnetoShared

Namespace AttachmentSaveProShared
Public Module ManipulateFileTime

#Region "Public Functions"

    Public Function ChangeDateTo(ByRef pathFileName As String, ByVal newCreatedDate As String) As Boolean
        On Error GoTo ErrorHandler

        Dim objInfo As System.IO.FileInfo

        ' Stays False if any step below raises an error, because ErrorHandler exits without
        ' setting it.
        ChangeDateTo = False

        WriteToLog("ChangeDateTo", "Changing date of " & pathFileName & " to " & newCreatedDate)

        'Create a .NET file info object
        objInfo = New System.IO.FileInfo(pathFileName)

        'Do the set
        objInfo.CreationTime = CDate(newCreatedDate)
        ' Each assignment parses the string again, so all three times get the same value.
        objInfo.LastWriteTime = CDate(newCreatedDate)
        objInfo.LastAccessTime = CDate(newCreatedDate)

        Return True

ExitHandler:
        Exit Function

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred changing file creation time.  Reason: " & Err.Description, , "AttachmentSavePro.ChangeDateTo")
        Resume ExitHandler

    End Function

#End Region

End Module
End Namespace
