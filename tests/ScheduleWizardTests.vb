Imports System.Windows.Forms
Imports App.Scheduling.UI
Imports Pelvera.Hyper_V.UI
Imports Pelvera.Windows.Application.Schedule
Imports Xunit

''' <summary>
''' The schedule wizard's Schedule Settings step (002 pgScheduleSettings and Scheduler.CreateTask). The WPF page
''' does not run here: its Select Months and Advanced dialogs are opened on its ScheduleInfo as its buttons open
''' them, and the task is made from that ScheduleInfo and the page's choices as CreateTask makes it.
''' </summary>
Public Class ScheduleWizardTests
    Private ReadOnly store As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvswiz" & Guid.NewGuid.ToString("N"))

    ' A monthly task on the second Sunday (index 1 of the week combo, 0 of the day combo, which lists Sunday
    ' first) of March and September, from 4 Jan 2027 to 31 Dec 2027, every 2 hours for 8 hours.
    <Fact>
    Public Sub MonthlyTaskGetsTheChosenMonthsWeekdayAndAdvancedSettings()
        Environment.SetEnvironmentVariable("HYPERV_SUITE_STUB_DATA", store)
        Dim info As New ScheduleInfo With {.m_varMonthsSel = UCase(Join(mGlob.GetMonthNames(), " | "))}
        ActivationTests.AsUser(Sub() Call New MonthSelectionForm With {.m_TaskMonthsSel = info}.ShowDialog(),
                               Function(f As Form)
                                   Dim dialog = DirectCast(f, MonthSelectionForm)
                                   For Each box In {dialog.chkmonths0, dialog.chkmonths1, dialog.chkmonths3, dialog.chkmonths4, dialog.chkmonths5,
                                                    dialog.chkmonths6, dialog.chkmonths7, dialog.chkmonths9, dialog.chkmonths10, dialog.chkmonths11}
                                       box.Checked = False
                                   Next
                                   dialog.cmdOk.PerformClick()
                                   Return True
                               End Function)
        ActivationTests.AsUser(Sub() Call New AdvancedScheduleForm With {.m_AdvTaskInfo = info}.ShowDialog(),
                               Function(f As Form)
                                   Dim dialog = DirectCast(f, AdvancedScheduleForm)
                                   dialog.DtpStartDate.Value = #1/4/2027#
                                   dialog.ChkEndDate.Checked = True
                                   dialog.dtpEndDate.Value = #12/31/2027#
                                   dialog.ChkRepeatTask.Checked = True
                                   dialog.UpDownEvery.Value = 2
                                   dialog.cboEvery.SelectedIndex = 1
                                   dialog.UpDownHour.Value = 8
                                   dialog.cmdOk.PerformClick()
                                   Return True
                               End Function)

        ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath & "\HyperVSchedule.exe"
        ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")
        Dim task As New ScheduleTaskSettings With {.ScheduleTaskName = "Quarterly", .UserName = "HVLAB\Administrator", .Password = "HvLab#2024",
            .ScheduleRunType = ScheduleTaskRunType.MonthlyDayTask, .WeekPart = ScheduleTaskWeekPart.Second, .WeekDays = ScheduleTaskWeekDays.Sunday, .SelectedMonths = info.m_varMonthsSel,
            .StartTime = "06:30", .StartDate = info.m_strStartDate, .EndDate = info.m_strEndDate,
            .RepeatInterval = info.m_varRepeatCnt, .RepeatDuration = info.m_varRepeatDur}
        task.SaveScheduleSettings()

        ' Read back from the job store as the wizard's GetTaskDetails reads it when the task is edited.
        Dim scheduler As Object = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        Dim trigger As Object = scheduler.Job("Quarterly").Schedule(1)
        Dim week As Integer, weekDay As Integer, months As String = Nothing, interval As Integer, duration As Integer, flags As Integer
        trigger.GetMonthlyDOWInfo(week, weekDay, months)
        trigger.GetRepeatTask(interval, duration, flags)
        Assert.Equal({1, 0}, {week, weekDay})
        Assert.Equal("MARCH | SEPTEMBER", months)
        Assert.Equal({"01/04/2027", "06:30", "12/31/2027"}, {trigger.StartDate, trigger.StartTime, trigger.EndDate})
        Assert.Equal({120, 480}, {interval, duration})

        ' Repeat turned off again after an interval longer than the duration was typed: OK keeps the new end date.
        Dim clicked As Boolean = False
        Dim shown As List(Of String) = ActivationTests.AsUser(Sub() Call New AdvancedScheduleForm With {.m_AdvTaskInfo = info}.ShowDialog(),
                               Function(f As Form)
                                   Dim dialog = TryCast(f, AdvancedScheduleForm)
                                   If dialog Is Nothing OrElse clicked Then Return False
                                   clicked = True
                                   dialog.UpDownEvery.Value = 9
                                   dialog.ChkRepeatTask.Checked = False
                                   dialog.dtpEndDate.Value = #6/30/2027#
                                   dialog.BeginInvoke(New MethodInvoker(AddressOf dialog.cmdOk.PerformClick))
                                   Return True
                               End Function)
        Assert.Empty(shown)
        Assert.False(info.m_blnRepeat)
        Assert.Equal(#6/30/2027#, CDate(info.m_strEndDate))
    End Sub
End Class
