Namespace App
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportDialog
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
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSummary = New System.Windows.Forms.Label
        Me.lvwEntries = New System.Windows.Forms.ListView
        Me.colDomain = New System.Windows.Forms.ColumnHeader
        Me.colHost = New System.Windows.Forms.ColumnHeader
        Me.colIPAddress = New System.Windows.Forms.ColumnHeader
        Me.colStatus = New System.Windows.Forms.ColumnHeader
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSummary
        '
        Me.lblSummary.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSummary.Location = New System.Drawing.Point(8, 8)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(520, 18)
        Me.lblSummary.TabIndex = 0
        '
        'lvwEntries
        '
        Me.lvwEntries.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colDomain, Me.colHost, Me.colIPAddress, Me.colStatus})
        Me.lvwEntries.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvwEntries.FullRowSelect = True
        Me.lvwEntries.Location = New System.Drawing.Point(8, 30)
        Me.lvwEntries.Name = "lvwEntries"
        Me.lvwEntries.Size = New System.Drawing.Size(520, 250)
        Me.lvwEntries.TabIndex = 1
        Me.lvwEntries.View = System.Windows.Forms.View.Details
        '
        'colDomain
        '
        Me.colDomain.Text = "Domain"
        Me.colDomain.Width = 90
        '
        'colHost
        '
        Me.colHost.Text = "Computer"
        Me.colHost.Width = 100
        '
        'colIPAddress
        '
        Me.colIPAddress.Text = "IP Address"
        Me.colIPAddress.Width = 95
        '
        'colStatus
        '
        Me.colStatus.Text = "Status"
        Me.colStatus.Width = 230
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.Location = New System.Drawing.Point(453, 288)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 25)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        '
        'ImportDialog
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(536, 321)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.lvwEntries)
        Me.Controls.Add(Me.cmdClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ImportDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Imported Entries"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents lvwEntries As System.Windows.Forms.ListView
    Friend WithEvents colDomain As System.Windows.Forms.ColumnHeader
    Friend WithEvents colHost As System.Windows.Forms.ColumnHeader
    Friend WithEvents colIPAddress As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
End Namespace
