#Region "Imports"

Imports System.Collections.Generic 'NEEDED FOR List(OF T) & Dictionary(OF T)
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO.IsolatedStorage
Imports System.Xml.Serialization
Imports HookLibrary.clsGlobals
Imports ElnetoInterfaceEngine.IInterfaceEngine
Imports ElnetoShared.CYSUtil
Imports Microsoft.Office.Interop

#End Region

Partial Public Class CAttachmentSavePro
    Implements ElnetoInterfaceEngine.IModuleAPI

#Region "Report Item Write and Close Events"

    ''' <summary>
    ''' A new item has no EntryID until its first save lands in the store, so it is queued under the
    ''' field's name. That string has to match the field name, so renaming a field means updating
    ''' its string. Cancel is never set here, so the save always goes ahead.
    ''' </summary>
    Private Sub m_olReportItem5_Write(ByRef Cancel As Boolean) Handles m_olReportItem5.Write

        If m_olReportItem5.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem5.EntryID)
        Else
            AddToPendingList("m_olReportItem5")
        End If

    End Sub

    ''' <summary>
    ''' Same rule as item 5: a saved item is tracked by EntryID, a new one by the field name
    ''' "m_olReportItem6".
    ''' </summary>
    Private Sub m_olReportItem6_Write(ByRef Cancel As Boolean) Handles m_olReportItem6.Write

        If m_olReportItem6.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem6.EntryID)
        Else
            AddToPendingList("m_olReportItem6")
        End If

    End Sub

    ''' <summary>
    ''' Same rule as item 5, with the field name "m_olReportItem7".
    ''' </summary>
    Private Sub m_olReportItem7_Write(ByRef Cancel As Boolean) Handles m_olReportItem7.Write

        If m_olReportItem7.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem7.EntryID)
        Else
            AddToPendingList("m_olReportItem7")
        End If

    End Sub

    ''' <summary>
    ''' Same rule as item 5, with the field name "m_olReportItem8".
    ''' </summary>
    Private Sub m_olReportItem8_Write(ByRef Cancel As Boolean) Handles m_olReportItem8.Write

        If m_olReportItem8.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem8.EntryID)
        Else
            AddToPendingList("m_olReportItem8")
        End If

    End Sub

    ''' <summary>
    ''' Same rule as item 5, with the field name "m_olReportItem9".
    ''' </summary>
    Private Sub m_olReportItem9_Write(ByRef Cancel As Boolean) Handles m_olReportItem9.Write

        If m_olReportItem9.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem9.EntryID)
        Else
            AddToPendingList("m_olReportItem9")
        End If

    End Sub

    ''' <summary>
    ''' Same rule as item 5, with the field name "m_olReportItem10".
    ''' </summary>
    Private Sub m_olReportItem10_Write(ByRef Cancel As Boolean) Handles m_olReportItem10.Write

        If m_olReportItem10.EntryID <> "" Then
            AddToUserSavedList(m_olReportItem10.EntryID)
        Else
            AddToPendingList("m_olReportItem10")
        End If

    End Sub

    ''' <summary>
    ''' Cancel starts True, so only a return code of 0 from CloseItem lets the close go through. A
    ''' code of 1 (dialog up) or any other code leaves the close cancelled.
    ''' </summary>
    Private Sub m_olReportItem1_Close(ByRef Cancel As Boolean) Handles m_olReportItem1.Close

        Cancel = True

        ' The field is passed before it is cleared; clearing it first would hand Nothing to
        ' CloseItem.
        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem1)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem1 = Nothing
        End If

        ' The collection runs after the field is cleared so the dropped item wrapper can be
        ' reclaimed in this pass, and its finalizer runs before the close goes on.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' 0 allows the close; every other code, including 1 and error codes, keeps it cancelled.
        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem2_Close(ByRef Cancel As Boolean) Handles m_olReportItem2.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem2)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem2 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem3_Close(ByRef Cancel As Boolean) Handles m_olReportItem3.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem3)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem3 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem4_Close(ByRef Cancel As Boolean) Handles m_olReportItem4.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem4)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem4 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem5_Close(ByRef Cancel As Boolean) Handles m_olReportItem5.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem5)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem5 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem6_Close(ByRef Cancel As Boolean) Handles m_olReportItem6.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem6)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem6 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem7_Close(ByRef Cancel As Boolean) Handles m_olReportItem7.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem7)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem7 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem8_Close(ByRef Cancel As Boolean) Handles m_olReportItem8.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem8)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem8 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem9_Close(ByRef Cancel As Boolean) Handles m_olReportItem9.Close

        Cancel = True
        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem9)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem9 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Same flow as item 1: Cancel stays True unless CloseItem returns 0.
    ''' </summary>
    Private Sub m_olReportItem10_Close(ByRef Cancel As Boolean) Handles m_olReportItem10.Close

        Cancel = True

        Dim iCloseItemReturnCode As Integer = CloseItem(m_olReportItem10)

        If iCloseItemReturnCode <> 1 Then
            'Releases the item unless a dialog box is up (iCloseItemReturnCode = 1),
            'i.e. for the no dialog case as well as in case of error
            m_olReportItem10 = Nothing
        End If

        GC.Collect()
        GC.WaitForPendingFinalizers()

        If iCloseItemReturnCode = 0 Then
            Cancel = False
        Else
            Cancel = True
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Performs Open and Display operation on an outlook item stored in
    ''' Drafts
    ''' </summary>
    ''' <param name="theEntryId">containing the EntryId of the item to be
    ''' opened and displayed.</param>
    ''' <returns>Boolean value indicating the status of the operattion.</returns>
    Private Function DisplayFromDrafts(ByRef theEntryId As String) As Boolean

        On Error GoTo EH
        Dim bReturnCode As Boolean = False

        Dim olApp As outlook.Application = AttachmentSaveProShared.GlobalShared.m_engine.olApp
        Dim olNamespace As outlook.NameSpace = olApp.GetNamespace("MAPI")
        Dim olFolder As outlook.MAPIFolder = olNamespace.GetDefaultFolder(outlook.OlDefaultFolders.olFolderDrafts)

        Dim olItems As outlook.Items = olFolder.Items
        Dim Item As Object
        Dim cnt As Integer

        ' Outlook Items are 1-based, so the loop runs from Count down to 1. With an empty Drafts
        ' folder it never runs and the function returns False. If several items matched, the
        ' highest index found first would win.
        For cnt = olItems.Count To 1 Step -1

            Item = olFolder.Items(cnt)
            ' EntryID is compared as an exact string. No match leaves the result False.
            If Item.EntryID = theEntryId Then

                '*FOUND...DISPLAY IT...
                Item.Display()

                'BAIL OUT OF LOOP
                bReturnCode = True
                Item = Nothing

                Exit For

            Else
                Item = Nothing
            End If

        Next cnt

        'CLEAN UP.
        olItems = Nothing
        olFolder = Nothing
        olNamespace = Nothing
        olApp = Nothing

        Return bReturnCode

' If Display fails, the result is still False because it is set only after Display returns. The
' user sees a message box, and the caller gets the result rather than an error.
EH:
        'ERROR OCCURED: ADVISE USER
        'AND THEN BAIL OUT WITH FALSE
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, _
            MsgBoxResult.Ok, _
            "AttachmentSavePro.DisplayFromDrafts")
        Item = Nothing

        'CLEAN UP.
        olItems = Nothing
        olFolder = Nothing
        olNamespace = Nothing
        olApp = Nothing

        Return bReturnCode

    End Function

    ''' <summary>
    ''' Deletes an item from Drafts folder using EntryID of that item.
    ''' </summary>
    ''' <param name="theEntryId">EntryID (unique ID) of the item to delete.</param>
    ''' <returns>Boolean value indicating the status of the 
    ''' operation.</returns>
    Private Function DeleteFromDrafts(ByRef theEntryId As String) As Boolean

        On Error GoTo EH
        Dim bReturnCode As Boolean = False

        Dim olApp As outlook.Application = AttachmentSaveProShared.GlobalShared.m_engine.olApp
        Dim olNamespace As outlook.NameSpace = olApp.GetNamespace("MAPI")
        Dim olFolder As outlook.MAPIFolder = olNamespace.GetDefaultFolder(outlook.OlDefaultFolders.olFolderDrafts)

        Dim olItems As outlook.Items = olFolder.Items
        Dim Item As Object
        Dim cnt As Integer

        ' The loop counts down from Count to 1, so a Delete cannot shift the positions still to be
        ' visited. It stops at the first match anyway.
        For cnt = olItems.Count To 1 Step -1

            Item = olFolder.Items(cnt)
            ' Only the first match found from the end is deleted; any other items with the same
            ' EntryID stay.
            If Item.EntryID = theEntryId Then

                '*FOUND...DELETE IT...
                Item.Delete()

                'BAIL OUT OF LOOP
                bReturnCode = True
                Item = Nothing

                Exit For

            Else
                Item = Nothing
            End If

        Next cnt

        'CLEAN UP.
        olItems = Nothing
        olFolder = Nothing
        olNamespace = Nothing
        olApp = Nothing

        Return bReturnCode

' If Delete fails, the result is still False because it is set only after Delete returns.
EH:
        'ERROR OCCURED: ADVISE USER
        'AND THEN BAIL OUT WITH FALSE
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, _
            MsgBoxResult.Ok, _
            "AttachmentSavePro.DeleteFromDrafts")
        Item = Nothing

        'CLEAN UP.
        olItems = Nothing
        olFolder = Nothing
        olNamespace = Nothing
        olApp = Nothing

        Return bReturnCode

    End Function

End Class
