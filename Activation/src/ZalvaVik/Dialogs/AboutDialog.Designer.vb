Namespace ZalvaVik.Dialogs
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.LicenseInfoText = New System.Windows.Forms.TextBox
        Me.LicenseAgreementButton = New System.Windows.Forms.Button
        Me.CopyRightLabel = New System.Windows.Forms.Label
        Me.HeaderGroupBox = New System.Windows.Forms.GroupBox
        Me.BannerLabel = New System.Windows.Forms.Label
        Me.RegisterButton = New System.Windows.Forms.Button
        Me.CloseButton = New System.Windows.Forms.Button
        Me.ActionPanel = New System.Windows.Forms.Panel
        Me.SeparatorGroupBox = New System.Windows.Forms.GroupBox
        Me.UpgradeButton = New System.Windows.Forms.Button
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox
        Me.LicenseInfoBox = New System.Windows.Forms.RichTextBox
        Me.ProgramFolderLabel = New System.Windows.Forms.Label
        Me.ApplicationDataLabel = New System.Windows.Forms.Label
        Me.ProgramFilesBox = New System.Windows.Forms.TextBox
        Me.ProgramDataBox = New System.Windows.Forms.TextBox
        Me.ChangeAppDataButton = New System.Windows.Forms.Button
        Me.AppDataFolderDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.AppDataToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ActionPanel.SuspendLayout()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LicenseInfoText
        '
        Me.LicenseInfoText.Location = New System.Drawing.Point(75, 130)
        Me.LicenseInfoText.Multiline = True
        Me.LicenseInfoText.Name = "txtLicenseInfo1"
        Me.LicenseInfoText.ReadOnly = True
        Me.LicenseInfoText.Size = New System.Drawing.Size(387, 113)
        Me.LicenseInfoText.TabIndex = 8
        Me.LicenseInfoText.TabStop = False
        '
        'LicenseAgreementButton
        '
        Me.LicenseAgreementButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.LicenseAgreementButton.Location = New System.Drawing.Point(322, 248)
        Me.LicenseAgreementButton.Name = "cmdLicenseAgreement"
        Me.LicenseAgreementButton.Size = New System.Drawing.Size(140, 23)
        Me.LicenseAgreementButton.TabIndex = 10
        Me.LicenseAgreementButton.Text = "&License Agreement..."
        '
        'CopyRightLabel
        '
        Me.CopyRightLabel.Location = New System.Drawing.Point(73, 96)
        Me.CopyRightLabel.Name = "lblCopyRight"
        Me.CopyRightLabel.Size = New System.Drawing.Size(397, 29)
        Me.CopyRightLabel.TabIndex = 7
        '
        'HeaderGroupBox
        '
        Me.HeaderGroupBox.Location = New System.Drawing.Point(-3, 46)
        Me.HeaderGroupBox.Name = "GroupBox1"
        Me.HeaderGroupBox.Size = New System.Drawing.Size(476, 3)
        Me.HeaderGroupBox.TabIndex = 2
        Me.HeaderGroupBox.TabStop = False
        Me.HeaderGroupBox.Text = "GroupBox1"
        '
        'BannerLabel
        '
        Me.BannerLabel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BannerLabel.Location = New System.Drawing.Point(1, 2)
        Me.BannerLabel.Name = "lblProductBanner"
        Me.BannerLabel.Size = New System.Drawing.Size(447, 44)
        Me.BannerLabel.TabIndex = 0
        '
        'RegisterButton
        '
        Me.RegisterButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.RegisterButton.Location = New System.Drawing.Point(84, 8)
        Me.RegisterButton.Name = "cmdRegister"
        Me.RegisterButton.Size = New System.Drawing.Size(75, 23)
        Me.RegisterButton.TabIndex = 2
        Me.RegisterButton.Tag = "http://www.vendor.example"
        Me.RegisterButton.Text = "&Activate..."
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CloseButton.Location = New System.Drawing.Point(389, 8)
        Me.CloseButton.Name = "cmdClose"
        Me.CloseButton.Size = New System.Drawing.Size(75, 23)
        Me.CloseButton.TabIndex = 3
        Me.CloseButton.Text = "&Close"
        '
        'ActionPanel
        '
        Me.ActionPanel.Controls.Add(Me.RegisterButton)
        Me.ActionPanel.Controls.Add(Me.CloseButton)
        Me.ActionPanel.Controls.Add(Me.SeparatorGroupBox)
        Me.ActionPanel.Controls.Add(Me.UpgradeButton)
        Me.ActionPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ActionPanel.Location = New System.Drawing.Point(0, 274)
        Me.ActionPanel.Name = "ActionPanel"
        Me.ActionPanel.Size = New System.Drawing.Size(470, 36)
        Me.ActionPanel.TabIndex = 0
        '
        'SeparatorGroupBox
        '
        Me.SeparatorGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.SeparatorGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.SeparatorGroupBox.Name = "Sep2"
        Me.SeparatorGroupBox.Size = New System.Drawing.Size(470, 3)
        Me.SeparatorGroupBox.TabIndex = 0
        Me.SeparatorGroupBox.TabStop = False
        Me.SeparatorGroupBox.Text = "GroupBox1"
        '
        'UpgradeButton
        '
        Me.UpgradeButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UpgradeButton.Location = New System.Drawing.Point(5, 8)
        Me.UpgradeButton.Name = "cmdUpgrade"
        Me.UpgradeButton.Size = New System.Drawing.Size(75, 23)
        Me.UpgradeButton.TabIndex = 1
        Me.UpgradeButton.Tag = "http://www.vendor.example"
        Me.UpgradeButton.Text = "&Upgrade..."
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.LogoPictureBox.Location = New System.Drawing.Point(5, 96)
        Me.LogoPictureBox.Name = "PictureBox1"
        Me.LogoPictureBox.Size = New System.Drawing.Size(62, 61)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LogoPictureBox.TabIndex = 17
        Me.LogoPictureBox.TabStop = False
        '
        'LicenseInfoBox
        '
        Me.LicenseInfoBox.BackColor = System.Drawing.SystemColors.Control
        Me.LicenseInfoBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.LicenseInfoBox.Location = New System.Drawing.Point(79, 133)
        Me.LicenseInfoBox.Name = "txtLicenseInfo"
        Me.LicenseInfoBox.ReadOnly = True
        Me.LicenseInfoBox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.LicenseInfoBox.Size = New System.Drawing.Size(379, 106)
        Me.LicenseInfoBox.TabIndex = 9
        Me.LicenseInfoBox.Text = ""
        '
        'ProgramFolderLabel
        '
        Me.ProgramFolderLabel.AutoSize = True
        Me.ProgramFolderLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProgramFolderLabel.Location = New System.Drawing.Point(2, 53)
        Me.ProgramFolderLabel.Name = "Label1"
        Me.ProgramFolderLabel.Size = New System.Drawing.Size(97, 13)
        Me.ProgramFolderLabel.TabIndex = 3
        Me.ProgramFolderLabel.Text = "Program Folder:"
        '
        'ApplicationDataLabel
        '
        Me.ApplicationDataLabel.AutoSize = True
        Me.ApplicationDataLabel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ApplicationDataLabel.Location = New System.Drawing.Point(2, 75)
        Me.ApplicationDataLabel.Name = "Label2"
        Me.ApplicationDataLabel.Size = New System.Drawing.Size(103, 13)
        Me.ApplicationDataLabel.TabIndex = 5
        Me.ApplicationDataLabel.Text = "Application Data:"
        '
        'ProgramFilesBox
        '
        Me.ProgramFilesBox.BackColor = System.Drawing.SystemColors.Control
        Me.ProgramFilesBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ProgramFilesBox.Location = New System.Drawing.Point(111, 52)
        Me.ProgramFilesBox.Name = "ProgramFilesBox"
        Me.ProgramFilesBox.ReadOnly = True
        Me.ProgramFilesBox.Size = New System.Drawing.Size(351, 14)
        Me.ProgramFilesBox.TabIndex = 4
        '
        'ProgramDataBox
        '
        Me.ProgramDataBox.BackColor = System.Drawing.SystemColors.Control
        Me.ProgramDataBox.Location = New System.Drawing.Point(111, 72)
        Me.ProgramDataBox.Name = "ProgramDataTextBox"
        Me.ProgramDataBox.ReadOnly = True
        Me.ProgramDataBox.Size = New System.Drawing.Size(272, 21)
        Me.ProgramDataBox.TabIndex = 6
        '
        'ChangeAppDataButton
        '
        Me.ChangeAppDataButton.Location = New System.Drawing.Point(389, 70)
        Me.ChangeAppDataButton.Name = "cmdChangeAppDataFolder"
        Me.ChangeAppDataButton.Size = New System.Drawing.Size(73, 23)
        Me.ChangeAppDataButton.TabIndex = 7
        Me.ChangeAppDataButton.Text = "C&hange..."
        Me.ChangeAppDataButton.UseVisualStyleBackColor = True
        '
        'AppDataToolTip
        '
        Me.AppDataToolTip.IsBalloon = True
        '
        'AboutDialog
        '
        Me.AcceptButton = Me.CloseButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(470, 310)
        Me.Controls.Add(Me.ChangeAppDataButton)
        Me.Controls.Add(Me.ProgramDataBox)
        Me.Controls.Add(Me.ProgramFilesBox)
        Me.Controls.Add(Me.ApplicationDataLabel)
        Me.Controls.Add(Me.ProgramFolderLabel)
        Me.Controls.Add(Me.LicenseInfoBox)
        Me.Controls.Add(Me.LicenseInfoText)
        Me.Controls.Add(Me.LicenseAgreementButton)
        Me.Controls.Add(Me.CopyRightLabel)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.Controls.Add(Me.HeaderGroupBox)
        Me.Controls.Add(Me.BannerLabel)
        Me.Controls.Add(Me.ActionPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "AboutDialog"
        Me.ActionPanel.ResumeLayout(False)
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LicenseInfoText As System.Windows.Forms.TextBox
    Friend WithEvents LicenseAgreementButton As System.Windows.Forms.Button
    Friend WithEvents CopyRightLabel As System.Windows.Forms.Label
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents BannerLabel As System.Windows.Forms.Label
    Friend WithEvents RegisterButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents ActionPanel As System.Windows.Forms.Panel
    Friend WithEvents SeparatorGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents UpgradeButton As System.Windows.Forms.Button
    Friend WithEvents LicenseInfoBox As System.Windows.Forms.RichTextBox
    Friend WithEvents ProgramFolderLabel As System.Windows.Forms.Label
    Friend WithEvents ApplicationDataLabel As System.Windows.Forms.Label
    Friend WithEvents ProgramFilesBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgramDataBox As System.Windows.Forms.TextBox
    Friend WithEvents ChangeAppDataButton As System.Windows.Forms.Button
    Friend WithEvents AppDataFolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents AppDataToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
