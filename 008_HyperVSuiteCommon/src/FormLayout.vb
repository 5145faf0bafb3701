''' <summary>
''' Lays out the plain dialogs of this part: their controls from top to bottom over an OK and a
''' Cancel button, or a grid over a row of buttons.
''' </summary>
Friend Module FormLayout

    ''' <summary>
    ''' Returns the OK button; with blnOKCloses False it does not close the dialog by itself.
    ''' </summary>
    Friend Function LayoutDialog(ByVal dlg As Form, ByVal strTitle As String, ByVal objSize As Size, ByVal blnOKCloses As Boolean, ByVal ParamArray objControls() As Control) As Button
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = IIf(blnOKCloses, DialogResult.OK, DialogResult.None)}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim pnlLayout As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(10)}
        Dim pnlButtons As New FlowLayoutPanel With {.AutoSize = True}
        pnlButtons.Controls.AddRange(New Control() {cmdOK, cmdCancel})
        pnlLayout.Controls.AddRange(objControls)
        pnlLayout.Controls.Add(pnlButtons)
        dlg.Controls.Add(pnlLayout)
        dlg.Text = strTitle
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.StartPosition = FormStartPosition.CenterScreen
        dlg.ClientSize = objSize
        dlg.AcceptButton = cmdOK
        dlg.CancelButton = cmdCancel
        Return cmdOK
    End Function

    Friend Sub LayoutGrid(ByVal frm As Form, ByVal strTitle As String, ByVal objSize As Size, ByVal dgGrid As DataGridView, ByVal strColumns() As String, ByVal ParamArray objButtons() As Button)
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        pnlButtons.Controls.AddRange(objButtons)
        dgGrid.Dock = DockStyle.Fill
        dgGrid.AllowUserToAddRows = False
        dgGrid.ReadOnly = True
        dgGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgGrid.MultiSelect = False
        For Each strColumn As String In strColumns
            dgGrid.Columns.Add(strColumn, strColumn)
        Next
        frm.Controls.Add(dgGrid)
        frm.Controls.Add(pnlButtons)
        frm.Text = strTitle
        frm.StartPosition = FormStartPosition.CenterScreen
        frm.ClientSize = objSize
    End Sub

End Module
