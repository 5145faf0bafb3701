Namespace DirectorySearch
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EmailSettingsDialog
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SMTPServerLabel = New System.Windows.Forms.Label
        Me.SMTPServerTextBox = New System.Windows.Forms.TextBox
        Me.FromLabel = New System.Windows.Forms.Label
        Me.FromTextBox = New System.Windows.Forms.TextBox
        Me.ToLabel = New System.Windows.Forms.Label
        Me.ToTextBox = New System.Windows.Forms.TextBox
        Me.SubjectLabel = New System.Windows.Forms.Label
        Me.SubjectTextBox = New System.Windows.Forms.TextBox
        Me.BodyLabel = New System.Windows.Forms.Label
        Me.BodyTextBox = New System.Windows.Forms.TextBox
        Me.FormatLabel = New System.Windows.Forms.Label
        Me.FormatComboBox = New System.Windows.Forms.ComboBox
        Me.ZipCheckBox = New System.Windows.Forms.CheckBox
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'SMTPServerLabel
        '
        Me.SMTPServerLabel.AutoSize = True
        Me.SMTPServerLabel.Location = New System.Drawing.Point(12, 15)
        Me.SMTPServerLabel.Name = "SMTPServerLabel"
        Me.SMTPServerLabel.Text = "SMTP server:"
        '
        'SMTPServerTextBox
        '
        Me.SMTPServerTextBox.Location = New System.Drawing.Point(140, 12)
        Me.SMTPServerTextBox.Name = "SMTPServerTextBox"
        Me.SMTPServerTextBox.Size = New System.Drawing.Size(300, 20)
        '
        'FromLabel
        '
        Me.FromLabel.AutoSize = True
        Me.FromLabel.Location = New System.Drawing.Point(12, 43)
        Me.FromLabel.Name = "FromLabel"
        Me.FromLabel.Text = "From:"
        '
        'FromTextBox
        '
        Me.FromTextBox.Location = New System.Drawing.Point(140, 40)
        Me.FromTextBox.Name = "FromTextBox"
        Me.FromTextBox.Size = New System.Drawing.Size(300, 20)
        '
        'ToLabel
        '
        Me.ToLabel.AutoSize = True
        Me.ToLabel.Location = New System.Drawing.Point(12, 71)
        Me.ToLabel.Name = "ToLabel"
        Me.ToLabel.Text = "To (separate with ;):"
        '
        'ToTextBox
        '
        Me.ToTextBox.Location = New System.Drawing.Point(140, 68)
        Me.ToTextBox.Name = "ToTextBox"
        Me.ToTextBox.Size = New System.Drawing.Size(300, 20)
        '
        'SubjectLabel
        '
        Me.SubjectLabel.AutoSize = True
        Me.SubjectLabel.Location = New System.Drawing.Point(12, 99)
        Me.SubjectLabel.Name = "SubjectLabel"
        Me.SubjectLabel.Text = "Subject:"
        '
        'SubjectTextBox
        '
        Me.SubjectTextBox.Location = New System.Drawing.Point(140, 96)
        Me.SubjectTextBox.Name = "SubjectTextBox"
        Me.SubjectTextBox.Size = New System.Drawing.Size(300, 20)
        '
        'BodyLabel
        '
        Me.BodyLabel.AutoSize = True
        Me.BodyLabel.Location = New System.Drawing.Point(12, 127)
        Me.BodyLabel.Name = "BodyLabel"
        Me.BodyLabel.Text = "Message:"
        '
        'BodyTextBox
        '
        Me.BodyTextBox.Location = New System.Drawing.Point(140, 124)
        Me.BodyTextBox.Multiline = True
        Me.BodyTextBox.Name = "BodyTextBox"
        Me.BodyTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.BodyTextBox.Size = New System.Drawing.Size(300, 100)
        '
        'FormatLabel
        '
        Me.FormatLabel.AutoSize = True
        Me.FormatLabel.Location = New System.Drawing.Point(12, 237)
        Me.FormatLabel.Name = "FormatLabel"
        Me.FormatLabel.Text = "Attachment format:"
        '
        'FormatComboBox
        '
        Me.FormatComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FormatComboBox.Items.AddRange(New Object() {"HTML", "CSV", "XLSX"})
        Me.FormatComboBox.Location = New System.Drawing.Point(140, 234)
        Me.FormatComboBox.Name = "FormatComboBox"
        Me.FormatComboBox.Size = New System.Drawing.Size(100, 21)
        '
        'ZipCheckBox
        '
        Me.ZipCheckBox.AutoSize = True
        Me.ZipCheckBox.Location = New System.Drawing.Point(260, 236)
        Me.ZipCheckBox.Name = "ZipCheckBox"
        Me.ZipCheckBox.Text = "Send as a zip file"
        '
        'OK_Button
        '
        Me.OK_Button.Location = New System.Drawing.Point(284, 274)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.Text = "Send"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(365, 274)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.Text = "Cancel"
        '
        'EmailSettingsDialog
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(454, 309)
        Me.Controls.Add(Me.SMTPServerLabel)
        Me.Controls.Add(Me.SMTPServerTextBox)
        Me.Controls.Add(Me.FromLabel)
        Me.Controls.Add(Me.FromTextBox)
        Me.Controls.Add(Me.ToLabel)
        Me.Controls.Add(Me.ToTextBox)
        Me.Controls.Add(Me.SubjectLabel)
        Me.Controls.Add(Me.SubjectTextBox)
        Me.Controls.Add(Me.BodyLabel)
        Me.Controls.Add(Me.BodyTextBox)
        Me.Controls.Add(Me.FormatLabel)
        Me.Controls.Add(Me.FormatComboBox)
        Me.Controls.Add(Me.ZipCheckBox)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EmailSettingsDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "E-mail Report"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SMTPServerLabel As System.Windows.Forms.Label
    Friend WithEvents SMTPServerTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FromLabel As System.Windows.Forms.Label
    Friend WithEvents FromTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ToLabel As System.Windows.Forms.Label
    Friend WithEvents ToTextBox As System.Windows.Forms.TextBox
    Friend WithEvents SubjectLabel As System.Windows.Forms.Label
    Friend WithEvents SubjectTextBox As System.Windows.Forms.TextBox
    Friend WithEvents BodyLabel As System.Windows.Forms.Label
    Friend WithEvents BodyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FormatLabel As System.Windows.Forms.Label
    Friend WithEvents FormatComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ZipCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
End Namespace
