' Holds the list of attachment-saving rules and moves it to and from an XML file whose path comes
' from the per-user settings store, falling back to a file in the application data folder. Load
' reads the file and passes its text to ReadSettingsFromXML. That method builds one CRule per
' child of the root element and collects each distinct monitored folder into m_uniqueFoldersList.
' When m_CheckFolderList is set, it also repairs folder ids through CheckAndFixFolder. A repair
' sets m_SaveRules, and Load then calls Save, which serializes through ToXML. Each method catches
' its own errors and shows them through CYSUtil.YSUtil_MsgBox, so callers see only a False or
' Nothing result.
Option Explicit On

Imports AttachmentSavePro.AttachmentSaveProShared
Imports System.Collections.ObjectModel
Imports System.IO
Imports ElnetoShared
Imports System.Windows.Forms
Imports System.Xml

Namespace AttachmentSaveProShared

Public Class CRules
    ''' <summary>
    ''' Typed as Object although only CRule instances are added here; Item and the search methods
    ''' cast back with CType, so an element of another type would fail at that cast.
    ''' </summary>
    Private m_rules As Collection(Of Object)
    ''' <summary>
    ''' Built afresh by each ReadSettingsFromXML call and Nothing until the first one; Add and
    ''' RemoveByRuleId do not touch it, so it reflects only rules read from XML.
    ''' </summary>
    Private m_uniqueFoldersList As COutlookFolders
    ''' <summary>
    ''' Set once any folder is repaired during a read and not reset anywhere in this class, so it
    ''' stays True for the life of the instance.
    ''' </summary>
    Private m_SaveRules As Boolean = False


    Public Sub New()
        m_rules = New Collection(Of Object)
    End Sub

    'Returns the number of objects in the collection
    Public Function Count() As Integer

        Return m_rules.Count()
    End Function
    ' Adds an object into the collection
    Public Sub Add(ByVal rule As CRule)
        m_rules.Add(rule)
    End Sub
    ' Retrieves the item from the collection at the pointed element
    Public Function Item(ByVal index As Integer) As CRule

        ' Zero-based index; an index outside 0 to Count - 1 raises from the collection, since this
        ' method has no error handler.
        Return CType(m_rules.Item(index), CRule)

    End Function

    ' Removes the object in the collection with the specified rule id

    Public Sub RemoveByRuleId(ByVal ruleId As Integer)
        Dim i As Integer
        Dim rule As CRule

        ' Scans from the end and stops at the first hit, so when ids repeat only the last matching
        ' rule is removed: for ids 3, 5, 3 and ruleId 3, index 2 goes and index 0 stays. When
        ' nothing matches, the collection is left unchanged.
        For i = m_rules.Count - 1 To 0 Step -1
            rule = m_rules.Item(i)
            If rule.RuleId = ruleId Then
                m_rules.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Retrieves the item from the collection where the specified
    ''' property equals the specified value :-:
    ''' </summary>
    Public Function Find(ByVal lookForRuleId As Integer) As CRule
        On Error GoTo L0
        Dim found As CRule = Nothing
        Dim i As Integer
        Dim rule As CRule

        ' Returns the first rule in collection order whose RuleId matches; found is never
        ' assigned, so both no match and any error give Nothing.
        For i = 0 To m_rules.Count - 1
            rule = CType(m_rules.Item(i), CRule)
            If rule.RuleId = lookForRuleId Then
                Return rule
            End If
            rule = Nothing
        Next

        Return found

L0:
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), , "AttachmentSavePro.CRules.Find")
        Return found

    End Function

    ''' <summary>
    ''' Retrieves the item from the collection where the specified
    ''' property equals the specified value :-:
    ''' </summary>
    Public Function FindByTag(ByVal lookForTag As String) As CRule
        On Error GoTo L0
        Dim found As CRule = Nothing
        Dim i As Integer
        Dim rule As CRule

        For i = 0 To m_rules.Count - 1
            rule = CType(m_rules.Item(i), CRule)
            ' Compared with the = operator, which is a binary compare unless Option Compare Text
            ' is in effect, so by default tags that differ only in case do not match; the first
            ' match wins.
            If rule.Tag = lookForTag Then
                Return rule
            End If
            rule = Nothing
        Next

        Return found

