' Shows progress for a long-running data collection and starts that collection itself. The caller
' sets gProcessingInfo before showing the form; on the first Activated or Shown event the form
' disables Cancel if asked, repaints, then calls the named method on the collector object by late
' binding. Progress text is written into the hidden text boxes, and their handlers copy it into
' the visible labels.
Namespace HyperVMonitoring
''' <summary>
''' Progress window that runs the collection routine named in gProcessingInfo once, on first
''' activation or showing, and mirrors hidden text boxes into labels.
''' </summary>
Friend Class ProgressDialog2
    ''' <summary>
    ''' Activated fires again whenever the form regains focus, so this flag keeps the callback from
    ''' running twice; Load resets it.
    ''' </summary>
    Dim blnDialogShown As Boolean
    Public gProcessingInfo As ProgressDialog
    Public Delegate Sub CancelHandler()
    Public Event OnCancelClicked As CancelHandler


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.OverallProcessDescription.Enabled = False
        Me.txtCurrentProcessDescription.Enabled = False
        ' Only notifies subscribers; stopping the running collection is left to whoever handles
        ' OnCancelClicked.
        RaiseEvent OnCancelClicked()
    End Sub

    Private Sub frmProgressDialog_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated, Me.Shown

        If blnDialogShown = False AndAlso Not gProcessingInfo Is Nothing Then
            blnDialogShown = True

            If gProcessingInfo.CancelButtonEnabled = False Then
                Me.CancelButton.Enabled = False
            End If


            ' Refresh and DoEvents paint the dialog before the callback below blocks the UI
            ' thread.
            Me.Refresh()

            Me.Cursor = Cursors.Default
            Application.DoEvents()

            Dim sClass As String = gProcessingInfo.CallBackProcedureName

            ' Runs synchronously on the UI thread; the method must be a public, parameterless
            ' member or CallByName throws.
            CallByName(gProcessingInfo.DataCollectorObject, sClass, CallType.Method)
        End If
    End Sub

    Private Sub frmProgressDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        blnDialogShown = False
        Me.OverallProcessDescription.Visible = False
        Me.txtCurrentProcessDescription.Visible = False
        Me.OverallProcessDescription.Enabled = True
        Me.txtCurrentProcessDescription.Enabled = True
        Me.Text = Space(1) & "0% Complete"
    End Sub

    Private Sub lblCurrentProcessDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CurrentLabel.TextChanged
        Application.DoEvents()
    End Sub

    Private Sub lblOverallProcessDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OverallLabel.TextChanged
        Application.DoEvents()

    End Sub
    Private Sub txtCurrentProcessDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCurrentProcessDescription.TextChanged
        CurrentLabel.Text = txtCurrentProcessDescription.Text
    End Sub

    Private Sub txtHidden_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HiddenTextBox.TextChanged
        Application.DoEvents()
    End Sub

    Private Sub txtOverallProcessDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OverallProcessDescription.TextChanged
        OverallLabel.Text = OverallProcessDescription.Text
        ' Pumping messages here lets label updates repaint while the collector still holds the UI
        ' thread.
        Application.DoEvents()

    End Sub

    Private Sub frmProgressDialog_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged


    End Sub
End Class
End Namespace
