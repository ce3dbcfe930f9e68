' Holds one Outlook folder's identity (display name, folder path, entry ID and store ID) and turns
' it back into a live folder. It can do this through the Outlook object model or through a
' Redemption RDO session. Both fetch methods write the identifiers of the folder they find back
' into the fields, so a partly known folder gains the missing details after a successful fetch.
' FetchRDOFolder tries the entry ID, then the entry ID with the store ID, then the path, then
' three default-folder names. FetchOutlookFolder relies on the entry ID or falls back to the
' default inbox.
Imports Microsoft.Office.Interop

Namespace AttachmentSaveProShared
Public Class COutlookFolder
    Private m_fullPathName As String
    Private m_name As String
    Private m_entryId As String
    Private m_storeId As String
    Public Property Name() As String
        Get
            ' When no name was set, the name is derived from the text after the last backslash of
            ' the full path and cached. For example, "\\Mailbox\Inbox\Clients" gives "Clients"; a
            ' path with no backslash is returned whole, since LastIndexOf gives -1.
            If (m_name <> "") Then
                Return m_name
            Else
                m_name = m_fullPathName.Substring(m_fullPathName.LastIndexOf("\") + 1)
                Return m_name
            End If
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property EntryId() As String
        Get
            Return m_entryId
        End Get
        Set(ByVal Value As String)
            m_entryId = Value
        End Set
    End Property

    Public Property StoreId() As String
        Get
            Return m_storeId
        End Get
        Set(ByVal Value As String)
            m_storeId = Value
        End Set
    End Property

    Public Property FullPathName() As String
        Get
            Return m_fullPathName
        End Get
        Set(ByVal Value As String)
            ' Leading and trailing spaces are trimmed on assignment, before the path reaches
            ' GetFolderFromPath or the derived Name.
            m_fullPathName = Trim(Value)
        End Set
    End Property
    Public Function FetchOutlookFolder(olApp As Outlook.Application) As Outlook.MAPIFolder
        ' Errors resume at the next statement, so a failed lookup leaves olFolder as Nothing,
        ' which is checked explicitly below; the function then returns Nothing.
        On Error Resume Next
        Dim olNs As Outlook.NameSpace
        Dim olFolder As Outlook.MAPIFolder
        olNs = olApp.GetNamespace("MAPI")
        ' With no entry ID but a name set, the default inbox is fetched whatever the name says,
        ' and its details replace all four fields.
        If (m_entryId = "" And m_name <> "") Then
            olFolder = olNs.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
            m_fullPathName = olFolder.FolderPath
            m_name = olFolder.Name
            m_entryId = olFolder.EntryID
            m_storeId = olFolder.StoreID
        Else
            ' The entry ID alone is tried first; if that fails, the entry ID is tried again
            ' together with its store ID.
            olFolder = olNs.GetFolderFromID(Me.EntryId)
            If (olFolder Is Nothing) Then
                olFolder = olNs.GetFolderFromID(Me.EntryId, Me.StoreId)
            End If
            ' The last error's text is kept for the message and then cleared, so it does not
            ' linger into the caller.
            Dim reason As String = Err.Description
            Err.Clear()
            If (olFolder Is Nothing) Then
                ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred fetching folder " & m_fullPathName & ".  Reason: " & reason, vbOKOnly, "AttachmentSavePro.COutlookFolder.FetchOutlookFolder")
            Else
                m_fullPathName = olFolder.FolderPath
                m_name = olFolder.Name
                m_entryId = olFolder.EntryID
                m_storeId = olFolder.StoreID
            End If

        End If
        FetchOutlookFolder = olFolder

        olFolder = Nothing
        olNs = Nothing
    End Function

    Public Function FetchRDOFolder(myRDOSession As Redemption.RDOSession) As Redemption.RDOFolder
        'returns an RDO object and sets the EntryId and StoreId of this object.
        On Error Resume Next
        Dim myFolder As Redemption.RDOFolder = Nothing
        Dim lngLineNum As Integer

        lngLineNum = 2
        Dim folder2 As Redemption.RDOFolder2

        ' Each lookup runs only while no folder has been found and its key is non-empty, in this
        ' order: entry ID, entry ID with store ID, folder path, then the default folder names.
        If (m_entryId <> "") Then
            myFolder = myRDOSession.GetFolderFromID(m_entryId)
        End If
        lngLineNum = 4
        If (myFolder Is Nothing) Then
            If (m_entryId <> "" And m_storeId <> "") Then
                myFolder = myRDOSession.GetFolderFromID(m_entryId, m_storeId)
            End If
        End If
        lngLineNum = 6
        If (myFolder Is Nothing) Then
            If (m_fullPathName <> "") Then
                myFolder = myRDOSession.GetFolderFromPath(m_fullPathName)
            End If
        End If
        lngLineNum = 8
        If (myFolder Is Nothing) Then
            ' The name must equal one of these three strings exactly. For example, m_name "Sent
            ' Items" with all else empty yields the sent-mail folder, whose IDs and path are then
            ' filled in below.
            If (Me.m_name = "Inbox") Then
                myFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            ElseIf (Me.m_name = "Sent Items") Then
                myFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
            ElseIf (Me.m_name = "Deleted Items") Then
                myFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
            End If
        End If
        'Return the folder and propagate the values to the Folder variables.
        If Not (myFolder Is Nothing) Then
            lngLineNum = 10
            ' Only empty fields are filled, so a value already held is kept even when the folder
            ' was found through a different key.
            If (m_entryId = "") Then
                m_entryId = myFolder.EntryID
            End If
            lngLineNum = 12
            If (m_storeId = "") Then
                m_storeId = myFolder.StoreID
            End If
            lngLineNum = 14
            If (m_name = "") Then
                m_name = myFolder.Name
            End If
            lngLineNum = 16
            If (m_fullPathName = "") Then
                ' FolderPath is read through the RDOFolder2 interface, so the folder is assigned
                ' to that type first.
                folder2 = myFolder
                m_fullPathName = folder2.FolderPath
            End If

        End If
        lngLineNum = 18
        FetchRDOFolder = myFolder
        Exit Function
PROC_ERR:
        ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred at line " & lngLineNum & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.FetchRDOFolder")
        ElnetoShared.CYSUtil.YSUtil_MsgBox("More Info: Name=>" & Me.m_name & "; FullName=>" & Me.m_fullPathName & "; EntryId=>" & Me.m_entryId & "; StoreId=>" & Me.m_storeId, MsgBoxResult.Ok, "AttachmentSavePro.FetchRDOFolder")

    End Function

End Class
End Namespace