L0:
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), , "AttachmentSavePro.CRules.FindByTag")
        Return found

    End Function

    ''' <summary>
    ''' Retrieve the list of all unique folders used in all of the rules.
    ''' </summary>

    Public Function UniqueMonitoredFolders() As COutlookFolders
        ' Returns the list built by the last ReadSettingsFromXML call, or Nothing if no read has
        ' happened yet on this instance.
        Return m_uniqueFoldersList
    End Function

    ''' <summary>
    ''' Retrieve the location of the rules file based off the
    ''' information stored in the registry.  If not highjacked,
    ''' use a default one
    ''' </summary>
    Public Shared Function FetchRulesLocation() As String
        Dim ret As String
        Dim defaultFilename As String

        defaultFilename = CYSUtil.YSUtil_GetAppDataFolder & "AttachmentSaveProRules.xml"
        ' GetSetting reads the per-user Visual Basic settings store under the app title, section
        ' AttachmentSavePro and key FileSettingsLocation, and returns the default when the key is
        ' absent; Save repeats this same lookup inline.
        ret = GetSetting(appname:=CYSUtil.YSUtil_GetAppTitle(),
                 section:="AttachmentSavePro",
                 key:="FileSettingsLocation",
                 default:=defaultFilename)

        Return ret
    End Function

    Public Function Load(Optional backupFullPathName As String = "") As Boolean
        On Error GoTo L0
        Dim success As Boolean = False

        Dim contents As String
        Dim filename As String
        Dim reader As StreamReader = Nothing

        ' A non-empty argument overrides the configured location, so a backup file goes through
        ' the same parsing path as the normal rules file.
        If backupFullPathName <> "" Then
            filename = backupFullPathName
        Else
            filename = FetchRulesLocation()
        End If

        ' An empty resolved name returns False, while a missing file returns True, so an absent
        ' rules file counts as an empty rule set rather than an error.
        If filename <> "" Then
            If File.Exists(filename) Then
                reader = New StreamReader(filename)
                contents = reader.ReadToEnd()

                ' Rules read are appended to m_rules without clearing it first, so loading twice
                ' into one instance leaves both sets in the collection.
                success = ReadSettingsFromXML(contents)

                ' ReadSettingsFromXML handles its own errors, so the reader is closed here after
                ' every parse; the handler below closes it when opening or reading the file failed
                ' instead.
                reader.Close()
                reader.Dispose()
                reader = Nothing
                ' Set when CheckAndFixFolder corrected a folder's ids. Save is called with no
                ' path, so the corrected rules go to the configured location even when this load
                ' read a backup file. A read that failed part way leaves the file as it is.
                If m_SaveRules And success Then
                    Save()
                End If

            Else
                success = True
            End If
        End If

        Return success

L0:
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), , "AttachmentSavePro.CRules.Load")
        ' Reached for failures while opening or reading the file; closing the reader releases the
        ' file handle on this path too.
        If reader IsNot Nothing Then reader.Close()
        Return False

    End Function

    Public Function Save(Optional backupFullPathName As String = "") As Boolean
        On Error GoTo L0
        Dim filename As String
        Dim success As Boolean = False

        Dim profilesAsXML As String

        ' The XML is built before the target is resolved, so the write below goes ahead with
        ' whatever text ToXML returned, including its result after an error.
        profilesAsXML = ToXML()
        If backupFullPathName <> "" Then
            filename = backupFullPathName
        Else
            Dim defaultFilename = CYSUtil.YSUtil_GetAppDataFolder & "AttachmentSaveProRules.xml"

            filename = GetSetting(appname:=CYSUtil.YSUtil_GetAppTitle,
                                             section:="AttachmentSavePro",
                                             key:="FileSettingsLocation",
                                             default:=defaultFilename)
        End If

        Dim writer As StreamWriter
        ' Passing False for append truncates the file, so after a successful write it holds
        ' exactly the current collection.
        writer = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        writer.Write(profilesAsXML)
        writer.Flush()
        writer.Close()
        success = True

        Return success

