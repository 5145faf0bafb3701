Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace HyperVSuiteScheduleMgr

    ''' <summary>
    ''' The product's schedule manager: its jobs are tasks of the Windows Task Scheduler
    ''' ("Schedule.Service"), each running an application with parameters on one trigger.
    ''' </summary>
    <ProgId("HyperVSuiteScheduleMgr.JobScheduler")>
    Public Class JobScheduler

        ''' <summary>
        ''' Registration flag passed to RegisterTask in SaveTask, so one call both creates a new
        ''' task and replaces an existing task of the same name.
        ''' </summary>
        Private Const TASK_CREATE_OR_UPDATE As Integer = 6
        ''' <summary>
        ''' Logon type used by SaveTask when the job has an account, so the stored password is sent
        ''' with it.
        ''' </summary>
        Private Const TASK_LOGON_PASSWORD As Integer = 1
        ''' <summary>
        ''' Logon type used when the job has no account; the user and password arguments are then
        ''' Nothing.
        ''' </summary>
        Private Const TASK_LOGON_INTERACTIVE_TOKEN As Integer = 3

        ''' <summary>
        ''' The job between AddTask or EditTask and SaveTask; SaveTask reads it without a check, so
        ''' one of those must come first, and it is not cleared after saving.
        ''' </summary>
        Private m_EditJob As Job

        ''' <summary>The product's handle, recorded as the source of the tasks it saves.</summary>
        Public Property ScheduleHandle() As String = String.Empty

        ''' <summary>The Task Scheduler's root folder, where the product's tasks are kept.</summary>
        Friend Shared Function TaskFolder() As Object
            ' Each call creates and connects a new late-bound COM service object, so every
            ' operation below makes its own connection; the late binding needs Option Strict Off.
            Dim objService As Object = CreateObject("Schedule.Service")
            objService.Connect()
            Return objService.GetFolder("\")
        End Function

        ''' <summary>The saved job; raises an error when there is none of that name.</summary>
        Public Function Job(ByVal taskName As String) As Job
            ' The method is itself named Job, so the type must be qualified here to reach its
            ' shared FromXml; the task's stored XML definition is parsed into a new Job.
            Return HyperVSuiteScheduleMgr.Job.FromXml(taskName, TaskFolder().GetTask(taskName).Xml)
        End Function

        ''' <summary>
        ''' Lists every task in the root folder, not only the ones this class saved, and does not
        ''' look into subfolders.
        ''' </summary>
        Public Function GetTasks(ByRef taskNames As Object) As Object()
            Dim lstNames As New List(Of Object)
            ' Flags of 0 are passed to the folder's task enumeration.
            For Each objTask As Object In TaskFolder().GetTasks(0)
                lstNames.Add(objTask.Name)
            Next
            ' The same array goes back through the ByRef argument and as the return value, for
            ' callers that use either one.
            taskNames = lstNames.ToArray()
            Return taskNames
        End Function

        ''' <summary>Starts a new job; EditTask and SaveTask fill it in and save it.</summary>
        Public Sub AddTask(ByVal taskName As String)
            ' Nothing is written to the Task Scheduler until SaveTask; the new job has the
            ' defaults of Job and Trigger.
            m_EditJob = New Job(taskName)
        End Sub

        Public Function EditTask(ByVal taskName As String) As Job
            ' The pending job is kept when the names match regardless of case, so EditTask right
            ' after AddTask returns the unsaved new job rather than loading one; any other name is
            ' loaded from the Task Scheduler and replaces the pending job.
            If m_EditJob Is Nothing OrElse Not String.Equals(m_EditJob.Name, taskName, StringComparison.OrdinalIgnoreCase) Then m_EditJob = Job(taskName)
            Return m_EditJob
        End Function

        Public Sub SaveTask()
            ' An empty account selects interactive-token logon, so no user or password is
            ' registered with the task.
            Dim blnHasAccount As Boolean = Not String.IsNullOrEmpty(m_EditJob.Account)
            ' The definition carries ScheduleHandle as its RegistrationInfo source; the account is
            ' also written as Principal UserId by ToXml.
            TaskFolder().RegisterTask(m_EditJob.Name, m_EditJob.ToXml(ScheduleHandle), TASK_CREATE_OR_UPDATE, _
                                      If(blnHasAccount, m_EditJob.Account, Nothing), If(blnHasAccount, m_EditJob.Password, Nothing), _
                                      If(blnHasAccount, TASK_LOGON_PASSWORD, TASK_LOGON_INTERACTIVE_TOKEN))
        End Sub

        Public Sub DeleteTask(ByVal taskName As String)
            ' Deletes from the root folder, the same folder the tasks are listed from and
            ' registered in; the second argument is 0.
            TaskFolder().DeleteTask(taskName, 0)
        End Sub

    End Class

    ''' <summary>
    ''' One Task Scheduler task: account, command line, enabled flag, idle settings and exactly one
    ''' Trigger, converted to and from the task XML by ToXml and FromXml.
    ''' </summary>
    Public Class Job

        ''' <summary>
        ''' Every element ToXml writes is in this namespace, which is why reading uses local names
        ''' through SelectElement.
        ''' </summary>
        Private Const TASK_NAMESPACE As String = "http://schemas.microsoft.com/windows/2004/02/mit/task"

        Private ReadOnly m_Name As String
        ''' <summary>
        ''' The only trigger; both EditSchedule and Schedule return it whatever index is passed, and
        ''' FromXml fills it from the first trigger in the XML.
        ''' </summary>
        Private ReadOnly m_Trigger As New Trigger
        ''' <summary>
        ''' Written as IdleSettings Duration; also the minutes shown by GetSchedules for an idle
        ''' trigger.
        ''' </summary>
        Private m_IdleMinutes As Integer = 10
        ''' <summary>
        ''' Written as IdleSettings WaitTimeout.
        ''' </summary>
        Private m_IdleDeadlineMinutes As Integer = 60

        Friend Sub New(ByVal name As String)
            m_Name = name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' A non-empty account makes ToXml add a Principal and SaveTask register with password
        ''' logon.
        ''' </summary>
        Public Property Account() As String = String.Empty
        ''' <summary>Written with the task only; the Task Scheduler gives no password back.</summary>
        Public Property Password() As String = String.Empty
        ''' <summary>
        ''' Written as the Exec Command; Parameters become its Arguments.
        ''' </summary>
        Public Property ApplicationName() As String = String.Empty
        Public Property Parameters() As String = String.Empty
        Public Property Enabled() As Boolean = True

        Public Function EditSchedule(ByVal index As Integer) As Trigger
            Return m_Trigger
        End Function

        Public Function Schedule(ByVal index As Integer) As Trigger
            Return m_Trigger
        End Function

        ''' <summary>The job's schedules as text, as the Task Scheduler shows them.</summary>
        Public Function GetSchedules(ByRef schedules As Object) As Object()
            ' Always a one-item array, since the job has a single trigger; the idle minutes are
            ' passed for the idle-trigger text.
            schedules = New Object() {m_Trigger.Describe(m_IdleMinutes)}
            Return schedules
        End Function

        ''' <summary>
        ''' Values are stored as given, with no range check; ToXml converts them with
        ''' TimeSpan.FromMinutes.
        ''' </summary>
        Public Sub SetTaskIdleTime(ByVal idleMinutes As Integer, ByVal deadlineMinutes As Integer)
            m_IdleMinutes = idleMinutes
            m_IdleDeadlineMinutes = deadlineMinutes
        End Sub

        Public Sub GetTaskIdleTime(ByRef idleMinutes As Integer, ByRef deadlineMinutes As Integer)
            idleMinutes = m_IdleMinutes
            deadlineMinutes = m_IdleDeadlineMinutes
        End Sub

        ''' <summary>The job as a Task Scheduler task definition.</summary>
        Friend Function ToXml(ByVal source As String) As String
            Dim objDocument As New XmlDocument
            ' AppendChild returns an XmlNode; assigning it to an XmlElement relies on implicit
            ' narrowing.
            Dim objTask As XmlElement = objDocument.AppendChild(objDocument.CreateElement("Task", TASK_NAMESPACE))
            ' Elements are appended in the order the task schema lists them: RegistrationInfo,
            ' Triggers, Principals, Settings, Actions.
            objTask.SetAttribute("version", "1.2")
            AddElement(AddElement(objTask, "RegistrationInfo"), "Source", source)
            m_Trigger.AddTo(AddElement(objTask, "Triggers"))
            ' Without an account no Principals element is written, and FromXml then reads the
            ' account back as "".
            If Not String.IsNullOrEmpty(Account) Then AddElement(AddElement(AddElement(objTask, "Principals"), "Principal"), "UserId", Account)
            Dim objSettings As XmlElement = AddElement(objTask, "Settings")
            Dim objIdle As XmlElement = AddElement(objSettings, "IdleSettings")
            ' XmlConvert writes durations in ISO 8601 form, e.g. 10 minutes becomes "PT10M" and 90
            ' minutes "PT1H30M".
            AddElement(objIdle, "Duration", XmlConvert.ToString(TimeSpan.FromMinutes(m_IdleMinutes)))
            AddElement(objIdle, "WaitTimeout", XmlConvert.ToString(TimeSpan.FromMinutes(m_IdleDeadlineMinutes)))
            ' XmlConvert writes "true" or "false", the form FromXml compares against.
            AddElement(objSettings, "Enabled", XmlConvert.ToString(Enabled))
            Dim objExec As XmlElement = AddElement(AddElement(objTask, "Actions"), "Exec")
            AddElement(objExec, "Command", ApplicationName)
            ' Omitted when empty; FromXml reads the missing element as "", so the value
            ' round-trips.
            If Not String.IsNullOrEmpty(Parameters) Then AddElement(objExec, "Arguments", Parameters)
            Return objDocument.OuterXml
        End Function

        Friend Shared Function FromXml(ByVal name As String, ByVal xmlText As String) As Job
            Dim objDocument As New XmlDocument
            Dim objJob As New Job(name)
            objDocument.LoadXml(xmlText)
            Dim objTask As XmlElement = objDocument.DocumentElement
            objJob.Account = ElementText(objTask, "Principals/Principal/UserId")
            objJob.ApplicationName = ElementText(objTask, "Actions/Exec/Command")
            objJob.Parameters = ElementText(objTask, "Actions/Exec/Arguments")
            ' Anything but the exact text "false" counts as enabled, including a missing element.
            objJob.Enabled = ElementText(objTask, "Settings/Enabled") <> "false"
            ' A missing Duration keeps the default of 10; CInt rounds the total, so "PT10M" gives
            ' 10 and "PT1H30M" gives 90.
            If ElementText(objTask, "Settings/IdleSettings/Duration") <> "" Then objJob.m_IdleMinutes = CInt(XmlConvert.ToTimeSpan(ElementText(objTask, "Settings/IdleSettings/Duration")).TotalMinutes)
            If ElementText(objTask, "Settings/IdleSettings/WaitTimeout") <> "" Then objJob.m_IdleDeadlineMinutes = CInt(XmlConvert.ToTimeSpan(ElementText(objTask, "Settings/IdleSettings/WaitTimeout")).TotalMinutes)
            Dim objTriggers As XmlNode = SelectElement(objTask, "Triggers")
            ' Only the first trigger is read; any further triggers in the task are ignored.
            If objTriggers IsNot Nothing AndAlso objTriggers.FirstChild IsNot Nothing Then objJob.m_Trigger.ReadFrom(objTriggers.FirstChild)
            Return objJob
        End Function

        Friend Shared Function AddElement(ByVal parent As XmlElement, ByVal name As String, Optional ByVal text As String = Nothing) As XmlElement
            ' Each new element takes the task namespace, so the whole document uses one default
            ' namespace.
            Dim objElement As XmlElement = parent.AppendChild(parent.OwnerDocument.CreateElement(name, TASK_NAMESPACE))
            If text IsNot Nothing Then objElement.InnerText = text
            Return objElement
        End Function

        ''' <summary>The element at a path of local names, or Nothing.</summary>
        Friend Shared Function SelectElement(ByVal parent As XmlNode, ByVal path As String) As XmlNode
            Return parent.SelectSingleNode("*[local-name()='" & path.Replace("/", "']/*[local-name()='") & "']")
        End Function

        ''' <summary>The text of the element at a path of local names, or "" when it is missing.</summary>
        Friend Shared Function ElementText(ByVal parent As XmlNode, ByVal path As String) As String
            Dim objNode As XmlNode = SelectElement(parent, path)
            ' Missing elements give "" rather than Nothing, so callers can compare against ""
            ' directly.
            Return If(objNode Is Nothing, String.Empty, objNode.InnerText)
        End Function

    End Class

    ''' <summary>
    ''' A job's trigger. ScheduleType: 0 daily, 1 weekly, 2 monthly on a date, 3 monthly on a week
    ''' day, 4 once, 5 at system startup, 6 at logon, 7 when idle. Week days and months are texts
    ''' such as "MONDAY | FRIDAY"; a week is 0 (first) to 4 (last), a week day 0 (Sunday) to 6.
    ''' </summary>
    Public Class Trigger

        ''' <summary>
        ''' Interval fields start at 1 so a trigger switched to daily or weekly without values still
        ''' repeats every period.
        ''' </summary>
        Private m_DaysInterval As Integer = 1
        Private m_WeeksInterval As Integer = 1
        Private m_WeekDays As String = String.Empty
        Private m_DayOfMonth As Integer = 1
        ''' <summary>
        ''' Shared by both monthly kinds; SetMonthlyDateInfo and SetMonthlyDOWInfo each overwrite
        ''' it.
        ''' </summary>
        Private m_Months As String = String.Empty
        Private m_Week As Integer
        Private m_DayOfWeek As Integer
        ''' <summary>
        ''' Zero means no repetition; AddTo writes a Repetition element only when this is above
        ''' zero.
        ''' </summary>
        Private m_RepeatInterval As Integer
        Private m_RepeatDuration As Integer
        Private m_RepeatFlags As Integer

        ''' <summary>
        ''' Set implicitly by each Set*Info method; its default is 0, the value AddTo treats as
        ''' daily.
        ''' </summary>
        Public Property ScheduleType() As Integer
        ''' <summary>MM/dd/yyyy.</summary>
        Public Property StartDate() As String = Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
        ''' <summary>HH:mm.</summary>
        Public Property StartTime() As String = Date.Now.ToString("HH:mm", CultureInfo.InvariantCulture)
        ''' <summary>MM/dd/yyyy, or "" for no end.</summary>
        Public Property EndDate() As String = String.Empty

        ''' <summary>
        ''' Setting an interval also makes the trigger daily, discarding any earlier type.
        ''' </summary>
        Public Sub SetDaysInterval(ByVal daysInterval As Integer)
            ScheduleType = ScheduleTaskRunType.Daily
            m_DaysInterval = daysInterval
        End Sub

        Public Sub GetDaysInterval(ByRef daysInterval As Integer)
            daysInterval = m_DaysInterval
        End Sub

        ''' <summary>
        ''' The week days are kept as text; AddTo splits them on "|" into element names.
        ''' </summary>
        Public Sub SetWeekInfo(ByVal weeksInterval As Integer, ByVal weekDays As String)
            ScheduleType = ScheduleTaskRunType.Weekly
            m_WeeksInterval = weeksInterval
            m_WeekDays = weekDays
        End Sub

        Public Sub GetWeekInfo(ByRef weeksInterval As Integer, ByRef weekDays As String)
            weeksInterval = m_WeeksInterval
            weekDays = m_WeekDays
        End Sub

        ''' <summary>
        ''' The months are kept as text; AddTo splits them on "|" into element names.
        ''' </summary>
        Public Sub SetMonthlyDateInfo(ByVal dayOfMonth As Integer, ByVal months As String)
            ScheduleType = ScheduleTaskRunType.MonthlyByDay
            m_DayOfMonth = dayOfMonth
            m_Months = months
        End Sub

        Public Sub GetMonthlyDateInfo(ByRef dayOfMonth As Integer, ByRef months As String)
            dayOfMonth = m_DayOfMonth
            months = m_Months
        End Sub

        ''' <summary>
        ''' The argument order is week day then week, while GetMonthlyDOWInfo returns week then week
        ''' day.
        ''' </summary>
        Public Sub SetMonthlyDOWInfo(ByVal weekDay As Integer, ByVal week As Integer, ByVal months As String)
            ScheduleType = ScheduleTaskRunType.MonthlyByWeek
            m_DayOfWeek = weekDay
            m_Week = week
            m_Months = months
        End Sub

        Public Sub GetMonthlyDOWInfo(ByRef week As Integer, ByRef weekDay As Integer, ByRef months As String)
            week = m_Week
            weekDay = m_DayOfWeek
            months = m_Months
        End Sub

        ''' <summary>Repeats every interval minutes for duration minutes; flags other than 0 stop the run at the end.</summary>
        Public Sub SetRepeatTask(ByVal duration As Integer, ByVal interval As Integer, ByVal flags As Integer)
            ' The Set order is duration then interval, while GetRepeatTask returns interval then
            ' duration.
            m_RepeatDuration = duration
            m_RepeatInterval = interval
            m_RepeatFlags = flags
        End Sub

        Public Sub GetRepeatTask(ByRef interval As Integer, ByRef duration As Integer, ByRef flags As Integer)
            interval = m_RepeatInterval
            duration = m_RepeatDuration
            flags = m_RepeatFlags
        End Sub

        Private Function StartBoundary() As Date
            ' Only the date part of StartDate and the time of day of StartTime are used, e.g.
            ' StartTime "14:05" adds 14 hours 5 minutes to the start date at midnight.
            Return Date.Parse(StartDate, CultureInfo.InvariantCulture).Date + Date.Parse(StartTime, CultureInfo.InvariantCulture).TimeOfDay
        End Function

        Private Shared Function DayName(ByVal weekDay As Integer) As String
            ' The invariant culture's day names start at Sunday, so 0 gives "Sunday" and 6
            ' "Saturday"; AddTo uses them as element names.
            Return CultureInfo.InvariantCulture.DateTimeFormat.DayNames(weekDay)
        End Function

        Private Shared Function SplitNames(ByVal names As String) As String()
            ' Turns "MONDAY | FRIDAY" into "Monday" and "Friday": split on "|", trimmed, then
            ' proper-cased to match the schema's element names.
            Return Array.ConvertAll(Split(names, "|"), Function(n) StrConv(Trim(n), VbStrConv.ProperCase))
        End Function

        Private Shared Function JoinNames(ByVal parent As XmlNode, ByVal path As String) As String
            Dim lstNames As New List(Of String)
            For Each objName As XmlNode In Job.SelectElement(parent, path).ChildNodes
                lstNames.Add(UCase(objName.LocalName))
            Next
            ' The inverse of SplitNames: the element names "Monday" and "Friday" become "MONDAY |
            ' FRIDAY".
            Return Join(lstNames.ToArray(), " | ")
        End Function

        Friend Sub AddTo(ByVal triggers As XmlElement)
            Dim objTrigger As XmlElement
            Dim objSchedule As XmlElement
            ' Daily, weekly and both monthly kinds all share CalendarTrigger and differ only in
            ' the ScheduleBy element added below.
            Select Case ScheduleType
                Case ScheduleTaskRunType.Once : objTrigger = Job.AddElement(triggers, "TimeTrigger")
                Case ScheduleTaskRunType.OnSystemStart : objTrigger = Job.AddElement(triggers, "BootTrigger")
                Case ScheduleTaskRunType.OnLogon : objTrigger = Job.AddElement(triggers, "LogonTrigger")
                Case ScheduleTaskRunType.OnIdle : objTrigger = Job.AddElement(triggers, "IdleTrigger")
                Case Else : objTrigger = Job.AddElement(triggers, "CalendarTrigger")
            End Select
            ' Trigger types numbered after Once get only the bare element, with no start boundary,
            ' repetition or schedule.
            If ScheduleType > ScheduleTaskRunType.Once Then Exit Sub
            If m_RepeatInterval > 0 Then
                Dim objRepetition As XmlElement = Job.AddElement(objTrigger, "Repetition")
                Job.AddElement(objRepetition, "Interval", XmlConvert.ToString(TimeSpan.FromMinutes(m_RepeatInterval)))
                Job.AddElement(objRepetition, "Duration", XmlConvert.ToString(TimeSpan.FromMinutes(m_RepeatDuration)))
                ' Any non-zero flag value is written as true; ReadFrom brings it back as 2.
                Job.AddElement(objRepetition, "StopAtDurationEnd", XmlConvert.ToString(m_RepeatFlags <> 0))
            End If
            ' The sortable "s" form has no time zone, so the Task Scheduler takes the start as
            ' local time.
            Job.AddElement(objTrigger, "StartBoundary", StartBoundary().ToString("s"))
            ' The end becomes the last second of the end date, 23:59:59, so the job still runs on
            ' that day.
            If EndDate <> "" Then Job.AddElement(objTrigger, "EndBoundary", Date.Parse(EndDate, CultureInfo.InvariantCulture).Date.AddDays(1).AddSeconds(-1).ToString("s"))
            Select Case ScheduleType
                Case ScheduleTaskRunType.Daily
                    ' The interval is written as given, with no range check.
                    Job.AddElement(Job.AddElement(objTrigger, "ScheduleByDay"), "DaysInterval", CStr(m_DaysInterval))
                Case ScheduleTaskRunType.Weekly
                    objSchedule = Job.AddElement(objTrigger, "ScheduleByWeek")
                    Job.AddElement(objSchedule, "WeeksInterval", CStr(m_WeeksInterval))
                    Dim objDays As XmlElement = Job.AddElement(objSchedule, "DaysOfWeek")
                    For Each strDay As String In SplitNames(m_WeekDays)
                        Job.AddElement(objDays, strDay)
                    Next
                Case ScheduleTaskRunType.MonthlyByDay
                    objSchedule = Job.AddElement(objTrigger, "ScheduleByMonth")
                    Job.AddElement(Job.AddElement(objSchedule, "DaysOfMonth"), "Day", CStr(m_DayOfMonth))
                Case ScheduleTaskRunType.MonthlyByWeek
                    objSchedule = Job.AddElement(objTrigger, "ScheduleByMonthDayOfWeek")
                    ' Weeks 0 to 3 are written as "1" to "4" and the last week as "Last"; e.g.
                    ' week 2 becomes "3".
                    Job.AddElement(Job.AddElement(objSchedule, "Weeks"), "Week", If(m_Week = ScheduleTaskWeekPart.Last, "Last", CStr(m_Week + 1)))
                    Job.AddElement(Job.AddElement(objSchedule, "DaysOfWeek"), DayName(m_DayOfWeek))
            End Select
            ' objSchedule was set by one of the two monthly cases above, so the months go under
            ' ScheduleByMonth or ScheduleByMonthDayOfWeek.
            If ScheduleType = ScheduleTaskRunType.MonthlyByDay OrElse ScheduleType = ScheduleTaskRunType.MonthlyByWeek Then
                Dim objMonths As XmlElement = Job.AddElement(objSchedule, "Months")
                For Each strMonth As String In SplitNames(m_Months)
                    Job.AddElement(objMonths, strMonth)
                Next
            End If
        End Sub

        Friend Sub ReadFrom(ByVal trigger As XmlNode)
            ' CalendarTrigger has no case here; the ScheduleBy branches below set its type through
            ' the Set*Info methods.
            Select Case trigger.LocalName
                Case "TimeTrigger" : ScheduleType = ScheduleTaskRunType.Once
                Case "BootTrigger" : ScheduleType = ScheduleTaskRunType.OnSystemStart
                Case "LogonTrigger" : ScheduleType = ScheduleTaskRunType.OnLogon
                Case "IdleTrigger" : ScheduleType = ScheduleTaskRunType.OnIdle
            End Select
            If Job.ElementText(trigger, "StartBoundary") <> "" Then
                ' Unspecified mode keeps the clock time as written, so the date and time match
                ' what AddTo wrote.
                Dim dtStart As Date = XmlConvert.ToDateTime(Job.ElementText(trigger, "StartBoundary"), XmlDateTimeSerializationMode.Unspecified)
                StartDate = dtStart.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
                StartTime = dtStart.ToString("HH:mm", CultureInfo.InvariantCulture)
            End If
            ' Only the date part is kept, dropping the 23:59:59 that AddTo adds.
            If Job.ElementText(trigger, "EndBoundary") <> "" Then EndDate = XmlConvert.ToDateTime(Job.ElementText(trigger, "EndBoundary"), XmlDateTimeSerializationMode.Unspecified).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
            If Job.ElementText(trigger, "Repetition/Interval") <> "" Then
                m_RepeatInterval = CInt(XmlConvert.ToTimeSpan(Job.ElementText(trigger, "Repetition/Interval")).TotalMinutes)
                m_RepeatDuration = CInt(XmlConvert.ToTimeSpan(Job.ElementText(trigger, "Repetition/Duration")).TotalMinutes)
                ' The repeat flags come back as 2 or 0, whatever non-zero value was first set.
                m_RepeatFlags = If(Job.ElementText(trigger, "Repetition/StopAtDurationEnd") = "true", 2, 0)
            End If
            If Job.SelectElement(trigger, "ScheduleByDay") IsNot Nothing Then
                ' Calling the setters also sets ScheduleType to the matching calendar kind.
                SetDaysInterval(CInt(Job.ElementText(trigger, "ScheduleByDay/DaysInterval")))
            ElseIf Job.SelectElement(trigger, "ScheduleByWeek") IsNot Nothing Then
                SetWeekInfo(CInt(Job.ElementText(trigger, "ScheduleByWeek/WeeksInterval")), JoinNames(trigger, "ScheduleByWeek/DaysOfWeek"))
            ElseIf Job.SelectElement(trigger, "ScheduleByMonth") IsNot Nothing Then
                SetMonthlyDateInfo(CInt(Job.ElementText(trigger, "ScheduleByMonth/DaysOfMonth/Day")), JoinNames(trigger, "ScheduleByMonth/Months"))
            ElseIf Job.SelectElement(trigger, "ScheduleByMonthDayOfWeek") IsNot Nothing Then
                Dim strWeek As String = Job.ElementText(trigger, "ScheduleByMonthDayOfWeek/Weeks/Week")
                ' Only the first week day is read; the monthly-by-week form holds a single day.
                Dim strDay As String = Job.SelectElement(trigger, "ScheduleByMonthDayOfWeek/DaysOfWeek").FirstChild.LocalName
                ' IndexOf turns the day name back into 0 to 6, or -1 when the name is not an
                ' invariant day name; "Last" maps back to the last week, and "1" to "4" become 0
                ' to 3.
                SetMonthlyDOWInfo(Array.IndexOf(CultureInfo.InvariantCulture.DateTimeFormat.DayNames, strDay), If(strWeek = "Last", ScheduleTaskWeekPart.Last, CInt(strWeek) - 1), _
                                  JoinNames(trigger, "ScheduleByMonthDayOfWeek/Months"))
            End If
        End Sub

        ''' <summary>The trigger as text, e.g. "At 10:00 every 2 day(s), starting 01/31/2024".</summary>
        Friend Function Describe(ByVal idleMinutes As Integer) As String
            ' Appended only to the recurring kinds; "until" is added only when there is an end
            ' date.
            Dim strStarting As String = ", starting " & StartDate & If(EndDate = "", "", " until " & EndDate)
            Select Case ScheduleType
                Case ScheduleTaskRunType.Daily : Return "At " & StartTime & " every " & m_DaysInterval & " day(s)" & strStarting
                Case ScheduleTaskRunType.Weekly : Return "At " & StartTime & " every " & m_WeekDays & " of every " & m_WeeksInterval & " week(s)" & strStarting
                Case ScheduleTaskRunType.MonthlyByDay : Return "At " & StartTime & " on day " & m_DayOfMonth & " of " & m_Months & strStarting
                ' Choose is 1-based, so weeks 0 to 4 pick "first" through "last".
                Case ScheduleTaskRunType.MonthlyByWeek : Return "At " & StartTime & " on the " & Choose(m_Week + 1, "first", "second", "third", "fourth", "last") & " " & DayName(m_DayOfWeek) & " of " & m_Months & strStarting
                Case ScheduleTaskRunType.Once : Return "At " & StartTime & " on " & StartDate
                Case ScheduleTaskRunType.OnSystemStart : Return "At system startup"
                Case ScheduleTaskRunType.OnLogon : Return "At logon"
                ' Covers the idle trigger and any type number not handled above.
                Case Else : Return "When the computer has been idle for " & idleMinutes & " minute(s)"
            End Select
        End Function

    End Class

End Namespace
