' Shows a progress dialog that, on its first activation, sets up its cancel button and labels from
' the shared gProcessingInfo object and then starts the named work routine. gProcessingInfo must
' be assigned before the form is shown, because both the Activated and Resize handlers read it.
' The work runs inside the Activated handler. A cancel click reaches the caller only as the
' OnCancelClicked event.
Imports Microsoft.VisualBasic.Compatibility

Namespace HyperVSuiteDomainScanner
Partial Public Class frmFindProgressDialog

    Public Event OnCancelClicked()

    Public gProcessingInfo As FindProcessingDialog
    Dim vFormBeingActivated As Boolean
    Dim vShowLabel As Boolean

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        RaiseEvent OnCancelClicked()
    End Sub

    Private Sub frmProgressDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
        ' Activated fires each time the form regains focus. This flag is cleared in Load and set
        ' here, and is not cleared again in this code, so the setup and the work run only once.
        If vFormBeingActivated = True Then Exit Sub
        vFormBeingActivated = True
        Me.cmdCancel.Enabled = True
        If gProcessingInfo.CancelButtonEnabled = False Then
            Me.cmdCancel.Enabled = False
        End If

        vShowLabel = gProcessingInfo.CurrentProgressLabelVisible
        lblCurrentProcessDescription.Visible = vShowLabel
        ' Calling the resize handler directly applies the label layout for the vShowLabel value
        ' just read, before any user resize.
        frmProgressDialog_Resize(Me, System.EventArgs.Empty)

        Me.Refresh()
        Me.Cursor = Cursors.Default
        ' Refresh and DoEvents let the dialog paint before the call below, which runs on the UI
        ' thread and occupies it until it returns.
        System.Windows.Forms.Application.DoEvents()

        Dim vLocalProcedureName As String

        vLocalProcedureName = gProcessingInfo.CallBackProcedureName

        ' Only the name "SearchGrid" starts work; any other name leaves the dialog open with
        ' nothing running.
        Select Case vLocalProcedureName
            Case "SearchGrid"
                gProcessingInfo.DataCollectorObject.SearchGrid()
        End Select
    End Sub

    Private Sub frmProgressDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        vFormBeingActivated = False
        vShowLabel = False
        lblCurrentProcessDescription.Visible = False
    End Sub

    Private Sub frmProgressDialog_Resize(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        ' If a layout step fails, for example by reading gProcessingInfo while it is still
        ' Nothing, the remaining steps still run.
        On Error Resume Next

        ' Sizes are converted through twips. The button is centred and kept 100 twips above the
        ' bottom edge, and the labels are made 60 twips narrower than the client area. For
        ' example, a 3000-twip client with a 1200-twip button gives Left = 900 twips.
        cmdCancel.Left = VB6.TwipsToPixelsX((VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - VB6.PixelsToTwipsX(cmdCancel.Width)) / 2)
        cmdCancel.Top = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - VB6.PixelsToTwipsY(cmdCancel.Height) - 100)
        lblOverallProcessDescription.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - 60)
        lblCurrentProcessDescription.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - 60)

        vShowLabel = gProcessingInfo.CurrentProgressLabelVisible

        ' Fixed label positions are applied only while the current-process label is shown;
        ' otherwise the labels keep their existing placement.
        If vShowLabel = True Then
            lblOverallProcessDescription.Top = VB6.TwipsToPixelsY(120)
            lblCurrentProcessDescription.Top = VB6.TwipsToPixelsY(780)
            lblOverallProcessDescription.Height = VB6.TwipsToPixelsY(585)
            lblCurrentProcessDescription.Height = VB6.TwipsToPixelsY(555)
        End If
    End Sub

    ''' <summary>
    ''' A click on either label only processes pending window messages.
    ''' </summary>
    Private Sub lblCurrentProcessDescription_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCurrentProcessDescription.Click
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub lblOverallProcessDescription_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblOverallProcessDescription.Click
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
End Namespace
