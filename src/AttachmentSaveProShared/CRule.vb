' Holds one attachment-saving rule: which emails it applies to, how their emails and attachments
' are saved, and what is done to each email afterwards. IsAMatch tests an item against the enabled
' conditions, and IsAMonitoredFolder tests a folder against the rule's folder list.
' SaveEmailAndAttachments hands an item to CSaveItem together with this rule, then applies
' categories, read state, program execution, moving and deletion depending on whether the save
' succeeded. ConditionsAsText, ActionsAsText and MonitoredFolderListAsText build readable
' summaries, AsXML writes every setting as a Rule element, and CopyRuleTo duplicates the settings
' into another rule object. Most methods report errors with a message box and return a failure
' value instead of raising the error to the caller.
Imports AttachmentSavePro.AttachmentSaveProShared
Imports Microsoft.Office.Interop
Imports ElnetoShared

Namespace AttachmentSaveProShared


''' <summary>
''' Each condition is a pair: a ...Wanted flag and a value field. IsAMatch joins the enabled
''' conditions with AND, and ConditionTypeAllWanted overrides all of them. The property setters only
''' store values. They never touch m_isDirty or DateModified, so a caller that edits a rule must
''' track changes itself.
''' </summary>
Public Class CRule
    Private m_ruleId As Integer = 0
    Private m_enabled As Boolean = False
    Private m_tag As String = ""
    ''' <summary>
    ''' Both dates start at the moment the object is constructed. CopyRuleTo stamps the target rule
    ''' with Now rather than copying these values.
    ''' </summary>
    Private m_dateCreated As Date = Now
    Private m_dateModified As Date = Now
    ''' <summary>
    ''' This field has no initializer, so it keeps Date's default value until
    ''' SaveEmailAndAttachments succeeds and sets it to Now. AsXML writes whichever value it holds
    ''' through ToString.
    ''' </summary>
    Private m_dateLastUsed As Date

    ''' <summary>
    ''' When true, IsAMatch accepts every email from an enabled rule and ConditionsAsText returns
    ''' "All emails". In both methods every other condition flag and value is then ignored.
    ''' </summary>
    Private m_conditionTypeAllWanted As Boolean = False
    Private m_conditionTypeToWanted As Boolean = False
    Private m_conditionTypeSubjectWanted As Boolean = False
    Private m_conditionTypeSenderNameWanted As Boolean = False
    Private m_conditionTypeSenderAddressWanted As Boolean = False
    Private m_conditionTypeFilenameWanted As Boolean = False
    Private m_conditionTypeAttachmentSizeWanted As Boolean = False
    Private m_conditionTypeEmailAgeOverWanted As Boolean = False
    Private m_conditionTypeEmailAgeUnderWanted As Boolean = False
    Private m_conditionToValue As String = ""
    Private m_conditionSubjectValue As String = ""
    Private m_conditionSenderNameValue As String = ""
    Private m_conditionSenderAddressValue As String = ""
    Private m_conditionFilenameValue As String = ""
    ''' <summary>
    ''' IsAMatch treats the exact text "Greater" as a greater-than test and any other text,
    ''' including the empty default, as a less-than test. ConditionsAsText inserts this text
    ''' unchanged before " than".
    ''' </summary>
    Private m_conditionAttachmentSizeQuantifierValue As String = ""
    ''' <summary>
    ''' The threshold is in KB. IsAMatch multiplies it by 1024 before comparing it with each
    ''' attachment's FileSize.
    ''' </summary>
    Private m_conditionAttachmentSizeValue As Integer = 0
    ''' <summary>
    ''' These are whole days. IsAMatch compares them with TimeSpan.Days, which drops any partial
    ''' day.
    ''' </summary>
    Private m_conditionEmailAgeOverValue As Integer = 0
    Private m_conditionEmailAgeUnderValue As Integer = 0
    ''' <summary>
    ''' IsAMonitoredFolder matches entries by StoreId and EntryId together, and AsXML writes the
    ''' list through its ToXML method.
    ''' </summary>
    Private m_monitoredFoldersList As New COutlookFolders

    ''' <summary>
    ''' Within this class the save options are only stored, copied and written to XML. ActionsAsText
    ''' is the exception: it reads the save-emails and save-attachments flags. CSaveItem receives
    ''' the whole rule through its Rule property in SaveEmailAndAttachments.
    ''' </summary>
    Private m_saveOptionsAutomaticRenameWanted As Boolean = False
    Private m_saveOptionsRenameDateFormat As String = "yyyy-MM-dd"
    Private m_saveOptionsRenameTimeFormat As String = "HH:mm"
    Private m_saveOptionsRenameDateTimeFormat As String = "yyyy-MM-dd HH:mm"
    Private m_saveOptionsRenameKeywords As String = "<attachment name>"
    Private m_saveOptionsRenameOverwriteWanted As Boolean = True
    Private m_saveOptionsMimicWanted As Boolean = False
    Private m_saveOptionsIncludeMailboxNameWanted As Boolean = False
    Private m_saveOptionsPromptForSaveLocationWanted As Boolean = False
    ''' <summary>
    ''' The default root folder is the user's Documents folder followed by a directory separator, so
    ''' the stored path always ends with that separator unless it is later replaced.
    ''' </summary>
    Private m_saveOptionsRootSaveFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & IO.Path.DirectorySeparatorChar
    Private m_saveOptionsSaveEmailsWanted As Boolean = False
    ''' <summary>
    ''' The default format is the MSG value of Redemption's save-as enumeration. AsXML writes the
    ''' enumeration through VB string conversion.
    ''' </summary>
    Private m_saveOptionsEmailFormat As Redemption.rdoSaveAsType = Redemption.rdoSaveAsType.olMSG
    Private m_saveOptionsSaveAttachmentsWanted As Boolean = True
    Private m_saveOptionsRemoveAttachmentWanted As Boolean = True
    Private m_saveOptionsAddURLWanted As Boolean = True
    Private m_saveOptionsSaveOLEAttachments As Boolean = False
    Private m_saveOptionsLinkLocation As String = "Bottom"
    Private m_saveOptionsRetainPaperclipWanted As Boolean = True
    Private m_saveOptionsExclusionList As String = ""
    Private m_saveOptionsReadWriteStatus As Integer = 0

    Private m_actionsCategorySuccessfulWanted As Boolean = False
    ''' <summary>
    ''' Category values are plain text. The literal "(none)" is checked as meaning no category.
    ''' SaveEmailAndAttachments joins a new category to existing ones with ";".
    ''' </summary>
    Private m_actionsCategoriesSuccessful As String = ""
    Private m_actionsCategoryFailureWanted As Boolean = False
    Private m_actionsCategoriesFailure As String = ""
    ''' <summary>
    ''' The default comes from GlobalShared's read option. ActionsAsText and SaveEmailAndAttachments
    ''' act only on the read and unread option values, so any other value leaves the email's read
    ''' state unchanged.
    ''' </summary>
    Private m_actionsPostProcessEmail As Integer = GlobalShared.m_optPostProcessing_read
    Private m_actionsDeleteWanted As Boolean = False
    Private m_actionsMoveToFolderWanted As Boolean = False
    ''' <summary>
    ''' The name is used only in summaries and warning messages. The entry id and store id fields
    ''' below are what SaveEmailAndAttachments passes to YSGetFolder to find the destination.
    ''' </summary>
    Private m_actionsMoveToFolderName As String = ""
    Private m_actionsMoveToFolderEntryId As String = ""
    Private m_actionsMoveToFolderStoreId As String = ""
    Private m_actionsExecuteProgramWanted As Boolean = False
    Private m_actionsExecuteCustomWanted As Boolean = False
    Private m_actionsExecuteCustom As String = ""
    ''' <summary>
    ''' For the built-in choice, this command text is passed as the third argument to
    ''' GlobalShared.ExecuteProgram, after the saved file name and the built-in folder.
    ''' </summary>
    Private m_actionsExecuteBuiltInCommand As String = "Copy"
    Private m_actionsExecuteBuiltInFolder As String = ""

    ''' <summary>
    ''' This field is public and can be written directly. Inside this class only a successful
    ''' SaveEmailAndAttachments sets it, because DateLastUsed changed; nothing here clears it.
    ''' </summary>
    Public m_isDirty As Boolean = False

    ' RuleId
    Property RuleId As Integer
        Get
            ' CopyRuleTo does not copy the rule id, so a copied rule keeps whatever id its target
            ' already had.
            Return Me.m_ruleId
        End Get
        Set(ByVal value As Integer)
            Me.m_ruleId = value
        End Set
    End Property

    ' Enabled
    Property Enabled As Boolean
        Get
            Return Me.m_enabled
        End Get
        Set(value As Boolean)
            Me.m_enabled = value
        End Set
    End Property

    ' Tag
    Property Tag As String
        Get
            Return Me.m_tag
        End Get
        Set(value As String)
            Me.m_tag = value
        End Set
    End Property

    ' DateCreated
    Property DateCreated As Date
        Get
            Return Me.m_dateCreated
        End Get
        Set(value As Date)
            Me.m_dateCreated = value
        End Set
    End Property

    ' DateModified
    Property DateModified As Date
        Get
            Return Me.m_dateModified
        End Get
        Set(ByVal value As Date)
            Me.m_dateModified = value
        End Set
    End Property

    ' DateLastUsed
    Property DateLastUsed As Date
        Get
            ' Only a successful SaveEmailAndAttachments updates this value; CopyRuleTo leaves the
            ' target's value as it was.
            Return Me.m_dateLastUsed
        End Get
        Set(value As Date)
            Me.m_dateLastUsed = value
        End Set
    End Property

    ' ConditionTypeAllWanted
    Property ConditionTypeAllWanted As Boolean
        Get
            Return Me.m_conditionTypeAllWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeAllWanted = value
        End Set
    End Property

    ' ConditionTypeToWanted
    Property ConditionTypeToWanted As Boolean
        Get
            Return Me.m_conditionTypeToWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeToWanted = value
        End Set
    End Property

    ' ConditionTypeSubjectWanted
    Property ConditionTypeSubjectWanted As Boolean
        Get
            Return Me.m_conditionTypeSubjectWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeSubjectWanted = value
        End Set
    End Property

    ' ConditionTypeSenderNameWanted
    Property ConditionTypeSenderNameWanted As Boolean
        Get
            Return Me.m_conditionTypeSenderNameWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeSenderNameWanted = value
        End Set
    End Property

    ' ConditionTypeSenderAddressWanted
    Property ConditionTypeSenderAddressWanted As Boolean
        Get
            Return Me.m_conditionTypeSenderAddressWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeSenderAddressWanted = value
        End Set
    End Property

    ' ConditionTypeFilenameWanted
    Property ConditionTypeFilenameWanted As Boolean
        Get
            Return Me.m_conditionTypeFilenameWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeFilenameWanted = value
        End Set
    End Property

    ' ConditionTypeAttachmentSizeWanted
    Property ConditionTypeAttachmentSizeWanted As Boolean
        Get
            Return Me.m_conditionTypeAttachmentSizeWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeAttachmentSizeWanted = value
        End Set
    End Property

    ' ConditionTypeEmailAgeOverWanted
    Property ConditionTypeEmailAgeOverWanted As Boolean
        Get
            Return Me.m_conditionTypeEmailAgeOverWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeEmailAgeOverWanted = value
        End Set
    End Property

    ' ConditionTypeEmailAgeUnderWanted
    Property ConditionTypeEmailAgeUnderWanted As Boolean
        Get
            Return Me.m_conditionTypeEmailAgeUnderWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_conditionTypeEmailAgeUnderWanted = value
        End Set
    End Property

    ' ConditionToValue
    Property ConditionToValue As String
        Get
            Return Me.m_conditionToValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionToValue = value
        End Set
    End Property

    ' ConditionSubjectValue
    Property ConditionSubjectValue As String
        Get
            Return Me.m_conditionSubjectValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionSubjectValue = value
        End Set
    End Property

    ' ConditionSenderNameValue
    Property ConditionSenderNameValue As String
        Get
            Return Me.m_conditionSenderNameValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionSenderNameValue = value
        End Set
    End Property

    ' ConditionSenderAddressValue
    Property ConditionSenderAddressValue As String
        Get
            Return Me.m_conditionSenderAddressValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionSenderAddressValue = value
        End Set
    End Property

    ' ConditionFilenameValue
    Property ConditionFilenameValue As String
        Get
            Return Me.m_conditionFilenameValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionFilenameValue = value
        End Set
    End Property

    ' ConditionAttachmentSizeQuantifierValue
    Property ConditionAttachmentSizeQuantifierValue As String
        Get
            Return Me.m_conditionAttachmentSizeQuantifierValue
        End Get
        Set(ByVal value As String)
            Me.m_conditionAttachmentSizeQuantifierValue = value
        End Set
    End Property

    ' ConditionAttachmentSizeValue
    Property ConditionAttachmentSizeValue As Integer
        Get
            Return Me.m_conditionAttachmentSizeValue
        End Get
        Set(ByVal value As Integer)
            Me.m_conditionAttachmentSizeValue = value
        End Set
    End Property

    ' ConditionEmailAgeOverValue
    Property ConditionEmailAgeOverValue As Integer
        Get
            Return Me.m_conditionEmailAgeOverValue
        End Get
        Set(ByVal value As Integer)
            Me.m_conditionEmailAgeOverValue = value
        End Set
    End Property

    ' ConditionEmailAgeUnderValue
    Property ConditionEmailAgeUnderValue As Integer
        Get
            Return Me.m_conditionEmailAgeUnderValue
        End Get
        Set(ByVal value As Integer)
            Me.m_conditionEmailAgeUnderValue = value
        End Set
    End Property

    ' MonitoredFolderList
    Property MonitoredFolderList As COutlookFolders
        Get
            ' This returns the rule's own list object. CopyRuleTo adds its copied folders through
            ' the object returned here.
            Return Me.m_monitoredFoldersList
        End Get
        Set(ByVal value As COutlookFolders)
            ' Assigning replaces the whole list object instead of merging the new folders into the
            ' old list.
            Me.m_monitoredFoldersList = value
        End Set
    End Property

    ' SaveOptionsAutomaticRenameWanted
    Property SaveOptionsAutomaticRenameWanted As Boolean
        Get
            Return Me.m_saveOptionsAutomaticRenameWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsAutomaticRenameWanted = value
        End Set
    End Property

    ' SaveOptionsRenameKeywords
    Property SaveOptionsRenameKeywords As String
        Get
            Return Me.m_saveOptionsRenameKeywords
        End Get
        Set(ByVal value As String)
            Me.m_saveOptionsRenameKeywords = value
        End Set
    End Property

    ' SaveOptionsRenameOverwriteWanted
    Property SaveOptionsRenameOverwriteWanted As Boolean
        Get
            Return Me.m_saveOptionsRenameOverwriteWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsRenameOverwriteWanted = value
        End Set
    End Property

    ' SaveOptionsRenameDateTimeFormat
    Property SaveOptionsRenameDateTimeFormat As String
        Get
            Return Me.m_saveOptionsRenameDateTimeFormat
        End Get
        Set(ByVal value As String)
            Me.m_saveOptionsRenameDateTimeFormat = value
        End Set
    End Property

    ' SaveOptionsRenameDateFormat
    Property SaveOptionsRenameDateFormat As String
        Get
            Return Me.m_saveOptionsRenameDateFormat
        End Get
        Set(ByVal value As String)
            Me.m_saveOptionsRenameDateFormat = value
        End Set
    End Property

    ' SaveOptionsRenameTimeFormat
    Property SaveOptionsRenameTimeFormat As String
        Get
            Return Me.m_saveOptionsRenameTimeFormat
        End Get
        Set(ByVal value As String)
            Me.m_saveOptionsRenameTimeFormat = value
        End Set
    End Property

    ' SaveOptionsIncludeMailboxNameWanted
    Property SaveOptionsIncludeMailboxNameWanted As Boolean
        Get
            Return Me.m_saveOptionsIncludeMailboxNameWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsIncludeMailboxNameWanted = value
        End Set
    End Property

    ' SaveOptionsMimicWanted
    Property SaveOptionsMimicWanted As Boolean
        Get
            Return Me.m_saveOptionsMimicWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsMimicWanted = value
        End Set
    End Property

    ' SaveOptionsPromptForSaveLocationWanted
    Property SaveOptionsPromptForSaveLocationWanted As Boolean
        Get
            Return Me.m_saveOptionsPromptForSaveLocationWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsPromptForSaveLocationWanted = value
        End Set
    End Property

    ' SaveOptionsRootSaveFolder
    Property SaveOptionsRootSaveFolder As String
        Get
            Return Me.m_saveOptionsRootSaveFolder
        End Get
        Set(ByVal value As String)
            Me.m_saveOptionsRootSaveFolder = value
        End Set
    End Property

    ' SaveOptionsSaveEmailsWanted
    Property SaveOptionsSaveEmailsWanted As Boolean
        Get
            Return Me.m_saveOptionsSaveEmailsWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_saveOptionsSaveEmailsWanted = value
        End Set
    End Property

    ' SaveOptionsEmailFormat
    Property SaveOptionsEmailFormat As Redemption.rdoSaveAsType
        Get
            Return Me.m_saveOptionsEmailFormat
        End Get
        Set(value As Redemption.rdoSaveAsType)
            Me.m_saveOptionsEmailFormat = value
        End Set
    End Property

    ' SaveOptionsSaveAttachmentsWanted
    Property SaveOptionsSaveAttachmentsWanted As Boolean
        Get
            Return Me.m_saveOptionsSaveAttachmentsWanted
        End Get
        Set(value As Boolean)
            Me.m_saveOptionsSaveAttachmentsWanted = value
        End Set
    End Property

    ' SaveOptionsRemoveAttachmentWanted
    Property SaveOptionsRemoveAttachmentWanted As Boolean
        Get
            Return Me.m_saveOptionsRemoveAttachmentWanted
        End Get
        Set(value As Boolean)
            Me.m_saveOptionsRemoveAttachmentWanted = value
        End Set
    End Property

    ' SaveOptionsAddURLWanted
    Property SaveOptionsAddURLWanted As Boolean
        Get
            Return Me.m_saveOptionsAddURLWanted
        End Get
        Set(value As Boolean)
            Me.m_saveOptionsAddURLWanted = value
        End Set
    End Property

    ' SaveOptionsSaveOLEAttachments
    Property SaveOptionsSaveOLEAttachments As Boolean
        Get
            Return Me.m_saveOptionsSaveOLEAttachments
        End Get
        Set(value As Boolean)
            Me.m_saveOptionsSaveOLEAttachments = value
        End Set
    End Property

    ' SaveOptionsLinkLocation
    Property SaveOptionsLinkLocation As String
        Get
            Return Me.m_saveOptionsLinkLocation
        End Get
        Set(value As String)
            Me.m_saveOptionsLinkLocation = value
        End Set
    End Property

    ' SaveOptionsRetainPaperclipWanted
    Property SaveOptionsRetainPaperclipWanted As Boolean
        Get
            Return Me.m_saveOptionsRetainPaperclipWanted
        End Get
        Set(value As Boolean)
            Me.m_saveOptionsRetainPaperclipWanted = value
        End Set
    End Property

    ' SaveOptionsExclusionList
    Property SaveOptionsExclusionList As String
        Get
            Return Me.m_saveOptionsExclusionList
        End Get
        Set(value As String)
            Me.m_saveOptionsExclusionList = value
        End Set
    End Property

    ' SaveOptionsReadWriteStatus
    Property SaveOptionsReadWriteStatus As Integer
        Get
            Return Me.m_saveOptionsReadWriteStatus
        End Get
        Set(value As Integer)
            Me.m_saveOptionsReadWriteStatus = value
        End Set
    End Property

    ' ActionsMoveToFolderWanted
    Property ActionsMoveToFolderWanted As Boolean
        Get
            Return Me.m_actionsMoveToFolderWanted
        End Get
        Set(value As Boolean)
            Me.m_actionsMoveToFolderWanted = value
        End Set
    End Property

    ' ActionsMoveToFolderName
    Property ActionsMoveToFolderName As String
        Get
            Return Me.m_actionsMoveToFolderName
        End Get
        Set(value As String)
            Me.m_actionsMoveToFolderName = value
        End Set
    End Property

    ' ActionsMoveToFolderEntryId
    Property ActionsMoveToFolderEntryId As String
        Get
            Return Me.m_actionsMoveToFolderEntryId
        End Get
        Set(value As String)
            Me.m_actionsMoveToFolderEntryId = value
        End Set
    End Property

    ' ActionsMoveToFolderStoreId
    Property ActionsMoveToFolderStoreId As String
        Get
            Return Me.m_actionsMoveToFolderStoreId
        End Get
        Set(ByVal value As String)
            Me.m_actionsMoveToFolderStoreId = value
        End Set
    End Property

    ' ActionsExecuteProgramWanted
    Property ActionsExecuteProgramWanted As Boolean
        Get
            Return Me.m_actionsExecuteProgramWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_actionsExecuteProgramWanted = value
        End Set
    End Property

    ' ActionsExecuteCustomWanted
    Property ActionsExecuteCustomWanted As Boolean
        Get
            Return Me.m_actionsExecuteCustomWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_actionsExecuteCustomWanted = value
        End Set
    End Property

    ' ActionsExecuteCustom
    Property ActionsExecuteCustom As String
        Get
            Return Me.m_actionsExecuteCustom
        End Get
        Set(ByVal value As String)
            Me.m_actionsExecuteCustom = value
        End Set
    End Property

    ' ActionsExecuteBuiltInCommand
    Property ActionsExecuteBuiltInCommand As String
        Get
            Return Me.m_actionsExecuteBuiltInCommand
        End Get
        Set(ByVal value As String)
            Me.m_actionsExecuteBuiltInCommand = value
        End Set
    End Property

    ' ActionsExecuteBuiltInFolder
    Property ActionsExecuteBuiltInFolder As String
        Get
            Return Me.m_actionsExecuteBuiltInFolder
        End Get
        Set(ByVal value As String)
            Me.m_actionsExecuteBuiltInFolder = value
        End Set
    End Property

    ' ActionsCategorySuccessfulWanted
    Property ActionsCategorySuccessfulWanted As Boolean
        Get
            Return m_actionsCategorySuccessfulWanted
        End Get
        Set(value As Boolean)
            m_actionsCategorySuccessfulWanted = value
        End Set
    End Property

    ' ActionsCategoriesSuccessful
    Property ActionsCategoriesSuccessful As String
        Get
            Return m_actionsCategoriesSuccessful
        End Get
        Set(value As String)
            m_actionsCategoriesSuccessful = value
        End Set
    End Property

    ' ActionsCategoryFailureWanted
    Property ActionsCategoryFailureWanted As Boolean
        Get
            Return m_actionsCategoryFailureWanted
        End Get
        Set(value As Boolean)
            m_actionsCategoryFailureWanted = value
        End Set
    End Property

    ' ActionsCategoriesFailure
    Property ActionsCategoriesFailure As String
        Get
            Return m_actionsCategoriesFailure
        End Get
        Set(value As String)
            m_actionsCategoriesFailure = value
        End Set
    End Property

    ' ActionsPostProcessEmail
    Property ActionsPostProcessEmail As Integer
        Get
            Return Me.m_actionsPostProcessEmail
        End Get
        Set(ByVal value As Integer)
            Me.m_actionsPostProcessEmail = value
        End Set
    End Property

    ' ActionsDeleteWanted
    Property ActionsDeleteWanted As Boolean
        Get
            Return Me.m_actionsDeleteWanted
        End Get
        Set(ByVal value As Boolean)
            Me.m_actionsDeleteWanted = value
        End Set
    End Property

    ''' <summary>
    ''' This reports m_isDirty, which SaveEmailAndAttachments sets after a successful save.
    ''' </summary>
    Function IsDirty() As Boolean
        Return Me.m_isDirty
    End Function

    ''' <summary>
    ''' Builds a one-line summary of the enabled conditions in a fixed order: subject, sender name,
    ''' sender address, To, attachment name, size, then the two age tests. It returns an empty
    ''' string when no condition flag is set.
    ''' </summary>
    Function ConditionsAsText() As String
        On Error GoTo lHandler

        Dim conditions As String = ""
        ' The all-emails flag wins over every other flag, matching how IsAMatch skips all checks
        ' when it is set.
        If Me.m_conditionTypeAllWanted Then
            Return "All emails"
        End If
        ' Each later clause first adds " AND " when text already exists. For example, a subject of
        ' 'invoice' plus a filename of 'pdf' gives "Subject contains 'invoice' AND Attachment name
        ' contains 'pdf'".
        If Me.m_conditionTypeSubjectWanted = True Then conditions = "Subject contains '" & Me.m_conditionSubjectValue & "'"
        If Me.m_conditionTypeSenderNameWanted Then
            If Not conditions = "" Then conditions &= " AND "
            conditions &= "Sender name contains '" & Me.m_conditionSenderNameValue & "'"
        End If
        If Me.m_conditionTypeSenderAddressWanted Then
            If Not conditions = "" Then conditions &= " AND "
            conditions &= "Sender email address contains '" & Me.m_conditionSenderAddressValue & "'"
        End If
        If Me.m_conditionTypeToWanted Then
            If Not conditions = "" Then conditions &= " AND "
            conditions &= "To field contains '" & Me.m_conditionToValue & "'"
        End If
        If Me.m_conditionTypeFilenameWanted Then
            If Not conditions = "" Then conditions &= " AND "
            conditions &= "Attachment name contains '" & Me.m_conditionFilenameValue & "'"
        End If
        If Me.m_conditionTypeAttachmentSizeWanted Then
            If Not conditions = "" Then conditions &= " AND "
            ' With the quantifier "Greater" and a value of 100, this reads "Attachment is Greater
            ' than 100 KB". The quantifier text appears exactly as it is stored.
            conditions &= "Attachment is " & Me.m_conditionAttachmentSizeQuantifierValue & " than " & CStr(Me.m_conditionAttachmentSizeValue) & " KB"
        End If
        If Me.m_conditionTypeEmailAgeOverWanted Then
            If Not conditions = "" Then conditions &= " AND "
            ' The over and under age clauses can both appear. Together they describe the window of
            ' days that IsAMatch accepts.
            conditions &= "Email is over " & CStr(Me.m_conditionEmailAgeOverValue) & " days old"
        End If
        If Me.m_conditionTypeEmailAgeUnderWanted Then
            If Not conditions = "" Then conditions &= " AND "
            conditions &= "Email is under " & CStr(Me.m_conditionEmailAgeUnderValue) & " days old"
        End If
        Return conditions

