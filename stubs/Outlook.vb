' Stand-in for Microsoft.Office.Interop.Outlook (Outlook's object model), which cannot run here.
' One in-memory store "Mailbox" with its default folders; items keep their bodies, recipients,
' categories and attachments (with their bytes). Item events are raised only by the user actions
' (UserForward, UserReply, UserReplyAll, UserSave, UserSend, UserClose) that the host triggers,
' never by the methods. The methods Forward, Reply and ReplyAll, which share their names with
' events, live on the run-time item classes, so the module calls them late-bound. Enum values are
' those of the public documentation.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olPostItem = 6
    End Enum

    Public Enum OlSaveAsType
        olTXT = 0
        olRTF = 1
        olTemplate = 2
        olMSG = 3
        olDoc = 4
        olHTML = 5
        olMSGUnicode = 9
        olMHTML = 10
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeRemoteUserAddressEntry = 5
        olSmtpAddressEntry = 30
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
    End Enum

    Public Enum OlMailRecipientType
        olTo = 1
        olCC = 2
    End Enum

    Public Class Application
        Private ReadOnly m_session As [NameSpace]
        Private ReadOnly m_explorer As Explorer
        Private ReadOnly m_inspectors As New List(Of Inspector)

        ''' <summary>Raised when an item is displayed in a new inspector window.</summary>
        Public Event NewInspector(ByVal Inspector As Inspector)

        Public Sub New()
            m_session = New [NameSpace](Me)
            m_explorer = New Explorer(Me)
        End Sub

        Public ReadOnly Property Version As String
            Get
                ' A fixed version string in this stub; Outlook returns the version of the Outlook
                ' that is installed.
                Return "16.0.0.0"
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_session
            End Get
        End Property

        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            ' The type argument is ignored here and the one session is always returned; Outlook
            ' supports only "MAPI" as the type.
            Return m_session
        End Function

        Public Function ActiveExplorer() As Explorer
            Return m_explorer
        End Function

        ''' <summary>The inspector most recently shown or activated, or Nothing.</summary>
        Public Function ActiveInspector() As Inspector
            If m_inspectors.Count = 0 Then Return Nothing
            Return m_inspectors(m_inspectors.Count - 1)
        End Function

        Public Function CreateItem(ByVal itemType As OlItemType) As Object
            ' Any item type other than a post gives a mail item in this stub, while Outlook
            ' creates an item of the type requested (appointment, contact, task and so on).
            If itemType = OlItemType.olPostItem Then Return New PostItemObject(Me)
            Return New MailItemObject(Me)
        End Function

        Friend Function FindInspector(ByVal item As Object) As Inspector
            For Each i In m_inspectors
                If i.CurrentItem Is item Then Return i
            Next
            Return Nothing
        End Function

        Friend Sub ShowInspector(ByVal insp As Inspector)
            Dim isNew As Boolean = Not m_inspectors.Contains(insp)
            m_inspectors.Remove(insp)
            m_inspectors.Add(insp)
            If isNew Then RaiseEvent NewInspector(insp)
        End Sub

        Friend Sub CloseInspector(ByVal insp As Inspector)
            m_inspectors.Remove(insp)
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly m_root As Folder
        Private ReadOnly m_defaults As New Dictionary(Of OlDefaultFolders, Folder)

        Friend Sub New(ByVal app As Application)
            m_root = New Folder(app, Nothing, "Mailbox", NewId())
            For Each pair In {OlDefaultFolders.olFolderInbox, OlDefaultFolders.olFolderDrafts, OlDefaultFolders.olFolderOutbox,
                              OlDefaultFolders.olFolderSentMail, OlDefaultFolders.olFolderDeletedItems}
                m_defaults(pair) = CType(m_root.Folders.Add(DefaultName(pair)), Folder)
            Next
        End Sub

        Private Shared Function DefaultName(ByVal f As OlDefaultFolders) As String
            Select Case f
                Case OlDefaultFolders.olFolderInbox : Return "Inbox"
                Case OlDefaultFolders.olFolderDrafts : Return "Drafts"
                Case OlDefaultFolders.olFolderOutbox : Return "Outbox"
                Case OlDefaultFolders.olFolderSentMail : Return "Sent Items"
                Case Else : Return "Deleted Items"
            End Select
        End Function

        Friend Shared Function NewId() As String
            Return "00000000" & Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        ''' <summary>The MAPI session object that Redemption's RDOSession.MAPIOBJECT is given.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                ' The namespace returns itself here; in Outlook this property is the underlying
                ' MAPI session COM object.
                Return Me
            End Get
        End Property

        ''' <summary>The store's root folder, "\\Mailbox".</summary>
        Public ReadOnly Property Folders As Folders
            Get
                Return m_root.Folders
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            Return m_defaults(folderType)
        End Function

        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As MAPIFolder
            For Each f In AllFolders(m_root)
                If f.EntryID = EntryIDFolder AndAlso (EntryIDStore Is Nothing OrElse CStr(EntryIDStore) = "" OrElse CStr(EntryIDStore) = f.StoreID) Then Return f
            Next
            Throw New System.Runtime.InteropServices.COMException("The folder " & EntryIDFolder & " could not be found.")
        End Function

        ''' <summary>Finds a folder by its path, such as \\Mailbox\Inbox\Clients; Nothing when there is none.</summary>
        Friend Function FindFolderByPath(ByVal path As String) As MAPIFolder
            For Each f In AllFolders(m_root)
                If String.Equals(f.FolderPath, path, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Return Nothing
        End Function

        Public Function GetItemFromID(ByVal EntryIDItem As String, Optional ByVal EntryIDStore As Object = Nothing) As Object
            ' The store ID argument is ignored in this stub: every folder of the one store is
            ' searched for the entry ID. Outlook uses the store ID to pick the store to open.
            For Each f In AllFolders(m_root)
                For Each i As OutlookItem In f.Items
                    If i.EntryID = EntryIDItem Then Return i
                Next
            Next
            Throw New System.Runtime.InteropServices.COMException("The item " & EntryIDItem & " could not be found.")
        End Function

        Private Shared Iterator Function AllFolders(ByVal f As Folder) As IEnumerable(Of Folder)
            Yield f
            For Each child As Folder In f.Folders
                For Each g In AllFolders(child)
                    Yield g
                Next
            Next
        End Function
    End Class

    Public Class MAPIFolder
        Private ReadOnly m_app As Application
        Private ReadOnly m_parent As MAPIFolder
        Private ReadOnly m_storeId As String
        Private ReadOnly m_items As Items
        Private ReadOnly m_folders As Folders

        Friend Sub New(ByVal app As Application, ByVal parent As MAPIFolder, ByVal name As String, ByVal storeId As String)
            m_app = app
            m_parent = parent
            Me.Name = name
            m_storeId = storeId
            EntryID = [NameSpace].NewId()
            m_items = New Items(Me)
            m_folders = New Folders(Me)
        End Sub

        Public Property Name As String
        Public ReadOnly Property EntryID As String

        Public ReadOnly Property StoreID As String
            Get
                Return m_storeId
            End Get
        End Property

        Friend ReadOnly Property Application As Application
            Get
                Return m_app
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                If m_parent Is Nothing Then Return "\\" & Name
                Return m_parent.FolderPath & "\" & Name
            End Get
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return m_items
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return m_folders
            End Get
        End Property

        ''' <summary>
        ''' Stand-in for the transport: the item arrives in this folder as a received, unread
        ''' message (ItemAdd is raised).
        ''' </summary>
        Public Sub Deliver(ByVal item As OutlookItem)
            item.ReceivedTime = Now
            If item.SentOn.Year = 4501 Then item.SentOn = Now
            item.UnRead = True
            item.Saved = True
            m_items.Append(item)
        End Sub
    End Class

    Public Class Folder
        Inherits MAPIFolder
        Friend Sub New(ByVal app As Application, ByVal parent As MAPIFolder, ByVal name As String, ByVal storeId As String)
            MyBase.New(app, parent, name, storeId)
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable
        Private ReadOnly m_owner As MAPIFolder
        Private ReadOnly m_list As New List(Of Folder)

        Friend Sub New(ByVal owner As MAPIFolder)
            m_owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by name.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As MAPIFolder
            Get
                If TypeOf index Is String Then
                    For Each f In m_list
                        If String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return f
                    Next
                    ' A name that matches no folder gives Nothing in this stub, unlike Outlook,
                    ' which raises an error that the object could not be found.
                    Return Nothing
                End If
                Return m_list(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Name As String) As MAPIFolder
            Dim f As New Folder(m_owner.Application, m_owner, Name, m_owner.StoreID)
            m_list.Add(f)
            Return f
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    Public Class Items
        Implements IEnumerable
        Private ReadOnly m_folder As MAPIFolder
        Private ReadOnly m_list As New List(Of OutlookItem)

        Public Event ItemAdd(ByVal Item As Object)

        Friend Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                ' Only a 1-based index is accepted here; Outlook also takes the value of the
                ' items' default property, such as a subject, which this CInt would reject.
                Return m_list(CInt(index) - 1)
            End Get
        End Property

        Friend Sub Append(ByVal item As OutlookItem)
            If item.Parent IsNot Nothing Then CType(item.Parent, MAPIFolder).Items.m_list.Remove(item)
            item.SetParent(m_folder)
            m_list.Add(item)
            RaiseEvent ItemAdd(item)
        End Sub

        Friend Sub Remove(ByVal item As OutlookItem)
            m_list.Remove(item)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Selection
        Private ReadOnly m_list As List(Of Object)

        Friend Sub New(ByVal list As List(Of Object))
            m_list = New List(Of Object)(list)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Object
            Get
                Return m_list(CInt(index) - 1)
            End Get
        End Property
    End Class

    Public Class Explorer
        Private ReadOnly m_app As Application
        Private ReadOnly m_selection As New List(Of Object)
        Private m_currentFolder As MAPIFolder

        Public Event SelectionChange()

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Public Property CurrentFolder As MAPIFolder
            Get
                If m_currentFolder Is Nothing Then m_currentFolder = m_app.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
                Return m_currentFolder
            End Get
            Set(ByVal value As MAPIFolder)
                m_currentFolder = value
                m_selection.Clear()
                RaiseEvent SelectionChange()
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return New Selection(m_selection)
            End Get
        End Property

        ''' <summary>The reply or forward being written in the reading pane, or Nothing.</summary>
        Public Property ActiveInlineResponse As Object

        Public Sub ClearSelection()
            m_selection.Clear()
            RaiseEvent SelectionChange()
        End Sub

        Public Sub AddToSelection(ByVal Item As Object)
            m_selection.Add(Item)
            RaiseEvent SelectionChange()
        End Sub
    End Class

    Public Class Inspector
        Private ReadOnly m_item As OutlookItem
        Private m_editor As Object
        Private m_closed As Boolean

        Friend Sub New(ByVal item As OutlookItem)
            m_item = item
        End Sub

        Public ReadOnly Property CurrentItem As Object
            Get
                Return m_item
            End Get
        End Property

        ''' <summary>A Word document over the item's body (see the Word stand-in).</summary>
        Public ReadOnly Property WordEditor As Object
            Get
                If m_editor Is Nothing Then m_editor = New Word.Document(m_item)
                Return m_editor
            End Get
        End Property

        Public Sub Display()
            m_item.Application.ShowInspector(Me)
        End Sub

        Public Sub Activate()
            Display()
        End Sub

        ''' <summary>An inspector that was closed cannot be closed again.</summary>
        Public Sub Close(ByVal SaveMode As OlInspectorClose)
            If m_closed Then Throw New System.Runtime.InteropServices.COMException("The inspector has been closed.")
            m_closed = True
            If SaveMode = OlInspectorClose.olSave Then m_item.Save()
            m_item.Application.CloseInspector(Me)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private Const PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
        Private ReadOnly m_values As Dictionary(Of String, Object)

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            m_values = values
        End Sub

        Public Function GetProperty(ByVal SchemaName As String) As Object
            If m_values.ContainsKey(SchemaName) Then Return m_values(SchemaName)
            Throw New System.Runtime.InteropServices.COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function

        Friend Shared Function ForAddress(ByVal smtpAddress As String) As PropertyAccessor
            Return New PropertyAccessor(New Dictionary(Of String, Object) From {{PR_SMTP_ADDRESS, smtpAddress}})
        End Function
    End Class

    Public Class AddressEntry
        Public Sub New(ByVal name As String, ByVal address As String)
            Me.Name = name
            Me.Address = address
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String

        Public ReadOnly Property Type As String
            Get
                ' Every address entry here is SMTP with this fixed type, so Exchange user lookups
                ' always come back Nothing; Outlook reports "EX" and an Exchange user for Exchange
                ' entries.
                Return "SMTP"
            End Get
        End Property

        Public ReadOnly Property AddressEntryUserType As OlAddressEntryUserType
            Get
                Return OlAddressEntryUserType.olSmtpAddressEntry
            End Get
        End Property

        ''' <summary>Only Exchange entries have one; the store holds SMTP entries.</summary>
        Public Function GetExchangeUser() As ExchangeUser
            Return Nothing
        End Function

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return PropertyAccessor.ForAddress(Address)
            End Get
        End Property
    End Class

    Public Class ExchangeUser
        Public ReadOnly Property PrimarySmtpAddress As String
    End Class

    Public Class Recipient
        Friend Sub New(ByVal name As String, ByVal type As OlMailRecipientType)
            Me.Type = type
            ' No address-book resolution happens: a name without "@" keeps an empty address.
            ' Outlook resolves display names against the address book to fill the address.
            Address = If(name.Contains("@"), name, "")
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String
        Public Property Type As OlMailRecipientType

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return PropertyAccessor.ForAddress(Address)
            End Get
        End Property
    End Class

    Public Class Recipients
        Implements IEnumerable
        Private ReadOnly m_list As New List(Of Recipient)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Recipient
            Get
                Return m_list(CInt(index) - 1)
            End Get
        End Property

        Public Function Add(ByVal Name As String) As Recipient
            Dim r As New Recipient(Name, OlMailRecipientType.olTo)
            m_list.Add(r)
            Return r
        End Function

        Friend Function Joined(ByVal type As OlMailRecipientType) As String
            Return String.Join("; ", m_list.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    ''' <summary>An attachment with its bytes. It also serves as Redemption's Attachment.</summary>
    Public Class Attachment
        Implements Redemption.Attachment
        Private ReadOnly m_owner As Attachments
        Friend m_data As Byte()

        Friend Sub New(ByVal owner As Attachments, ByVal fileName As String, ByVal displayName As String, ByVal data As Byte(), ByVal type As OlAttachmentType)
            m_owner = owner
            Me.FileName = fileName
            Me.DisplayName = displayName
            m_data = data
            Me.Type = type
        End Sub

        Public ReadOnly Property FileName As String Implements Redemption.Attachment.FileName
        Public Property DisplayName As String
        Public ReadOnly Property Type As OlAttachmentType
        ''' <summary>Redemption: True for an attachment shown only inside the body.</summary>
        Public Property Hidden As Boolean

        Public ReadOnly Property Size As Integer
            Get
                Return m_data.Length
            End Get
        End Property

        Public ReadOnly Property FileSize As Integer Implements Redemption.Attachment.FileSize
            Get
                Return m_data.Length
            End Get
        End Property

        Public Sub SaveAsFile(ByVal Path As String)
            File.WriteAllBytes(Path, m_data)
        End Sub

        Public Sub Delete()
            m_owner.Remove(Me)
        End Sub
    End Class

    ''' <summary>The attachments of an item. They also serve as Redemption's Attachments.</summary>
    Public Class Attachments
        Implements Redemption.Attachments, IEnumerable
        Private ReadOnly m_item As OutlookItem
        Private ReadOnly m_list As New List(Of Attachment)

        Friend Sub New(ByVal item As OutlookItem)
            m_item = item
        End Sub

        Public ReadOnly Property Count As Integer Implements Redemption.Attachments.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As Attachment
            Get
                Return m_list(CInt(index) - 1)
            End Get
        End Property

        Private Function RedemptionItem(ByVal index As Object) As Redemption.Attachment Implements Redemption.Attachments.Item
            Return Item(index)
        End Function

        ''' <summary>Source is the path of a file, whose bytes are read now.</summary>
        Public Function Add(ByVal Source As Object, Optional ByVal Type As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal DisplayName As Object = Nothing) As Attachment
            ' The Type and Position arguments are ignored and the attachment is always stored by
            ' value; Outlook honours Type, for example olByReference for a link or olEmbeddeditem
            ' for an item.
            Dim path As String = CStr(Source)
            Dim name As String = IO.Path.GetFileName(path.Replace("\", "/"))
            Dim display As String = If(TypeOf DisplayName Is String, CStr(DisplayName), name)
            Dim a As New Attachment(Me, name, display, File.ReadAllBytes(path), OlAttachmentType.olByValue)
            m_list.Add(a)
            m_item.Saved = False
            Return a
        End Function

        Friend Sub CopyFrom(ByVal other As Attachments)
            For Each a In other.m_list
                m_list.Add(New Attachment(Me, a.FileName, a.DisplayName, a.m_data, a.Type))
            Next
        End Sub

        Friend Sub Remove(ByVal a As Attachment)
            m_list.Remove(a)
            m_item.Saved = False
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' What every item of the store holds. The item types below inherit it; the events are
    ''' declared here, the methods Forward, Reply and ReplyAll on the run-time classes.
    ''' </summary>
    Public MustInherit Class OutlookItem
        Private ReadOnly m_app As Application
        Private m_parent As MAPIFolder
        Private m_format As Integer = OlBodyFormat.olFormatPlain
        Private m_text As String = ""
        Private ReadOnly m_recipients As New Recipients
        Private ReadOnly m_attachments As Attachments
        ''' <summary>
        ''' An item here holds only this one MAPI property, so reading any other tag through
        ''' PropertyAccessor throws, whereas Outlook reads any property that the stored item
        ''' carries.
        ''' </summary>
        Private ReadOnly m_properties As New Dictionary(Of String, Object) From {{"http://schemas.microsoft.com/mapi/proptag/0x6E010003", 0}}

        Public Event Forward(ByVal Forward As Object, ByRef Cancel As Boolean)
        Public Event Reply(ByVal Response As Object, ByRef Cancel As Boolean)
        Public Event ReplyAll(ByVal Response As Object, ByRef Cancel As Boolean)
        Public Event Send(ByRef Cancel As Boolean)
        Public Event Write(ByRef Cancel As Boolean)
        Public Event Close(ByRef Cancel As Boolean)

        Friend Sub New(ByVal app As Application)
            m_app = app
            m_attachments = New Attachments(Me)
            EntryID = ""
            CreationTime = Now
            ReceivedTime = #1/1/4501#
            SentOn = #1/1/4501#
            Subject = ""
            Categories = ""
            SenderName = ""
            SenderEmailAddress = ""
        End Sub

        Friend MustOverride ReadOnly Property TypeName As String
        Friend MustOverride Function NewItem() As OutlookItem

        Public ReadOnly Property Application As Application
            Get
                Return m_app
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return m_app.Session
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return m_parent
            End Get
        End Property

        Friend Sub SetParent(ByVal folder As MAPIFolder)
            m_parent = folder
            If EntryID = "" Then EntryID = [NameSpace].NewId()
        End Sub

        Public Property EntryID As String
        Public Property Subject As String
        Public Property Categories As String
        Public Property UnRead As Boolean
        Public Property Saved As Boolean
        Public Property CreationTime As Date
        ''' <summary>1 January 4501 means "none", as in Outlook.</summary>
        Public Property ReceivedTime As Date
        Public Property SentOn As Date
        ''' <summary>Read-only in Outlook; settable here so that the host can compose arriving mail.</summary>
        Public Property SenderName As String
        Public Property SenderEmailAddress As String

        Public Overridable ReadOnly Property MessageClass As String
            Get
                Return "IPM.Note"
            End Get
        End Property

        Public ReadOnly Property SenderEmailType As String
            Get
                ' The sender type is only "SMTP" or empty here; Outlook gives "EX" for senders
                ' inside Exchange.
                Return If(SenderEmailAddress = "", "", "SMTP")
            End Get
        End Property

        Public ReadOnly Property Sender As AddressEntry
            Get
                If SenderEmailAddress = "" Then Return Nothing
                Return New AddressEntry(SenderName, SenderEmailAddress)
            End Get
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Return m_recipients
            End Get
        End Property

        Public Property [To] As String
            Get
                Return m_recipients.Joined(OlMailRecipientType.olTo)
            End Get
            Set(ByVal value As String)
                For Each n In value.Split(";"c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                    m_recipients.Add(n)
                Next
            End Set
        End Property

        Public ReadOnly Property CC As String
            Get
                Return m_recipients.Joined(OlMailRecipientType.olCC)
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return m_attachments
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Return New PropertyAccessor(m_properties)
            End Get
        End Property

        ''' <summary>
        ''' Plain 1, HTML 2, rich text 3. Typed Integer because late-bound callers get a number, as
        ''' through COM; changing it converts the body.
        ''' </summary>
        Public Property BodyFormat As Integer
            Get
                Return m_format
            End Get
            Set(ByVal value As Integer)
                If value = m_format Then Return
                Select Case value
                    Case OlBodyFormat.olFormatHTML : m_text = HTMLBody
                    Case OlBodyFormat.olFormatRichText : m_text = RTFBody
                    Case Else : m_text = Body
                End Select
                m_format = value
                Saved = False
            End Set
        End Property

        Public Property Body As String
            Get
                Select Case m_format
                    Case OlBodyFormat.olFormatHTML : Return HtmlToText(m_text)
                    Case OlBodyFormat.olFormatRichText : Return RtfToText(m_text)
                    Case Else : Return m_text
                End Select
            End Get
            Set(ByVal value As String)
                Select Case m_format
                    Case OlBodyFormat.olFormatHTML : m_text = TextToHtml(value)
                    Case OlBodyFormat.olFormatRichText : m_text = TextToRtf(value)
                    Case Else : m_text = value
                End Select
                Saved = False
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return If(m_format = OlBodyFormat.olFormatHTML, m_text, TextToHtml(Body))
            End Get
            Set(ByVal value As String)
                m_format = OlBodyFormat.olFormatHTML
                m_text = value
                Saved = False
            End Set
        End Property

        ''' <summary>The RTF text, as a String (the callers read and write it so).</summary>
        Public Property RTFBody As String
            Get
                Return If(m_format = OlBodyFormat.olFormatRichText, m_text, TextToRtf(Body))
            End Get
            Set(ByVal value As String)
                m_format = OlBodyFormat.olFormatRichText
                m_text = value
                Saved = False
            End Set
        End Property

        ''' <summary>The inspector showing this item, or a new one that is not yet shown.</summary>
        Public ReadOnly Property GetInspector As Inspector
            Get
                Return If(m_app.FindInspector(Me), New Inspector(Me))
            End Get
        End Property

        ''' <summary>An unsaved new item is saved into Drafts.</summary>
        Public Sub Save()
            If m_parent Is Nothing Then
                CType(Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts), MAPIFolder).Items.Append(Me)
            End If
            Saved = True
        End Sub

        Public Function Move(ByVal DestFldr As MAPIFolder) As Object
            DestFldr.Items.Append(Me)
            Saved = True
            Return Me
        End Function

        ''' <summary>Moves the item to Deleted Items; from there it is removed.</summary>
        Public Sub Delete()
            Dim deleted As MAPIFolder = Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If m_parent Is deleted Then
                deleted.Items.Remove(Me)
                m_parent = Nothing
            Else
                Move(deleted)
            End If
        End Sub

        Public Sub Display(Optional ByVal Modal As Object = Nothing)
            ' The Modal argument is ignored and the inspector is never modal; Outlook shows a
            ' modal window when Modal is True.
            GetInspector.Display()
        End Sub

        ''' <summary>Writes the item in a plain form that fits the type: text, RTF, HTML or a MIME message.</summary>
        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = OlSaveAsType.olMSG)
            Dim content As String
            ' Only text is written in this stub: olMSG and olMSGUnicode yield a MIME text message
            ' rather than Outlook's binary message file, olDoc yields RTF rather than a Word
            ' document, olTemplate also yields MIME, and olMHTML yields plain HTML without the
            ' embedded parts.
            Select Case CInt(Type)
                Case OlSaveAsType.olTXT : content = AsText()
                Case OlSaveAsType.olRTF, OlSaveAsType.olDoc : content = TextToRtf(AsText())
                Case OlSaveAsType.olHTML, OlSaveAsType.olMHTML : content = AsHtml()
                Case Else : content = AsMime()
            End Select
            File.WriteAllText(Path, content, New UTF8Encoding(False))
        End Sub

        Private Function Headers() As String
            Dim sb As New StringBuilder
            sb.Append("From:" & vbTab & SenderName & If(SenderEmailAddress = "", "", " <" & SenderEmailAddress & ">") & vbCrLf)
            If SentOn.Year <> 4501 Then sb.Append("Sent:" & vbTab & SentOn.ToUniversalTime().ToString("R") & vbCrLf)
            sb.Append("To:" & vbTab & [To] & vbCrLf)
            If CC <> "" Then sb.Append("Cc:" & vbTab & CC & vbCrLf)
            sb.Append("Subject:" & vbTab & Subject & vbCrLf)
            If m_attachments.Count > 0 Then
                sb.Append("Attachments:" & vbTab & String.Join("; ", m_attachments.Cast(Of Attachment).Select(Function(a) a.FileName)) & vbCrLf)
            End If
            Return sb.ToString()
        End Function

        Private Function AsText() As String
            Return Headers() & vbCrLf & Body
        End Function

        Private Function AsHtml() As String
            Dim head As String = "<table>" & String.Concat(Headers().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(l) "<tr><th>" & Net.WebUtility.HtmlEncode(l.Split(vbTab)(0)) & "</th><td>" & Net.WebUtility.HtmlEncode(l.Split(vbTab)(1)) & "</td></tr>")) & "</table><hr>"
            Dim html As String = HTMLBody
            Dim at As Integer = html.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
            If at >= 0 Then at = html.IndexOf(">", at) + 1
            Return html.Insert(Math.Max(at, 0), head)
        End Function

        Private Function AsMime() As String
            Dim boundary As String = "----=_" & Guid.NewGuid().ToString("N")
            Dim sb As New StringBuilder
            sb.Append("From: " & SenderName & If(SenderEmailAddress = "", "", " <" & SenderEmailAddress & ">") & vbCrLf)
            sb.Append("To: " & [To] & vbCrLf)
            If CC <> "" Then sb.Append("Cc: " & CC & vbCrLf)
            sb.Append("Subject: " & Subject & vbCrLf)
            If SentOn.Year <> 4501 Then sb.Append("Date: " & SentOn.ToUniversalTime().ToString("R") & vbCrLf)
            sb.Append("MIME-Version: 1.0" & vbCrLf)
            sb.Append("Content-Type: multipart/mixed; boundary=""" & boundary & """" & vbCrLf & vbCrLf)
            sb.Append("--" & boundary & vbCrLf)
            Dim isHtml As Boolean = m_format = OlBodyFormat.olFormatHTML
            sb.Append("Content-Type: text/" & If(isHtml, "html", "plain") & "; charset=utf-8" & vbCrLf)
            sb.Append("Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf)
            sb.Append(If(isHtml, HTMLBody, Body) & vbCrLf)
            For Each a As Attachment In m_attachments
                sb.Append("--" & boundary & vbCrLf)
                sb.Append("Content-Type: application/octet-stream; name=""" & a.FileName & """" & vbCrLf)
                sb.Append("Content-Disposition: attachment; filename=""" & a.FileName & """" & vbCrLf)
                sb.Append("Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
                sb.Append(Convert.ToBase64String(a.m_data, Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
            Next
            sb.Append("--" & boundary & "--" & vbCrLf)
            Return sb.ToString()
        End Function

        ''' <summary>A new response: "FW:" with the attachments, or "RE:" to the sender (and, for all, the other recipients).</summary>
        Protected Function MakeResponse(ByVal prefix As String, ByVal toAll As Boolean) As OutlookItem
            Dim r As OutlookItem = NewItem()
            r.Subject = prefix & " " & Subject
            r.m_format = m_format
            ' The original body is quoted in its own format, below the original's headers.
            Dim header As String = vbCrLf & vbCrLf & "-----Original Message-----" & vbCrLf & Headers() & vbCrLf
            Select Case m_format
                Case OlBodyFormat.olFormatHTML
                    Dim at As Integer = m_text.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
                    at = If(at < 0, 0, m_text.IndexOf(">", at) + 1)
                    r.m_text = m_text.Insert(at, "<p>" & Net.WebUtility.HtmlEncode(header).Replace(vbCrLf, "<br>") & "</p>")
                Case OlBodyFormat.olFormatRichText
                    r.m_text = TextToRtf(header).TrimEnd("}"c) & m_text.Substring(m_text.IndexOf(" ") + 1)
                Case Else
                    r.m_text = header & m_text
            End Select
            If prefix = "FW:" Then
                r.m_attachments.CopyFrom(m_attachments)
            Else
                If SenderEmailAddress <> "" Then r.Recipients.Add(SenderEmailAddress)
                If toAll Then
                    For Each rc As Recipient In m_recipients
                        r.Recipients.Add(rc.Name).Type = rc.Type
                    Next
                End If
            End If
            Return r
        End Function

        ''' <summary>Sends the item: it goes to Sent Items and its window closes.</summary>
        Private Sub SendItem()
            SentOn = Now
            Dim insp As Inspector = m_app.FindInspector(Me)
            If insp IsNot Nothing Then m_app.CloseInspector(insp)
            If m_app.ActiveExplorer().ActiveInlineResponse Is Me Then m_app.ActiveExplorer().ActiveInlineResponse = Nothing
            Move(Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail))
        End Sub

        Private Sub CloseItem(ByVal SaveMode As OlInspectorClose)
            Dim insp As Inspector = m_app.FindInspector(Me)
            If insp IsNot Nothing Then insp.Close(SaveMode)
        End Sub

        ' ---- User actions, triggered by the host: each raises the item's event first. ----

        Private Function Respond(ByVal response As OutlookItem, ByVal cancel As Boolean) As Object
            If cancel Then Return Nothing
            If m_app.FindInspector(Me) IsNot Nothing Then
                response.Display()
            Else
                m_app.ActiveExplorer().ActiveInlineResponse = response
            End If
            Return response
        End Function

        Public Function UserForward() As Object
            Dim r As OutlookItem = MakeResponse("FW:", False), cancel As Boolean
            RaiseEvent Forward(r, cancel)
            Return Respond(r, cancel)
        End Function

        Public Function UserReply() As Object
            Dim r As OutlookItem = MakeResponse("RE:", False), cancel As Boolean
            RaiseEvent Reply(r, cancel)
            Return Respond(r, cancel)
        End Function

        Public Function UserReplyAll() As Object
            Dim r As OutlookItem = MakeResponse("RE:", True), cancel As Boolean
            RaiseEvent ReplyAll(r, cancel)
            Return Respond(r, cancel)
        End Function

        Public Function UserSave() As Boolean
            Dim cancel As Boolean
            RaiseEvent Write(cancel)
            If Not cancel Then Save()
            Return Not cancel
        End Function

        Public Function UserSend() As Boolean
            Dim cancel As Boolean
            RaiseEvent Send(cancel)
            If Not cancel Then SendItem()
            Return Not cancel
        End Function

        Public Function UserClose() As Boolean
            Dim cancel As Boolean
            RaiseEvent Close(cancel)
            If Not cancel Then CloseItem(OlInspectorClose.olDiscard)
            Return Not cancel
        End Function

        ' ---- Body conversions ----

        Friend Shared Function TextToHtml(ByVal text As String) As String
            Return "<html><body>" & Net.WebUtility.HtmlEncode(text).Replace(vbCrLf, vbLf).Replace(vbLf, "<br>" & vbCrLf) & "</body></html>"
        End Function

        Friend Shared Function HtmlToText(ByVal html As String) As String
            Dim s As String = Regex.Replace(html, "\r?\n", "")
            s = Regex.Replace(s, "<(br|p|div|tr)\b[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<(head|style|script)\b.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return Net.WebUtility.HtmlDecode(s)
        End Function

        Friend Shared Function TextToRtf(ByVal text As String) As String
            Dim s As String = text.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
            Return "{\rtf1\ansi " & s.Replace(vbCrLf, vbLf).Replace(vbLf, "\par" & vbCrLf) & "}"
        End Function

        Friend Shared Function RtfToText(ByVal rtf As String) As String
            Dim s As String = Regex.Replace(rtf, "\{\\\*[^{}]*\}", "")
            s = Regex.Replace(s, "\\par\b ?\r?\n?", vbCrLf)
            s = Regex.Replace(s, "\\([\\{}])|\\[a-z]+-?\d* ?|[{}]|\r?\n", Function(m) m.Groups(1).Value)
            Return s
        End Function
    End Class

    Public Class MailItem
        Inherits OutlookItem
        Friend Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Friend Overrides ReadOnly Property TypeName As String
            Get
                Return "MailItem"
            End Get
        End Property
        Friend Overrides Function NewItem() As OutlookItem
            Return New MailItemObject(Application)
        End Function
    End Class

    Public Class PostItem
        Inherits OutlookItem
        Friend Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Friend Overrides ReadOnly Property TypeName As String
            Get
                Return "PostItem"
            End Get
        End Property
        Public Overrides ReadOnly Property MessageClass As String
            Get
                Return "IPM.Post"
            End Get
        End Property
        Friend Overrides Function NewItem() As OutlookItem
            Return New PostItemObject(Application)
        End Function
    End Class

    Public Class MeetingItem
        Inherits OutlookItem
        Friend Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Friend Overrides ReadOnly Property TypeName As String
            Get
                Return "MeetingItem"
            End Get
        End Property
        Public Overrides ReadOnly Property MessageClass As String
            Get
                Return "IPM.Schedule.Meeting.Request"
            End Get
        End Property
        Friend Overrides Function NewItem() As OutlookItem
            Return New MeetingItemObject(Application)
        End Function
    End Class

    Public Class ReportItem
        Inherits OutlookItem
        Friend Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Friend Overrides ReadOnly Property TypeName As String
            Get
                Return "ReportItem"
            End Get
        End Property
        Public Overrides ReadOnly Property MessageClass As String
            Get
                ' A fixed non-delivery class; in Outlook a report item's MessageClass varies with
                ' the kind of report, such as delivery or read receipts.
                Return "REPORT.IPM.Note.NDR"
            End Get
        End Property
        Friend Overrides Function NewItem() As OutlookItem
            Return New ReportItemObject(Application)
        End Function
    End Class

    ''' <summary>A hidden item of a folder (MAPIFolder.GetStorage in Outlook).</summary>
    Public Class StorageItem
        Inherits OutlookItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Friend Overrides ReadOnly Property TypeName As String
            Get
                Return "StorageItem"
            End Get
        End Property
        Friend Overrides Function NewItem() As OutlookItem
            Return New StorageItem(Application)
        End Function
    End Class

    ' ---- Run-time item classes: the methods the module calls that share their names with the item events. ----

    Public NotInheritable Class MailItemObject
        Inherits MailItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Public Shadows Function Forward() As MailItem
            Return MakeResponse("FW:", False)
        End Function
        Public Shadows Function Reply() As MailItem
            Return MakeResponse("RE:", False)
        End Function
        Public Shadows Function ReplyAll() As MailItem
            Return MakeResponse("RE:", True)
        End Function
    End Class

    Public NotInheritable Class PostItemObject
        Inherits PostItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Public Shadows Function Forward() As PostItem
            Return MakeResponse("FW:", False)
        End Function
        Public Shadows Function Reply() As PostItem
            Return MakeResponse("RE:", False)
        End Function
        Public Shadows Function ReplyAll() As PostItem
            Return MakeResponse("RE:", True)
        End Function
    End Class

    Public NotInheritable Class MeetingItemObject
        Inherits MeetingItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Public Shadows Function Forward() As MeetingItem
            Return MakeResponse("FW:", False)
        End Function
        Public Shadows Function Reply() As MeetingItem
            Return MakeResponse("RE:", False)
        End Function
        Public Shadows Function ReplyAll() As MeetingItem
            Return MakeResponse("RE:", True)
        End Function
    End Class

    Public NotInheritable Class ReportItemObject
        Inherits ReportItem
        Public Sub New(ByVal app As Application)
            MyBase.New(app)
        End Sub
        Public Shadows Function Forward() As ReportItem
            Return MakeResponse("FW:", False)
        End Function
        Public Shadows Function Reply() As ReportItem
            Return MakeResponse("RE:", False)
        End Function
        Public Shadows Function ReplyAll() As ReportItem
            Return MakeResponse("RE:", True)
        End Function
    End Class

End Namespace
