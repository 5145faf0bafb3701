Namespace Dialogs
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class SettingsCopierConfirmationDialog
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
            Me.lblDescription = New System.Windows.Forms.Label()
            Me.optCopy = New System.Windows.Forms.RadioButton()
            Me.optMove = New System.Windows.Forms.RadioButton()
            Me.OK_Button = New System.Windows.Forms.Button()
            Me.Cancel_Button = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'lblDescription
            '
            Me.lblDescription.AutoSize = True
            Me.lblDescription.Location = New System.Drawing.Point(12, 12)
            Me.lblDescription.Name = "lblDescription"
            Me.lblDescription.Size = New System.Drawing.Size(205, 13)
            Me.lblDescription.TabIndex = 0
            Me.lblDescription.Text = "The application data folder has changed."
            '
            'optCopy
            '
            Me.optCopy.AutoSize = True
            Me.optCopy.Checked = True
            Me.optCopy.Location = New System.Drawing.Point(24, 36)
            Me.optCopy.Name = "optCopy"
            Me.optCopy.Size = New System.Drawing.Size(199, 17)
            Me.optCopy.TabIndex = 1
            Me.optCopy.TabStop = True
            Me.optCopy.Text = "Copy the settings to the new folder"
            Me.optCopy.UseVisualStyleBackColor = True
            '
            'optMove
            '
            Me.optMove.AutoSize = True
            Me.optMove.Location = New System.Drawing.Point(24, 59)
            Me.optMove.Name = "optMove"
            Me.optMove.Size = New System.Drawing.Size(200, 17)
            Me.optMove.TabIndex = 2
            Me.optMove.Text = "Move the settings to the new folder"
            Me.optMove.UseVisualStyleBackColor = True
            '
            'OK_Button
            '
            Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.OK_Button.Location = New System.Drawing.Point(152, 92)
            Me.OK_Button.Name = "OK_Button"
            Me.OK_Button.Size = New System.Drawing.Size(75, 23)
            Me.OK_Button.TabIndex = 3
            Me.OK_Button.Text = "&OK"
            Me.OK_Button.UseVisualStyleBackColor = True
            '
            'Cancel_Button
            '
            Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Cancel_Button.Location = New System.Drawing.Point(233, 92)
            Me.Cancel_Button.Name = "Cancel_Button"
            Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
            Me.Cancel_Button.TabIndex = 4
            Me.Cancel_Button.Text = "&Cancel"
            Me.Cancel_Button.UseVisualStyleBackColor = True
            '
            'SettingsCopierConfirmationDialog
            '
            Me.AcceptButton = Me.OK_Button
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.CancelButton = Me.Cancel_Button
            Me.ClientSize = New System.Drawing.Size(320, 127)
            Me.Controls.Add(Me.Cancel_Button)
            Me.Controls.Add(Me.OK_Button)
            Me.Controls.Add(Me.optMove)
            Me.Controls.Add(Me.optCopy)
            Me.Controls.Add(Me.lblDescription)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "SettingsCopierConfirmationDialog"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Hyper-V Management Suite"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents lblDescription As System.Windows.Forms.Label
        Friend WithEvents optCopy As System.Windows.Forms.RadioButton
        Friend WithEvents optMove As System.Windows.Forms.RadioButton
        Friend WithEvents OK_Button As System.Windows.Forms.Button
        Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    End Class
End Namespace
