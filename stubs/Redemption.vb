' Stand-in for Redemption (Extended MAPI through COM), which cannot run here. Its objects are
' views over the Outlook stand-in's store, not a second store: an RDOSession is tied to it through
' MAPIOBJECT, and a SafeMailItem wraps an Outlook item. ProgIds as the module creates them.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum rdoSaveAsType
        olTXT = 0
        olRTF = 1
        olTemplate = 2
        olMSG = 3
        olDoc = 4
        olHTML = 5
        olMSGUnicode = 9
        olMHTML = 10
    End Enum

    Public Interface Attachment
        ReadOnly Property FileName As String
        ReadOnly Property FileSize As Integer
    End Interface

    Public Interface Attachments
        ReadOnly Property Count As Integer
        Function Item(ByVal index As Object) As Attachment
    End Interface

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Private m_ns As Outlook.NameSpace

        ''' <summary>Outlook's NameSpace.MAPIOBJECT: the session then opens the same store.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return m_ns
            End Get
            Set(ByVal value As Object)
                ' The setter needs an Outlook NameSpace object and the getter hands that same
                ' NameSpace back. In Redemption this property holds the underlying MAPI session
                ' instead.
                m_ns = CType(value, Outlook.NameSpace)
            End Set
        End Property

        Public Function GetFolderFromID(ByVal EntryIDFolder As String, Optional ByVal EntryIDStore As Object = Nothing) As RDOFolder
            Return New RDOFolder2(m_ns.GetFolderFromID(EntryIDFolder, EntryIDStore))
        End Function

        ''' <summary>A path such as \\Mailbox\Inbox\Clients; an error when there is no such folder.</summary>
        Public Function GetFolderFromPath(ByVal Path As String) As RDOFolder
            Dim f As Outlook.MAPIFolder = m_ns.FindFolderByPath(Path)
            If f Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Could not open folder " & Path)
            Return New RDOFolder2(f)
        End Function

        Public Function GetDefaultFolder(ByVal FolderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder2(m_ns.GetDefaultFolder(CType(FolderType, Outlook.OlDefaultFolders)))
        End Function

        Public Function GetRDOObjectFromOutlookObject(ByVal OutlookObject As Object) As Object
            ' Whatever object is passed, this stub casts it to an item and wraps it as an RDOMail,
            ' so a folder or other non-item object fails the cast. Redemption also converts
            ' folders, stores and other Outlook objects into their own RDO types.
            Return New RDOMail(CType(OutlookObject, Outlook.OutlookItem))
        End Function
    End Class

    Public Class RDOFolder
        Protected ReadOnly m_folder As Outlook.MAPIFolder

        Friend Sub New(ByVal folder As Outlook.MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property EntryID As String
            Get
                Return m_folder.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return m_folder.StoreID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_folder.Name
            End Get
        End Property

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(m_folder.Items)
            End Get
        End Property
    End Class

    Public Class RDOFolder2
        Inherits RDOFolder

        Friend Sub New(ByVal folder As Outlook.MAPIFolder)
            MyBase.New(folder)
        End Sub

        Public ReadOnly Property FolderPath As String
            Get
                Return m_folder.FolderPath
            End Get
        End Property
    End Class

    Public Class RDOItems
        Private ReadOnly m_items As Outlook.Items

        Friend Sub New(ByVal items As Outlook.Items)
            m_items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Object) As RDOMail
            Get
                Return New RDOMail(CType(m_items(index), Outlook.OutlookItem))
            End Get
        End Property
    End Class

    Public Class RDOMail
        Private ReadOnly m_item As Outlook.OutlookItem

        Friend Sub New(ByVal item As Outlook.OutlookItem)
            m_item = item
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return m_item.Subject
            End Get
        End Property

        Public Property RTFBody As String
            Get
                Return m_item.RTFBody
            End Get
            Set(ByVal value As String)
                m_item.RTFBody = value
            End Set
        End Property

        ''' <summary>A MAPI property by its schema name.</summary>
        Public ReadOnly Property Fields(ByVal PropTag As Object) As Object
            Get
                ' An integer property tag is turned into its decimal text here and passed on as if
                ' it were a schema name. Redemption accepts integer tags as well as DASL names.
                Return m_item.PropertyAccessor.GetProperty(CStr(PropTag))
            End Get
        End Property

        Public Sub Save()
            m_item.Save()
        End Sub
    End Class

    Public Class AddressEntry
        Private ReadOnly m_entry As Outlook.AddressEntry

        Friend Sub New(ByVal entry As Outlook.AddressEntry)
            m_entry = entry
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_entry.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return m_entry.Address
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return m_entry.Type
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return CStr(m_entry.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E"))
            End Get
        End Property
    End Class

    ''' <summary>Wraps an Outlook item; reads and writes pass through to it.</summary>
    <System.Runtime.InteropServices.ProgId("SSOutlook.SSSafeMailItem")>
    Public Class SafeMailItem
        Private m_item As Outlook.OutlookItem

        Public Property Item As Object
            Get
                Return m_item
            End Get
            Set(ByVal value As Object)
                m_item = CType(value, Outlook.OutlookItem)
            End Set
        End Property

        Public ReadOnly Property Sender As AddressEntry
            Get
                Dim entry As Outlook.AddressEntry = m_item.Sender
                Return If(entry Is Nothing, Nothing, New AddressEntry(entry))
            End Get
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return m_item.SenderName
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return m_item.SenderEmailAddress
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return m_item.Subject
            End Get
        End Property

        Public ReadOnly Property CreationTime As Date
            Get
                Return m_item.CreationTime
            End Get
        End Property

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return m_item.ReceivedTime
            End Get
        End Property

        Public ReadOnly Property Application As Outlook.Application
            Get
                Return m_item.Application
            End Get
        End Property

        Public ReadOnly Property Attachments As Outlook.Attachments
            Get
                Return m_item.Attachments
            End Get
        End Property

        Public ReadOnly Property BodyFormat As Integer
            Get
                Return m_item.BodyFormat
            End Get
        End Property

        Public Property Body As String
            Get
                Return m_item.Body
            End Get
            Set(ByVal value As String)
                m_item.Body = value
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return m_item.HTMLBody
            End Get
            Set(ByVal value As String)
                m_item.HTMLBody = value
            End Set
        End Property

        Public Property RTFBody As String
            Get
                Return m_item.RTFBody
            End Get
            Set(ByVal value As String)
                m_item.RTFBody = value
            End Set
        End Property

        Public Sub Save()
            m_item.Save()
        End Sub
    End Class

End Namespace
