Namespace CleanupViews
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CleanupProcessView
    Inherits Global.Pelvera.Windows.Application.UI.FormView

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
        Me.ProcessLabel = New System.Windows.Forms.Label()
        Me.ProcessProgress = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'ProcessLabel
        '
        Me.ProcessLabel.Location = New System.Drawing.Point(3, 9)
        Me.ProcessLabel.Name = "CleanupProcessLabel"
        Me.ProcessLabel.Size = New System.Drawing.Size(576, 29)
        Me.ProcessLabel.TabIndex = 0
        Me.ProcessLabel.Text = "Click 'Finish' button to proceed with the cleanup process or click 'Cancel' butto" & _
            "n to terminate the uninstall wizard."
        '
        'ProcessProgress
        '
        Me.ProcessProgress.Location = New System.Drawing.Point(6, 41)
        Me.ProcessProgress.MarqueeAnimationSpeed = 30
        Me.ProcessProgress.Name = "CleanupProgress"
        Me.ProcessProgress.Size = New System.Drawing.Size(571, 19)
        Me.ProcessProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProcessProgress.TabIndex = 1
        Me.ProcessProgress.Visible = False
        '
        'CleanupProcessView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ProcessProgress)
        Me.Controls.Add(Me.ProcessLabel)
        Me.Description = "Cleaning up the information based on your selection"
        Me.Name = "CleanupProcessView"
        Me.Size = New System.Drawing.Size(582, 247)
        Me.Title = "Cleanup Process"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ProcessLabel As System.Windows.Forms.Label
    Friend WithEvents ProcessProgress As System.Windows.Forms.ProgressBar
End Class
End Namespace
