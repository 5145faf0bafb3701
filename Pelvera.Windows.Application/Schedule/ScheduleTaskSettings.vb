Imports System.Globalization

Namespace Pelvera.Windows.Application.Schedule

    ''' <summary>Trigger types; the numbers are the schedule manager's ScheduleType.</summary>
    Public Enum ScheduleTaskRunType
        Daily = 0
        Weekly = 1
        ''' <summary>
        ''' Each alias shares the value of the name above it. Select Case on either name picks the
        ''' same branch, and the same number goes out as ScheduleType.
        ''' </summary>
        WeeklyTask = 1
        MonthlyByDay = 2
        MonthlyDateTask = 2
        MonthlyByWeek = 3
        MonthlyDayTask = 3
        Once = 4
        OnSystemStart = 5
        AtSystemStartup = 5
        OnLogon = 6
        AtLogon = 6
        OnIdle = 7
        WhenIdle = 7
    End Enum

    ''' <summary>
    ''' Passed to SetMonthlyDOWInfo by number, from First = 0 to Last = 4.
    ''' </summary>
    Public Enum ScheduleTaskWeekPart
        First
        Second
        Third
        Fourth
        Last
    End Enum

    ''' <summary>
    ''' Passed by number, from Sunday = 0 to Saturday = 6.
    ''' </summary>
    Public Enum ScheduleTaskWeekDays
        Sunday
        Monday
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
    End Enum

    ''' <summary>
    ''' A product task that runs ScheduleTaskRunnerAbsolutePath with the quoted task name, saved
    ''' through the product's schedule manager (AssociateProductScheduleHandle).
    ''' </summary>
    Public Class ScheduleTaskSettings

        Private Const TASK_STATE_RUNNING As Integer = 4

        ''' <summary>
        ''' Shared by all instances. AssociateProductScheduleHandle has to run before any
        ''' SaveScheduleSettings, which reads both fields.
        ''' </summary>
        Private Shared m_ScheduleManagerProgId As String
        Private Shared m_ScheduleHandle As String

        ''' <summary>
        ''' Shared path of the program that every saved task starts.
        ''' </summary>
        Public Shared Property ScheduleTaskRunnerAbsolutePath() As String

        Public Shared Sub AssociateProductScheduleHandle(ByVal scheduleManagerProgId As String, ByVal scheduleHandle As String)
            m_ScheduleManagerProgId = scheduleManagerProgId
            m_ScheduleHandle = scheduleHandle
        End Sub

        ''' <summary>Whether the Task Scheduler has the task; showError reports a failure to ask it.</summary>
        Public Shared Function IsTaskExists(ByVal taskName As String, ByVal showError As Boolean) As Boolean
            Try
                ' Task names are compared case-insensitively. Any failure while asking the
                ' scheduler is caught, and the function returns False.
                For Each objTask As Object In HyperVSuiteScheduleMgr.JobScheduler.TaskFolder().GetTasks(0)
                    If String.Equals(objTask.Name, taskName, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Catch ex As Exception
                If showError Then System.Windows.Forms.MessageBox.Show(ex.Message, taskName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            End Try
            Return False
        End Function

        Public Shared Function IsTaskRunning(ByVal taskName As String) As Boolean
            ' Compares the task's State with the scheduler's running state.
            Return HyperVSuiteScheduleMgr.JobScheduler.TaskFolder().GetTask(taskName).State = TASK_STATE_RUNNING
        End Function

        Public Property ScheduleTaskName() As String
        Public Property UserName() As String
        Public Property Password() As String
        Public Property EnableSchedule() As Boolean = True
        Public Property ScheduleRunType() As ScheduleTaskRunType
        Public Property DaysInterval() As Integer = 1
        Public Property WeeksInterval() As Integer = 1
        ''' <summary>Upper-case day names joined with " | ".</summary>
        Public Property SelectedWeekDays() As String = String.Empty
        Public Property DayOfMonth() As Integer = 1
        Public Property WeekPart() As ScheduleTaskWeekPart
        Public Property WeekDays() As ScheduleTaskWeekDays
        ''' <summary>Upper-case month names joined with " | ".</summary>
        Public Property SelectedMonths() As String = String.Empty
        Public Property StartDate() As Date = Date.Today
        ''' <summary>HH:mm.</summary>
        Public Property StartTime() As String = Date.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
        ''' <summary>Minutes.</summary>
        Public Property IdleInterval() As Integer = 10
        ''' <summary>Last day the task runs; none when not set.</summary>
        Public Property EndDate() As Date?
        ''' <summary>Minutes between runs, 0 for no repetition, during RepeatDuration minutes.</summary>
        Public Property RepeatInterval() As Integer
        Public Property RepeatDuration() As Integer

        Public Sub SaveScheduleSettings()
            ' The manager is created from the ProgID and used through late binding. The task is
            ' added, then edited on the same object, and SaveTask at the end stores the edits.
            Dim objScheduler As Object = CreateObject(m_ScheduleManagerProgId)
            objScheduler.ScheduleHandle = m_ScheduleHandle
            objScheduler.AddTask(ScheduleTaskName)
            Dim objJob As Object = objScheduler.EditTask(ScheduleTaskName)
            objJob.ApplicationName = ScheduleTaskRunnerAbsolutePath
            ' The task name is wrapped in double quotes, so a name with spaces such as Nightly
            ' Copy reaches the runner as one argument.
            objJob.Parameters = """" & ScheduleTaskName & """"
            objJob.Account = UserName
            objJob.Password = Password
            objJob.Enabled = EnableSchedule
            Dim objTrigger As Object = objJob.EditSchedule(1)
            ' The run type goes out as its number. The branches below add only the settings each
            ' type needs; Once, start-up and logon add none.
            objTrigger.ScheduleType = ScheduleRunType
            Select Case ScheduleRunType
                Case ScheduleTaskRunType.Daily
                    objTrigger.SetDaysInterval(DaysInterval)
                Case ScheduleTaskRunType.Weekly
                    objTrigger.SetWeekInfo(WeeksInterval, SelectedWeekDays)
                Case ScheduleTaskRunType.MonthlyByDay
                    objTrigger.SetMonthlyDateInfo(DayOfMonth, SelectedMonths)
                Case ScheduleTaskRunType.MonthlyByWeek
                    objTrigger.SetMonthlyDOWInfo(WeekDays, WeekPart, SelectedMonths)
                Case ScheduleTaskRunType.OnIdle
                    ' For idle runs the wait is set on the job rather than on the trigger, with
                    ' IdleInterval as both arguments.
                    objJob.SetTaskIdleTime(IdleInterval, IdleInterval)
            End Select
            ' Written month first with invariant digits, whatever the user's culture: the fifth of
            ' March becomes 03/05 followed by the year.
            objTrigger.StartDate = StartDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
            objTrigger.StartTime = StartTime
            ' Without an EndDate the trigger gets no end date.
            If EndDate.HasValue Then objTrigger.EndDate = EndDate.Value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
            ' Duration comes before interval here, the reverse of the property order; a
            ' RepeatInterval of 0 means no repetition.
            objTrigger.SetRepeatTask(RepeatDuration, RepeatInterval, 0)
            objScheduler.SaveTask()
        End Sub

    End Class

End Namespace
