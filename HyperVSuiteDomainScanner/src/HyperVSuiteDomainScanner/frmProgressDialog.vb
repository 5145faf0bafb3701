' Shows progress for a long task and runs that task itself. On its first activation with
' gProcessingInfo set, it calls the method named in that object on its data collector, so the work
' runs on the UI thread while the dialog is shown. Progress text is written to two hidden text
' boxes. Their change handlers copy it to visible labels and call DoEvents, so the dialog repaints
' during the blocking call. Cancel only raises OnCancelClicked, so the task must handle that event
' to stop.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace HyperVSuiteDomainScanner
Public Class frmProgressDialog
    ''' <summary>
    ''' Must be set before the dialog is shown. If it is Nothing at activation, m_bLoaded stays
    ''' False and a later activation tries again.
    ''' </summary>
    Public gProcessingInfo As ProcessingDialog
    Private m_bLoaded As Boolean
    Public Event OnCancelClicked()

    Private Sub CancelButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click
        Me.OverallProcessDescription.Enabled = False
        Me.txtCurrentProcessDescription.Enabled = False
        ' The dialog does not close or stop the work itself; that is up to whoever handles this
        ' event.
        RaiseEvent OnCancelClicked()
    End Sub
    Private Sub frmProgressDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        Dim sCallBackProcedure As String

        If Not m_bLoaded Then
            If gProcessingInfo IsNot Nothing Then
                m_bLoaded = True
                If gProcessingInfo.CancelButtonEnabled = False Then
                    Me.CancelButton.Enabled = False
                End If
                Me.Refresh()
                Me.Cursor = System.Windows.Forms.Cursors.Default
                System.Windows.Forms.Application.DoEvents()
                sCallBackProcedure = gProcessingInfo.CallBackProcedureName
                ' A late-bound call to a method with no arguments. It returns only when the task
                ' ends, and exceptions from it are not caught here.
                CallByName(gProcessingInfo.DataCollectorObject, sCallBackProcedure, CallType.Method)
            End If
        End If
    End Sub
    Private Sub frmProgressDialog_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

    End Sub

    Private Sub frmProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        m_bLoaded = False
        ' These boxes are only inputs for progress text; the labels fed by their change handlers
        ' are what the user reads.
        Me.OverallProcessDescription.Visible = False
        Me.txtCurrentProcessDescription.Visible = False
        Me.OverallProcessDescription.Enabled = True
        Me.txtCurrentProcessDescription.Enabled = True
        Me.Text = VB.Space(1) & "0% " & "Complete"
    End Sub

    Private Sub CurrentDescriptionLabel_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CurrentDescriptionLabel.TextChanged
        ' Pumps messages so the label repaints even while the callback holds the UI thread.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub OverallDescriptionLabel_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OverallDescriptionLabel.TextChanged
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub txtCurrentProcessDescription_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtCurrentProcessDescription.TextChanged
        ' Only copies the text; the label's own TextChanged handler then calls DoEvents.
        Me.CurrentDescriptionLabel.Text = Me.txtCurrentProcessDescription.Text
    End Sub

    Private Sub HiddenTextBox_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles HiddenTextBox.TextChanged
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub OverallProcessDescription_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OverallProcessDescription.TextChanged
        Me.OverallDescriptionLabel.Text = Me.OverallProcessDescription.Text
        System.Windows.Forms.Application.DoEvents()
    End Sub


End Class
End Namespace