lHandler:
        ' On an error the caller still gets the clauses built so far, after the message box.
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOK, "AttachmentSavePro.CRule.ConditionsAsText")
        Return conditions

    End Function

    ''' <summary>
    ''' Copies every setting except the rule id, DateLastUsed and the dirty flag onto givenRule
    ''' through its public properties. It returns True on success. On error it shows a message and
    ''' returns False, and fields already copied stay copied.
    ''' </summary>
    Function CopyRuleTo(ByVal givenRule As CRule) As Boolean
        On Error GoTo lHandler

        givenRule.Enabled = Me.m_enabled
        givenRule.Tag = Me.m_tag
        ' The copy is treated as a new rule, so both of its dates are set to the current time.
        givenRule.DateCreated = Now
        givenRule.DateModified = Now
        givenRule.ConditionTypeAllWanted = Me.m_conditionTypeAllWanted
        givenRule.ConditionTypeToWanted = Me.m_conditionTypeToWanted
        givenRule.ConditionTypeSubjectWanted = Me.m_conditionTypeSubjectWanted
        givenRule.ConditionTypeSenderNameWanted = Me.m_conditionTypeSenderNameWanted
        givenRule.ConditionTypeSenderAddressWanted = Me.m_conditionTypeSenderAddressWanted
        givenRule.ConditionTypeFilenameWanted = Me.m_conditionTypeFilenameWanted
        givenRule.ConditionTypeAttachmentSizeWanted = Me.m_conditionTypeAttachmentSizeWanted
        givenRule.ConditionTypeEmailAgeOverWanted = Me.m_conditionTypeEmailAgeOverWanted
        givenRule.ConditionTypeEmailAgeUnderWanted = Me.m_conditionTypeEmailAgeUnderWanted
        givenRule.ConditionToValue = Me.m_conditionToValue
        givenRule.ConditionSubjectValue = Me.m_conditionSubjectValue
        givenRule.ConditionSenderNameValue = Me.m_conditionSenderNameValue
        givenRule.ConditionSenderAddressValue = Me.m_conditionSenderAddressValue
        givenRule.ConditionFilenameValue = Me.m_conditionFilenameValue
        givenRule.ConditionAttachmentSizeQuantifierValue = Me.m_conditionAttachmentSizeQuantifierValue
        givenRule.ConditionAttachmentSizeValue = Me.m_conditionAttachmentSizeValue
        givenRule.ConditionEmailAgeOverValue = Me.m_conditionEmailAgeOverValue
        givenRule.ConditionEmailAgeUnderValue = Me.m_conditionEmailAgeUnderValue

        Dim k As Integer
        Dim givenFolder As COutlookFolder
        Dim givenFolders As COutlookFolders = givenRule.MonitoredFolderList
        Dim myFolder As COutlookFolder
        ' Each monitored folder is rebuilt as a new COutlookFolder with the same Name,
        ' FullPathName, EntryId and StoreId, so the two rules do not share folder entries. The
        ' copies are appended to whatever list the target already holds.
        For k = 0 To Me.m_monitoredFoldersList.Count - 1
            givenFolder = Me.m_monitoredFoldersList.Item(k)
            myFolder = New COutlookFolder
            myFolder.Name = givenFolder.Name
            myFolder.FullPathName = givenFolder.FullPathName
            myFolder.EntryId = givenFolder.EntryId
            myFolder.StoreId = givenFolder.StoreId
            givenFolders.Add(myFolder)
            myFolder = Nothing
            givenFolder = Nothing
        Next k

        givenRule.SaveOptionsAutomaticRenameWanted = Me.m_saveOptionsAutomaticRenameWanted
        givenRule.SaveOptionsRenameKeywords = Me.m_saveOptionsRenameKeywords
        givenRule.SaveOptionsRenameOverwriteWanted = Me.m_saveOptionsRenameOverwriteWanted
        givenRule.SaveOptionsRenameDateTimeFormat = Me.m_saveOptionsRenameDateTimeFormat
        givenRule.SaveOptionsRenameDateFormat = Me.m_saveOptionsRenameDateFormat
        givenRule.SaveOptionsRenameTimeFormat = Me.m_saveOptionsRenameTimeFormat
        givenRule.SaveOptionsMimicWanted = Me.m_saveOptionsMimicWanted
        givenRule.SaveOptionsIncludeMailboxNameWanted = Me.m_saveOptionsIncludeMailboxNameWanted
        givenRule.SaveOptionsPromptForSaveLocationWanted = Me.m_saveOptionsPromptForSaveLocationWanted
        givenRule.SaveOptionsRootSaveFolder = Me.m_saveOptionsRootSaveFolder
        givenRule.SaveOptionsSaveEmailsWanted = Me.m_saveOptionsSaveEmailsWanted
        givenRule.SaveOptionsEmailFormat = Me.m_saveOptionsEmailFormat
        givenRule.SaveOptionsSaveAttachmentsWanted = Me.m_saveOptionsSaveAttachmentsWanted
        givenRule.SaveOptionsRemoveAttachmentWanted = Me.m_saveOptionsRemoveAttachmentWanted
        givenRule.SaveOptionsAddURLWanted = Me.m_saveOptionsAddURLWanted
        givenRule.SaveOptionsSaveOLEAttachments = Me.m_saveOptionsSaveOLEAttachments
        givenRule.SaveOptionsLinkLocation = Me.m_saveOptionsLinkLocation
        givenRule.SaveOptionsRetainPaperclipWanted = Me.m_saveOptionsRetainPaperclipWanted
        givenRule.SaveOptionsExclusionList = Me.m_saveOptionsExclusionList
        givenRule.SaveOptionsReadWriteStatus = Me.m_saveOptionsReadWriteStatus

        givenRule.ActionsCategorySuccessfulWanted = Me.m_actionsCategorySuccessfulWanted
        givenRule.ActionsCategoriesSuccessful = Me.m_actionsCategoriesSuccessful
        givenRule.ActionsCategoryFailureWanted = Me.m_actionsCategoryFailureWanted
        givenRule.ActionsCategoriesFailure = Me.m_actionsCategoriesFailure
        givenRule.ActionsPostProcessEmail = Me.m_actionsPostProcessEmail
        givenRule.ActionsDeleteWanted = Me.m_actionsDeleteWanted
        givenRule.ActionsMoveToFolderWanted = Me.m_actionsMoveToFolderWanted
        givenRule.ActionsMoveToFolderName = Me.m_actionsMoveToFolderName
        givenRule.ActionsMoveToFolderEntryId = Me.m_actionsMoveToFolderEntryId
        givenRule.ActionsMoveToFolderStoreId = Me.m_actionsMoveToFolderStoreId
        givenRule.ActionsExecuteProgramWanted = Me.m_actionsExecuteProgramWanted
        givenRule.ActionsExecuteCustomWanted = Me.m_actionsExecuteCustomWanted
        givenRule.ActionsExecuteCustom = Me.m_actionsExecuteCustom
        givenRule.ActionsExecuteBuiltInCommand = Me.m_actionsExecuteBuiltInCommand
        givenRule.ActionsExecuteBuiltInFolder = Me.m_actionsExecuteBuiltInFolder

        ' Reached only when no statement above raised an error. Without this Return, execution
        ' would fall into the error handler.
        Return True

lHandler:
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOK, "AttachmentSavePro.CRule.CopyRuleTo")
        Return False
    End Function

    ''' <summary>
    ''' Builds a phrase that lists the actions in order: what is saved, the program run, the
    ''' categories, the read state, the move and the delete. Each part after the first starts with "
    ''' and". Because the phrase begins with a space, a caller that shows it after a verb gets
    ''' correct spacing.
    ''' </summary>
    Function ActionsAsText() As String
        On Error GoTo lHandler

        ' This default is returned only from the error handler. The normal result is s2 alone.
        Dim s1 As String = "Save"
        Dim s2 As String = ""

        ' The save-emails and save-attachments flags give four cases. Both true gives " the email
        ' and all attachments", attachments only gives " all attachments", and neither adds
        ' nothing.
        If Me.m_saveOptionsSaveEmailsWanted Then
            s2 &= " the email"
            If Me.m_saveOptionsSaveAttachmentsWanted Then
                s2 &= " and all attachments"
            End If
        Else
            If m_saveOptionsSaveAttachmentsWanted Then
                s2 &= " all attachments"
            End If
        End If
        ' The program part only appears when execution is wanted. The custom text is shown if the
        ' custom flag is set, otherwise the built-in command.
        If Me.m_actionsExecuteProgramWanted Then
            If Me.m_actionsExecuteCustomWanted Then
                s2 &= " and execute '" & Me.m_actionsExecuteCustom & "'"
            Else
                s2 &= " and execute '" & Me.m_actionsExecuteBuiltInCommand & "'"
            End If
        End If
        If Me.m_actionsCategorySuccessfulWanted Then
            s2 &= " and give the email the category '" & Me.m_actionsCategoriesSuccessful & "' if successful conversion"
        End If
        If Me.m_actionsCategoryFailureWanted Then
            s2 &= " and give the email the category '" & Me.m_actionsCategoriesFailure & "' if failure to convert"
        End If
        ' For example, with only attachments saved and the default read option, the result is "
        ' all attachments and mark the email as read". Post-process values other than read and
        ' unread add no text.
        If Me.m_actionsPostProcessEmail = GlobalShared.m_optPostProcessing_read Then
            s2 &= " and mark the email as read"
        ElseIf Me.m_actionsPostProcessEmail = GlobalShared.m_optPostProcessing_unread Then
            s2 &= " and mark the email as unread"
        End If
        If Me.m_actionsMoveToFolderWanted Then
            s2 &= " and move the email to folder " & Me.m_actionsMoveToFolderName
        End If
        If Me.m_actionsDeleteWanted Then
            s2 &= " and delete the email"
        End If

        Return s2

lHandler:
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOK, "AttachmentSaveProCRule.ActionsAsText")
        Return s1

    End Function

    ''' <summary>
    ''' Joins the monitored folders with "; " through the list's own AsAList method.
    ''' </summary>
    Function MonitoredFolderListAsText() As String
        Return Me.m_monitoredFoldersList.AsAList("; ")
    End Function

    ''' <summary>
    ''' Serializes the rule as a Rule element with one child per setting, two-space indented and one
    ''' per line. It returns an empty string if any step raises an error.
    ''' </summary>
    Function AsXML() As String
        On Error GoTo lHandler

        Dim retVal As String = ""
        Dim xmlStr As String = "<Rule>" & vbNewLine

        ' The rule id, every Boolean flag and every Integer are concatenated without XMLEncode.
        ' Booleans therefore appear as VB's "True" or "False" text.
        xmlStr &= "  <RuleId>" & Me.m_ruleId & "</RuleId>" & vbNewLine
        xmlStr &= "  <Enabled>" & Me.m_enabled & "</Enabled>" & vbNewLine
        xmlStr &= "  <Tag>" & XMLEncode(Me.m_tag) & "</Tag>" & vbNewLine
        ' Dates use the current culture's ToString format, so text written under one regional
        ' setting may not read back the same under another.
        xmlStr &= "  <DateCreated>" & Me.m_dateCreated.ToString & "</DateCreated>" & vbNewLine
        xmlStr &= "  <DateModified>" & Me.m_dateModified.ToString & "</DateModified>" & vbNewLine
        xmlStr &= "  <DateLastUsed>" & Me.m_dateLastUsed.ToString & "</DateLastUsed>" & vbNewLine
        xmlStr &= "  <ConditionTypeAllWanted>" & Me.m_conditionTypeAllWanted & "</ConditionTypeAllWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeToWanted>" & Me.m_conditionTypeToWanted & "</ConditionTypeToWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeSubjectWanted>" & Me.m_conditionTypeSubjectWanted & "</ConditionTypeSubjectWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeSenderNameWanted>" & Me.m_conditionTypeSenderNameWanted & "</ConditionTypeSenderNameWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeSenderAddressWanted>" & Me.m_conditionTypeSenderAddressWanted & "</ConditionTypeSenderAddressWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeFilenameWanted>" & Me.m_conditionTypeFilenameWanted & "</ConditionTypeFilenameWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeAttachmentSizeWanted>" & Me.m_conditionTypeAttachmentSizeWanted & "</ConditionTypeAttachmentSizeWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeEmailAgeOverWanted>" & Me.m_conditionTypeEmailAgeOverWanted & "</ConditionTypeEmailAgeOverWanted>" & vbNewLine
        xmlStr &= "  <ConditionTypeEmailAgeUnderWanted>" & Me.m_conditionTypeEmailAgeUnderWanted & "</ConditionTypeEmailAgeUnderWanted>" & vbNewLine
        xmlStr &= "  <ConditionToValue>" & XMLEncode(Me.m_conditionToValue) & "</ConditionToValue>" & vbNewLine
        xmlStr &= "  <ConditionSubjectValue>" & XMLEncode(Me.m_conditionSubjectValue) & "</ConditionSubjectValue>" & vbNewLine
        xmlStr &= "  <ConditionSenderNameValue>" & XMLEncode(Me.m_conditionSenderNameValue) & "</ConditionSenderNameValue>" & vbNewLine
        xmlStr &= "  <ConditionSenderAddressValue>" & XMLEncode(Me.m_conditionSenderAddressValue) & "</ConditionSenderAddressValue>" & vbNewLine
        xmlStr &= "  <ConditionFilenameValue>" & XMLEncode(Me.m_conditionFilenameValue) & "</ConditionFilenameValue>" & vbNewLine
        xmlStr &= "  <ConditionAttachmentSizeQuantifierValue>" & XMLEncode(Me.m_conditionAttachmentSizeQuantifierValue) & "</ConditionAttachmentSizeQuantifierValue>" & vbNewLine
        xmlStr &= "  <ConditionAttachmentSizeValue>" & XMLEncode(CStr(Me.m_conditionAttachmentSizeValue)) & "</ConditionAttachmentSizeValue>" & vbNewLine
        xmlStr &= "  <ConditionEmailAgeOverValue>" & XMLEncode(CStr(Me.m_conditionEmailAgeOverValue)) & "</ConditionEmailAgeOverValue>" & vbNewLine
        xmlStr &= "  <ConditionEmailAgeUnderValue>" & XMLEncode(CStr(Me.m_conditionEmailAgeUnderValue)) & "</ConditionEmailAgeUnderValue>" & vbNewLine

        ' The folder list's own XML goes between the condition elements and the save options,
        ' indented by the same two spaces.
        xmlStr &= Me.m_monitoredFoldersList.ToXML("  ")

        xmlStr &= "  <SaveOptionsAutomaticRenameWanted>" & Me.m_saveOptionsAutomaticRenameWanted & "</SaveOptionsAutomaticRenameWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsRenameKeywords>" & XMLEncode(Me.m_saveOptionsRenameKeywords) & "</SaveOptionsRenameKeywords>" & vbNewLine
        xmlStr &= "  <SaveOptionsRenameOverwriteWanted>" & Me.m_saveOptionsRenameOverwriteWanted & "</SaveOptionsRenameOverwriteWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsRenameDateTimeFormat>" & XMLEncode(Me.m_saveOptionsRenameDateTimeFormat) & "</SaveOptionsRenameDateTimeFormat>" & vbNewLine
        xmlStr &= "  <SaveOptionsRenameDateFormat>" & XMLEncode(Me.m_saveOptionsRenameDateFormat) & "</SaveOptionsRenameDateFormat>" & vbNewLine
        xmlStr &= "  <SaveOptionsRenameTimeFormat>" & XMLEncode(Me.m_saveOptionsRenameTimeFormat) & "</SaveOptionsRenameTimeFormat>" & vbNewLine
        xmlStr &= "  <SaveOptionsMimicWanted>" & Me.m_saveOptionsMimicWanted & "</SaveOptionsMimicWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsIncludeMailboxNameWanted>" & Me.m_saveOptionsIncludeMailboxNameWanted & "</SaveOptionsIncludeMailboxNameWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsPromptForSaveLocationWanted>" & Me.m_saveOptionsPromptForSaveLocationWanted & "</SaveOptionsPromptForSaveLocationWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsRootSaveFolder>" & XMLEncode(Me.m_saveOptionsRootSaveFolder) & "</SaveOptionsRootSaveFolder>" & vbNewLine
        xmlStr &= "  <SaveOptionsSaveEmailsWanted>" & Me.m_saveOptionsSaveEmailsWanted & "</SaveOptionsSaveEmailsWanted>" & vbNewLine
        ' The email format enumeration is written through VB string conversion rather than
        ' XMLEncode.
        xmlStr &= "  <SaveOptionsEmailFormat>" & Me.m_saveOptionsEmailFormat & "</SaveOptionsEmailFormat>" & vbNewLine
        xmlStr &= "  <SaveOptionsSaveAttachmentsWanted>" & Me.m_saveOptionsSaveAttachmentsWanted & "</SaveOptionsSaveAttachmentsWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsRemoveAttachmentWanted>" & Me.m_saveOptionsRemoveAttachmentWanted & "</SaveOptionsRemoveAttachmentWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsAddURLWanted>" & Me.m_saveOptionsAddURLWanted & "</SaveOptionsAddURLWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsSaveOLEAttachments>" & Me.m_saveOptionsSaveOLEAttachments & "</SaveOptionsSaveOLEAttachments>" & vbNewLine
        xmlStr &= "  <SaveOptionsLinkLocation>" & XMLEncode(Me.m_saveOptionsLinkLocation) & "</SaveOptionsLinkLocation>" & vbNewLine
        xmlStr &= "  <SaveOptionsRetainPaperclipWanted>" & Me.m_saveOptionsRetainPaperclipWanted & "</SaveOptionsRetainPaperclipWanted>" & vbNewLine
        xmlStr &= "  <SaveOptionsExclusionList>" & XMLEncode(Me.m_saveOptionsExclusionList) & "</SaveOptionsExclusionList>" & vbNewLine
        xmlStr &= "  <SaveOptionsReadWriteStatus>" & Me.m_saveOptionsReadWriteStatus & "</SaveOptionsReadWriteStatus>" & vbNewLine

        xmlStr &= "  <ActionsMoveToFolderWanted>" & Me.m_actionsMoveToFolderWanted & "</ActionsMoveToFolderWanted>" & vbNewLine
        xmlStr &= "  <ActionsMoveToFolderName>" & XMLEncode(Me.m_actionsMoveToFolderName) & "</ActionsMoveToFolderName>" & vbNewLine
        xmlStr &= "  <ActionsMoveToFolderEntryId>" & XMLEncode(Me.m_actionsMoveToFolderEntryId) & "</ActionsMoveToFolderEntryId>" & vbNewLine
        xmlStr &= "  <ActionsMoveToFolderStoreId>" & XMLEncode(Me.m_actionsMoveToFolderStoreId) & "</ActionsMoveToFolderStoreId>" & vbNewLine
        xmlStr &= "  <ActionsExecuteProgramWanted>" & Me.m_actionsExecuteProgramWanted & "</ActionsExecuteProgramWanted>" & vbNewLine
        xmlStr &= "  <ActionsExecuteCustomWanted>" & Me.m_actionsExecuteCustomWanted & "</ActionsExecuteCustomWanted>" & vbNewLine
        xmlStr &= "  <ActionsExecuteCustom>" & XMLEncode(Me.m_actionsExecuteCustom) & "</ActionsExecuteCustom>" & vbNewLine
        xmlStr &= "  <ActionsExecuteBuiltInCommand>" & XMLEncode(Me.m_actionsExecuteBuiltInCommand) & "</ActionsExecuteBuiltInCommand>" & vbNewLine
        xmlStr &= "  <ActionsExecuteBuiltInFolder>" & XMLEncode(Me.m_actionsExecuteBuiltInFolder) & "</ActionsExecuteBuiltInFolder>" & vbNewLine
        xmlStr &= "  <ActionsCategorySuccessfulWanted>" & m_actionsCategorySuccessfulWanted & "</ActionsCategorySuccessfulWanted>" & vbNewLine
        xmlStr &= "  <ActionsCategoriesSuccessful>" & XMLEncode(m_actionsCategoriesSuccessful) & "</ActionsCategoriesSuccessful>" & vbNewLine
        xmlStr &= "  <ActionsCategoryFailureWanted>" & m_actionsCategoryFailureWanted & "</ActionsCategoryFailureWanted>" & vbNewLine
        xmlStr &= "  <ActionsCategoriesFailure>" & XMLEncode(m_actionsCategoriesFailure) & "</ActionsCategoriesFailure>" & vbNewLine
        xmlStr &= "  <ActionsPostProcessEmail>" & Me.m_actionsPostProcessEmail & "</ActionsPostProcessEmail>" & vbNewLine
        xmlStr &= "  <ActionsDeleteWanted>" & Me.m_actionsDeleteWanted & "</ActionsDeleteWanted>" & vbNewLine

        xmlStr &= "</Rule>" & vbNewLine

        ' Returning here keeps the success path from falling into the error handler below.
        Return xmlStr

