<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmProgress
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
	Public WithEvents lblEmailAddress As System.Windows.Forms.Label
	Public WithEvents lblProcessing As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
		Me.lblEmailAddress = New System.Windows.Forms.Label
		Me.lblProcessing = New System.Windows.Forms.Label
		Me.SuspendLayout()
		Me.ProgressBar1.Location = New System.Drawing.Point(18, 83)
		Me.ProgressBar1.Name = "ProgressBar1"
		Me.ProgressBar1.Size = New System.Drawing.Size(477, 15)
		Me.ProgressBar1.TabIndex = 1
		Me.lblEmailAddress.BackColor = System.Drawing.SystemColors.Control
		Me.lblEmailAddress.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblEmailAddress.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblEmailAddress.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblEmailAddress.Location = New System.Drawing.Point(17, 38)
		Me.lblEmailAddress.Name = "lblEmailAddress"
		Me.lblEmailAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblEmailAddress.Size = New System.Drawing.Size(476, 39)
		Me.lblEmailAddress.TabIndex = 2
		Me.lblProcessing.BackColor = System.Drawing.SystemColors.Control
		Me.lblProcessing.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblProcessing.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblProcessing.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblProcessing.Location = New System.Drawing.Point(17, 10)
		Me.lblProcessing.Name = "lblProcessing"
		Me.lblProcessing.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblProcessing.Size = New System.Drawing.Size(431, 19)
		Me.lblProcessing.TabIndex = 0
		Me.lblProcessing.Text = "Processing"
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.AutoSize = True
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(516, 115)
		Me.Controls.Add(ProgressBar1)
		Me.Controls.Add(lblEmailAddress)
		Me.Controls.Add(lblProcessing)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 29)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmProgress"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.Text = "Attachment Save Pro Status"
		Me.ResumeLayout(False)
	End Sub
#End Region
End Class