L0:
        ' Err.Description is copied first because Err.Clear resets it; the text is then shown
        ' twice, once through CYSUtil and once as a plain MsgBox.
        Dim errString As String = Err.Description
        CYSUtil.YSUtil_MsgBox(("Warning: Could not write to file '" & filename & "'.  Reason: " & errString), , "AttachmentSavePro.CRules.Save")
        Err.Clear()
        MsgBox("Could not write to file '" & filename & "'.  Reason: " & errString, , "Attachment Save Pro")
        Return success
    End Function

    ''' <summary>
    ''' This function produces the file which stores the rules information
    ''' </summary>
    Private Function ToXML() As String
        On Error GoTo L0
        Dim myXML As String = ""
        Dim part1 As String
        Dim part2 As String
        Dim part3 As String
        Dim rule As CRule
        Dim i As Integer

        ' Chr(34) supplies the double quotes of the declaration; part1 is the XML header line
        ' followed by the opening root tag that ReadSettingsFromXML later looks up by name.
        part1 = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & vbNewLine & "<AttachmentSaveRules>" & vbNewLine
        part2 = ""
        For i = 0 To m_rules.Count - 1
            rule = CType(m_rules.Item(i), CRule)
            ' Each rule contributes its own element text through AsXML, in collection order, which
            ' is also the order that decides RuleId values on the next read.
            part2 = part2 & rule.AsXML()
            rule = Nothing
        Next
        part3 = "</AttachmentSaveRules>"

        myXML = part1 & part2 & part3

        Return myXML

L0:
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), , "AttachmentSaveProCRule.ToXML")
        ' myXML is filled only at the end, so a failure in any AsXML call returns an empty string.
        Return myXML

    End Function

    ''' <summary>
    ''' This function parse the XML string for settings
    ''' </summary>
    Private Function ReadSettingsFromXML(ByVal theXMLString As String) As Boolean
        On Error GoTo L0
        Dim success As Boolean = False
        ' Progress marker shown in the error box: 2 means the text failed to parse, 10 that
        ' parsing succeeded and the failure came later, and 500 that a MonitoredFolders element
        ' had been reached.
        Dim currentLineNumber As Integer = 2
        ' Replaced on every call, so the unique folder list reflects only this read even though
        ' m_rules keeps earlier rules.
        m_uniqueFoldersList = New COutlookFolders

        Dim MyXMLDocument As XmlDocument = New XmlDocument
        MyXMLDocument.LoadXml(theXMLString)
        currentLineNumber = 10

        Dim myList As XmlNodeList = MyXMLDocument.GetElementsByTagName("AttachmentSaveRules")
        ' Only the first AttachmentSaveRules element is used; if there is none, mainNode is
        ' Nothing, the next line fails into the handler, and the method returns False.
        Dim mainNode As XmlNode = myList.Item(0)
        ' Every child node of the root becomes one CRule, so element order in the file decides
        ' rule order.
        For ruleCount As Integer = 0 To mainNode.ChildNodes.Count - 1
            Dim xmlNode As XmlNode
            Dim xmlNodeList As XmlNodeList

            Dim rule As New CRule
            xmlNode = mainNode.ChildNodes.Item(ruleCount)
            xmlNodeList = xmlNode.ChildNodes

            For i As Integer = 0 To xmlNodeList.Count - 1
                Dim variableName As String
                Dim variableValue As String
                Dim tempDate As String

                ' The element name selects the property below. Names not listed are skipped, so
                ' unknown settings in a file are ignored, and settings absent from the file keep
                ' whatever a new CRule holds.
                variableName = xmlNodeList.Item(i).Name
                variableValue = xmlNode.ChildNodes.Item(i).InnerText
                WriteToLog("ReadSettingsFromXML", variableName & ": " & variableValue)

                If variableName = "RuleId" Then

                    ' The stored value is not read; the id becomes the rule's zero-based position,
                    ' so the third rule element gets RuleId 2 whatever the file says.
                    rule.RuleId = ruleCount

                ElseIf variableName = "Enabled" Then

                    ' CBool accepts text such as True or False; any other text raises and sends
                    ' the whole read to the handler.
                    rule.Enabled = CBool(variableValue)

                ElseIf variableName = "Tag" Then

                    rule.Tag = XMLDecode(variableValue)

                ElseIf variableName = "DateCreated" Then

                    tempDate = XMLDecode(variableValue)
                    If tempDate <> "" Then
                        ' CDate parses with the current culture's date rules; an empty element
                        ' leaves the rule's date as it was.
                        rule.DateCreated = CDate(tempDate)
                    End If

                ElseIf variableName = "DateModified" Then

                    tempDate = XMLDecode(variableValue)
                    If tempDate <> "" Then
                        rule.DateModified = CDate(tempDate)
                    End If

                ElseIf variableName = "DateLastUsed" Then
                    tempDate = XMLDecode(variableValue)
                    If tempDate <> "" Then
                        rule.DateLastUsed = CDate(tempDate)
                    End If

                    'CONDITIONS
                ElseIf variableName = "ConditionTypeAllWanted" Then
                    rule.ConditionTypeAllWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeToWanted" Then
                    rule.ConditionTypeToWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeSubjectWanted" Then
                    rule.ConditionTypeSubjectWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeSenderNameWanted" Then
                    rule.ConditionTypeSenderNameWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeSenderAddressWanted" Then
                    rule.ConditionTypeSenderAddressWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeFilenameWanted" Then
                    rule.ConditionTypeFilenameWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeAttachmentSizeWanted" Then
                    rule.ConditionTypeAttachmentSizeWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeEmailAgeOverWanted" Then
                    rule.ConditionTypeEmailAgeOverWanted = CBool(variableValue)

                ElseIf variableName = "ConditionTypeEmailAgeUnderWanted" Then
                    rule.ConditionTypeEmailAgeUnderWanted = CBool(variableValue)

                ElseIf variableName = "ConditionToValue" Then
                    rule.ConditionToValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionSubjectValue" Then
                    rule.ConditionSubjectValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionSenderNameValue" Then
                    rule.ConditionSenderNameValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionSenderAddressValue" Then
                    rule.ConditionSenderAddressValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionFilenameValue" Then
                    rule.ConditionFilenameValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionAttachmentSizeQuantifierValue" Then
                    rule.ConditionAttachmentSizeQuantifierValue = XMLDecode(variableValue)

                ElseIf variableName = "ConditionAttachmentSizeValue" Then
                    ' CInt rounds fractional text to the nearest integer, with halves going to
                    ' even: 2.5 becomes 2 and 3.5 becomes 4.
                    rule.ConditionAttachmentSizeValue = CInt(XMLDecode(variableValue))

                ElseIf variableName = "ConditionEmailAgeOverValue" Then
                    rule.ConditionEmailAgeOverValue = CInt(XMLDecode(variableValue))

                ElseIf variableName = "ConditionEmailAgeUnderValue" Then
                    rule.ConditionEmailAgeUnderValue = CInt(XMLDecode(variableValue))

                    'MONITORED FOLDERS
                ElseIf variableName = "MonitoredFolders" Then
                    Dim monitoredFolders As XmlNode = xmlNodeList.Item(i)
                    Dim monitoredFoldersList As XmlNodeList = monitoredFolders.ChildNodes
                    Dim folderNode As XmlNode
                    currentLineNumber = 500
                    WriteToLog("ReadSettingsFromXML", monitoredFolders.Name & ": " & CStr(monitoredFoldersList.Count) & " folders")
                    For z As Integer = 0 To monitoredFoldersList.Count - 1
                        Dim folder As New COutlookFolder

                        folderNode = monitoredFoldersList.Item(z)

                        ' Attributes are taken by position, not name: the first must hold the
                        ' entry id and the second the store id, so reordering them in the file
                        ' swaps the two ids. A folder element with fewer than two attributes
                        ' raises and ends the read.
                        folder.EntryId = folderNode.Attributes.Item(0).InnerText
                        folder.StoreId = folderNode.Attributes.Item(1).InnerText

                        ' The element text is the folder path, which CheckAndFixFolder resolves to
                        ' verify the ids; the rule's Tag is passed to it only for its messages.
                        folder.FullPathName = XMLDecode(folderNode.InnerText)
                        WriteToLog("ReadSettingsFromXML", "Folder " & CStr(z + 1) & ": " & folder.FullPathName)

                        If m_CheckFolderList Then
                            Dim folderFixed As Boolean = False
                            CheckAndFixFolder(folder, folderFixed, rule.Tag)
                            If folderFixed Then
                                m_SaveRules = True
                            End If
                        End If
                        rule.MonitoredFolderList.Add(folder)
                        ' COutlookFolders.Find decides what counts as a duplicate, so two rules
                        ' watching the same folder add it here once while each rule keeps its own
                        ' entry.
                        If Not m_uniqueFoldersList.Find(folder) Then
                            m_uniqueFoldersList.Add(folder)
                        End If


                        folderNode = Nothing
                        folder = Nothing
                    Next
                    monitoredFoldersList = Nothing
                    monitoredFolders = Nothing

                    'SAVE OPTIONS
                ElseIf variableName = "SaveOptionsAutomaticRenameWanted" Then
                    rule.SaveOptionsAutomaticRenameWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsRenameKeywords" Then
                    rule.SaveOptionsRenameKeywords = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsRenameOverwriteWanted" Then
                    rule.SaveOptionsRenameOverwriteWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsRenameDateTimeFormat" Then
                    rule.SaveOptionsRenameDateTimeFormat = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsRenameDateFormat" Then
                    rule.SaveOptionsRenameDateFormat = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsRenameTimeFormat" Then
                    rule.SaveOptionsRenameTimeFormat = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsMimicWanted" Then
                    rule.SaveOptionsMimicWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsIncludeMailboxNameWanted" Then
                    rule.SaveOptionsIncludeMailboxNameWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsPromptForSaveLocationWanted" Then
                    rule.SaveOptionsPromptForSaveLocationWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsRootSaveFolder" Then
                    rule.SaveOptionsRootSaveFolder = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsSaveEmailsWanted" Then
                    rule.SaveOptionsSaveEmailsWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsEmailFormat" Then
                    ' The stored integer goes through CInt and is cast directly to
                    ' Redemption.rdoSaveAsType, so the file holds the enumeration's numeric value.
                    rule.SaveOptionsEmailFormat = CType(CInt(variableValue), Redemption.rdoSaveAsType)

                ElseIf variableName = "SaveOptionsSaveAttachmentsWanted" Then
                    rule.SaveOptionsSaveAttachmentsWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsRemoveAttachmentWanted" Then
                    rule.SaveOptionsRemoveAttachmentWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsAddURLWanted" Then
                    rule.SaveOptionsAddURLWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsSaveOLEAttachments" Then
                    rule.SaveOptionsSaveOLEAttachments = CBool(variableValue)

                ElseIf variableName = "SaveOptionsLinkLocation" Then
                    rule.SaveOptionsLinkLocation = XMLDecode(variableValue)

                ElseIf variableName = "SaveOptionsRetainPaperclipWanted" Then
                    rule.SaveOptionsRetainPaperclipWanted = CBool(variableValue)

                ElseIf variableName = "SaveOptionsExclusionList" Then
                    rule.SaveOptionsExclusionList = XMLDecode(variableValue)
                    'Added in version 5.6.8457.17449
                ElseIf variableName = "SaveOptionsReadWriteStatus" Then
                    rule.SaveOptionsReadWriteStatus = CInt(variableValue)

                    'ACTIONS
                    '   CATEGORY FAILURE
                ElseIf variableName = "ActionsCategoriesFailure" Then
                    rule.ActionsCategoriesFailure = XMLDecode(variableValue)

                ElseIf variableName = "ActionsCategoriesSuccessful" Then
                    rule.ActionsCategoriesSuccessful = XMLDecode(variableValue)

                ElseIf variableName = "ActionsCategoryFailureWanted" Then
                    rule.ActionsCategoryFailureWanted = CBool(variableValue)

                ElseIf variableName = "ActionsCategorySuccessfulWanted" Then
                    rule.ActionsCategorySuccessfulWanted = CBool(variableValue)

                ElseIf variableName = "ActionsPostProcessEmail" Then
                    rule.ActionsPostProcessEmail = CInt(variableValue)

                ElseIf variableName = "ActionsMoveToFolderEntryId" Then
                    rule.ActionsMoveToFolderEntryId = XMLDecode(variableValue)

                ElseIf variableName = "ActionsMoveToFolderName" Then
                    rule.ActionsMoveToFolderName = XMLDecode(variableValue)

                ElseIf variableName = "ActionsMoveToFolderStoreId" Then
                    rule.ActionsMoveToFolderStoreId = XMLDecode(variableValue)

                ElseIf variableName = "ActionsMoveToFolderWanted" Then
                    rule.ActionsMoveToFolderWanted = CBool(variableValue)

                ElseIf variableName = "ActionsDeleteWanted" Then
                    rule.ActionsDeleteWanted = CBool(variableValue)

                ElseIf variableName = "ActionsExecuteBuiltInCommand" Then
                    rule.ActionsExecuteBuiltInCommand = XMLDecode(variableValue)

                ElseIf variableName = "ActionsExecuteBuiltInFolder" Then
                    rule.ActionsExecuteBuiltInFolder = XMLDecode(variableValue)

                ElseIf variableName = "ActionsExecuteCustom" Then
                    rule.ActionsExecuteCustom = XMLDecode(variableValue)

                ElseIf variableName = "ActionsExecuteCustomWanted" Then
                    rule.ActionsExecuteCustomWanted = CBool(variableValue)

                ElseIf variableName = "ActionsExecuteProgramWanted" Then
                    rule.ActionsExecuteProgramWanted = CBool(variableValue)

                End If


            Next

            ' A rule is added only after all of its settings are read. An error partway through a
            ' rule skips that rule and every later one, while rules already added stay in m_rules.
            m_rules.Add(rule)

            xmlNode = Nothing
            xmlNodeList = Nothing
            rule = Nothing
        Next
        myList = Nothing
        mainNode = Nothing
        MyXMLDocument = Nothing
        success = True
        ' Cleared only after a complete read, so folder checking runs on one successful load
        ' unless other code sets the flag again; after a failed read it stays as it was.
        m_CheckFolderList = False

        Return success

