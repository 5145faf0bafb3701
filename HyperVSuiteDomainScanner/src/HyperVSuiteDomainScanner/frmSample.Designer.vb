Namespace HyperVSuiteDomainScanner
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSample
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSample))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.imgComputerList = New System.Windows.Forms.PictureBox
        Me.imgIPAddressList = New System.Windows.Forms.PictureBox
        Me.lblText = New System.Windows.Forms.Label
        Me._imgDomainList = New System.Windows.Forms.PictureBox
        CType(Me.imgComputerList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgIPAddressList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._imgDomainList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imgComputerList
        '
        Me.imgComputerList.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgComputerList.Image = CType(resources.GetObject("imgComputerList.Image"), System.Drawing.Image)
        Me.imgComputerList.Location = New System.Drawing.Point(0, 1)
        Me.imgComputerList.Name = "imgComputerList"
        Me.imgComputerList.Size = New System.Drawing.Size(265, 71)
        Me.imgComputerList.TabIndex = 7
        Me.imgComputerList.TabStop = False
        '
        'imgIPAddressList
        '
        Me.imgIPAddressList.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgIPAddressList.Image = CType(resources.GetObject("imgIPAddressList.Image"), System.Drawing.Image)
        Me.imgIPAddressList.Location = New System.Drawing.Point(0, 1)
        Me.imgIPAddressList.Name = "imgIPAddressList"
        Me.imgIPAddressList.Size = New System.Drawing.Size(265, 71)
        Me.imgIPAddressList.TabIndex = 8
        Me.imgIPAddressList.TabStop = False
        '
        'lblText
        '
        Me.lblText.BackColor = System.Drawing.SystemColors.Control
        Me.lblText.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblText.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblText.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblText.Location = New System.Drawing.Point(0, 27)
        Me.lblText.Name = "lblText"
        Me.lblText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblText.Size = New System.Drawing.Size(265, 19)
        Me.lblText.TabIndex = 9
        Me.lblText.Text = "No Sample Available."
        '
        '_imgDomainList
        '
        Me._imgDomainList.BackColor = System.Drawing.Color.White
        Me._imgDomainList.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me._imgDomainList.Dock = System.Windows.Forms.DockStyle.Top
        Me._imgDomainList.Image = CType(resources.GetObject("imgDomainList.Image"), System.Drawing.Image)
        Me._imgDomainList.InitialImage = Nothing
        Me._imgDomainList.Location = New System.Drawing.Point(0, 0)
        Me._imgDomainList.Name = "imgDomainList"
        Me._imgDomainList.Size = New System.Drawing.Size(265, 72)
        Me._imgDomainList.TabIndex = 10
        Me._imgDomainList.TabStop = False
        '
        'frmSample
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(265, 73)
        Me.Controls.Add(Me._imgDomainList)
        Me.Controls.Add(Me.lblText)
        Me.Controls.Add(Me.imgIPAddressList)
        Me.Controls.Add(Me.imgComputerList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSample"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmSample"
        CType(Me.imgComputerList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgIPAddressList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._imgDomainList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents imgComputerList As System.Windows.Forms.PictureBox
    Public WithEvents imgIPAddressList As System.Windows.Forms.PictureBox
    Public WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents _imgDomainList As System.Windows.Forms.PictureBox
End Class
End Namespace
