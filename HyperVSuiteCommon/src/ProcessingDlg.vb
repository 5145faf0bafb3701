''' <summary>
''' The progress window of the connection dialogs. ShowDialog shows the form given as
''' ProgressDialog and runs PrepareReport on DataCollectorObject to its end, then closes the form.
''' </summary>
Public Class ProcessingDlg

    Private objProgressDlg As clsMultiProgressDlg

    Public Property DataCollectorObject As Object
    Public Property IsScheduleMode As Boolean
    Public Property CancelButtonEnabled As Boolean

    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = objProgressDlg
        End Get
        Set(ByVal objVal As Object)
            objProgressDlg = CType(objVal, clsMultiProgressDlg)
        End Set
    End Property

    Public Sub ShowDialog()
        If objProgressDlg Is Nothing Then Exit Sub
        objProgressDlg.Show()
        objProgressDlg.Refresh()
        CallByName(DataCollectorObject, "PrepareReport", CallType.Method)
        CloseDialog()
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If objProgressDlg Is Nothing OrElse objProgressDlg.IsDisposed Then Exit Sub
        objProgressDlg.DescriptionLabel.Text = strDescription
        objProgressDlg.DescriptionLabel.Refresh()
    End Sub

    Public Sub CloseDialog()
        If objProgressDlg Is Nothing OrElse objProgressDlg.IsDisposed Then Exit Sub
        objProgressDlg.Close()
    End Sub

End Class

''' <summary>
''' The form behind ProcessingDlg: a description line over a marquee bar.
''' </summary>
Public Class clsMultiProgressDlg
End Class

Namespace ProgressDialogWPFUI
    ''' <summary>
    ''' The progress window that ADConnectionManager shows for the WPF pages: the same dialog.
    ''' </summary>
    Public Class ProcessingDialog
        Inherits ProcessingDlg
    End Class

    Public Class ProcessStatus
        Inherits clsMultiProgressDlg
    End Class
End Namespace
