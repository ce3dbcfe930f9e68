' Keeps an ordered list of COutlookFolder entries and offers index access, membership checks by
' entry and store ID, a delimited list of names, and an XML block of the folders. Items are stored
' as Object and cast back to COutlookFolder on each read. ToXML may resolve folders that lack a
' path through FetchOutlookFolder, which needs olApp to be set beforehand. Every member except
' Clear and olApp traps its own errors and shows a message box instead of throwing.
Imports Microsoft.Office.Interop
Imports System.Collections.ObjectModel

Namespace AttachmentSaveProShared
Public Class COutlookFolders
    Private m_folders As New Collection(Of Object)
    Private m_olApp As Outlook.Application
    Public Property olApp() As Outlook.Application
        Get
            Return m_olApp
        End Get
        Set(value As Outlook.Application)
            m_olApp = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the folders' names in list order. For example, "Inbox" and "Clients" with the default
    ''' delimiter give "Inbox; Clients", and an empty list gives "". A name not yet set is derived
    ''' from the folder's path.
    ''' </summary>
    Public Function AsAList(Optional delimiter As String = "; ") As String
        On Error GoTo PROC_ERR
        AsAList = ""
        Dim i As Integer
        Dim olFolder As COutlookFolder
        Dim strList As String = ""
        For i = 0 To m_folders.Count - 1
            If i > 0 Then
                strList &= delimiter
            End If
            olFolder = CType(m_folders(i), COutlookFolder)
            strList &= olFolder.Name
            olFolder = Nothing
        Next
        Return strList
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.COutlookFolders.AsAList")
    End Function
    ''' <summary>
    ''' Element names carry the index, giving MonitoredFolder0, MonitoredFolder1 and so on, each
    ''' line indented two spaces deeper than the spaces prefix. Only the path text goes through
    ''' XMLEncode.
    ''' </summary>
    Public Function ToXML(Optional ByVal spaces As String = "") As String
        On Error GoTo PROC_ERR
        ToXML = spaces & "<MonitoredFolders>" & vbCrLf
        Dim i As Integer
        Dim olFolder As COutlookFolder
        For i = 0 To m_folders.Count - 1
            olFolder = CType(m_folders(i), COutlookFolder)
            ' A folder without a path is fetched through Outlook only to fill in its fields.
            ' FetchOutlookFolder rewrites its IDs and path, so the element written below uses the
            ' refreshed values.
            If olFolder.FullPathName = "" Then
                Dim objFolder As Outlook.MAPIFolder = olFolder.FetchOutlookFolder(Me.m_olApp)
                objFolder = Nothing
            End If
            ToXML &= spaces & "  <MonitoredFolder" & i & " entryId=""" & olFolder.EntryId & """ storeId=""" & olFolder.StoreId & """>" & GlobalShared.XMLEncode(olFolder.FullPathName) & "</MonitoredFolder" & i & ">" & vbCrLf
            olFolder = Nothing
        Next
        Return ToXML & spaces & "</MonitoredFolders>" & vbCrLf
' After an error, the message box is shown and ToXML returns the text accumulated up to that
' point, without the closing tag.
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AttachmentSavePro.COutlookFolders.ToXML")
    End Function

    Public Function Find(ByVal myFolder As COutlookFolder) As Boolean
        On Error GoTo PROC_ERR
        Dim theFolder As COutlookFolder
        Dim i As Integer
        Find = False
        For i = 0 To m_folders.Count - 1
            theFolder = CType(m_folders(i), COutlookFolder)
            ' A match needs both the entry ID and the store ID to be equal; name and path are
            ' ignored.
            If theFolder.EntryId = myFolder.EntryId And theFolder.StoreId = myFolder.StoreId Then
                Find = True
                theFolder = Nothing
                Exit For
            End If
            theFolder = Nothing
        Next
        Exit Function
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, vbOKOnly, "AttachmentSavePro.COutlookFolders.Find")
    End Function
    Public Sub Clear()
        m_folders.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer

        Get
            On Error GoTo PROC_ERR
            Return m_folders.Count()
' After an error, the getter shows the message and returns 0.
PROC_ERR:
            ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.COutlookFolders.Count")
        End Get

    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As COutlookFolder

        Get
            On Error GoTo PROC_ERR
            Return CType(m_folders(index), COutlookFolder)
' An index outside the list raises an error that is caught here; the getter then shows the message
' and returns Nothing.
PROC_ERR:
            ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.COutlookFolders.Item")
        End Get

    End Property

    ''' <summary>
    ''' Appends without checking Find, so the same folder can be added twice. It returns True once
    ''' the folder is appended, and False after an error.
    ''' </summary>
    Public Function Add(ByVal myFolder As COutlookFolder) As Boolean

        On Error GoTo PROC_ERR
        Add = False
        m_folders.Add(myFolder)
        Return True

PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.COutlookFolders.Add")

    End Function

End Class
End Namespace
