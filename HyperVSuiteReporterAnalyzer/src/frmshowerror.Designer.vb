<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmshowerror
    Inherits System.Windows.Forms.Form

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
        Me.lvwErrors = New System.Windows.Forms.ListView()
        Me.colSrc = New System.Windows.Forms.ColumnHeader()
        Me.colItem = New System.Windows.Forms.ColumnHeader()
        Me.colNumber = New System.Windows.Forms.ColumnHeader()
        Me.colMessage = New System.Windows.Forms.ColumnHeader()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lvwErrors
        '
        Me.lvwErrors.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwErrors.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSrc, Me.colItem, Me.colNumber, Me.colMessage})
        Me.lvwErrors.FullRowSelect = True
        Me.lvwErrors.Location = New System.Drawing.Point(12, 12)
        Me.lvwErrors.Name = "lvwErrors"
        Me.lvwErrors.Size = New System.Drawing.Size(560, 250)
        Me.lvwErrors.TabIndex = 0
        Me.lvwErrors.View = System.Windows.Forms.View.Details
        '
        'colSrc
        '
        Me.colSrc.Text = "Source"
        Me.colSrc.Width = 120
        '
        'colItem
        '
        Me.colItem.Text = "Item"
        Me.colItem.Width = 120
        '
        'colNumber
        '
        Me.colNumber.Text = "Error Number"
        Me.colNumber.Width = 80
        '
        'colMessage
        '
        Me.colMessage.Text = "Error Message"
        Me.colMessage.Width = 230
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(497, 270)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 25)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        '
        'frmshowerror
        '
        Me.AcceptButton = Me.cmdOK
        Me.ClientSize = New System.Drawing.Size(584, 305)
        Me.Controls.Add(Me.lvwErrors)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimizeBox = False
        Me.Name = "frmshowerror"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Errors during data collection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvwErrors As System.Windows.Forms.ListView
    Friend WithEvents colSrc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colItem As System.Windows.Forms.ColumnHeader
    Friend WithEvents colNumber As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMessage As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdOK As System.Windows.Forms.Button
End Class