lHandler:
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOK, "AttachmentSaveProCRule.AsXML")
        Return retVal

    End Function

    ''' <summary>
    ''' Decides whether olMailItem satisfies this rule. A disabled rule never matches, and an
    ''' enabled rule with the all-emails flag always does. Otherwise each enabled condition runs in
    ''' turn while the result is still True, so the first failing condition skips the rest and their
    ''' log lines. Members are late-bound on olMailItem, so the item must expose Subject,
    ''' Recipients, SenderName, Sender, Attachments and ReceivedTime.
    ''' </summary>
    Function IsAMatch(ByVal olMailItem As Object) As Boolean
        On Error GoTo lHandler

        Dim bIsAMatch As Boolean = True

        ' The enabled check comes before everything else, even the all-emails flag.
        If Me.m_enabled = False Then
            Return False
        End If

        If Me.m_conditionTypeAllWanted = False Then

            ' Start by checking subject
            If bIsAMatch Then
                If Me.m_conditionTypeSubjectWanted Then
                    ' YSUtil_CompareFilter returning 0 is treated as no match. The To and
                    ' attachment-name checks below instead use its result directly as a Boolean.
                    If CYSUtil.YSUtil_CompareFilter(olMailItem.Subject, Me.m_conditionSubjectValue) = 0 Then
                        bIsAMatch = False
                    End If
                    Call WriteToLog("CRule.IsAMatch", "Comparing email subject: " & olMailItem.Subject & " vs " & Me.m_conditionSubjectValue & ": " & CStr(bIsAMatch))
                End If
            End If

            ' Then check To
            If bIsAMatch Then
                If Me.m_conditionTypeToWanted Then

                    Call WriteToLog("CRule.IsAMatch", "Looking for: " & Me.m_conditionToValue)

                    Dim bFoundIt As Boolean = False
                    Dim recip1 As Outlook.Recipient
                    Dim recipients As Outlook.Recipients
                    recipients = olMailItem.Recipients
                    ' Outlook collections are 1-based. An email with no recipients skips the loop
                    ' and leaves bFoundIt False, so the To condition then fails.
                    For i = 1 To recipients.Count
                        recip1 = recipients.Item(i)

                        Call WriteToLog("CRule.IsAMatch", "Comparing email To: " & recip1.Name & " [" & recip1.Address & "]")
                        ' A recipient matches on its display name first. Its SMTP address is
                        ' fetched only when the name does not match.
                        If CYSUtil.YSUtil_CompareFilter(recip1.Name, Me.m_conditionToValue) Then
                            bFoundIt = True
                            Exit For
                        ElseIf CYSUtil.YSUtil_CompareFilter(GetSMTPAddressForRecipients(recip1), Me.m_conditionToValue) Then
                            bFoundIt = True
                            Exit For
                        End If
                        recip1 = Nothing

                    Next i

                    Call WriteToLog("CRule.IsAMatch", "Found it: " & CStr(bFoundIt))

                    If bFoundIt = True Then
                        bIsAMatch = True
                    Else
                        bIsAMatch = False
                    End If
                    recipients = Nothing

                End If
            End If

            ' Then check for sender name
            If bIsAMatch Then
                If Me.m_conditionTypeSenderNameWanted Then
                    If CYSUtil.YSUtil_CompareFilter(olMailItem.SenderName, Me.m_conditionSenderNameValue) = 0 Then
                        bIsAMatch = False
                    End If
                    Call WriteToLog("CRule.IsAMatch", "Comparing email senderName: " & olMailItem.SenderName & " vs " & Me.m_conditionSenderNameValue & ": " & CStr(bIsAMatch))
                End If
            End If

            ' Then check for sender address
            If bIsAMatch Then
                If Me.m_conditionTypeSenderAddressWanted Then
                    ' The Sender address entry is preferred. GetSenderSMTPAddress is used only
                    ' when the item returns no Sender, and that branch logs SenderEmailAddress
                    ' rather than the value it compared.
                    Dim tempAddressEntry As Outlook.AddressEntry = olMailItem.Sender
                    If tempAddressEntry IsNot Nothing Then
                        If CYSUtil.YSUtil_CompareFilter(tempAddressEntry.Address, Me.m_conditionSenderAddressValue) = 0 Then
                            bIsAMatch = False
                        End If
                        Call WriteToLog("CRule.IsAMatch", "Comparing email Address: " & tempAddressEntry.Address & " vs " & Me.m_conditionSenderAddressValue & ": " & CStr(bIsAMatch))
                        tempAddressEntry = Nothing
                    Else
                        If CYSUtil.YSUtil_CompareFilter(GetSenderSMTPAddress(olMailItem), Me.m_conditionSenderAddressValue) = 0 Then
                            bIsAMatch = False
                        End If
                        Call WriteToLog("CRule.IsAMatch", "Comparing email senderAddress: " & olMailItem.SenderEmailAddress & " vs " & Me.m_conditionSenderAddressValue & ": " & CStr(bIsAMatch))

                    End If
                End If
            End If

            ' Then check for filename
            If bIsAMatch Then
                If Me.m_conditionTypeFilenameWanted Then

                    Call WriteToLog("CRule.IsAMatch", "Looking for attachment name: " & Me.m_conditionFilenameValue)

                    Dim bFoundIt As Boolean = False
                    Dim attach1 As Outlook.Attachment
                    Dim attachments As Outlook.Attachments
                    attachments = olMailItem.Attachments
                    For i = 1 To attachments.Count
                        attach1 = attachments.Item(i)

                        Call WriteToLog("CRule.IsAMatch", "Comparing attachment: " & attach1.FileName)

                        ' One matching attachment name is enough, and the loop stops at the first
                        ' match.
                        If CYSUtil.YSUtil_CompareFilter(attach1.FileName, Me.m_conditionFilenameValue) Then
                            bFoundIt = True
                            attach1 = Nothing
                            Exit For
                        End If
                        attach1 = Nothing
                    Next i

                    Call WriteToLog("CRule.IsAMatch", "Found it: " & CStr(bFoundIt))

                    If bFoundIt = True Then
                        bIsAMatch = True
                    Else
                        bIsAMatch = False
                    End If
                    attachments = Nothing

                End If
            End If

            ' Then check for attachment size
            If bIsAMatch Then
                If Me.m_conditionTypeAttachmentSizeWanted Then

                    Call WriteToLog("CRule.IsAMatch", "Looking for any attachments " & Me.m_conditionAttachmentSizeQuantifierValue & " than " & CStr(Me.m_conditionAttachmentSizeValue) & " KB")

                    Dim bFoundIt As Boolean = False
                    Dim attach2 As Redemption.Attachment
                    Dim rdoAttachments As Redemption.Attachments
                    ' Unlike the other checks, this one reads the attachments through Redemption's
                    ' types. It skips attachments whose late-bound Hidden property is true, so a
                    ' hidden attachment can never satisfy the size test.
                    rdoAttachments = olMailItem.Attachments
                    For i = 1 To rdoAttachments.Count
                        attach2 = rdoAttachments.Item(i)
                        If Not CObj(attach2).Hidden Then

                            Call WriteToLog("CRule.IsAMatch", "Comparing attachment " & attach2.FileName & " size at " & attach2.FileSize)

                            ' With a threshold of 100 KB, the limit is 102400. Under "Greater", an
                            ' attachment of 150000 matches and one of exactly 102400 does not.
                            ' Under any other quantifier, one of 50000 matches. A threshold above
                            ' 2097151 overflows the Integer product and goes to the error handler,
                            ' which returns False.
                            If Me.m_conditionAttachmentSizeQuantifierValue = "Greater" Then
                                If attach2.FileSize > (Me.m_conditionAttachmentSizeValue * 1024) Then
                                    bFoundIt = True
                                    attach2 = Nothing
                                    Exit For
                                End If
                            Else
                                If attach2.FileSize < (Me.m_conditionAttachmentSizeValue * 1024) Then
                                    bFoundIt = True
                                    attach2 = Nothing
                                    Exit For
                                End If
                            End If
                            attach2 = Nothing
                        End If
                    Next i

                    Call WriteToLog("CRule.IsAMatch", "Found it: " & CStr(bFoundIt))

                    If bFoundIt = True Then
                        bIsAMatch = True
                    Else
                        bIsAMatch = False
                    End If
                    rdoAttachments = Nothing

                End If
            End If

            ' Then check for age
            If bIsAMatch Then
                If Me.m_conditionTypeEmailAgeOverWanted Then
                    Dim age As TimeSpan
                    ' Days is the whole-day part of the difference. An email received 7 days and
                    ' 23 hours ago counts as 7.
                    age = Now.Subtract(olMailItem.ReceivedTime)
                    ' The test is strictly greater. With a value of 7, an age of 7 whole days
                    ' fails and 8 passes.
                    If age.Days > m_conditionEmailAgeOverValue Then
                        bIsAMatch = True
                    Else
                        bIsAMatch = False
                    End If
                    Call WriteToLog("CRule.IsAMatch", "Comparing email age: " & age.Days & " to " & m_conditionEmailAgeOverValue & ": " & CStr(bIsAMatch))
                End If
            End If

            ' Then check for age2
            If bIsAMatch Then
                If Me.m_conditionTypeEmailAgeUnderWanted Then
                    Call WriteToLog("CRule.IsAMatch", "Looking for email under " & CStr(m_conditionEmailAgeUnderValue) & " days old")
                    Dim age2 As TimeSpan
                    age2 = Now.Subtract(olMailItem.ReceivedTime)
                    ' The test is strictly less. With a value of 7, an age of 6 whole days passes
                    ' and 7 fails. Combined with an over value of 2, only ages of 3 to 6 days
                    ' match.
                    If age2.Days < m_conditionEmailAgeUnderValue Then
                        bIsAMatch = True
                    Else
                        bIsAMatch = False
                    End If
                    Call WriteToLog("CRule.IsAMatch", "Comparing email age: " & age2.Days & " to " & m_conditionEmailAgeUnderValue & ": " & CStr(bIsAMatch))
                End If
            End If

        End If

        Return bIsAMatch

lHandler:
        ' An error shows a message, and an email whose conditions could not be checked does not match.
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOKOnly, "AttachmentSavePro.CRule.IsAMatch")
        Return False

    End Function

    ''' <summary>
    ''' Reads the recipient's property named PR_SMTP_ADDRESS through its PropertyAccessor. Any
    ''' failure shows a message box and returns an empty string, so IsAMatch then compares an empty
    ''' string with the To filter.
    ''' </summary>
    Private Function GetSMTPAddressForRecipients(ByVal recip As Outlook.Recipient) As String
        Const PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"

        Try
            Dim pa As Microsoft.Office.Interop.Outlook.PropertyAccessor = recip.PropertyAccessor
            Return CStr(pa.GetProperty(PR_SMTP_ADDRESS))
        Catch ex As Exception
            ' Assigning the function name sets the value returned when the Catch block ends.
            GetSMTPAddressForRecipients = String.Empty
            Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, vbOKOnly, "AttachmentSavePro.CRule.GetSMTPAddressForRecipients")
        End Try

    End Function

    ''' <summary>
    ''' Finds an SMTP-style address for the sender of a late-bound mail item. For senders of type
    ''' "EX" it resolves the Exchange user or reads the PR_SMTP_ADDRESS property. Otherwise it
    ''' returns SenderEmailAddress. It can return Nothing, and on any exception it shows a message
    ''' and returns an empty string.
    ''' </summary>
    Private Function GetSenderSMTPAddress(ByVal mail As Object) As String
        Dim PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"

        Try
            ' A Nothing item is turned into an exception so it takes the same
            ' message-and-empty-string path as other failures.
            If mail Is Nothing Then
                Throw New ArgumentNullException()
            End If

            If (mail.SenderEmailType = "EX") Then
                Dim sender As Outlook.AddressEntry = mail.Sender

                If (sender IsNot Nothing) Then
                    ' Local and remote Exchange users give their primary SMTP address. Nothing is
                    ' returned when GetExchangeUser finds no user.
                    If sender.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry _
                    OrElse sender.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                        Dim exchUser As Outlook.ExchangeUser = sender.GetExchangeUser()
                        If (exchUser IsNot Nothing) Then
                            Return exchUser.PrimarySmtpAddress
                        Else
                            Return Nothing
                        End If
                    Else
                        ' For other address entry types the property is read directly. TryCast
                        ' yields Nothing when the value is not a String, instead of raising an
                        ' error.
                        Return TryCast(sender.PropertyAccessor.GetProperty(PR_SMTP_ADDRESS), _
                        String)
                    End If
                Else
                    Return Nothing
                End If
            End If

            ' Non-Exchange senders already carry a usable address in SenderEmailAddress.
            Return CStr(mail.SenderEmailAddress)
        Catch ex As Exception
            GetSenderSMTPAddress = String.Empty
            Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, vbOKOnly, "AttachmentSavePro.CRule.GetSenderSMTPAddress")
        End Try

    End Function

    ''' <summary>
    ''' Reports whether myFolder is in the rule's monitored list, matching on both StoreId and
    ''' EntryId. A Nothing folder counts as monitored, and an empty list gives False.
    ''' </summary>
    Function IsAMonitoredFolder(ByVal myFolder As COutlookFolder) As Boolean
        On Error GoTo lHandler

        ' True is the result only when myFolder is Nothing. It is reset to False before the
        ' search, so an error raised during the search also returns False.
        IsAMonitoredFolder = True
        If (myFolder IsNot Nothing) Then
            IsAMonitoredFolder = False
            Dim olFolder As COutlookFolder
            Dim i As Integer
            ' The list is indexed from 0 to Count - 1. The first entry whose store id and entry id
            ' both match ends the search.
            For i = 0 To Me.m_monitoredFoldersList.Count - 1
                olFolder = Me.m_monitoredFoldersList.Item(i)
                ' Note we can't compare by full path name as the path might differ for shared folders;
                ' has happened at least once.  So let's compare by storeId and entryId
                If (olFolder.StoreId = myFolder.StoreId) And (olFolder.EntryId = myFolder.EntryId) Then
                    IsAMonitoredFolder = True
                    Exit Function
                End If
            Next i
        End If
        ' This keeps the normal path out of the error handler; the function keeps the value
        ' assigned above.
        Exit Function

