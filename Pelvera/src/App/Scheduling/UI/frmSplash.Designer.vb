Namespace App.Scheduling.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSplash
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSplash))
        Lbldbcheck = New System.Windows.Forms.Label()
        Me.SplashPictureBox = New System.Windows.Forms.PictureBox()
        Me.LogoImageList = New System.Windows.Forms.ImageList(Me.components)
        CType(Me.SplashPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Lbldbcheck
        '
        Lbldbcheck.BackColor = System.Drawing.Color.Transparent
        Lbldbcheck.Cursor = System.Windows.Forms.Cursors.Default
        Lbldbcheck.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Lbldbcheck.ForeColor = System.Drawing.SystemColors.WindowText
        Lbldbcheck.Location = New System.Drawing.Point(22, 196)
        Lbldbcheck.Name = "Lbldbcheck"
        Lbldbcheck.RightToLeft = System.Windows.Forms.RightToLeft.No
        Lbldbcheck.Size = New System.Drawing.Size(432, 18)
        Lbldbcheck.TabIndex = 4
        '
        'SplashPictureBox
        '
        Me.SplashPictureBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplashPictureBox.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.SplashPictureBox.Location = New System.Drawing.Point(0, 0)
        Me.SplashPictureBox.Name = "PictureBox1"
        Me.SplashPictureBox.Size = New System.Drawing.Size(474, 314)
        Me.SplashPictureBox.TabIndex = 5
        Me.SplashPictureBox.TabStop = False
        '
        'LogoImageList
        '
        Me.LogoImageList.ImageStream = CType(resources.GetObject("imgLogo.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.LogoImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.LogoImageList.Images.SetKeyName(0, "hyperVIcon.png")
        '
        'frmSplash
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(474, 314)
        Me.ControlBox = False
        Me.Controls.Add(Me.SplashPictureBox)
        Me.Controls.Add(Lbldbcheck)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSplash"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.SplashPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private Shared WithEvents Lbldbcheck As System.Windows.Forms.Label
    Friend WithEvents SplashPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents LogoImageList As System.Windows.Forms.ImageList
End Class
End Namespace
