' Asks the user where to save an attachment, seeding a save dialog with the suggested name, its
' extension and the last folder used, which is kept in the application's settings. SaveAs returns
' the chosen full path, or an empty string on cancel or error, and stores the chosen folder as the
' next starting folder.
Imports System
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.ComponentModel

Imports System.IO
Imports AttachmentSavePro.AttachmentSaveProShared

Friend Class frmSavePath

	Const m_cdlOFNOverwritePrompt As Integer = &H2


	Private Sub frmSavePath_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		ElnetoShared.CYSUtil.YSUtil_SetTheme(Me)
		Me.Visible = False

	End Sub

	Public Function SaveAs(ByRef savePath As String) As String
		On Error GoTo errHandler

		Dim file As String
		Dim idx As Integer
		Dim dir As String
		Dim mruSavePath As String
		Dim ext As String

		SaveAs = ""

		mruSavePath = GetSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "SaveAsMRUPath", "")
		GlobalShared.WriteToLog("SaveAs", "Entering SaveAs with: " & savePath)
		GlobalShared.WriteToLog("SaveAs", "MRU path: " & mruSavePath)
		If mruSavePath <> "" Then
			' With an MRU folder set, a path such as C:\a\b.txt gives idx 5, so only b.txt is kept
			' and the dialog opens in the MRU folder; a bare name is used unchanged.
			idx = InStrRev(savePath, "\")
			If (idx <> 0) Then
				dir = Mid(savePath, 1, idx)
				file = Strings.Right(savePath, Len(savePath) - idx)

				SaveFileDialog1.FileName = file
				SaveFileDialog1.InitialDirectory = mruSavePath
			Else
				SaveFileDialog1.FileName = savePath
			End If
		Else
			SaveFileDialog1.FileName = savePath
		End If

		idx = InStrRev(savePath, ".")
		If (idx <> 0) Then
			ext = Strings.Right(savePath, Len(savePath) - idx)
			GlobalShared.WriteToLog("SaveAs", "File Extension: " & ext)

			SaveFileDialog1.DefaultExt = ext
		End If


		SaveFileDialog1.Title = "Attachment Save"
		SaveFileDialog1.Filter = "All Files (*.*)|*.*"
		SaveFileDialog1.AddExtension = True

		' Any result other than OK leaves SaveAs empty and the stored folder untouched.
		Select Case SaveFileDialog1.ShowDialog()

			Case DialogResult.OK
				SaveAs = SaveFileDialog1.FileName

				' Save the path
				Dim tmpPath As String
				tmpPath = SaveAs
				If (tmpPath <> "") Then
					mruSavePath = System.IO.Path.GetDirectoryName(tmpPath)
					GlobalShared.WriteToLog("SaveAs", "Switching mru path to: " & mruSavePath)
					SaveSetting(ElnetoShared.CYSUtil.YSUtil_GetAppTitle(), "AttachmentSavePro", "SaveAsMRUPath", mruSavePath)
				End If
		End Select

		Me.Close()

		Exit Function

errHandler:
		SaveAs = ""
		ElnetoShared.CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, 0, "AttachmentSave.SaveAs")
	End Function
End Class
