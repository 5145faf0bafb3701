Namespace HyperVMonitoring
''' <summary>
''' Drives a ProgressDialog2 for a collector: ShowDialog runs the collector's PrepareReport and
''' returns when it has ended. Updates are dropped while the dialog is not displayed.
''' </summary>
Public Class ProgressDialog

    Const c_sCALLBACK_PROCEDURE_Prepare_Report As String = "PrepareReport"

    Public Event onReportCollectionCanceled()

    Private WithEvents objProgressDlg As ProgressDialog2
    Private mblnIs_Progress_Dialog_On_Display As Boolean
    Private m_blnenabledCancelButton As Boolean = True
    Private m_objData_Collector As Object
    Private mblnIsInScheduleMode As Boolean

    Friend Property ProgressDialog() As ProgressDialog2
        Get
            Return objProgressDlg
        End Get
        Set(ByVal Value As ProgressDialog2)
            objProgressDlg = Value
        End Set
    End Property

    Public Property DataCollectorObject() As Object
        Get
            Return m_objData_Collector
        End Get
        Set(ByVal Value As Object)
            m_objData_Collector = Value
        End Set
    End Property

    Public Property IsScheduleMode() As Boolean
        Get
            Return mblnIsInScheduleMode
        End Get
        Set(ByVal value As Boolean)
            mblnIsInScheduleMode = value
        End Set
    End Property

    Public Property CancelButtonEnabled() As Boolean
        Get
            Return m_blnenabledCancelButton
        End Get
        Set(ByVal Value As Boolean)
            m_blnenabledCancelButton = Value
        End Set
    End Property

    Public ReadOnly Property CallBackProcedureName() As String
        Get
            Return c_sCALLBACK_PROCEDURE_Prepare_Report
        End Get
    End Property

    ''' <summary>
    ''' Interactive: the modal dialog runs the callback on its first activation and is closed by
    ''' it. Schedule mode: the dialog is shown modeless and the callback runs here, so the caller
    ''' goes on only after the collection has ended.
    ''' </summary>
    Public Sub ShowDialog()
        If objProgressDlg Is Nothing Then Exit Sub
        mblnIs_Progress_Dialog_On_Display = True
        If mblnIsInScheduleMode Then
            objProgressDlg.CancelButton.Enabled = m_blnenabledCancelButton
            objProgressDlg.Show()
            System.Windows.Forms.Application.DoEvents()
            CallByName(m_objData_Collector, CallBackProcedureName, CallType.Method)
        Else
            objProgressDlg.gProcessingInfo = Me
            objProgressDlg.ShowDialog()
        End If
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub CloseDialog()
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display Then Exit Sub
        mblnIs_Progress_Dialog_On_Display = False
        objProgressDlg.Close()
    End Sub

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display Then Exit Sub
        objProgressDlg.CancelButton.Visible = blnShow
    End Sub

    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display Then Exit Sub
        m_blnenabledCancelButton = blnEnable
        objProgressDlg.CancelButton.Enabled = blnEnable
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display Then Exit Sub
        objProgressDlg.OverallProcessDescription.Text = strDescription
    End Sub

    ''' <summary>
    ''' A zero or negative maximum is ignored. The bar restarts at zero.
    ''' </summary>
    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display OrElse lngValue <= 0 Then Exit Sub
        objProgressDlg.ProgressControl.Minimum = 0
        objProgressDlg.ProgressControl.Maximum = lngValue
        objProgressDlg.ProgressControl.Value = 0
    End Sub

    ''' <summary>
    ''' Moves the bar and writes the percentage into the title and "Finished n of m" below the
    ''' description.
    ''' </summary>
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)
        If objProgressDlg Is Nothing OrElse Not mblnIs_Progress_Dialog_On_Display Then Exit Sub
        If lngCompleted < 0 OrElse lngTotal <= 0 Then Exit Sub
        objProgressDlg.ProgressControl.Value = Math.Min(lngCompleted, objProgressDlg.ProgressControl.Maximum)
        objProgressDlg.Text = Space(1) & CStr(CInt((lngCompleted * 100) / lngTotal)) & "% Complete"
        objProgressDlg.txtCurrentProcessDescription.Text = "Finished " & CStr(lngCompleted) & " of " & CStr(lngTotal)
    End Sub

    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked
        RaiseEvent onReportCollectionCanceled()
    End Sub

End Class
End Namespace
