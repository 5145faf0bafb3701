<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmForestEnumeration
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
        Me.lblDCName = New System.Windows.Forms.Label()
        Me.txtDCName = New System.Windows.Forms.TextBox()
        Me.chkConnectas = New System.Windows.Forms.CheckBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.cboUserName = New System.Windows.Forms.ComboBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.chkStoreApplet = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblDCName
        '
        Me.lblDCName.AutoSize = True
        Me.lblDCName.Location = New System.Drawing.Point(12, 15)
        Me.lblDCName.Name = "lblDCName"
        Me.lblDCName.Size = New System.Drawing.Size(97, 13)
        Me.lblDCName.TabIndex = 0
        Me.lblDCName.Text = "Domain Controller:"
        '
        'txtDCName
        '
        Me.txtDCName.Location = New System.Drawing.Point(120, 12)
        Me.txtDCName.Name = "txtDCName"
        Me.txtDCName.Size = New System.Drawing.Size(221, 20)
        Me.txtDCName.TabIndex = 1
        '
        'chkConnectas
        '
        Me.chkConnectas.AutoSize = True
        Me.chkConnectas.Checked = True
        Me.chkConnectas.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkConnectas.Location = New System.Drawing.Point(36, 41)
        Me.chkConnectas.Name = "chkConnectas"
        Me.chkConnectas.Size = New System.Drawing.Size(146, 17)
        Me.chkConnectas.TabIndex = 2
        Me.chkConnectas.Text = "Log on using current user"
        Me.chkConnectas.UseVisualStyleBackColor = True
        '
        'lblUserName
        '
        Me.lblUserName.AutoSize = True
        Me.lblUserName.Location = New System.Drawing.Point(51, 70)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(63, 13)
        Me.lblUserName.TabIndex = 3
        Me.lblUserName.Text = "User Name:"
        '
        'cboUserName
        '
        Me.cboUserName.FormattingEnabled = True
        Me.cboUserName.Location = New System.Drawing.Point(120, 67)
        Me.cboUserName.Name = "cboUserName"
        Me.cboUserName.Size = New System.Drawing.Size(221, 21)
        Me.cboUserName.TabIndex = 4
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(58, 100)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblPassword.TabIndex = 5
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(120, 97)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(221, 20)
        Me.txtPassword.TabIndex = 6
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'chkStoreApplet
        '
        Me.chkStoreApplet.AutoSize = True
        Me.chkStoreApplet.Checked = True
        Me.chkStoreApplet.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStoreApplet.Location = New System.Drawing.Point(54, 126)
        Me.chkStoreApplet.Name = "chkStoreApplet"
        Me.chkStoreApplet.Size = New System.Drawing.Size(260, 30)
        Me.chkStoreApplet.TabIndex = 7
        Me.chkStoreApplet.Text = "Store the above credentials in Microsoft windows " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Stored User Name and Passw" & _
            "ords applet"
        Me.chkStoreApplet.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(185, 168)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(266, 168)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'frmForestEnumeration
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(353, 203)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkStoreApplet)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.cboUserName)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.chkConnectas)
        Me.Controls.Add(Me.txtDCName)
        Me.Controls.Add(Me.lblDCName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmForestEnumeration"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Add forest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDCName As System.Windows.Forms.Label
    Friend WithEvents txtDCName As System.Windows.Forms.TextBox
    Friend WithEvents chkConnectas As System.Windows.Forms.CheckBox
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents cboUserName As System.Windows.Forms.ComboBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents chkStoreApplet As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