lHandler:
        Call CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err().Description, vbOKOnly, "AttachmentSavePro.CRule.IsAMonitoredFolder")
        ' The function returns whatever value was last assigned, which is False whenever the
        ' search had started.
        Exit Function

    End Function

    ''' <summary>
    ''' Saves an item with this rule through CSaveItem, then applies the follow-up actions. On
    ''' success: adjust categories, set the read state, run programs, move, delete. On failure: add
    ''' the failure category and mark unread. olItem is ByRef, so after a move the caller holds the
    ''' moved item. It returns whether CSaveItem reported success, or False on any error.
    ''' </summary>
    Function SaveEmailAndAttachments(ByVal langStrings As Dictionary(Of String, String), ByRef olItem As Object) As Boolean
        On Error GoTo lHandler

        ' Exit if rule is not enabled
        If (Me.m_enabled = False) Then
            ' A disabled rule does nothing here, just as it never matches in IsAMatch.
            Return False
        End If

        Call WriteToLog("CRule.SaveEmailAndAttachments", "Saving " & olItem.MessageClass & " with subject " & olItem.Subject & " with rule " & CStr(Me.m_ruleId))

        ' iErrorLine records the stage reached, and the error handler reports it in its message to
        ' show which step failed.
        Dim iErrorLine As Integer = 4
        Dim saveItem As New CSaveItem
        saveItem.OutlookApplication = m_engine.olApp
        saveItem.LangStrings = langStrings
        saveItem.Rule = Me
        Dim bSuccessfulSave As Boolean
        ' CSaveItem does the actual saving with this rule's settings. Afterward its NewFileNames
        ' collection supplies the files used by the program-execution step.
        bSuccessfulSave = saveItem.SaveItem(olItem)
        Call WriteToLog("CRule.SaveEmailAndAttachments", "Successfully saved: " & CStr(bSuccessfulSave))

        Dim emailCategoryValue As String
        If (bSuccessfulSave) Then
            iErrorLine = 6
            ' A successful save marks the rule as used and dirty, so its new DateLastUsed is kept.
            Me.m_dateLastUsed = Now
            Me.m_isDirty = True

            ' Remove category at this time
            iErrorLine = 8
            ' A category left by an earlier failed attempt is removed whenever the failure
            ' category text is set and is not "(none)", even if the failure-category flag is off.
            ' Replace removes the text wherever it occurs, so separators around it remain:
            ' "Work;Failed" becomes "Work;".
            emailCategoryValue = Me.m_actionsCategoriesFailure
            If (emailCategoryValue <> "(none)") Then
                If (emailCategoryValue <> "") Then
                    iErrorLine = 10
                    Dim newCategoryValue As String = olItem.Categories & ""
                    iErrorLine = 12
                    If (newCategoryValue.Contains(emailCategoryValue)) Then
                        iErrorLine = 14
                        olItem.Categories = newCategoryValue.Replace(emailCategoryValue, "")
                    End If
                End If
            End If


            iErrorLine = 16
            ' The success category is only added when it is not already in the text. An empty
            ' Categories field receives it alone; otherwise it is appended after ";".
            If (Me.m_actionsCategorySuccessfulWanted) Then
                emailCategoryValue = Me.m_actionsCategoriesSuccessful
                Call WriteToLog("CRule.SaveEmailAndAttachments", "MarkEmailCategoryValue: " & emailCategoryValue)
                If (emailCategoryValue <> "(none)") Then
                    If (olItem.Categories = "") Then
                        olItem.Categories = emailCategoryValue
                    Else
                        If (olItem.Categories.Contains(emailCategoryValue)) Then
                            Call WriteToLog("CRule", "Category found : " & emailCategoryValue)
                        Else
                            olItem.Categories &= ";" & emailCategoryValue
                        End If
                    End If
                    ' This save stores the new success category right away.
                    olItem.Save()
                End If
            End If


            iErrorLine = 18
            Call WriteToLog("CRule.SaveEmailAndAttachments", "Post Process Email Action: " & Me.m_actionsPostProcessEmail)
            ' Only the read and unread options change the state. Any other post-process value
            ' leaves UnRead as it was.
            If (Me.m_actionsPostProcessEmail = GlobalShared.m_optPostProcessing_read) Then
                Call WriteToLog("CRule.SaveEmailAndAttachments", "Setting email to 'Read'")
                olItem.UnRead = False
            ElseIf (Me.m_actionsPostProcessEmail = GlobalShared.m_optPostProcessing_unread) Then
                Call WriteToLog("CRule.SaveEmailAndAttachments", "Setting email to 'Unread'")
                olItem.UnRead = True
            End If
            ' Stores the category removal and the read state, which no save above may have stored.
            olItem.Save()

            iErrorLine = 20
            If (Me.ActionsExecuteProgramWanted) Then
                Dim xSource As String
                Dim xFileName As String
                Dim executeFolder As String
                Dim xFileNames As System.Collections.ObjectModel.Collection(Of String) = saveItem.NewFileNames
                Dim i As Integer
                ' One program run is started for each file that CSaveItem reports as newly
                ' written. Nothing runs when that collection is empty.
                For i = 0 To xFileNames.Count() - 1
                    xFileName = xFileNames.Item(i)
                    If (Me.ActionsExecuteCustomWanted) Then
                        xSource = Me.ActionsExecuteCustom
                        ' A custom command receives the saved file name as its second argument and
                        ' an empty third argument.
                        GlobalShared.ExecuteProgram(xSource, xFileName, "")
                    Else
                        xSource = Me.ActionsExecuteBuiltInCommand & " " & Chr(34) & xFileName & Chr(34) & " " & Chr(34) & Me.ActionsExecuteBuiltInFolder & Chr(34)
                        xSource = xFileName
                        executeFolder = Me.ActionsExecuteBuiltInFolder
                        ' The built-in choice passes the saved file, the built-in folder and the
                        ' built-in command text as the three arguments. The log line below
                        ' therefore records the file name.
                        GlobalShared.ExecuteProgram(xSource, executeFolder, Me.ActionsExecuteBuiltInCommand)
                    End If
                    Call WriteToLog("CRule.SaveEmailAndAttachments", "Executing: " & xSource)
                Next i
            End If

            iErrorLine = 22
            Dim bMovingToFolder As Boolean = Me.m_actionsMoveToFolderWanted
            Call WriteToLog("CRule.SaveEmailAndAttachments", "MoveToFolderWanted: " & CStr(bMovingToFolder))
            If (bMovingToFolder) Then
                Dim myFolder As Outlook.MAPIFolder
                ' The destination is found by entry id and store id. The display name is only used
                ' in the warnings.
                myFolder = GlobalShared.m_engine.YSGetFolder(Me.m_actionsMoveToFolderEntryId, Me.m_actionsMoveToFolderStoreId)
                If (myFolder Is Nothing) Then
                    ' When the folder cannot be found, the email stays where it is and processing
                    ' continues to the delete step.
                    Call CYSUtil.YSUtil_MsgBox("Error occurred trying to create destination folder: " & Me.m_actionsMoveToFolderName, vbOK, "AttachmentSavePro.CRule.SaveToPDF")
                    MsgBox("Warning: Could not obtain destination folder " & Me.m_actionsMoveToFolderName, vbOKOnly, "Attachment Save Pro")
                Else
                    ' The moved email is the one a delete below must act on.
                    olItem = olItem.Move(myFolder)
                End If
                myFolder = Nothing
            End If

            iErrorLine = 24
            If (Me.m_actionsDeleteWanted) Then
                Call WriteToLog("CRule.SaveEmailAndAttachments", "DeleteWanted: " & CStr(m_actionsDeleteWanted))
                ' Deleting comes last, so every earlier step has already acted on the item.
                olItem.Delete()
            End If

        Else
            Dim bNeedToSaveItem As Boolean = False

            iErrorLine = 26
            ' The failure category is added only when wanted and not "(none)". The item is marked
            ' for saving whenever the category is not "(none)", even if the category text is
            ' empty.
            If (Me.m_actionsCategoryFailureWanted) Then
                emailCategoryValue = Me.m_actionsCategoriesFailure
                If (m_actionsCategoriesFailure <> "(none)") Then
                    If (emailCategoryValue <> "") Then
                        Call WriteToLog("CRule.SaveEmailAndAttachments", "MarkEmailCategoryValue (on failure): " & emailCategoryValue & "; Current categories: " & olItem.Categories)
                        If (olItem.Categories <> "") Then
                            If (olItem.Categories.Contains(emailCategoryValue)) Then
                                Call WriteToLog("CRule", "Category found : " & emailCategoryValue)
                            Else
                                olItem.Categories &= ";" & emailCategoryValue
                            End If
                        Else
                            olItem.Categories = emailCategoryValue
                        End If
                    End If
                    bNeedToSaveItem = True
                End If
            End If

            iErrorLine = 28
            ' A failed save always leaves the email unread. If the email was already unread,
            ' nothing changes here.
            If (olItem.UnRead = False) Then
                Call WriteToLog("CRule.SaveEmailAndAttachments", "Failed to save so setting email to 'Unread'")
                olItem.UnRead = True
                bNeedToSaveItem = True
            End If

            ' The item is written only when a category or the read state actually changed on the
            ' failure path.
            If (bNeedToSaveItem) Then
                olItem.Save()
            End If

        End If

        ' The result reflects only CSaveItem's outcome. A failed move or missing destination does
        ' not change it.
        Return bSuccessfulSave

lHandler:
        ' Any error, even one after a successful save, shows the stage number and returns False.
        Call CYSUtil.YSUtil_MsgBox("Error occurred at line " & iErrorLine & ".  Reason: " & Err().Description, vbOKOnly, "AttachmentSavePro.CRule.SaveEmailAndAttachments")
        Return False
    End Function


End Class


End Namespace
