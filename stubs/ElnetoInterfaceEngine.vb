' Stand-in for ElnetoInterfaceEngine, the engine that loads modules inside Outlook, which cannot
' run here. IModuleAPI and IEngineAPI as the module uses them, and Engine, a plain engine: it
' creates modules by ProgId, starts them, tells them of the explorer and of inspectors, adds
' their buttons and presses them, hands them the items that arrive in the folders they
' subscribe to (one at a time, holding them while a module reports Busy), keeps and logs the
' queue messages, and writes the log.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    Public Class EventSelectors
        Public Enum EventSelectorType
            eTypeFolder = 1
            ItemEvent = 2
        End Enum
    End Class

    Public Interface IModuleAPI
        ReadOnly Property Key() As String
        ReadOnly Property RegistryName() As String
        ReadOnly Property FriendlyName() As String
        ReadOnly Property User() As String
        ReadOnly Property Version() As String
        Function YSStartup(ByRef Engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSItemEvent(ByRef eventSelector As EventSelectors.EventSelectorType, ByRef olItem As Object, ByRef Cancel As Boolean,
                             ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Outlook.Application
        Sub YSSubscribeToItemEvent(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String)
        Sub YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean,
                                ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal tooltip As String)
        Function YSSendMessageToModule(ByVal targetModule As String, ByVal message As String) As String
        Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal message As String)
        Function YSGetFolder(ByVal entryId As String, ByVal storeId As String) As Outlook.MAPIFolder
    End Interface

    ''' <summary>A toolbar button a module asked for.</summary>
    Public Class EngineButton
        Public Property Owner As IModuleAPI
        Public Property Id As Integer
        Public Property Caption As String
        Public Property Tag As String
    End Class

    Public Class Engine
        Implements IEngineAPI

        Private ReadOnly m_app As Outlook.Application
        Private ReadOnly m_subscribed As New HashSet(Of String)
        Private ReadOnly m_pending As New Queue(Of Action)
        Private m_busy, m_dispatching As Boolean

        Public ReadOnly Property Modules As New List(Of IModuleAPI)
        Public ReadOnly Property Buttons As New List(Of EngineButton)
        ''' <summary>Every message sent to another module, as "target: message".</summary>
        Public ReadOnly Property Messages As New List(Of String)

        Public Sub New(ByVal app As Outlook.Application)
            m_app = app
            AddHandler app.NewInspector, Sub(insp) ForEachModule("YSInspectorOpen", Function(m) m.YSInspectorOpen(insp))
        End Sub

        Public ReadOnly Property olApp As Outlook.Application Implements IEngineAPI.olApp
            Get
                Return m_app
            End Get
        End Property

        ''' <summary>Creates the module by its ProgId and starts it.</summary>
        Public Function LoadModule(ByVal progId As String) As IModuleAPI
            Dim m As IModuleAPI = CType(CreateObject(progId), IModuleAPI)
            Modules.Add(m)
            Log(m.RegistryName, "Loaded " & progId & " (key " & m.Key & ", version " & m.Version & ")")
            Dim result As Integer = m.YSStartup(Me)
            Log(m.RegistryName, "YSStartup returned " & result)
            Return m
        End Function

        Public Sub OpenExplorer()
            ForEachModule("YSExplorerOpen", Function(m) m.YSExplorerOpen(m_app.ActiveExplorer()))
        End Sub

        ''' <summary>The user presses the toolbar button with this id.</summary>
        Public Function PressButton(ByVal buttonId As Integer) As Integer
            For Each b In Buttons.Where(Function(x) x.Id = buttonId).ToList()
                Dim cancel As Boolean
                Log(b.Owner.RegistryName, "Button " & buttonId & " (" & b.Caption & ") pressed")
                Return b.Owner.YSButtonAction(buttonId, cancel)
            Next
            Return 0
        End Function

        Public Sub Shutdown()
            ForEachModule("YSShutdown", Function(m) m.YSShutdown())
            Modules.Clear()
        End Sub

        Private Sub ForEachModule(ByVal name As String, ByVal call_ As Func(Of IModuleAPI, Integer))
            For Each m In Modules.ToList()
                Log(m.RegistryName, name & " returned " & call_(m))
            Next
        End Sub

        Public Sub YSSubscribeToItemEvent(ByVal theModule As IModuleAPI, ByVal selector As EventSelectors.EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) Implements IEngineAPI.YSSubscribeToItemEvent
            Dim folder As Outlook.MAPIFolder = YSGetFolder(folderEntryId, folderStoreId)
            If folder Is Nothing OrElse Not m_subscribed.Add(theModule.RegistryName & "|" & folderEntryId) Then Return
            AddHandler folder.Items.ItemAdd, Sub(item) Deliver(theModule, item, folderEntryId, folderStoreId)
            Log(theModule.RegistryName, "Subscribed to " & folder.FolderPath)
        End Sub

        Private Sub Deliver(ByVal theModule As IModuleAPI, ByVal item As Object, ByVal entryId As String, ByVal storeId As String)
            m_pending.Enqueue(Sub()
                                  Dim cancel As Boolean
                                  theModule.YSItemEvent(EventSelectors.EventSelectorType.ItemEvent, item, cancel, entryId, storeId)
                              End Sub)
            Dispatch()
        End Sub

        ''' <summary>Hands on the held items, one at a time, unless a module is busy.</summary>
        Private Sub Dispatch()
            If m_dispatching Then Return
            m_dispatching = True
            Try
                While m_pending.Count > 0 AndAlso Not m_busy
                    m_pending.Dequeue().Invoke()
                End While
            Finally
                m_dispatching = False
            End Try
        End Sub

        Public Sub YSAddButtonExplorer(ByVal theModule As IModuleAPI, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, ByVal beginGroup As Boolean,
                                       ByVal explorer As Outlook.Explorer, ByVal tag As String, ByVal tooltip As String) Implements IEngineAPI.YSAddButtonExplorer
            If Buttons.Any(Function(b) b.Owner Is theModule AndAlso b.Id = buttonId) Then Return
            Buttons.Add(New EngineButton With {.Owner = theModule, .Id = buttonId, .Caption = caption, .Tag = tag})
            Log(theModule.RegistryName, "Button " & buttonId & " added: " & caption)
        End Sub

        Public Function YSSendMessageToModule(ByVal targetModule As String, ByVal message As String) As String Implements IEngineAPI.YSSendMessageToModule
            Messages.Add(targetModule & ": " & message)
            Log(targetModule, message)
            If message.EndsWith("Status:Busy") Then m_busy = True
            If message.EndsWith("Status:Ready") Then
                m_busy = False
                Dispatch()
            End If
            Return "noerror"
        End Function

        Public Sub WriteToLog(ByVal theModule As IModuleAPI, ByVal functionName As String, ByVal message As String) Implements IEngineAPI.WriteToLog
            Call New ElnetoShared.CLog().SaveMessage(theModule.RegistryName, functionName, message, False)
        End Sub

        Public Function YSGetFolder(ByVal entryId As String, ByVal storeId As String) As Outlook.MAPIFolder Implements IEngineAPI.YSGetFolder
            Try
                Return m_app.Session.GetFolderFromID(entryId, storeId)
            Catch ex As Runtime.InteropServices.COMException
                Return Nothing
            End Try
        End Function

        Private Sub Log(ByVal section As String, ByVal message As String)
            Call New ElnetoShared.CLog().SaveMessage("Engine", section, message, False)
        End Sub
    End Class

End Namespace
