' Asks whether to also delete a saved file, offering Yes, Yes to All, No and No to All. The caller
' sets LangStrings and FileToBeDeletedPath before showing the form, then reads Response after it
' closes. Each button stores a code from 1 to 4 and closes the form. If the checkbox is ticked,
' the button also saves that code as the "PredefinedDeleteOption" setting. Load themes the form,
' fills in localized texts and the path, centers the form and brings it to the front.
Imports VB = Microsoft.VisualBasic
Imports ElnetoShared.CYSUtil
Friend Class frmYesNoPrompt


    ''' <summary>
    ''' Takes the window handle as a 32-bit Integer, so Load passes Me.Handle.ToInt32.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Integer
    ''' <summary>
    ''' Read only once, when the form loads, so it must be set before the form is shown.
    ''' </summary>
    Private m_filePath As String
    ''' <summary>
    ''' Stays 0, matching none of the four codes, if the form is closed without clicking a button.
    ''' </summary>
    Private m_response As Integer
    ''' <summary>
    ''' Every caption lookup reads this, so it must be assigned before the form loads.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)

    Public Property LangStrings() As Dictionary(Of String, String)
        Get
            Return m_langStrings
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            m_langStrings = value
        End Set
    End Property
    Public Property FileToBeDeletedPath() As String
        Get
            Return m_filePath
        End Get
        Set(ByVal value As String)
            m_filePath = value
        End Set
    End Property


    ''' <summary>
    ''' These codes are returned through Response and also saved as text, so Yes to All saves "4".
    ''' </summary>
    Public ReadOnly Property ResponseNo() As Integer
        Get
            Return 1
        End Get
    End Property
    Public ReadOnly Property ResponseNoToAll() As Integer
        Get
            Return 2
        End Get
    End Property
    Public ReadOnly Property ResponseYes() As Integer
        Get
            Return 3
        End Get
    End Property
    Public ReadOnly Property ResponseYesToAll() As Integer
        Get
            Return 4
        End Get
    End Property
    Public ReadOnly Property Response() As Integer
        Get
            Return m_response
        End Get
    End Property



    ''' <summary>
    ''' All four buttons follow the same order: record the code, save it only when the box is
    ''' ticked, then close. An unticked box leaves any earlier saved value unchanged.
    ''' </summary>
    Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
        m_response = ResponseNo
        If (chkPredefinedDeleteOption.CheckState = System.Windows.Forms.CheckState.Checked) Then
            VB.SaveSetting(YSUtil_GetAppTitle(), "AttachmentSavePro", "PredefinedDeleteOption", CStr(ResponseNo))
        End If
        Me.Close()
    End Sub

    Private Sub cmdNoToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNoToAll.Click
        m_response = ResponseNoToAll
        If (chkPredefinedDeleteOption.CheckState = System.Windows.Forms.CheckState.Checked) Then
            VB.SaveSetting(YSUtil_GetAppTitle(), "AttachmentSavePro", "PredefinedDeleteOption", CStr(ResponseNoToAll))
        End If
        Me.Close()
    End Sub

    Private Sub cmdYes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYes.Click
        m_response = ResponseYes
        If (chkPredefinedDeleteOption.CheckState = System.Windows.Forms.CheckState.Checked) Then
            VB.SaveSetting(YSUtil_GetAppTitle(), "AttachmentSavePro", "PredefinedDeleteOption", CStr(ResponseYes))
        End If
        Me.Close()
    End Sub

    Private Sub cmdYesToAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdYesToAll.Click
        m_response = ResponseYesToAll
        If (chkPredefinedDeleteOption.CheckState = System.Windows.Forms.CheckState.Checked) Then
            VB.SaveSetting(YSUtil_GetAppTitle(), "AttachmentSavePro", "PredefinedDeleteOption", CStr(ResponseYesToAll))
        End If
        Me.Close()
    End Sub

    Private Sub frmYesNoPrompt_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' An error in any step skips the remaining steps, such as centering and bringing the form
        ' forward, and shows a message box instead.
        On Error GoTo ErrorHandler

        YSUtil_SetTheme(Me)

        'Calling this function for design changes regarding labels and description
        ' (first, as it sets the generic message that the one with the file path replaces)
        SetControlsWithLocalStrings()

        ' Builds the message from string 246, then the path, a line break and string 247. It
        ' replaces the generic text 176.
        lblWindowMessage.Text = YSUtil_GetHelpForControl(m_langStrings, 246) & m_filePath & vbCrLf & YSUtil_GetHelpForControl(m_langStrings, 247)

        YSUtil_CenterForm(Me)

        ' Brings the prompt in front of other applications' windows so the user sees it.
        SetForegroundWindow(Me.Handle.ToInt32)

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.frmYesNoPrompt.Form_Load")
    End Sub

    'This function is changing texts belonging to controls with local language strings
    Private Sub SetControlsWithLocalStrings()
        ' Keys 175 to 180 set the title, the message and the four buttons. The checkbox caption is
        ' not set here.
        Me.Text = YSUtil_GetHelpForControl(m_langStrings, 175) '"Delete Saved Attachment?"
        lblWindowMessage.Text = YSUtil_GetHelpForControl(m_langStrings, 176) '    "An attachment was saved from this email.  Would you like to delete that as well?"
        cmdYes.Text = YSUtil_GetHelpForControl(m_langStrings, 177) '     "Yes"
        cmdYesToAll.Text = YSUtil_GetHelpForControl(m_langStrings, 178) '    "Yes To All"
        cmdNo.Text = YSUtil_GetHelpForControl(m_langStrings, 179) '    "No"
        cmdNoToAll.Text = YSUtil_GetHelpForControl(m_langStrings, 180)  '"No to All"
    End Sub

End Class
