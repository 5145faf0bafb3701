' Progress form that runs the work itself. On the first activation after gProcessingInfo is set,
' it late-binds a call, through CallByName, to the method named by CallBackProcedureName on
' DataCollectorObject. That call runs on the UI thread inside the Activated handler, so the
' text-change handlers call DoEvents to keep the form painting. Progress is reported by setting
' the text of the two hidden text boxes, which the handlers copy into the visible labels. If
' gProcessingInfo is still Nothing, the call waits for a later activation.
Imports Microsoft.VisualBasic
Imports System

Namespace Pelvera.Hyper_V.UI
Public Class frmProgressDialog
    Public gProcessingInfo As ProgressDialog
    Dim GBln_Initialized As Boolean
    Public Event OnCancelClicked()

    Private Sub frmProgressDialog_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Dim function_name_we_want_to_call As String

        If Me.GBln_Initialized = False Then
            If (Me.gProcessingInfo Is Nothing = False) Then
                ' The flag is set before the call, so an activation pumped by DoEvents during the
                ' callback does not start the work again.
                Me.GBln_Initialized = True
                Me.Refresh()

                ' Resets the cursor and processes pending messages, so the form is fully drawn
                ' before the long call blocks.
                Me.Cursor = Cursors.Default
                System.Windows.Forms.Application.DoEvents()

                function_name_we_want_to_call = Me.gProcessingInfo.CallBackProcedureName
                ' The method name is resolved only at run time, so a wrong name fails here when
                ' the form runs.
                CallByName(Me.gProcessingInfo.DataCollectorObject, function_name_we_want_to_call, CallType.Method)
            End If

        End If
    End Sub

    Private Sub frmDatacollectionProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ''Called when form is loaded

        GBln_Initialized = False
        ' The hidden boxes serve only as inputs; their TextChanged handlers copy the text into the
        ' labels.
        Me.OverallProcessDescriptionBox.Visible = False
        Me.txtCurrentProcessDescription.Visible = False
        Me.OverallProcessDescriptionBox.Enabled = True
        Me.txtCurrentProcessDescription.Enabled = True

        Me.Text = Space(1) + "0% Complete"
    End Sub

    Private Sub lblCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CurrentProcessDescriptionLabel.TextChanged
        ' Processes pending messages so the label repaints while the callback is still running.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub lblOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OverallProcessDescriptionLabel.TextChanged
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Private Sub txtCurrentProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCurrentProcessDescription.TextChanged
        Me.CurrentProcessDescriptionLabel.Text = txtCurrentProcessDescription.Text
    End Sub
    Private Sub txtOverallProcessDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles OverallProcessDescriptionBox.TextChanged
        Me.OverallProcessDescriptionLabel.Text = OverallProcessDescriptionBox.Text
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
End Namespace