L0:
        ' Both the error and the full XML text are shown, so the failing element can be found;
        ' success is still False on this path.
        CYSUtil.YSUtil_MsgBox(("Error occurred at line " & CStr(currentLineNumber) & ".  Reason: " & Err.Description), CType(0, MsgBoxResult), "AttachmentSavePro.ReadSettingsFromXML")
        CYSUtil.YSUtil_MsgBox(("XML Contents:" & theXMLString), , "AttachmentSavePro.ReadSettingsFromXML")
        Return success
    End Function

    ''' <summary>
    ''' Retrieves the specified button rule from the database.  If it is
    ''' not found, return nothing
    ''' </summary>
    Public Function LoadButtonRule(ruleName As String) As CRule
        On Error GoTo L0
        Dim foundRule As CRule = Nothing

        ' The file is read only when the collection is empty, so an instance that already holds
        ' rules is searched as it is.
        If m_rules.Count = 0 Then
            Load()
        End If

        ' Matching is by Tag, and the first rule with that tag is returned.
        foundRule = FindByTag(ruleName)
        If foundRule Is Nothing Then
            ' The count in the visible box shows whether any rules were loaded: 0 rules suggests
            ' the file was missing or could not be read.
            MsgBox("Error: Rule " & ruleName & " was not found in " & m_rules.Count & " rules.  Create a rule with this name and try again.", , "Attachment Save Pro")
            CYSUtil.YSUtil_MsgBox("Error: Rule " & ruleName & " was not found.  Create a rule with this name and try again.", CType(0, MsgBoxResult), "AttachmentSavePro.Rules.LoadButtonRule")
        End If

        Return foundRule

