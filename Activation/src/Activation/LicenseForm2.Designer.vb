Namespace Activation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseForm2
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
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Public WithEvents tbLicense As System.Windows.Forms.TextBox
	Public WithEvents imgSampleLicenseKey As System.Windows.Forms.PictureBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(LicenseForm2))
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.cmdClose = New System.Windows.Forms.Button()
		Me.tbLicense = New System.Windows.Forms.TextBox()
		Me.imgSampleLicenseKey = New System.Windows.Forms.PictureBox()
		Me.SuspendLayout()
		Me.ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Text = "License Agreement"
		Me.ClientSize = New System.Drawing.Size(493, 311)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "frmLicense"
		Me.cmdClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.CancelButton = Me.cmdClose
		Me.cmdClose.Text = "&Close"
		Me.cmdClose.Size = New System.Drawing.Size(74, 24)
		Me.cmdClose.Location = New System.Drawing.Point(415, 283)
		Me.cmdClose.TabIndex = 1
		Me.cmdClose.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
		Me.cmdClose.CausesValidation = True
		Me.cmdClose.Enabled = True
		Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdClose.TabStop = True
		Me.cmdClose.Name = "cmdClose"
		Me.tbLicense.AutoSize = False
		Me.tbLicense.BackColor = System.Drawing.Color.White
		Me.tbLicense.Size = New System.Drawing.Size(487, 273)
		Me.tbLicense.Location = New System.Drawing.Point(4, 4)
		Me.tbLicense.Multiline = True
		Me.tbLicense.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.tbLicense.TabIndex = 0
		Me.tbLicense.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.tbLicense.AcceptsReturn = True
		Me.tbLicense.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
		Me.tbLicense.CausesValidation = True
		Me.tbLicense.Enabled = True
		Me.tbLicense.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbLicense.HideSelection = True
		Me.tbLicense.ReadOnly = False
		Me.tbLicense.MaxLength = 0
		Me.tbLicense.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbLicense.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbLicense.TabStop = True
		Me.tbLicense.Visible = True
		Me.tbLicense.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.tbLicense.Name = "tbLicense"
		Me.imgSampleLicenseKey.Size = New System.Drawing.Size(394, 198)
		Me.imgSampleLicenseKey.Location = New System.Drawing.Point(8, 280)
		Me.imgSampleLicenseKey.Image = CType(resources.GetObject("imgSampleLicenseKey.Image"), System.Drawing.Image)
		Me.imgSampleLicenseKey.Visible = False
		Me.imgSampleLicenseKey.Enabled = True
		Me.imgSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Default
		Me.imgSampleLicenseKey.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
		Me.imgSampleLicenseKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.imgSampleLicenseKey.Name = "imgSampleLicenseKey"
		Me.Controls.Add(cmdClose)
		Me.Controls.Add(tbLicense)
		Me.Controls.Add(imgSampleLicenseKey)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region
End Class
End Namespace
