' Wraps a progress form so a scan can show status, progress and a cancel button while it runs. The
' main thread calls ShowDialog, which marks the dialog visible and blocks in the modal form until
' CloseDialog closes it. Meanwhile worker code calls the Set, Show and Enable methods, and several
' of these marshal themselves onto the form's thread with Invoke. Every method that touches the
' form, apart from ShowDialog, does nothing unless a form is attached and the visible flag is set;
' in that case it returns 0, an empty string or Nothing. Cancelling raises
' onReportCollectionCanceled, sets mGlob.isReportCancelled and writes "C" into a hidden text box,
' which other code can read by its text or its window handle.
Imports App

Namespace HyperVSuiteDomainScanner
Public Class ProcessingDialog

    ''' <summary>
    ''' Returned unchanged by CallBackProcedureName; there is no setter, so every instance reports
    ''' "Prepare".
    ''' </summary>
    Private Const DefaultCallBackProcedureName As String = "Prepare"

    ''' <summary>
    ''' True from just before the modal form opens until CloseDialog runs. It gates every call that
    ''' touches the form, so calls made while it is False are silently ignored.
    ''' </summary>
    Private isDialogVisible As Boolean

    Public Event onReportCollectionCanceled()

    Private WithEvents objProgressDlg As frmProgressDialog
    Private _blnFormLoaded As Boolean
    Private _blnCancelEnabled As Boolean
    Private _blnCancelVisible As Boolean
    Private _dataCollectorObject As Object
    Private _dialogCaption As String
    Private _lngPercentCounter As Integer
    Private _blnProgressBarVisible As Boolean
    Private _intProgress As Integer
    Private _isScheduleMode As Boolean

    'Set/Get IsScheduleMode
    Public Property IsScheduleMode() As Boolean
        Get
            IsScheduleMode = _isScheduleMode
        End Get
        Set(ByVal value As Boolean)
            _isScheduleMode = value
        End Set
    End Property

    'Set/Get the Dialog Caption
    Public Property DialogCaption() As String
        Get
            DialogCaption = _dialogCaption
        End Get
        Set(ByVal strVal As String)
            ' Surrounding spaces are dropped on assignment, so the getter returns the trimmed
            ' text.
            _dialogCaption = Trim(strVal)
        End Set
    End Property

    'Set/Get the Form Object
    Public Property ProgressDialog() As Object
        Get
            ProgressDialog = objProgressDlg
        End Get
        Set(ByVal objVal As Object)
            ' The cast fails with InvalidCastException for any object other than a
            ' frmProgressDialog. Because the field is WithEvents, assigning it also moves the
            ' OnCancelClicked handler to the new form.
            objProgressDlg = CType(objVal, frmProgressDialog)
        End Set
    End Property

    'Set/Get the Form Object
    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = _dataCollectorObject
        End Get
        Set(ByVal objVal As Object)
            _dataCollectorObject = objVal
        End Set
    End Property

    'Set/Get the Cancel Button Enabled Property
    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = _blnCancelEnabled
        End Get
        Set(ByVal val As Boolean)
            _blnCancelEnabled = val
        End Set
    End Property

    'Set/Get the Cancel Button Visible Property
    Public Property CancelButtonVisible() As Boolean
        Get
            CancelButtonVisible = _blnCancelVisible
        End Get
        Set(ByVal val As Boolean)
            _blnCancelVisible = val
        End Set
    End Property

    'Get the callback procedure name
    Public ReadOnly Property CallBackProcedureName() As String
        Get
            CallBackProcedureName = DefaultCallBackProcedureName
        End Get
    End Property

    ' This procedure will display the dialog.
    ' The idea is to call ShowDialog and SetCancel in
    ' the same thread (called by main thread). The other thread
    ' will call SetReportDescription, SetProgress, EnableCancelButton, ShowCancelButton
    ' methods. Thus, cancel just happens, when form is loaded and new dialog opens every time
    Public Sub ShowDialog()
        'Show the form modally (blocks until close)
        If Not objProgressDlg Is Nothing Then
            ' Set before the modal call, because ShowDialog blocks this thread and worker calls
            ' that arrive meanwhile check this flag.
            isDialogVisible = True

            ' Gives the form a reference back to this object.
            objProgressDlg.gProcessingInfo = Me
            objProgressDlg.ShowDialog()

            ' Runs after the form has closed and processes any window messages still queued.
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub

    Public Sub CloseDialog()
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                ' Cleared before Close, so worker calls arriving during or after closing become
                ' no-ops and a second CloseDialog does not close the form again.
                isDialogVisible = False
                objProgressDlg.Close()
            End If
        End If
    End Sub

    Private Sub Class_Initialize_Renamed()

        isDialogVisible = False

        ' Cancel starts enabled and visible; these cached flags change only through
        ' EnableCancelButton, ShowCancelButton or the property setters.
        _blnCancelEnabled = True
        _blnCancelVisible = True
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Handlers of onReportCollectionCanceled run before mGlob.isReportCancelled is set, so
    ''' they still see its previous value. The "C" flag is written last.
    ''' </summary>
    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked
        If Not objProgressDlg Is Nothing Then
            RaiseEvent onReportCollectionCanceled()
            mGlob.isReportCancelled = True
            SetCancel() 'Set the 'C' flag in the hidden TextBox
        End If
    End Sub

    Public Sub SetReportDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                ' When called from a worker thread, the same method is re-entered on the form's
                ' thread through Invoke. There InvokeRequired is False and the label is written,
                ' and the worker waits for that to finish.
                If objProgressDlg.InvokeRequired Then
                    objProgressDlg.Invoke(New System.Action(Of String)(AddressOf SetReportDescription), strDescription)
                    Return
                End If
                objProgressDlg.OverallDescriptionLabel.Text = strDescription
                objProgressDlg.OverallDescriptionLabel.Refresh()
            End If
        End If
    End Sub

    Public Sub SetReportItemDescription(ByVal strDescription As String)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                objProgressDlg.CurrentDescriptionLabel.Text = strDescription
                objProgressDlg.CurrentDescriptionLabel.Refresh()
            End If
        End If
    End Sub

    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                If objProgressDlg.InvokeRequired Then
                    objProgressDlg.Invoke(New System.Action(Of Boolean)(AddressOf EnableCancelButton), blnEnable)
                    Return
                End If
                _blnCancelEnabled = blnEnable
                objProgressDlg.CancelButton.Enabled = blnEnable
            End If
        End If
    End Sub

    Public Sub ShowCancelButton(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                If objProgressDlg.InvokeRequired Then
                    objProgressDlg.Invoke(New System.Action(Of Boolean)(AddressOf ShowCancelButton), blnShow)
                    Return
                End If
                _blnCancelVisible = blnShow
                objProgressDlg.CancelButton.Visible = blnShow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Window handles are returned as Integer, and 0 means no form is attached or it is not shown.
    ''' The same rule holds for the other HWND getters below.
    ''' </summary>
    Public Function GetHiddenTextBoxHWND() As Integer
        Dim lngHandle As Integer

        lngHandle = 0

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                lngHandle = objProgressDlg.HiddenTextBox.Handle.ToInt32()
            End If
        End If
        GetHiddenTextBoxHWND = lngHandle
    End Function

    Public Function GetReportNameIndicatorTextControl() As RichTextBox
        Dim objTextBox As RichTextBox

        objTextBox = Nothing

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                objTextBox = objProgressDlg.OverallProcessDescription
            End If
        End If
        GetReportNameIndicatorTextControl = objTextBox
    End Function

    Public Function GetReportItemIndicatorTextControl() As RichTextBox
        Dim objTextBox As RichTextBox

        objTextBox = Nothing

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                objTextBox = objProgressDlg.txtCurrentProcessDescription
            End If
        End If
        GetReportItemIndicatorTextControl = objTextBox
    End Function

    Public Function GetCancelDialogHWND() As Integer
        Dim lngHandle As Integer

        lngHandle = 0

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                lngHandle = objProgressDlg.Handle.ToInt32()
            End If
        End If

        GetCancelDialogHWND = lngHandle
    End Function

    Public Function GetCancelButtonHWND() As Integer
        Dim lngHandle As Integer

        lngHandle = 0

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                lngHandle = objProgressDlg.CancelButton.Handle.ToInt32()
            End If
        End If

        GetCancelButtonHWND = lngHandle
    End Function

    Public Function GetReportNameIndicatorHWND() As Integer
        Dim lngHandle As Integer

        lngHandle = 0

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                lngHandle = objProgressDlg.OverallProcessDescription.Handle.ToInt32()
            End If
        End If

        GetReportNameIndicatorHWND = lngHandle
    End Function


    Public Function GetReportItemIndicatorHWND() As Integer
        Dim lngHandle As Integer

        lngHandle = 0

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                lngHandle = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32()
            End If
        End If

        GetReportItemIndicatorHWND = lngHandle
    End Function


    Public Sub ShowProgressBar(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                _blnProgressBarVisible = blnShow
                objProgressDlg.ProgressIndicator.Visible = blnShow
            End If
        End If
    End Sub

    Public Sub ShowMarquee(ByVal blnShow As Boolean)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                ' Marquee animates without tracking Value; turning it off restores the continuous
                ' bar that SetProgress fills.
                objProgressDlg.ProgressIndicator.Style = If(blnShow, System.Windows.Forms.ProgressBarStyle.Marquee, System.Windows.Forms.ProgressBarStyle.Continuous)
            End If
        End If
    End Sub


    Public Function GetHiddenTextBoxText() As String
        Dim strText As String

        strText = ""

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                strText = objProgressDlg.HiddenTextBox.Text
            End If
        End If
        GetHiddenTextBoxText = strText
    End Function

    Public Sub SetTitle(ByVal strTitle As String)
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                objProgressDlg.Text = strTitle
                objProgressDlg.Refresh()
            End If
        End If
    End Sub

    Public Sub SetCancel()
        'Set the 'C' flag in the hidden TextBox
        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                ' Clearing first leaves exactly one "C" in the box, so readers comparing its whole
                ' text see only the status code.
                objProgressDlg.HiddenTextBox.Clear()
                objProgressDlg.HiddenTextBox.Text = DB_REPORT_STATUS_CANCELLED
                objProgressDlg.HiddenTextBox.Refresh()
            End If
        End If
    End Sub

    Public Function GetHiddenItemrTextControl() As TextBox
        Dim objTextBox As TextBox

        objTextBox = Nothing

        If Not objProgressDlg Is Nothing Then
            If isDialogVisible = True Then
                objTextBox = objProgressDlg.HiddenTextBox
            End If
        End If
        GetHiddenItemrTextControl = objTextBox
    End Function

    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)

        Dim sStatus As String

        On Error GoTo ErrorHandler

        ' Guards against dividing by zero and against negative counts; when lngTotal is 0, nothing
        ' is updated.
        If lngCompleted >= 0 And lngTotal > 0 Then
            If Not objProgressDlg Is Nothing Then
                If isDialogVisible = True Then
                    If objProgressDlg.InvokeRequired Then
                        objProgressDlg.Invoke(New System.Action(Of Integer, Integer)(AddressOf SetProgress), lngCompleted, lngTotal)
                        Exit Sub
                    End If
                    ' Compute progress
                    Dim intProgress As Integer = CInt((lngCompleted * 100) / lngTotal)

                    ' The bar is driven by the raw count, so its Maximum must already equal
                    ' lngTotal through SetMaxProgressBarValue. A count above Maximum raises an
                    ' error that the handler below swallows, and the title and status line then
                    ' stay as they were.
                    objProgressDlg.ProgressIndicator.Value = lngCompleted

                    ' Check to see if status changed.
                    If _intProgress <> intProgress Then
                        ' Update last progress
                        _intProgress = intProgress

                        ' Update form text
                        Dim strTitle As String = Space(1) & intProgress & "% Complete"
                        objProgressDlg.Text = strTitle
                    End If

                    ' For example, 3 of 10 reads "Finished 3 of 10".
                    sStatus = "Finished " & lngCompleted & " of " & lngTotal

                    objProgressDlg.CurrentDescriptionLabel.Text = sStatus
                    objProgressDlg.CurrentDescriptionLabel.Refresh()
                End If
            End If
        End If

' Any error in the method jumps here and ends it without reporting.
ErrorHandler:
    End Sub

    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)

        On Error GoTo ErrorHandler
        If lngValue > 0 Then
            If Not objProgressDlg Is Nothing Then
                If isDialogVisible = True Then
                    ' Value is reset to 0 after the new range is set, so the bar restarts empty.
                    ' Values of 0 or less are ignored, and the old range stays.
                    objProgressDlg.ProgressIndicator.Minimum = 0
                    objProgressDlg.ProgressIndicator.Maximum = lngValue
                    objProgressDlg.ProgressIndicator.Value = 0
                End If
            End If
        End If

ErrorHandler:
    End Sub
End Class
End Namespace
