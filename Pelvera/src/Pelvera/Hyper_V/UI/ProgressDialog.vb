Imports Pelvera.Hyper_V.UI

Namespace Pelvera.Hyper_V.UI

''' <summary>
''' Wraps frmProgressDialog. Every update is dropped unless a form is attached through DialogObject
''' and it has been shown through ShowDialog or ShowDialog_WithParent.
''' </summary>
Public Class ProgressDialog

    Const c_sCALLBACK_PROCEDURE_Prepare_Report As String = "PrepareReport"

    Private mblnIs_Progress_Dialog_On_Display As Boolean

    Public Event onReportCollectionCanceled()

    Private WithEvents objProgressDlg As frmProgressDialog

    Dim m_blnIsCanceled As Boolean
    Dim m_blnenabledCancelButton As Boolean
    Dim m_blnShowCancelButton As Boolean
    Dim m_objData_Collector As Object
    Dim m_lngTimeElapsed As Integer

    Private m_showingpb As Boolean
    Private m_lngOldPercentComplete As Integer

    Dim mblnIsInScheduleMode As Boolean

#Region "ProgressBar"

    ' This Sub show/hide the progress bar
    Public Sub ShowProgressBar(ByVal blnShow As Boolean)

        If (objProgressDlg IsNot Nothing) Then
            If mblnIs_Progress_Dialog_On_Display Then
                m_showingpb = blnShow
                ' Show/hide the Task bar.
                objProgressDlg.ProgressIndicator.Visible = blnShow
            End If
        End If

    End Sub

    ' This Sub sets the maximum value of the progress bar
    Public Sub SetMaxProgressBarValue(ByVal lngValue As Integer)

        ' Any error, such as a disposed form, ends the sub silently.
        On Error GoTo Err

        ' A zero or negative maximum is ignored and the previous range stays.
        If lngValue > 0 Then
            If Not (objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
                If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                    ' Set the Maximum Value of the progress bar
                    objProgressDlg.ProgressIndicator.Minimum = 0
                    objProgressDlg.ProgressIndicator.Maximum = lngValue
                    ' Restarts the bar at zero for the new range.
                    objProgressDlg.ProgressIndicator.Value = 0
                End If
            End If
        End If
Err:
    End Sub

    ' This Sub change the caption of the progress bar
    Public Sub SetTitle(ByVal strTitle As String)

        If Not (objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                'Replace the progress dialog title
                objProgressDlg.Text = strTitle
                objProgressDlg.Refresh()
            End If
        End If

    End Sub

    ' This Sub change the completed value of the progress bar 
    Public Sub SetProgress(ByVal lngCompleted As Integer, ByVal lngTotal As Integer)

        On Error GoTo Err

        ' The bar's range comes from SetMaxProgressBarValue, not lngTotal, so the two must match.
        ' A lngCompleted above Maximum makes the Value assignment throw, and nothing on the dialog
        ' changes.
        If ((lngCompleted >= 0) And (lngTotal > 0)) Then ' Make sure the values are right
            If Not (objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
                If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                    ' Calculate Percent Complete
                    Dim lngNewPercentComplete As Integer = CInt((lngCompleted * 100) / lngTotal)
                    ' Set the Value of the progress bar
                    objProgressDlg.ProgressIndicator.Value = lngCompleted
                    ' If the percent complete value changes
                    Dim NewTitle As String
                    Dim Description As String
                    ' The title is rewritten only when the whole percent changes. The saved value
                    ' starts at 0 and is never reset, so a first call at 0% leaves the title as it
                    ' was.
                    If lngNewPercentComplete <> m_lngOldPercentComplete Then
                        ' Save the percent complete value to a variable
                        m_lngOldPercentComplete = lngNewPercentComplete
                        ' Change the percentage complete on the title bar of the progress dialog
                        NewTitle = Space(1) & CStr(lngNewPercentComplete) & "% Complete"
                        CType(objProgressDlg, System.Windows.Forms.Form).Text = NewTitle
                    End If
                    ' Change the current task description
                    Description = "Finished " & CStr(lngCompleted) & " of " & CStr(lngTotal)
                    objProgressDlg.CurrentProcessDescriptionLabel.Text = Description
                    objProgressDlg.CurrentProcessDescriptionLabel.Refresh()
                End If
            End If
        End If
Err:
    End Sub
#End Region

    ' This Sub show the dialog
    Public Sub ShowDialog()

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            ' The flag is set before showing because ShowDialog blocks until the form closes.
            ' Updates made while the modal form is up would otherwise be ignored.
            mblnIs_Progress_Dialog_On_Display = True
            objProgressDlg.gProcessingInfo = Me
            ' In schedule mode the form is shown modeless so the caller keeps running. Otherwise
            ' this call returns only after the dialog has closed.
            If mblnIsInScheduleMode Then
                objProgressDlg.Show()
            Else
                objProgressDlg.ShowDialog()
            End If
            ' In the modal case this runs only after the dialog has been closed.
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub

    ' This Sub show the dialog with parent to center it
    Public Sub ShowDialog_WithParent(ByVal parent As System.Windows.Forms.Form)

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            mblnIs_Progress_Dialog_On_Display = True
            objProgressDlg.gProcessingInfo = Me
            objProgressDlg.ShowDialog(parent)
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub

    ' This Sub close the dialog
    Public Sub CloseDialog()

        If Not (objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                ' Close the progress dialog
                mblnIs_Progress_Dialog_On_Display = False
                objProgressDlg.Close()
            End If
        End If

    End Sub

    ' This property save the Progress Dialog object
    Public Property DialogObject() As Object
        Get
            DialogObject = objProgressDlg
        End Get
        Set(ByVal Value As Object)
            objProgressDlg = Value
        End Set
    End Property

    ' This property save the dataCollector object
    Public Property DataCollectorObject() As Object
        Get
            DataCollectorObject = m_objData_Collector
        End Get
        Set(ByVal Value As Object)
            m_objData_Collector = Value
        End Set
    End Property

    ' This property save if the cancel button is enabled
    Public Property CancelButtonEnabled() As Boolean
        Get
            CancelButtonEnabled = m_blnenabledCancelButton
        End Get
        Set(ByVal Value As Boolean)
            m_blnenabledCancelButton = Value
        End Set
    End Property

    ' This property save if the cancel button is visible
    Public Property CancelButtonVisible() As Boolean
        Get
            CancelButtonVisible = m_blnShowCancelButton
        End Get
        Set(ByVal Value As Boolean)
            m_blnShowCancelButton = Value
        End Set
    End Property

    Public ReadOnly Property CallBackProcedureName() As String
        Get
            CallBackProcedureName = c_sCALLBACK_PROCEDURE_Prepare_Report
        End Get
    End Property

    ''' <summary>
    ''' Defaults: not displayed, cancel button enabled and visible.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        mblnIs_Progress_Dialog_On_Display = False
        m_blnenabledCancelButton = True
        m_blnShowCancelButton = True

    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' The cancel click is passed on as onReportCollectionCanceled only while a form is attached.
    ''' </summary>
    Private Sub objProgressDlg_OnCancelClicked() Handles objProgressDlg.OnCancelClicked

        If Not objProgressDlg Is Nothing Then ' Make sure Progress Dialog exists
            RaiseEvent onReportCollectionCanceled()
        End If

    End Sub

    ' This method used to Change the report description
    Public Sub SetReportDescription(ByVal strDescription As String)

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                objProgressDlg.OverallProcessDescriptionLabel.Text = strDescription
                objProgressDlg.OverallProcessDescriptionLabel.Refresh()
            End If
        End If

    End Sub

    ' This method used to Change the report Item description
    Public Sub SetReportItemDescription(ByVal strDescription As String)

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                objProgressDlg.CurrentProcessDescriptionLabel.Text = strDescription
                objProgressDlg.CurrentProcessDescriptionLabel.Refresh()
            End If
        End If

    End Sub

    ' This method used to Enable/Disable the cancel button
    Public Sub EnableCancelButton(ByVal blnEnable As Boolean)

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                ' Calls made while the dialog is not displayed are ignored. CancelButtonEnabled
                ' writes the same field with no such check.
                m_blnenabledCancelButton = blnEnable
            End If
        End If

    End Sub

    ' This method used to show/hide the cancel button
    Public Sub ShowCancelButton(ByVal blnShow As Boolean)

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                ' Same rule as EnableCancelButton: ignored unless the dialog is displayed.
                m_blnShowCancelButton = blnShow
            End If
        End If

    End Sub


    ' This method return report name label's control
    Public Function GetReportNameIndicatorTextControl() As System.Windows.Forms.RichTextBox


        ' Returns Nothing when no dialog is attached or it is not displayed, so callers must
        ' check.
        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                GetReportNameIndicatorTextControl = objProgressDlg.OverallProcessDescriptionBox
                Exit Function
            End If
        End If

        GetReportNameIndicatorTextControl = Nothing

    End Function


    ' This method return report item label's caption
    Public Function GetReportItemIndicatorTextControl() As System.Windows.Forms.RichTextBox

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                GetReportItemIndicatorTextControl = objProgressDlg.txtCurrentProcessDescription
                Exit Function
            End If
        End If

        GetReportItemIndicatorTextControl = Nothing

    End Function

    ' This method return Cancel dialog HWND
    Public Function GetCancelDialogHWND() As Integer

        ' Returns 0 when no dialog is attached or it is not displayed.
        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                GetCancelDialogHWND = objProgressDlg.Handle.ToInt32
                Exit Function
            End If
        End If

        GetCancelDialogHWND = 0

    End Function

    ' This method return Cancel button HWND
    Public Function GetCancelButtonHWND() As Integer

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                Exit Function
            End If
        End If

        GetCancelButtonHWND = 0

    End Function

    ' This method return report Name label's caption
    Public Function GetReportNameIndicatorHWND() As Integer

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                GetReportNameIndicatorHWND = objProgressDlg.OverallProcessDescriptionBox.Handle.ToInt32
                Exit Function
            End If
        End If

        GetReportNameIndicatorHWND = 0

    End Function

    ' This method return report Item label's caption
    Public Function GetReportItemIndicatorHWND() As Integer

        If (Not objProgressDlg Is Nothing) Then ' Make sure Progress Dialog exists
            If mblnIs_Progress_Dialog_On_Display Then ' Make sure Progress Dialog is not unloaded
                GetReportItemIndicatorHWND = objProgressDlg.txtCurrentProcessDescription.Handle.ToInt32
                Exit Function
            End If
        End If

        GetReportItemIndicatorHWND = 0

    End Function

    Public Property IsScheduleMode() As Boolean
        Get
            Return mblnIsInScheduleMode
        End Get
        Set(ByVal value As Boolean)
            mblnIsInScheduleMode = value
        End Set
    End Property

End Class
End Namespace
