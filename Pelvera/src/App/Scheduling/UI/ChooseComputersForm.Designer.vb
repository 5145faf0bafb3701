Namespace App.Scheduling.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ChooseComputersForm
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
	Public WithEvents tvSel As System.Windows.Forms.TreeView
	Public WithEvents cbnOK As System.Windows.Forms.Button
	Public WithEvents cbnCancel As System.Windows.Forms.Button
	Public WithEvents tvwEnterprise As System.Windows.Forms.TreeView
	Public WithEvents iml16by16 As System.Windows.Forms.ImageList
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChooseComputersForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tvSel = New System.Windows.Forms.TreeView
        Me.cbnOK = New System.Windows.Forms.Button
        Me.cbnCancel = New System.Windows.Forms.Button
        Me.tvwEnterprise = New System.Windows.Forms.TreeView
        Me.iml16by16 = New System.Windows.Forms.ImageList(Me.components)
        Me.img16 = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'tvSel
        '
        Me.tvSel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvSel.Indent = 20
        Me.tvSel.Location = New System.Drawing.Point(154, 62)
        Me.tvSel.Name = "tvSel"
        Me.tvSel.Size = New System.Drawing.Size(109, 90)
        Me.tvSel.TabIndex = 3
        Me.tvSel.Visible = False
        '
        'cbnOK
        '
        Me.cbnOK.BackColor = System.Drawing.SystemColors.Control
        Me.cbnOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbnOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbnOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbnOK.Location = New System.Drawing.Point(154, 262)
        Me.cbnOK.Name = "cbnOK"
        Me.cbnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbnOK.Size = New System.Drawing.Size(74, 24)
        Me.cbnOK.TabIndex = 1
        Me.cbnOK.Text = "&OK"
        Me.cbnOK.UseVisualStyleBackColor = True
        '
        'cbnCancel
        '
        Me.cbnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cbnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cbnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cbnCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbnCancel.Location = New System.Drawing.Point(230, 262)
        Me.cbnCancel.Name = "cbnCancel"
        Me.cbnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbnCancel.Size = New System.Drawing.Size(74, 24)
        Me.cbnCancel.TabIndex = 2
        Me.cbnCancel.Text = "&Cancel"
        Me.cbnCancel.UseVisualStyleBackColor = True
        '
        'tvwEnterprise
        '
        Me.tvwEnterprise.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvwEnterprise.HideSelection = False
        Me.tvwEnterprise.Indent = 20
        Me.tvwEnterprise.Location = New System.Drawing.Point(0, 0)
        Me.tvwEnterprise.Name = "tvwEnterprise"
        Me.tvwEnterprise.Size = New System.Drawing.Size(305, 258)
        Me.tvwEnterprise.TabIndex = 0
        '
        'iml16by16
        '
        Me.iml16by16.ImageStream = CType(resources.GetObject("iml16by16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.iml16by16.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.iml16by16.Images.SetKeyName(0, "computers")
        Me.iml16by16.Images.SetKeyName(1, "net")
        Me.iml16by16.Images.SetKeyName(2, "plain")
        Me.iml16by16.Images.SetKeyName(3, "done")
        '
        'img16
        '
        Me.img16.ImageStream = CType(resources.GetObject("img16.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.img16.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.img16.Images.SetKeyName(0, "computers")
        Me.img16.Images.SetKeyName(1, "report")
        Me.img16.Images.SetKeyName(2, "new")
        Me.img16.Images.SetKeyName(3, "refresh1")
        Me.img16.Images.SetKeyName(4, "export_old")
        Me.img16.Images.SetKeyName(5, "ipsecurity")
        Me.img16.Images.SetKeyName(6, "password")
        Me.img16.Images.SetKeyName(7, "lockout")
        Me.img16.Images.SetKeyName(8, "saasanam")
        Me.img16.Images.SetKeyName(9, "key")
        Me.img16.Images.SetKeyName(10, "printer")
        Me.img16.Images.SetKeyName(11, "print")
        Me.img16.Images.SetKeyName(12, "props")
        Me.img16.Images.SetKeyName(13, "net1")
        Me.img16.Images.SetKeyName(14, "preview_old")
        Me.img16.Images.SetKeyName(15, "event")
        Me.img16.Images.SetKeyName(16, "net")
        Me.img16.Images.SetKeyName(17, "computer")
        Me.img16.Images.SetKeyName(18, "user")
        Me.img16.Images.SetKeyName(19, "share")
        Me.img16.Images.SetKeyName(20, "share1")
        Me.img16.Images.SetKeyName(21, "users12")
        Me.img16.Images.SetKeyName(22, "close_all")
        Me.img16.Images.SetKeyName(23, "minimize_all")
        Me.img16.Images.SetKeyName(24, "service")
        Me.img16.Images.SetKeyName(25, "restore_all")
        Me.img16.Images.SetKeyName(26, "print_setup")
        Me.img16.Images.SetKeyName(27, "props1")
        Me.img16.Images.SetKeyName(28, "torch")
        Me.img16.Images.SetKeyName(29, "computererror")
        Me.img16.Images.SetKeyName(30, "stand")
        Me.img16.Images.SetKeyName(31, "domainerror")
        Me.img16.Images.SetKeyName(32, "custom")
        Me.img16.Images.SetKeyName(33, "filter_old")
        Me.img16.Images.SetKeyName(34, "filterold1")
        Me.img16.Images.SetKeyName(35, "customize")
        Me.img16.Images.SetKeyName(36, "exportplus")
        Me.img16.Images.SetKeyName(37, "printplus")
        Me.img16.Images.SetKeyName(38, "favorites")
        Me.img16.Images.SetKeyName(39, "warn")
        Me.img16.Images.SetKeyName(40, "clock")
        Me.img16.Images.SetKeyName(41, "unchecked1")
        Me.img16.Images.SetKeyName(42, "checked1")
        Me.img16.Images.SetKeyName(43, "greencomputersel")
        Me.img16.Images.SetKeyName(44, "greencomputer")
        Me.img16.Images.SetKeyName(45, "dots")
        Me.img16.Images.SetKeyName(46, "dotsexp")
        Me.img16.Images.SetKeyName(47, "branch_old")
        Me.img16.Images.SetKeyName(48, "value")
        Me.img16.Images.SetKeyName(49, "error")
        Me.img16.Images.SetKeyName(50, "cancelled")
        Me.img16.Images.SetKeyName(51, "export1")
        Me.img16.Images.SetKeyName(52, "preview1")
        Me.img16.Images.SetKeyName(53, "branch")
        Me.img16.Images.SetKeyName(54, "systeminfo")
        Me.img16.Images.SetKeyName(55, "preview3")
        Me.img16.Images.SetKeyName(56, "filter2")
        Me.img16.Images.SetKeyName(57, "email")
        Me.img16.Images.SetKeyName(58, "find")
        Me.img16.Images.SetKeyName(59, "filter1")
        Me.img16.Images.SetKeyName(60, "refresh")
        Me.img16.Images.SetKeyName(61, "filter")
        Me.img16.Images.SetKeyName(62, "export")
        Me.img16.Images.SetKeyName(63, "preview")
        Me.img16.Images.SetKeyName(64, "Forest")
        Me.img16.Images.SetKeyName(65, "checkednew")
        Me.img16.Images.SetKeyName(66, "uncheckednew")
        Me.img16.Images.SetKeyName(67, "line")
        Me.img16.Images.SetKeyName(68, "users")
        Me.img16.Images.SetKeyName(69, "File")
        Me.img16.Images.SetKeyName(70, "Folder")
        Me.img16.Images.SetKeyName(71, "Openfolder.jk")
        Me.img16.Images.SetKeyName(72, "shares")
        Me.img16.Images.SetKeyName(73, "Openfolder")
        Me.img16.Images.SetKeyName(74, "System")
        Me.img16.Images.SetKeyName(75, "RootDir")
        '
        'frmChooseComputers
        '
        Me.AcceptButton = Me.cbnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cbnCancel
        Me.ClientSize = New System.Drawing.Size(305, 290)
        Me.Controls.Add(Me.tvSel)
        Me.Controls.Add(Me.cbnOK)
        Me.Controls.Add(Me.cbnCancel)
        Me.Controls.Add(Me.tvwEnterprise)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChooseComputers"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Choose Computers"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents img16 As System.Windows.Forms.ImageList
#End Region
End Class
End Namespace
