''' <summary>
''' Progress form that takes the shared theme and localized title and label text on load, and closes
''' when a caller invokes Done.
''' </summary>
Friend Class frmProgress

	Dim m_langStrings As Dictionary(Of String, String)


	Public Sub Done()
		Me.Close()
	End Sub

	Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		On Error GoTo errHandler

		ElnetoShared.CYSUtil.YSUtil_SetTheme(Me)

		ElnetoShared.CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, "AttachmentSavePro")
		SetControlsWithLocalStrings()

		Exit Sub

errHandler:
		ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred loading form.  Reason: " & Err.Description, MsgBoxResult.Ok, "AttachmentSavePro.frmProgress.Load")

	End Sub

	Private Sub SetControlsWithLocalStrings()
		' Entries 230 and 231 come from the dictionary filled in Load, so this must run only after
		' the strings are loaded.
		Me.Text = ElnetoShared.CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 230)
		Me.lblProcessing.Text = ElnetoShared.CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 231)


	End Sub

End Class