L0:
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), CType(0, MsgBoxResult), "AttachmentSavePro.CRules.LoadButtonRule")
        Return Nothing

    End Function

    Private Function CheckAndFixFolder(ByRef myFolder As COutlookFolder, ByRef folderFixed As Boolean, Tag As String) As Boolean
        On Error GoTo L0
        Dim AppTitle As String = CYSUtil.YSUtil_GetAppTitle
        Dim folderName As String = myFolder.FullPathName
        Dim test As Redemption.RDOFolder

        ' Length is converted to Boolean, so any non-empty path is looked up, while an empty path
        ' leaves test as Nothing and falls through to the missing-folder message.
        If folderName.Length Then
            ' Resolves the stored path through the shared Redemption session; a path that cannot
            ' be resolved either returns Nothing or raises, and both lead to the missing-folder
            ' message.
            test = m_rdoSession.GetFolderFromPath(folderName)
            If Not test Is Nothing Then
                ' Both ids must match for the folder to count as found; a difference in either one
                ' is enough for both to be rewritten.
                If test.EntryID = myFolder.EntryId And test.StoreID = myFolder.StoreId Then
                    WriteToLog("CheckAndFixFolder", "Folder " & folderName & " in rule " & Tag & " found.")
                    Return True
                Else
                    CYSUtil.YSUtil_MsgBox(("Folder " & folderName & " in rule " & Tag & " fixed."), , "AttachmentSavePro.CheckAndFixFolder")
                    ' myFolder is passed ByRef, so the caller's folder carries the new ids when it
                    ' is added to the rule afterwards.
                    myFolder.EntryId = test.EntryID
                    myFolder.StoreId = test.StoreID
                    ' Returns False on this branch too, so True means only "found unchanged";
                    ' callers must read folderFixed to learn that a repair was made.
                    folderFixed = True
                End If
            End If
        Else
            test = Nothing

        End If

        If test Is Nothing Then
            CYSUtil.YSUtil_MsgBox(("Folder " & folderName & " in rule " & Tag & " missing."), , "AttachmentSavePro.CheckAndFixFolder")
            MessageBox.Show("Folder " & folderName & " in rule " & Tag & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Return False

L0:
        ' An error raised by the lookup leaves test as Nothing, so the user sees the same
        ' missing-folder notice before the error text.
        If test Is Nothing Then
            CYSUtil.YSUtil_MsgBox(("Folder " & folderName & " in rule " & Tag & " missing."), , "AttachmentSavePro.CheckAndFixFolder")
            MessageBox.Show("Folder " & folderName & " in rule " & Tag & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        CYSUtil.YSUtil_MsgBox(("Error occurred.  Reason: " & Err.Description), , "AttachmentSavePro.CheckAndFixFolder")
        Return False

    End Function

End Class
End Namespace
