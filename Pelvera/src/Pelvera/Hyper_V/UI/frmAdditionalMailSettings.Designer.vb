Namespace Pelvera.Hyper_V.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdditionalMailSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAdditionalMailSettings))
        Me.ButtonLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.ConfirmButton = New System.Windows.Forms.Button()
        Me.CancelActionButton = New System.Windows.Forms.Button()
        Me.BottomSeparator = New System.Windows.Forms.TableLayoutPanel()
        Me.SmtpServerLabel = New System.Windows.Forms.Label()
        Me.FromLabel = New System.Windows.Forms.Label()
        Me.ToLabel = New System.Windows.Forms.Label()
        Me.MailBodyBox = New System.Windows.Forms.RichTextBox()
        Me.SubjectLabel = New System.Windows.Forms.Label()
        Me.SmtpServerBox = New System.Windows.Forms.TextBox()
        Me.FromBox = New System.Windows.Forms.TextBox()
        Me.ToBox = New System.Windows.Forms.TextBox()
        Me.SubjectBox = New System.Windows.Forms.TextBox()
        Me.HeaderPanel = New System.Windows.Forms.Panel()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.HeaderSeparatorLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.Infotip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ButtonLayout.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonLayout
        '
        Me.ButtonLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonLayout.ColumnCount = 2
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.Controls.Add(Me.ConfirmButton, 0, 0)
        Me.ButtonLayout.Controls.Add(Me.CancelActionButton, 1, 0)
        Me.ButtonLayout.Location = New System.Drawing.Point(216, 363)
        Me.ButtonLayout.Name = "TableLayoutPanel1"
        Me.ButtonLayout.RowCount = 1
        Me.ButtonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.ButtonLayout.Size = New System.Drawing.Size(146, 29)
        Me.ButtonLayout.TabIndex = 0
        '
        'ConfirmButton
        '
        Me.ConfirmButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ConfirmButton.Location = New System.Drawing.Point(3, 3)
        Me.ConfirmButton.Name = "OK_Button"
        Me.ConfirmButton.Size = New System.Drawing.Size(67, 23)
        Me.ConfirmButton.TabIndex = 0
        Me.ConfirmButton.Text = "OK"
        '
        'CancelActionButton
        '
        Me.CancelActionButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelActionButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelActionButton.Location = New System.Drawing.Point(76, 3)
        Me.CancelActionButton.Name = "Cancel_Button"
        Me.CancelActionButton.Size = New System.Drawing.Size(67, 23)
        Me.CancelActionButton.TabIndex = 1
        Me.CancelActionButton.Text = "Cancel"
        '
        'BottomSeparator
        '
        Me.BottomSeparator.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.BottomSeparator.ColumnCount = 1
        Me.BottomSeparator.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.BottomSeparator.Location = New System.Drawing.Point(0, 359)
        Me.BottomSeparator.Name = "TableLayoutPanel2"
        Me.BottomSeparator.RowCount = 1
        Me.BottomSeparator.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.BottomSeparator.Size = New System.Drawing.Size(370, 3)
        Me.BottomSeparator.TabIndex = 1
        '
        'SmtpServerLabel
        '
        Me.SmtpServerLabel.AutoSize = True
        Me.SmtpServerLabel.Location = New System.Drawing.Point(12, 63)
        Me.SmtpServerLabel.Name = "Label1"
        Me.SmtpServerLabel.Size = New System.Drawing.Size(74, 13)
        Me.SmtpServerLabel.TabIndex = 2
        Me.SmtpServerLabel.Text = "S&MTP Server:"
        '
        'FromLabel
        '
        Me.FromLabel.AutoSize = True
        Me.FromLabel.Location = New System.Drawing.Point(53, 95)
        Me.FromLabel.Name = "Label2"
        Me.FromLabel.Size = New System.Drawing.Size(33, 13)
        Me.FromLabel.TabIndex = 3
        Me.FromLabel.Text = "&From:"
        '
        'ToLabel
        '
        Me.ToLabel.AutoSize = True
        Me.ToLabel.Location = New System.Drawing.Point(61, 125)
        Me.ToLabel.Name = "Label3"
        Me.ToLabel.Size = New System.Drawing.Size(23, 13)
        Me.ToLabel.TabIndex = 4
        Me.ToLabel.Text = "&To:"
        '
        'MailBodyBox
        '
        Me.MailBodyBox.Location = New System.Drawing.Point(15, 192)
        Me.MailBodyBox.Name = "rchmailbody"
        Me.MailBodyBox.Size = New System.Drawing.Size(339, 161)
        Me.MailBodyBox.TabIndex = 5
        Me.MailBodyBox.Text = "Please find the attached report generated by Hyper-V Management Suite."
        '
        'SubjectLabel
        '
        Me.SubjectLabel.AutoSize = True
        Me.SubjectLabel.Location = New System.Drawing.Point(51, 155)
        Me.SubjectLabel.Name = "Label4"
        Me.SubjectLabel.Size = New System.Drawing.Size(46, 13)
        Me.SubjectLabel.TabIndex = 6
        Me.SubjectLabel.Text = "S&ubject:"
        '
        'SmtpServerBox
        '
        Me.SmtpServerBox.Location = New System.Drawing.Point(103, 60)
        Me.SmtpServerBox.Name = "txtSmtpServer"
        Me.SmtpServerBox.Size = New System.Drawing.Size(251, 20)
        Me.SmtpServerBox.TabIndex = 7
        '
        'FromBox
        '
        Me.FromBox.Location = New System.Drawing.Point(103, 92)
        Me.FromBox.Name = "txtfromaddress"
        Me.FromBox.Size = New System.Drawing.Size(251, 20)
        Me.FromBox.TabIndex = 8
        '
        'ToBox
        '
        Me.ToBox.BackColor = System.Drawing.Color.White
        Me.ToBox.Location = New System.Drawing.Point(103, 125)
        Me.ToBox.Name = "txtToaddress"
        Me.ToBox.Size = New System.Drawing.Size(251, 20)
        Me.ToBox.TabIndex = 9
        '
        'SubjectBox
        '
        Me.SubjectBox.Location = New System.Drawing.Point(103, 155)
        Me.SubjectBox.Name = "txtmailsubject"
        Me.SubjectBox.Size = New System.Drawing.Size(251, 20)
        Me.SubjectBox.TabIndex = 10
        Me.SubjectBox.Text = "Report generated by Hyper-V Management Suite"
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackColor = System.Drawing.Color.White
        Me.HeaderPanel.Controls.Add(Me.InfoLabel)
        Me.HeaderPanel.Controls.Add(Me.LogoPictureBox)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "Panel1"
        Me.HeaderPanel.Size = New System.Drawing.Size(366, 50)
        Me.HeaderPanel.TabIndex = 11
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(64, 9)
        Me.InfoLabel.Name = "Label5"
        Me.InfoLabel.Size = New System.Drawing.Size(263, 29)
        Me.InfoLabel.TabIndex = 1
        Me.InfoLabel.Text = "You can customize the SMTP Server, From and To address, Subject and body of the e-" & _
            "mail message."
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Dock = System.Windows.Forms.DockStyle.Left
        Me.LogoPictureBox.ErrorImage = Nothing
        Me.LogoPictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.LogoPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.LogoPictureBox.Name = "PictureBox1"
        Me.LogoPictureBox.Size = New System.Drawing.Size(49, 50)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.LogoPictureBox.TabIndex = 0
        Me.LogoPictureBox.TabStop = False
        '
        'HeaderSeparatorLayout
        '
        Me.HeaderSeparatorLayout.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.OutsetPartial
        Me.HeaderSeparatorLayout.ColumnCount = 1
        Me.HeaderSeparatorLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderSeparatorLayout.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderSeparatorLayout.Location = New System.Drawing.Point(0, 50)
        Me.HeaderSeparatorLayout.Name = "TableLayoutPanel3"
        Me.HeaderSeparatorLayout.RowCount = 1
        Me.HeaderSeparatorLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.HeaderSeparatorLayout.Size = New System.Drawing.Size(366, 5)
        Me.HeaderSeparatorLayout.TabIndex = 12
        '
        'Infotip
        '
        Me.Infotip.IsBalloon = True
        Me.Infotip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'frmAdditionalMailSettings
        '
        Me.AcceptButton = Me.ConfirmButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelActionButton
        Me.ClientSize = New System.Drawing.Size(366, 394)
        Me.Controls.Add(Me.HeaderSeparatorLayout)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.SubjectBox)
        Me.Controls.Add(Me.ToBox)
        Me.Controls.Add(Me.FromBox)
        Me.Controls.Add(Me.SmtpServerBox)
        Me.Controls.Add(Me.SubjectLabel)
        Me.Controls.Add(Me.MailBodyBox)
        Me.Controls.Add(Me.ToLabel)
        Me.Controls.Add(Me.FromLabel)
        Me.Controls.Add(Me.SmtpServerLabel)
        Me.Controls.Add(Me.BottomSeparator)
        Me.Controls.Add(Me.ButtonLayout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAdditionalMailSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Additional E-mail Settings"
        Me.ButtonLayout.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ConfirmButton As System.Windows.Forms.Button
    Friend WithEvents CancelActionButton As System.Windows.Forms.Button
    Friend WithEvents BottomSeparator As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SmtpServerLabel As System.Windows.Forms.Label
    Friend WithEvents FromLabel As System.Windows.Forms.Label
    Friend WithEvents ToLabel As System.Windows.Forms.Label
    Friend WithEvents MailBodyBox As System.Windows.Forms.RichTextBox
    Friend WithEvents SubjectLabel As System.Windows.Forms.Label
    Friend WithEvents SmtpServerBox As System.Windows.Forms.TextBox
    Friend WithEvents FromBox As System.Windows.Forms.TextBox
    Friend WithEvents ToBox As System.Windows.Forms.TextBox
    Friend WithEvents SubjectBox As System.Windows.Forms.TextBox
    Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents HeaderSeparatorLayout As System.Windows.Forms.TableLayoutPanel
    Public WithEvents Infotip As System.Windows.Forms.ToolTip
End Class
End Namespace
