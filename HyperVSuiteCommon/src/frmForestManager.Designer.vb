<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmForestManager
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
        Me.dgConnectEntries = New System.Windows.Forms.DataGridView()
        Me.forestDCName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.forestUserName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.forestPassword = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.forestConnectionStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        CType(Me.dgConnectEntries, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgConnectEntries
        '
        Me.dgConnectEntries.AllowUserToAddRows = False
        Me.dgConnectEntries.AllowUserToDeleteRows = False
        Me.dgConnectEntries.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgConnectEntries.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.forestDCName, Me.forestUserName, Me.forestPassword, Me.forestConnectionStatus})
        Me.dgConnectEntries.Location = New System.Drawing.Point(12, 12)
        Me.dgConnectEntries.MultiSelect = False
        Me.dgConnectEntries.Name = "dgConnectEntries"
        Me.dgConnectEntries.ReadOnly = True
        Me.dgConnectEntries.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgConnectEntries.Size = New System.Drawing.Size(456, 227)
        Me.dgConnectEntries.TabIndex = 0
        '
        'forestDCName
        '
        Me.forestDCName.HeaderText = "DC Name"
        Me.forestDCName.Name = "forestDCName"
        Me.forestDCName.ReadOnly = True
        '
        'forestUserName
        '
        Me.forestUserName.HeaderText = "User Name"
        Me.forestUserName.Name = "forestUserName"
        Me.forestUserName.ReadOnly = True
        '
        'forestPassword
        '
        Me.forestPassword.HeaderText = "Password"
        Me.forestPassword.Name = "forestPassword"
        Me.forestPassword.ReadOnly = True
        '
        'forestConnectionStatus
        '
        Me.forestConnectionStatus.HeaderText = "Connection Status"
        Me.forestConnectionStatus.Name = "forestConnectionStatus"
        Me.forestConnectionStatus.ReadOnly = True
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(12, 247)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(75, 23)
        Me.cmdAdd.TabIndex = 1
        Me.cmdAdd.Text = "&Add..."
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdClose.Location = New System.Drawing.Point(393, 247)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'frmForestManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(480, 280)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.dgConnectEntries)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmForestManager"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Forest connections"
        CType(Me.dgConnectEntries, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgConnectEntries As System.Windows.Forms.DataGridView
    Friend WithEvents forestDCName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents forestUserName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents forestPassword As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents forestConnectionStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
