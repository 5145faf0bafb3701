Namespace HyperVMonitoring

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgressDialog2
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
Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProgressDialog2))
Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox()
Me.OverallProcessDescription = New System.Windows.Forms.RichTextBox()
Me.HiddenTextBox = New System.Windows.Forms.TextBox()
Me.ProgressControl = New System.Windows.Forms.ProgressBar()
Me.OverallLabel = New System.Windows.Forms.Label()
Me.CurrentLabel = New System.Windows.Forms.Label()
Me.CancelButton = New System.Windows.Forms.Button()
Me.StatusPicture = New System.Windows.Forms.PictureBox()
CType(Me.StatusPicture, System.ComponentModel.ISupportInitialize).BeginInit()
Me.SuspendLayout()
'
'txtCurrentProcessDescription
'
Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(61, 68)
Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(19, 29)
Me.txtCurrentProcessDescription.TabIndex = 16
Me.txtCurrentProcessDescription.Text = ""
'
'OverallProcessDescription
'
Me.OverallProcessDescription.Location = New System.Drawing.Point(63, 5)
Me.OverallProcessDescription.Name = "txtOverallProcessDescription"
Me.OverallProcessDescription.Size = New System.Drawing.Size(207, 31)
Me.OverallProcessDescription.TabIndex = 15
Me.OverallProcessDescription.Text = ""
'
'HiddenTextBox
'
Me.HiddenTextBox.Location = New System.Drawing.Point(29, 125)
Me.HiddenTextBox.Multiline = True
Me.HiddenTextBox.Name = "txtHidden"
Me.HiddenTextBox.Size = New System.Drawing.Size(75, 21)
Me.HiddenTextBox.TabIndex = 14
Me.HiddenTextBox.Visible = False
'
'ProgressControl
'
Me.ProgressControl.Location = New System.Drawing.Point(28, 93)
Me.ProgressControl.Name = "pbrProgress"
Me.ProgressControl.Size = New System.Drawing.Size(255, 20)
Me.ProgressControl.TabIndex = 13
'
'OverallLabel
'
Me.OverallLabel.Location = New System.Drawing.Point(61, 4)
Me.OverallLabel.Name = "lblOverallProcessDescription"
Me.OverallLabel.Size = New System.Drawing.Size(233, 59)
Me.OverallLabel.TabIndex = 11
'
'CurrentLabel
'
Me.CurrentLabel.Location = New System.Drawing.Point(21, 68)
Me.CurrentLabel.Name = "lblCurrentProcessDescription"
Me.CurrentLabel.Size = New System.Drawing.Size(271, 20)
Me.CurrentLabel.TabIndex = 12
'
'CancelButton
'
Me.CancelButton.Location = New System.Drawing.Point(125, 120)
Me.CancelButton.Name = "cmdCancel"
Me.CancelButton.Size = New System.Drawing.Size(75, 25)
Me.CancelButton.TabIndex = 10
Me.CancelButton.Text = "Cancel"
Me.CancelButton.UseMnemonic = False
Me.CancelButton.UseVisualStyleBackColor = True
'
'StatusPicture
'
Me.StatusPicture.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
Me.StatusPicture.Location = New System.Drawing.Point(3, 3)
Me.StatusPicture.Name = "PictureBox1"
Me.StatusPicture.Size = New System.Drawing.Size(48, 48)
Me.StatusPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
Me.StatusPicture.TabIndex = 17
Me.StatusPicture.TabStop = False
'
'ProgressDialog2
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.ClientSize = New System.Drawing.Size(304, 152)
Me.ControlBox = False
Me.Controls.Add(Me.StatusPicture)
Me.Controls.Add(Me.txtCurrentProcessDescription)
Me.Controls.Add(Me.OverallProcessDescription)
Me.Controls.Add(Me.HiddenTextBox)
Me.Controls.Add(Me.ProgressControl)
Me.Controls.Add(Me.OverallLabel)
Me.Controls.Add(Me.CurrentLabel)
Me.Controls.Add(Me.CancelButton)
Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
Me.MaximizeBox = False
Me.MinimizeBox = False
Me.Name = "frmProgressDialog"
Me.ShowInTaskbar = False
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
Me.Text = "0%"
CType(Me.StatusPicture, System.ComponentModel.ISupportInitialize).EndInit()
Me.ResumeLayout(False)
Me.PerformLayout()

End Sub
      Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
      Friend WithEvents OverallProcessDescription As System.Windows.Forms.RichTextBox
      Friend WithEvents HiddenTextBox As System.Windows.Forms.TextBox
      Friend WithEvents ProgressControl As System.Windows.Forms.ProgressBar
      Friend WithEvents OverallLabel As System.Windows.Forms.Label
      Friend WithEvents CurrentLabel As System.Windows.Forms.Label
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents StatusPicture As System.Windows.Forms.PictureBox
End Class
End Namespace
