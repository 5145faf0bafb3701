Namespace HyperVSuiteDomainScanner
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgressDialog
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
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgressDialog))
        Me.Picture1 = New System.Windows.Forms.PictureBox
        Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox
        Me.OverallProcessDescription = New System.Windows.Forms.RichTextBox
        Me.HiddenTextBox = New System.Windows.Forms.TextBox
        Me.ProgressIndicator = New System.Windows.Forms.ProgressBar
        Me.OverallDescriptionLabel = New System.Windows.Forms.Label
        Me.CurrentDescriptionLabel = New System.Windows.Forms.Label
        Me.CancelButton = New System.Windows.Forms.Button
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Image = CType(resources.GetObject("Picture1.Image"), System.Drawing.Image)
        Me.Picture1.Location = New System.Drawing.Point(4, -1)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(33, 31)
        Me.Picture1.TabIndex = 17
        Me.Picture1.TabStop = False
        '
        'txtCurrentProcessDescription
        '
        Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(41, 61)
        Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
        Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(19, 29)
        Me.txtCurrentProcessDescription.TabIndex = 16
        Me.txtCurrentProcessDescription.Text = ""
        '
        'OverallProcessDescription
        '
        Me.OverallProcessDescription.Location = New System.Drawing.Point(41, 5)
        Me.OverallProcessDescription.Name = "txtOverallProcessDescription"
        Me.OverallProcessDescription.Size = New System.Drawing.Size(207, 31)
        Me.OverallProcessDescription.TabIndex = 15
        Me.OverallProcessDescription.Text = ""
        '
        'HiddenTextBox
        '
        Me.HiddenTextBox.Location = New System.Drawing.Point(9, 123)
        Me.HiddenTextBox.Multiline = True
        Me.HiddenTextBox.Name = "txtHidden"
        Me.HiddenTextBox.Size = New System.Drawing.Size(75, 21)
        Me.HiddenTextBox.TabIndex = 14
        Me.HiddenTextBox.Visible = False
        '
        'ProgressIndicator
        '
        Me.ProgressIndicator.Location = New System.Drawing.Point(8, 77)
        Me.ProgressIndicator.Name = "pbrProgress"
        Me.ProgressIndicator.Size = New System.Drawing.Size(255, 20)
        Me.ProgressIndicator.TabIndex = 13
        '
        'OverallDescriptionLabel
        '
        Me.OverallDescriptionLabel.Location = New System.Drawing.Point(41, 1)
        Me.OverallDescriptionLabel.Name = "lblOverallProcessDescription"
        Me.OverallDescriptionLabel.Size = New System.Drawing.Size(233, 59)
        Me.OverallDescriptionLabel.TabIndex = 11
        '
        'CurrentDescriptionLabel
        '
        Me.CurrentDescriptionLabel.Location = New System.Drawing.Point(12, 59)
        Me.CurrentDescriptionLabel.Name = "lblCurrentProcessDescription"
        Me.CurrentDescriptionLabel.Size = New System.Drawing.Size(271, 20)
        Me.CurrentDescriptionLabel.TabIndex = 12
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(105, 106)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 25)
        Me.CancelButton.TabIndex = 10
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseMnemonic = False
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'frmProgressDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 142)
        Me.ControlBox = False
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.txtCurrentProcessDescription)
        Me.Controls.Add(Me.OverallProcessDescription)
        Me.Controls.Add(Me.HiddenTextBox)
        Me.Controls.Add(Me.ProgressIndicator)
        Me.Controls.Add(Me.OverallDescriptionLabel)
        Me.Controls.Add(Me.CurrentDescriptionLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgressDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "0% "
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Picture1 As System.Windows.Forms.PictureBox
    Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents OverallProcessDescription As System.Windows.Forms.RichTextBox
    Friend WithEvents HiddenTextBox As System.Windows.Forms.TextBox
    Friend WithEvents ProgressIndicator As System.Windows.Forms.ProgressBar
    Friend WithEvents OverallDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents CurrentDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents CancelButton As System.Windows.Forms.Button
#End Region 
End Class
End Namespace
