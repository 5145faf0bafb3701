Imports Microsoft.VisualBasic
Imports System
Namespace Pelvera.Hyper_V.UI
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
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgressDialog))
        Me.ProcessWorker = New System.ComponentModel.BackgroundWorker
        Me.CurrentProcessDescriptionLabel = New System.Windows.Forms.Label
        Me.OverallProcessDescriptionLabel = New System.Windows.Forms.Label
        Me.ProgressIndicator = New System.Windows.Forms.ProgressBar
        Me.HiddenTextBox = New System.Windows.Forms.TextBox
        Me.OverallProcessDescriptionBox = New System.Windows.Forms.RichTextBox
        Me.txtCurrentProcessDescription = New System.Windows.Forms.RichTextBox
        Me.Picture1 = New System.Windows.Forms.PictureBox
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CurrentProcessDescriptionLabel
        '
        Me.CurrentProcessDescriptionLabel.Location = New System.Drawing.Point(12, 47)
        Me.CurrentProcessDescriptionLabel.Name = "lblCurrentProcessDescription"
        Me.CurrentProcessDescriptionLabel.Size = New System.Drawing.Size(261, 20)
        Me.CurrentProcessDescriptionLabel.TabIndex = 12
        '
        'OverallProcessDescriptionLabel
        '
        Me.OverallProcessDescriptionLabel.Location = New System.Drawing.Point(40, 1)
        Me.OverallProcessDescriptionLabel.Name = "lblOverallProcessDescription"
        Me.OverallProcessDescriptionLabel.Size = New System.Drawing.Size(233, 35)
        Me.OverallProcessDescriptionLabel.TabIndex = 11
        '
        'ProgressIndicator
        '
        Me.ProgressIndicator.Location = New System.Drawing.Point(7, 70)
        Me.ProgressIndicator.Name = "pbrProgress"
        Me.ProgressIndicator.Size = New System.Drawing.Size(255, 20)
        Me.ProgressIndicator.TabIndex = 13
        '
        'HiddenTextBox
        '
        Me.HiddenTextBox.Location = New System.Drawing.Point(7, 115)
        Me.HiddenTextBox.Multiline = True
        Me.HiddenTextBox.Name = "txtHidden"
        Me.HiddenTextBox.Size = New System.Drawing.Size(75, 21)
        Me.HiddenTextBox.TabIndex = 15
        Me.HiddenTextBox.Visible = False
        '
        'OverallProcessDescriptionBox
        '
        Me.OverallProcessDescriptionBox.Location = New System.Drawing.Point(40, 5)
        Me.OverallProcessDescriptionBox.Name = "txtOverallProcessDescription"
        Me.OverallProcessDescriptionBox.Size = New System.Drawing.Size(207, 31)
        Me.OverallProcessDescriptionBox.TabIndex = 5
        Me.OverallProcessDescriptionBox.Text = ""
        '
        'txtCurrentProcessDescription
        '
        Me.txtCurrentProcessDescription.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCurrentProcessDescription.Location = New System.Drawing.Point(40, 56)
        Me.txtCurrentProcessDescription.Name = "txtCurrentProcessDescription"
        Me.txtCurrentProcessDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.txtCurrentProcessDescription.Size = New System.Drawing.Size(19, 29)
        Me.txtCurrentProcessDescription.TabIndex = 16
        Me.txtCurrentProcessDescription.Text = ""
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Image = CType(resources.GetObject("Picture1.Image"), System.Drawing.Image)
        Me.Picture1.Location = New System.Drawing.Point(1, 5)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(33, 31)
        Me.Picture1.TabIndex = 20
        Me.Picture1.TabStop = False
        '
        'frmProgressDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(274, 107)
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.txtCurrentProcessDescription)
        Me.Controls.Add(Me.OverallProcessDescriptionBox)
        Me.Controls.Add(Me.HiddenTextBox)
        Me.Controls.Add(Me.ProgressIndicator)
        Me.Controls.Add(Me.OverallProcessDescriptionLabel)
        Me.Controls.Add(Me.CurrentProcessDescriptionLabel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgressDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Collecting Servers"
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

    Friend WithEvents CurrentProcessDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents OverallProcessDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents ProgressIndicator As System.Windows.Forms.ProgressBar
    Friend WithEvents HiddenTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OverallProcessDescriptionBox As System.Windows.Forms.RichTextBox
    Public WithEvents txtCurrentProcessDescription As System.Windows.Forms.RichTextBox
    Public WithEvents Picture1 As System.Windows.Forms.PictureBox
    Friend WithEvents ProcessWorker As System.ComponentModel.BackgroundWorker
End Class
End Namespace
