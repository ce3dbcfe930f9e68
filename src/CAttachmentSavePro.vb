' Implements the engine's IModuleAPI contract for an Outlook add-in module, exposing its key,
' registry name, display name, licensed user and version, plus a startup entry point. Startup
' loads the module's language strings, stores the engine in the shared GlobalShared slot only when
' that slot is empty, takes the Outlook Application from it, and records the module id in the
' application's settings. The class also holds option flags, folder entry ids, string lists, a
' progress form and many WithEvents references to Outlook objects, a save manager and a timer, so
' that events those objects raise can be handled here. Teardown clears the shared engine before
' calling YSShutdown.
Option Explicit On

Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports HookLibrary
Imports ElnetoTimers
Imports AttachmentSavePro.AttachmentSaveProShared

Imports System
Imports System.Math
Imports System.Collections.ObjectModel

Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook


<System.Runtime.InteropServices.ProgId("CAttachmentSavePro_NET.CAttachmentSavePro")>
Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI

    ''' <summary>
    ''' Module id, returned by Key and written to settings as "AddInId" during startup.
    ''' </summary>
    Private Const m_addInId As Integer = 73

    Private m_automaticMode As Integer
    Private m_sendDeleteAttachments As Integer
    Private m_sendRemoveAttachments As Integer
    Private m_errorPrompt As Integer
    Private m_saveAllAttachments As Integer
    Private m_addURL As Integer
    Private m_removeAttachment As Integer
    Private m_readWrite As Integer
    Private m_savePath As String
    Private m_imitateOutlookFolders As Integer
    Private m_postProcessing As Integer
    Private m_automaticRename As Integer
    ''' <summary>
    ''' The three button ids are distinct constants, so a handler can tell the buttons apart by id.
    ''' </summary>
    Private Const m_explorerAttachmentSaveButtonId As Integer = 1
    Private Const m_inspectorAttachmentSaveButtonId As Integer = 2
    Private Const m_explorerEmailSaveButtonId As Integer = 3

    Private m_langStrings As Dictionary(Of String, String)
    Private m_olApp As Microsoft.Office.Interop.Outlook.Application
    Private m_deletedItemsFolderEntryId As String
    Private m_deletedItemsFolderStoreId As String
    Private m_sentItemsFolderEntryId As String
    Private m_sentItemsFolderStoreId As String
    Private m_inspectorCount As Integer
    Private m_outboxFolderEntryId As String
    Private m_draftsFolderEntryId As String

    ''' <summary>
    ''' Created with the instance, so this list and the pending list are never Nothing before first
    ''' use.
    ''' </summary>
    Private m_userSavedList As Collection(Of String) = New Collection(Of String)


    Private m_pendingList As Collection(Of String) = New Collection(Of String)


    ''' <summary>
    ''' WithEvents lets Handles clauses receive events raised by the save manager.
    ''' </summary>
    Private WithEvents m_saveManager As CSaveItem   'used to save attachments in batch

    Private m_frmProgress As frmProgress
    Private m_yesToAllWanted As Boolean
    Private m_noToAllWanted As Boolean
    Private m_resetNeeded As Boolean
    Private m_resetCount As Integer
    Private Const m_demoLimit As Integer = 10
    Private m_demoCount As Integer
    Private m_machineName As String
    Private m_inSelectionSection As Integer

    ' The explorer window being watched
    Private WithEvents m_olExplorer As Explorer
    ' Mail, Post and Meeting items for explorer window.
    Private WithEvents m_olExplorerMailItem As MailItem
    Private WithEvents m_olExplorerPostItem As PostItem
    Private WithEvents m_olExplorerMeetingItem As MeetingItem
    Private WithEvents m_olExplorerReportItem As ReportItem

    ' Mail, Post and Meeting items for inspector windows.
    Private WithEvents m_olMailItem1 As MailItem
    Private WithEvents m_olMailItem2 As MailItem
    Private WithEvents m_olMailItem3 As MailItem
    Private WithEvents m_olMailItem4 As MailItem
    Private WithEvents m_olMailItem5 As MailItem
    Private WithEvents m_olMailItem6 As MailItem
    Private WithEvents m_olMailItem7 As MailItem
    Private WithEvents m_olMailItem8 As MailItem
    Private WithEvents m_olMailItem9 As MailItem
    Private WithEvents m_olMailItem10 As MailItem

    Private WithEvents m_olPostItem1 As PostItem
    Private WithEvents m_olPostItem2 As PostItem
    Private WithEvents m_olPostItem3 As PostItem
    Private WithEvents m_olPostItem4 As PostItem
    Private WithEvents m_olPostItem5 As PostItem
    Private WithEvents m_olPostItem6 As PostItem
    Private WithEvents m_olPostItem7 As PostItem
    Private WithEvents m_olPostItem8 As PostItem
    Private WithEvents m_olPostItem9 As PostItem
    Private WithEvents m_olPostItem10 As PostItem

    Private WithEvents m_olMeetingItem1 As MeetingItem
    Private WithEvents m_olMeetingItem2 As MeetingItem
    Private WithEvents m_olMeetingItem3 As MeetingItem
    Private WithEvents m_olMeetingItem4 As MeetingItem
    Private WithEvents m_olMeetingItem5 As MeetingItem
    Private WithEvents m_olMeetingItem6 As MeetingItem
    Private WithEvents m_olMeetingItem7 As MeetingItem
    Private WithEvents m_olMeetingItem8 As MeetingItem
    Private WithEvents m_olMeetingItem9 As MeetingItem
    Private WithEvents m_olMeetingItem10 As MeetingItem

    Private WithEvents m_olReportItem1 As ReportItem
    Private WithEvents m_olReportItem2 As ReportItem
    Private WithEvents m_olReportItem3 As ReportItem
    Private WithEvents m_olReportItem4 As ReportItem
    Private WithEvents m_olReportItem5 As ReportItem
    Private WithEvents m_olReportItem6 As ReportItem
    Private WithEvents m_olReportItem7 As ReportItem
    Private WithEvents m_olReportItem8 As ReportItem
    Private WithEvents m_olReportItem9 As ReportItem
    Private WithEvents m_olReportItem10 As ReportItem
    ''' <summary>
    ''' Timer declared WithEvents so its events can be handled in this class.
    ''' </summary>
    Private WithEvents m_ExplorerButtonClickTimer As COutlookTimer

    Private m_ProcessClickType As String
    Private m_ProcessClickAction As String

    ''' <summary>
    ''' Clears the shared engine first, then calls YSShutdown, so the engine slot is already Nothing
    ''' while YSShutdown runs.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        GlobalShared.m_engine = Nothing
        YSShutdown()
    End Sub

    Private ReadOnly Property IModuleAPI_Key() As String Implements IModuleAPI.Key
        Get
            ' The Integer constant is implicitly converted to String, so Key yields "73".
            IModuleAPI_Key = m_addInId
        End Get
    End Property

    Private ReadOnly Property IModuleAPI_RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            IModuleAPI_RegistryName = "AttachmentSavePro"
        End Get
    End Property

    Private ReadOnly Property IModuleAPI_FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            IModuleAPI_FriendlyName = "Attachment Save Pro"
        End Get
    End Property

    Private ReadOnly Property IModuleAPI_User() As String Implements IModuleAPI.User
        Get
            ' The user name comes from CYSUtil rather than from Windows or Outlook.
            IModuleAPI_User = CYSUtil.YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Private ReadOnly Property IModuleAPI_Version() As String Implements IModuleAPI.Version
        Get
            ' Reports the assembly version via My.Application, so it follows the build's version
            ' attributes.
            IModuleAPI_Version = My.Application.Info.Version.ToString()
        End Get
    End Property

    Private Function IModuleAPI_YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo ErrHandler

        ' Loads into m_langStrings before any other step, so the strings are available even if a
        ' later step raises an error.
        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "AttachmentSavePro")
        ' Only the first startup sets the shared engine; if the slot is already filled, this call
        ' keeps the existing engine and m_olApp is not assigned here.
        If (GlobalShared.m_engine Is Nothing) Then
            GlobalShared.m_engine = Engine
            m_olApp = GlobalShared.m_engine.olApp
        End If

        ' SaveSetting writes the id under the app title, section "AttachmentSavePro", key
        ' "AddInId"; the Integer is stored as the text "73".
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "AddInId", m_addInId)

        Return 0
ErrHandler:
        ' Any error in the steps above jumps here and is shown to the user with its description.
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxStyle.OkOnly, "AttachmentSavePro.Startup")
        ' Clears the Err object so the error does not carry past this handler.
        Err.Clear()
        Return IModuleAPI_YSStartup
    End Function
End Class
