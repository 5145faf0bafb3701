' Lets the user edit the advanced schedule settings held in m_AdvTaskInfo: start and end dates,
' and an optional repeat interval with a total duration. The caller sets TaskInfo, then Form_Load
' calls Restore to copy those settings into the controls. cmdOk validates the input and writes it
' back, while Cancel closes without writing anything. ChkRepeatTask_CheckStateChanged keeps the
' repeat controls enabled or disabled in step with the checkbox. The interval and duration are
' both stored as minutes, and cboEvery index 1 means the interval is shown in hours.
Namespace App.Scheduling.UI
Friend Class AdvancedScheduleForm

    ''' <summary>
    ''' Restore reads this field during Load and cmdOk writes to it, so TaskInfo must be assigned
    ''' before the form is shown.
    ''' </summary>
    Public m_AdvTaskInfo As Pelvera.Hyper_V.UI.ScheduleInfo
    Public WriteOnly Property TaskInfo() As Pelvera.Hyper_V.UI.ScheduleInfo
        Set(ByVal value As Pelvera.Hyper_V.UI.ScheduleInfo)
            m_AdvTaskInfo = value
        End Set
    End Property

    Private Sub ChkEndDate_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkEndDate.CheckStateChanged
        'Display DateTime Picker Control for EndDate
        dtpEndDate.Enabled = (ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked)
    End Sub

    ''' <summary>
    ''' Every repeat-related control follows LblEvery.Enabled, so they are all turned on or off
    ''' together.
    ''' </summary>
    Private Sub ChkRepeatTask_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ChkRepeatTask.CheckStateChanged
        LblEvery.Enabled = (ChkRepeatTask.CheckState = System.Windows.Forms.CheckState.Checked)

        LblEvery.Refresh()
        UpDownEvery.Enabled = LblEvery.Enabled
        cboEvery.Enabled = LblEvery.Enabled
        cboEvery.BackColor = System.Drawing.ColorTranslator.FromOle(IIf(LblEvery.Enabled, System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Window), System.Drawing.ColorTranslator.ToOle(System.Drawing.SystemColors.Control)))
        ' Picks the first unit when none is selected, so cmdOk's interval calculation always has a
        ' unit to use.
        If LblEvery.Enabled And cboEvery.SelectedIndex = -1 Then cboEvery.SelectedIndex = 0


        LblUntil.Enabled = LblEvery.Enabled
        OptDuration.Enabled = LblEvery.Enabled
        UpDownHour.Enabled = LblEvery.Enabled
        LblHours.Enabled = LblEvery.Enabled
        UpDownMinute.Enabled = LblEvery.Enabled
        LblMinutes.Enabled = LblEvery.Enabled
        chkTask.Enabled = LblEvery.Enabled
        UpDownEvery.BackColor = IIf(UpDownEvery.Enabled, System.Drawing.SystemColors.Window, System.Drawing.SystemColors.Control)
        cboEvery.BackColor = UpDownEvery.BackColor
        UpDownHour.BackColor = UpDownEvery.BackColor
        UpDownMinute.BackColor = UpDownEvery.BackColor
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Close Advanced Form without any task Specific action...
        Me.Close()
    End Sub

    ''' <summary>
    ''' On Error Resume Next skips any failing assignment and carries on, so Me.Enabled is still set
    ''' back to True before the form closes.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        ' Code to hold the the Advanced Task Info before Closing the Form
        ' To add the Task Info Click Save of MainForm
        On Error Resume Next

        'Validate the Duration Time and Repetition Interval
        If ChkRepeatTask.CheckState = CheckState.Checked AndAlso ((UpDownHour.Value * 60) + UpDownMinute.Value) <= (UpDownEvery.Value * (IIf(cboEvery.SelectedIndex = 1, 60, 1))) Then
            MsgBox("The duration must be greater than the repetition interval.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Exit Sub
        End If
        ' Disables the form so the user cannot change anything while the fields are copied.
        Me.Enabled = False


        With m_AdvTaskInfo

            ' Stores only the date part of the start picker, while the end date below keeps the
            ' full picker value.
            .m_strStartDate = DtpStartDate.Value.Date
            If ChkEndDate.CheckState = CheckState.Checked Then
                .m_blnEndDate = True
                .m_strEndDate = dtpEndDate.Value
            Else
                .m_blnEndDate = False
            End If

            .m_blnRepeat = ChkRepeatTask.CheckState = CheckState.Checked
            If ChkRepeatTask.CheckState = CheckState.Checked Then
                ' Saves the interval in minutes: index 1 multiplies by 60, and any other index
                ' keeps the value unchanged.
                .m_varRepeatCnt = UpDownEvery.Value * (IIf(cboEvery.SelectedIndex = 1, 60, 1))
                ' Saves the duration in minutes, e.g. 1 hour and 30 minutes becomes 90.
                .m_varRepeatDur = UpDownHour.Text * 60 + UpDownMinute.Text
            End If

        End With

        Me.Enabled = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Re-applies the enabled states each time the form is activated, so they match whatever
    ''' Restore set.
    ''' </summary>
    Private Sub frmAdvanced_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        dtpEndDate.Enabled = (ChkEndDate.CheckState = System.Windows.Forms.CheckState.Checked)
        ChkRepeatTask_CheckStateChanged(ChkRepeatTask, New System.EventArgs())
    End Sub

    Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Call Restore()
    End Sub


    Private Sub UpDownEvery_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
        ' Accepts only backspace (8) and the digits '0' to '9' (48 to 57). Any other key is
        ' replaced with a null character and marked handled.
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        If KeyAscii = 8 Or KeyAscii >= 48 And KeyAscii <= 57 Then
        Else
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub UpDownEvery_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs)
        Dim Cancel As Boolean = eventArgs.Cancel
        ' A zero interval cancels validation, so focus stays on the control until a value is
        ' entered.
        If UpDownEvery.Value = 0 Then
            MsgBox("Enter the time interval", MsgBoxStyle.Information, Global.Services.AppServices.CurrentApplication.Info.Title)
            Cancel = True
        End If
        eventArgs.Cancel = Cancel

    End Sub

    Private Sub UpDownHour_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        If KeyAscii = 8 Or KeyAscii >= 48 And KeyAscii <= 57 Then
        Else
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub UpDownMinute_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        If KeyAscii = 8 Or KeyAscii >= 48 And KeyAscii <= 57 Then
        Else
            KeyAscii = 0
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub UpDownMinute_ValueChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Caps the minutes at 59, so the hours control holds anything larger.
        If UpDownMinute.Value > 59 Then
            UpDownMinute.Value = 59
        End If
    End Sub

    ''' <summary>
    ''' Does the reverse of cmdOk_Click and turns stored minutes back into control values. On Error
    ''' Resume Next skips any assignment that fails.
    ''' </summary>
    Public Sub Restore()
        On Error Resume Next
        Me.Enabled = False

        With m_AdvTaskInfo

            DtpStartDate.Value = .m_strStartDate

            ' Sets the end picker to the start date first, so it shows a sensible date even when
            ' no end date is stored.
            dtpEndDate.Value = .m_strStartDate

            If .m_blnEndDate = True Then
                dtpEndDate.Value = .m_strEndDate
                ChkEndDate.CheckState = CheckState.Checked
            Else
                ChkEndDate.CheckState = CheckState.Unchecked
            End If


            ChkRepeatTask.CheckState = IIf(.m_blnRepeat = True, CheckState.Checked, CheckState.Unchecked)
            If ChkRepeatTask.CheckState = CheckState.Checked Then
                ' Shows whole hours when possible, e.g. 120 becomes 2 with index 1 and 90 becomes
                ' 90 with index 0.
                If (.m_varRepeatCnt Mod 60) = 0 Then
                    UpDownEvery.Value = .m_varRepeatCnt / 60
                    cboEvery.SelectedIndex = 1
                Else
                    UpDownEvery.Value = .m_varRepeatCnt
                    cboEvery.SelectedIndex = 0
                End If
                ' Splits the duration into hours and minutes, e.g. 90 becomes 1 hour and 30
                ' minutes.
                UpDownHour.Value = .m_varRepeatDur \ 60
                UpDownMinute.Value = .m_varRepeatDur Mod (60)
            Else
                ' Fills in defaults of every 10 (first unit) for a duration of 1 hour when no
                ' repeat is stored.
                UpDownEvery.Value = "10"
                cboEvery.SelectedIndex = 0
                UpDownHour.Value = "1"
                UpDownMinute.Value = "0"

            End If
            ' Called directly because setting an unchanged CheckState does not raise
            ' CheckStateChanged, and the enabled states still have to be refreshed.
            ChkRepeatTask_CheckStateChanged(ChkRepeatTask, New System.EventArgs())

        End With

        Me.Enabled = True

    End Sub

End Class
End Namespace
