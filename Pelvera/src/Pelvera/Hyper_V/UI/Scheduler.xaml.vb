Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Pelvera.DirectoryServices
Imports Pelvera.Windows.Application.Schedule

Namespace Pelvera.Hyper_V.UI
Partial Public Class Scheduler
    Inherits Window
    ''' <summary>
    ''' Used as the source name passed to WriteToLog by several handlers below.
    ''' </summary>
    Const cStrHelpFormName As String = "Hyper-V_Suite-Main-frmScheduleSettings"
    ''' <summary>
    ''' Holds the schedule values (run-as account, start date and time, repeat, months) that page 4
    ''' loads and that CreateTask, BINDLISTBOX and TASKNAMEVALIDATION read later. It is replaced
    ''' from ShedulerSettings.m_ScheduleInfo the first time page 4 is reached with no schedule type
    ''' selected.
    ''' </summary>
    Private schedInfo As New ScheduleInfo
    Private blnIsConnectionOpen As Boolean
    ''' <summary>
    ''' Set by SaveScheduledTask: True at its start, False when its error handler runs. The Finish
    ''' branch checks it right after that call and stops before the remaining saves when it is
    ''' False.
    ''' </summary>
    Private m_blnTaskSaved As Boolean
    ''' <summary>
    ''' Delivery options (export, e-mail, format, addresses, zip) shared by the whole wizard.
    ''' SELECTPREVIOUSEXPORTSETTINGS fills it in edit mode, EXPORTREPORTSETTINGS copies it onto page
    ''' 3, SaveExportReportSettings copies page 3 back, and the summary and the database writers
    ''' read it.
    ''' </summary>
    Private m_clsExportSettings As New Global.App.Scheduling.UI.ExportSettings
    ''' <summary>
    ''' Public so the opener can set Mode and TaskName before the window loads. The exact string
    ''' "Edit" switches the wizard from creating a new task to updating the named one, and every
    ''' mode test in this class compares against that string.
    ''' </summary>
    Public gTaskSettings As New ScheduledTask()

    ''' <summary>
    ''' Windows Forms dialog for SMTP server, sender, subject and body. Page 4 shows it only when
    ''' server or sender is still blank, and EXPORTREPORTSETTINGS prefills its fields when e-mail is
    ''' enabled.
    ''' </summary>
    Private mobjFormAdditionalMailSettings As New frmAdditionalMailSettings
    ''' <summary>
    ''' The page objects below are built once and reused, so values entered on a page survive moving
    ''' Back and Next.
    ''' </summary>
    Private ReportSelection As New pgReportSelection
    ''' <summary>
    ''' Field initializers run in declaration order during construction, so this reads gTaskSettings
    ''' right after it is created and before any caller can set Mode or TaskName. Scheduler_Loaded
    ''' therefore builds this page again once the real mode and name are known.
    ''' </summary>
    Private DomainSelection As New pgDomainSelection(IIf(gTaskSettings.Mode = "Edit", True, False), gTaskSettings.TaskName)
    Private ExportSettings As New pgExport
    Private ShedulerSettings As New pgScheduleSettings
    Private Summary As New pgSummary
    'Variable to store the current Page Index
    Private CurrentPageNumber As Short
    'Variable to store the last Page Index
    Private LastPageNumber As Short = 5
    ''' <summary>
    ''' Report names chosen on page 1, in the fixed order SELECTEDREPORTS adds them. The same list
    ''' drives the summary rows and the per-report database rows written on Finish.
    ''' </summary>
    Public _lstReport As New List(Of String)
    ''' <summary>
    ''' Property view over _lstReport; assigning it replaces the list object that every method here
    ''' reads and fills.
    ''' </summary>
    Public Property lstReport As List(Of String)
        Get
            Return _lstReport
        End Get
        Set(value As List(Of String))
            _lstReport = value
        End Set
    End Property

    ''' <summary>
    ''' Runs once when the window is shown. E-mail defaults are set first so that, in edit mode, the
    ''' saved task's settings loaded by SELECTPREVIOUSREPORTS can overwrite them. Whatever the mode,
    ''' the wizard then starts on page 1 with matching header texts.
    ''' </summary>
    Private Sub Scheduler_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        SetInitialEmailSettings()

        If gTaskSettings.Mode = "Edit" Then
            ' The task name is shown in the title only in edit mode; new tasks keep the plain
            ' title.
            Me.Title = Me.Title & " (" & gTaskSettings.TaskName & ")"
            ' Rebuilt here because the field initializer ran before Mode and TaskName were
            ' assigned; only this instance receives the edit flag and the task name.
            DomainSelection = New pgDomainSelection(IIf(gTaskSettings.Mode = "Edit", True, False), gTaskSettings.TaskName)
            ' The name identifies the existing task and its database rows, so it cannot be changed
            ' while editing.
            ShedulerSettings.TaskNameBox.IsReadOnly = True
            ShedulerSettings.TaskNameBox.Text = gTaskSettings.TaskName
            ' Ticks the saved reports on page 1 and loads the saved delivery settings into
            ' m_clsExportSettings and the shared mail fields.
            SELECTPREVIOUSREPORTS()
        End If
        'Initialize the global variable
        CurrentPageNumber = 1
        ' CurrentPageNumber must match the page shown, because ToggleFrames and both header
        ' helpers switch on it.
        PageFrame.Navigate(ReportSelection)
        lblHeader_Init()
        lblheaderdescription_Init()
    End Sub

    ''' <summary>
    ''' Handles the Next button, whose caption doubles as state. ToggleFrames sets it to "Finish" on
    ''' page 5, and only then does a click save everything. Otherwise the page number is advanced
    ''' and ToggleFrames validates before showing the next page, stepping the number back when a
    ''' check fails.
    ''' </summary>
    Private Sub btnFinsh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NextButton.Click
        ' The caption is compared as text, so the "Finish" literal here and in ToggleFrames must
        ' stay identical.
        If NextButton.Content = "Finish" Then

            Me.Cursor = Cursors.Wait

            ' Deletes the task's existing rows in tblScheduleTaskDetails and tblScheduledReports
            ' first, so saving an edited task replaces its rows instead of adding a second copy.
            CleanUpTaskSettings(ShedulerSettings.TaskNameBox.Text.Trim)

            Dim lstHostsDomain As List(Of String)

            ' One pass per domain key in HostsDomain. Hostlist pairs an entry name (key) with a
            ' domain (value), and those whose value equals this domain form the VM list. Example:
            ' Hostlist {vm1→D1, vm2→D1}, HostsDomain {D1, D2}, two reports: D1 writes one row per
            ' VM per report, four rows, and D2 has no VMs so it writes one host-resource row per
            ' report, six rows in total.
            For Each strDomain As String In DomainSelection.HostsDomain.Keys.Distinct()
                lstHostsDomain = New List(Of String)

                ' Linear scan of the whole Hostlist for each domain; the query runs when the For
                ' Each below enumerates it.
                Dim ieResults = From cbItem In DomainSelection.Hostlist _
                                Where cbItem.Value = strDomain _
                                Select cbItem

                For Each item As KeyValuePair(Of String, String) In ieResults
                    ' Blank or whitespace entry names are skipped, so a domain whose entries are
                    ' all blank is treated like one with none.
                    If Not String.IsNullOrWhiteSpace(item.Key) Then
                        lstHostsDomain.Add(item.Key)
                    End If
                Next
                ' An empty VM list marks the domain as a host resource, which SaveScheduledReports
                ' stores as a single row with an empty VM name.
                Dim blnIsHostResource As Boolean
                If (lstHostsDomain.Count = 0) Then
                    blnIsHostResource = True
                Else
                    blnIsHostResource = False
                End If

                ' The value stored for this key in HostsDomain is passed with the key to every
                ' report row; the key is present because the loop walks the same dictionary's
                ' keys.
                Dim scanoption As String = String.Empty
                DomainSelection.HostsDomain.TryGetValue(strDomain, scanoption)
                'Save every selected report of the task
                For Each strReport As String In lstReport
                    SaveScheduledReports(ShedulerSettings.TaskNameBox.Text.Trim, strReport, scanoption, strDomain, lstHostsDomain, blnIsHostResource, False)
                Next
            Next
            ' One export-settings row per report, written after all detail rows; every row carries
            ' the same delivery settings taken from m_clsExportSettings.
            For Each strReport As String In lstReport
                SaveReportExportSettings(ShedulerSettings.TaskNameBox.Text.Trim, strReport)
            Next

            ' "MDB" or "SQL" tells CheckandCreateTaskSettings which backend is in use; it stays
            ' empty when the backend setting matches neither option.
            Dim BackEndEditionOption As String = String.Empty
            'In case of SQL Backend, create the database if not existing.
            Dim blnIsBackEnd_SQLCreate As Boolean = False
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                BackEndEditionOption = "MDB"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                BackEndEditionOption = "SQL"
                'If the New Database option is selected, the database gets created
                If Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB Then
                    ' Only the MultipleDB creation mode asks for a new SQL database; every other
                    ' mode, and the MDB backend, leaves the flag False.
                    blnIsBackEnd_SQLCreate = True
                Else
                    blnIsBackEnd_SQLCreate = False
                End If
            End If

            ' Only a new task gets a tblScheduleMain row; an edited task already has one. By this
            ' point the report rows above are already written, and when this insert fails the
            ' handler restores the cursor, warns and returns with the window still open on the
            ' summary page.
            If gTaskSettings.Mode <> "Edit" Then
                SaveScheduledTask(ShedulerSettings.TaskNameBox.Text.Trim)
                If Not m_blnTaskSaved Then
                    Me.Cursor = Cursors.Arrow
                    ' Exit Sub here also skips CheckandCreateTaskSettings, the credential save and
                    ' the scheduler task creation below.
                    MsgBox("The task could not be saved.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                    Exit Sub
                End If
            End If
            'BackEndEditionOption decides whether the backend DB is MDB/SQL
            'and blnIsBackEnd_SQLCreate whether a new SQL database is created
            Hyper_V_Suite_Common.mGlob.CheckandCreateTaskSettings(Hyper_V_Suite_Common.mGlob.CurrentPath("Schedules.XML"), Trim(ShedulerSettings.TaskNameBox.Text.Trim), BackEndEditionOption, blnIsBackEnd_SQLCreate, IIf(Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService, Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService, Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory))
            ' Replaces the task's rows in tblHostsCredential with the credentials collected on
            ' page 2.
            SaveScheduledTaskDetails(ShedulerSettings.TaskNameBox.Text.Trim)
            Me.Cursor = Cursors.Arrow
            If gTaskSettings.Mode <> "Edit" Then
                ' In new mode the scheduler task is created last, from the page 4 controls and
                ' schedInfo. CreateTask returns Nothing after showing its own message on failure,
                ' so the success message appears only when it worked; the window closes in both
                ' cases.
                If CreateTask(ShedulerSettings.TaskNameBox.Text.Trim, ShedulerSettings.RunAsBox.Text.Trim, ShedulerSettings.userPassword) IsNot Nothing Then
                    MsgBox("Task created successfully.", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                End If
            Else
                ' In edit mode no scheduler task is created here; only the database rows above
                ' were rewritten.
                MsgBox(Hyper_V_Suite_Common.mGlob.Quotes(Trim(gTaskSettings.TaskName)) & " has been updated.", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            End If

            ' After Close the handler continues to the page check below, but CurrentPageNumber is
            ' 5 and equals LastPageNumber, so nothing further runs.
            Me.Close()
        End If
        ' Keeps the counter at or below LastPageNumber; each failing check in ToggleFrames
        ' subtracts one to undo this increment.
        If CurrentPageNumber < LastPageNumber Then
            CurrentPageNumber = CurrentPageNumber + 1
            ToggleFrames()
        End If

    End Sub

    'Frame visibility is done here
    Public Sub ToggleFrames()
        ' Shows the page for CurrentPageNumber after validating what that page needs: page 2 needs
        ' a report, page 3 a host or domain, page 4 a delivery option and addresses, page 5 a task
        ' name, run-as account and password. A failed check shows a message, decrements
        ' CurrentPageNumber and returns before navigation and header updates. Back also calls
        ' this, so returning to a page repeats its check.
        If CurrentPageNumber = 1 Then
            PageFrame.Navigate(ReportSelection)
        ElseIf CurrentPageNumber = 2 Then
            ' Rebuilds lstReport from the check boxes each time page 2 is entered, so unticking a
            ' report after going back takes effect.
            Call SELECTEDREPORTS()
            ' The list was just rebuilt, so an empty list means no box is ticked on page 1.
            If lstReport.Count = 0 Then
                System.Windows.MessageBox.Show("Select at least one report.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Undoes the increment made by the Next handler so the counter matches the page
                ' still on screen.
                CurrentPageNumber = CurrentPageNumber - 1
                Exit Sub
            Else
                PageFrame.Navigate(DomainSelection)
            End If

        ElseIf CurrentPageNumber = 3 Then
            ' Blocks only when both collections are empty; a domain chosen with no individual host
            ' or VM is enough to continue.
            If DomainSelection.Hostlist.Count = 0 And DomainSelection.HostsDomain.Count = 0 Then
                System.Windows.MessageBox.Show("Select at least one Host/VM.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                CurrentPageNumber = CurrentPageNumber - 1
                Exit Sub
            Else
                ' Page 3 controls are refilled from m_clsExportSettings on each entry, which is
                ' how saved settings appear in edit mode and how earlier entries return after
                ' Back.
                EXPORTREPORTSETTINGS(m_clsExportSettings)
                PageFrame.Navigate(ExportSettings)
            End If
        ElseIf CurrentPageNumber = 4 Then
            Dim strToAddress As String

            ' IsChecked is a nullable Boolean, so a box in the indeterminate state compares as
            ' neither True nor False and does not trigger this message.
            If ExportSettings.ExportCheckBox.IsChecked = False And ExportSettings.EmailCheckBox.IsChecked = False Then
                System.Windows.MessageBox.Show("Select Export or E-mail option.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                CurrentPageNumber = CurrentPageNumber - 1
                Exit Sub
            End If

            If ExportSettings.EmailCheckBox.IsChecked = True Then

                ' Checked against the raw text; a field holding only spaces passes here and is
                ' then rejected by GetAndValidateEmailAddress.
                If ExportSettings.ToAddressBox.Text = "" Then
                    System.Windows.MessageBox.Show("Enter a value for To address.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    CurrentPageNumber = CurrentPageNumber - 1
                    Exit Sub
                End If

                'Specify a valid email address.
                strToAddress = String.Empty
                ' Returns False when the field is blank or when any ';'-separated entry cannot be
                ' turned into an address that passes IsValidMailAddress.
                If (Not GetAndValidateEmailAddress(ExportSettings.ToAddressBox, strToAddress)) Then
                    System.Windows.MessageBox.Show("Enter a valid To address.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    CurrentPageNumber = CurrentPageNumber - 1
                    Exit Sub
                End If
                'Get mail server settings
                If gTaskSettings.Mode <> "Edit" Then
                    ' New mode only. When the dialog fields and the shared mail globals are all
                    ' empty, previously saved server and sender settings are loaded into the
                    ' dialog; when a dialog field is blank but the globals are not all empty, both
                    ' dialog fields are overwritten with the globals.
                    If mobjFormAdditionalMailSettings.SmtpServerBox.Text = String.Empty AndAlso mobjFormAdditionalMailSettings.FromBox.Text = String.Empty AndAlso Hyper_V_Suite_Common.mGlob.strmailserver = String.Empty AndAlso Hyper_V_Suite_Common.mGlob.strfromaddress = String.Empty Then
                        mGlob.GetPreviousSettings(mobjFormAdditionalMailSettings.SmtpServerBox.Text, mobjFormAdditionalMailSettings.FromBox.Text)
                    ElseIf mobjFormAdditionalMailSettings.SmtpServerBox.Text = "" OrElse mobjFormAdditionalMailSettings.FromBox.Text = "" Then
                        mobjFormAdditionalMailSettings.SmtpServerBox.Text = Hyper_V_Suite_Common.mGlob.strmailserver
                        mobjFormAdditionalMailSettings.FromBox.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
                    End If
                End If

                ' The dialog appears only if server or sender is still blank, with its To field
                ' prefilled from page 3.
                If mobjFormAdditionalMailSettings.SmtpServerBox.Text = "" Or mobjFormAdditionalMailSettings.FromBox.Text = "" Then
                    ' The To box on the dialog is filled for display; the addresses actually saved
                    ' come from page 3.
                    mobjFormAdditionalMailSettings.ToBox.Text = ExportSettings.ToAddressBox.Text.Trim
                    Dim GoBackState As System.Windows.Forms.DialogResult = Nothing
                    GoBackState = mobjFormAdditionalMailSettings.ShowDialog()

                    If GoBackState = System.Windows.Forms.DialogResult.OK Then
                        ' OK copies the four dialog fields into the shared mail globals that
                        ' SaveReportExportSettings later writes to each report row.
                        Hyper_V_Suite_Common.mGlob.strmailbody = mobjFormAdditionalMailSettings.MailBodyBox.Text
                        Hyper_V_Suite_Common.mGlob.strmailsubject = mobjFormAdditionalMailSettings.SubjectBox.Text
                        Hyper_V_Suite_Common.mGlob.strfromaddress = mobjFormAdditionalMailSettings.FromBox.Text
                        Hyper_V_Suite_Common.mGlob.strmailserver = mobjFormAdditionalMailSettings.SmtpServerBox.Text
                    ElseIf GoBackState = System.Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If
                End If
            End If

            ' Copies page 3 into m_clsExportSettings before page 4 is shown; the summary and the
            ' Finish branch read this copy, not the page controls.
            SaveExportReportSettings(m_clsExportSettings)

            ' Checks if the selection index is valid and executes only then.
            If (ShedulerSettings.ScheduleTaskCombo.SelectedIndex = -1) Then
                ' Load default schedule info
                schedInfo = ShedulerSettings.m_ScheduleInfo
                ' SelectedIndex is -1 only before a schedule type has ever been chosen, so
                ' defaults load on the first visit to page 4 and later visits keep the user's
                ' choices. New tasks get defaults; edited tasks get defaults overlaid with the
                ' stored schedule of gTaskSettings.TaskName.
                If gTaskSettings.Mode <> "Edit" Then
                    GetScheduleDetails(schedInfo)
                Else
                    ' Reads the existing task from the scheduler component and sets the page 4
                    ' controls from it.
                    GetScheduleDetails(Trim(gTaskSettings.TaskName), schedInfo)
                End If
            End If

            PageFrame.Navigate(ShedulerSettings)

        ElseIf CurrentPageNumber = 5 Then
            ' Task name and run-as account are checked only for new tasks; in edit mode the name
            ' box is read-only and both come from the existing task.
            If gTaskSettings.Mode <> "Edit" Then
                ' TASKNAMEVALIDATION also checks the monthly day and weekly days, so a bad
                ' schedule pattern also keeps the user on page 4.
                If (Not TASKNAMEVALIDATION(Trim(ShedulerSettings.TaskNameBox.Text), gTaskSettings.Mode)) Then
                    CurrentPageNumber = CurrentPageNumber - 1
                    Exit Sub
                Else
                    'Validate the user entered run as
                    If (Not IsValidRunAsName(ShedulerSettings.RunAsBox.Text)) Then
                        CurrentPageNumber = CurrentPageNumber - 1
                        Exit Sub
                    End If

                End If
            End If
            ' A password is required in both modes; Nothing and an all-blank value are rejected
            ' the same way, and focus moves to the password box.
            If Not IsNothing(ShedulerSettings.userPassword) Then
                If ShedulerSettings.userPassword.Trim = "" Then
                    System.Windows.MessageBox.Show("Enter a Password", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    CurrentPageNumber = CurrentPageNumber - 1
                    ' Focus is moved after the counter is decremented, while page 4 is still
                    ' displayed.
                    ShedulerSettings.PasswordBox.Focus()
                    Exit Sub
                End If
            Else
                System.Windows.MessageBox.Show("Enter a Password", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                CurrentPageNumber = CurrentPageNumber - 1
                ShedulerSettings.PasswordBox.Focus()
                Exit Sub
            End If

            ' The summary uses the trimmed values, the same ones the Finish branch saves under.
            Summary.TaskNameLabel.Content = Trim(ShedulerSettings.TaskNameBox.Text)
            Summary.RunAsLabel.Content = Trim(ShedulerSettings.RunAsBox.Text)
            BINDLISTBOX()
            BINDlISTBOXDETAILSLEVEL()
            ' BINDLISTBOX and BINDlISTBOXDETAILSLEVEL must run before navigation so the summary
            ' page opens already filled.
            PageFrame.Navigate(Summary)
        End If
        ' The caption set here is what the Next handler tests to choose between advancing and
        ' saving.
        If CurrentPageNumber = 5 Then
            NextButton.Content = "Finish"
        Else
            NextButton.Content = "Next"
        End If

        lblHeader_Init()
        lblheaderdescription_Init()
    End Sub

    ''' <summary>
    ''' Reads an existing scheduled job through the late-bound scheduler component into objInfo. The
    ''' first trigger's type selects which call fills the interval, weekday, month or idle fields; a
    ''' second Select reads dates, start time and repeat values for calendar-based types and clears
    ''' end date and repeat for the others. Under On Error Resume Next a call that raises is skipped
    ''' and the field it would have set keeps its previous value.
    ''' </summary>
    Private Function GetTaskDetails(ByRef strName As String, ByRef objInfo As ScheduleInfo) As Boolean
        On Error Resume Next

        Dim objHyperSuiteSchedule As Object = Nothing
        Dim objMainSchedule As Object = Nothing
        Dim objTriggerSchedule As Object = Nothing
        Dim objRunWeek As Object = Nothing
        Dim objMaxValue As Object = Nothing
        Dim objInterval As Object = Nothing
        Dim objMonths As Object = Nothing
        Dim objWeekDays As Object = Nothing
        Dim objWeeksChecked As Object
        Dim objWeeksDays As Object
        Dim objMonthsDays As Object

        ' Default result; only the two checks below set it to False.
        GetTaskDetails = True

        ' With no ScheduleInfo there is nothing to fill, so the function returns False before
        ' creating the component.
        If objInfo Is Nothing Then
            GetTaskDetails = False
            Exit Function
        End If

        'load the settings from the ScheduleMgr.dll
        Err.Clear()

        ' The handle string is the same one GetDefaultSchedule sets and CreateTask registers
        ' through AssociateProductScheduleHandle.
        objHyperSuiteSchedule = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objHyperSuiteSchedule.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

        ' Logs the failure and marks the result False but does not exit, so the calls below run
        ' against Nothing and their errors are skipped by On Error Resume Next.
        If Err.Number <> 0 Then
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "GetTaskDetails")
            Err.Clear()
            GetTaskDetails = False
        End If

        ' The name is stored before the lookup, so objInfo carries it even if the job cannot be
        ' read.
        objInfo.m_strTaskName = strName

        objMainSchedule = objHyperSuiteSchedule.Job(strName)
        ' Only the first trigger of the job is read.
        objTriggerSchedule = objMainSchedule.Schedule(1)
        objInfo.m_strRunAs = objMainSchedule.Account
        ' The raw type value is kept; GetScheduleDetails turns it into a combo index.
        objInfo.m_lScheduleType = objTriggerSchedule.ScheduleType

        ' Each branch fills the ScheduleInfo fields that GetScheduleDetails later copies into the
        ' page 4 controls: interval for Daily; interval and weekday text for Weekly; day and
        ' months for MonthlyByDay; week, weekday and months for MonthlyByWeek; idle values for
        ' OnIdle.
        Select Case objTriggerSchedule.ScheduleType
            Case ScheduleTaskRunType.Daily
                ' The interval is passed as a ByRef argument and filled by the component.
                objTriggerSchedule.GetDaysInterval(objInfo.m_varvnInterval)
            Case ScheduleTaskRunType.Weekly
                ' For Weekly, the first value is the week interval and the second the weekday text
                ' that GetScheduleDetails searches for each day's caption.
                objTriggerSchedule.GetWeekInfo(objInterval, objMaxValue)
                objInfo.m_varvnInterval = objInterval
                objInfo.m_varvmsMax = objMaxValue
            Case ScheduleTaskRunType.MonthlyByDay
                objTriggerSchedule.GetMonthlyDateInfo(objInterval, objMonths)
                objInfo.m_varvnInterval = objInterval
                objInfo.m_varMonthsSel = objMonths
            Case ScheduleTaskRunType.MonthlyByWeek
                objTriggerSchedule.GetMonthlyDOWInfo(objRunWeek, objWeekDays, objMonths)
                objInfo.m_lRunWeek = objRunWeek
                objInfo.m_lWeekDays = objWeekDays
                objInfo.m_varMonthsSel = objMonths
            Case ScheduleTaskRunType.Once
                ' For Once the start date is set here through ConvertToDisplayDate and then
                ' assigned again by the second Select below, which also handles Once.
                objInfo.m_strStartDate = CDate(ConvertToDisplayDate(objTriggerSchedule.StartDate))
            Case ScheduleTaskRunType.OnSystemStart, ScheduleTaskRunType.OnLogon
                'No Information needed For this schedule Type
            Case ScheduleTaskRunType.OnIdle
                ' For idle triggers the idle values come from the job itself, not from the
                ' trigger.
                objMainSchedule.GetTaskIdleTime(objInterval, objMonths)
                objInfo.m_varvnInterval = objInterval
                objInfo.m_varvmsMax = objMonths
        End Select

        ' Calendar-based types (Daily, Weekly, both monthly kinds and Once) carry dates, time and
        ' repeat settings; startup, logon and idle triggers do not.
        Select Case objTriggerSchedule.ScheduleType
            Case ScheduleTaskRunType.Daily, ScheduleTaskRunType.Weekly, _
                ScheduleTaskRunType.MonthlyByDay, ScheduleTaskRunType.MonthlyByWeek, _
                ScheduleTaskRunType.Once
                'Retrieve Start and End date and Time making sure they are in US format
                objInfo.m_strStartDate = CDate(Format(objTriggerSchedule.StartDate, "MM/dd/yyyy"))
                ' The date is formatted as month/day/year before CDate, the same as the start date
                ' above.
                objInfo.m_strEndDate = CDate(Format(objTriggerSchedule.EndDate, "MM/dd/yyyy"))
                objInfo.m_strStartTime = objTriggerSchedule.StartTime
                ' The end-date flag is True whenever the trigger reports a non-empty end date.
                objInfo.m_blnEndDate = objTriggerSchedule.EndDate <> ""

                objWeeksChecked = Nothing
                objWeeksDays = Nothing
                objMonthsDays = Nothing
                ' GetRepeatTask fills the three ByRef arguments; only the first two are kept
                ' below, as repeat interval and repeat duration.
                objTriggerSchedule.GetRepeatTask(objWeeksChecked, objWeeksDays, objMonthsDays)

                'Retrieve Repeat info
                objInfo.m_varRepeatCnt = CInt(objWeeksChecked)
                objInfo.m_varRepeatDur = CInt(objWeeksDays)
                ' Repeat is on only when both values are non-zero: 30 and 120 enable it, while 30
                ' and 0 leave it off.
                objInfo.m_blnRepeat = objInfo.m_varRepeatCnt <> 0 And objInfo.m_varRepeatDur <> 0
            Case Else
                'Not need for Startup,Logon,On Idle schedule Types
                objInfo.m_blnEndDate = False
                objInfo.m_blnRepeat = False
        End Select

        ' Releases the COM references before returning.
        objTriggerSchedule = Nothing
        objMainSchedule = Nothing
        objHyperSuiteSchedule = Nothing

    End Function

    ''' <summary>
    ''' Fills objInfo through GetDefaultSchedule, then resets the page 4 controls to a daily
    ''' schedule: every 1 day, weekly every 1 week on Monday, monthly on day 1 with the day option
    ''' selected, first week and day patterns, idle after 10 minutes. The controls are set whatever
    ''' GetDefaultSchedule returns; its result becomes this function's result.
    ''' </summary>
    Private Function GetScheduleDetails(ByRef objInfo As ScheduleInfo) As Boolean
        'Setting here the daily scheduled values.
        'These values will be set in UI Control below.
        GetScheduleDetails = GetDefaultSchedule(objInfo)
        ShedulerSettings.RunAsBox.Text = objInfo.m_strRunAs
        ' m_strStartTime holds a date-time string produced by GetDefaultSchedule, which CDate
        ' converts back for the picker.
        ShedulerSettings.StartTimePicker.Value = CDate(objInfo.m_strStartTime)
        ' Index 0 is the first combo entry, which the weekday and summary code read as "Daily".
        ShedulerSettings.ScheduleTaskCombo.SelectedIndex = 0
        ShedulerSettings.DayCombo.Text = CStr(1)
        ShedulerSettings.WeekCombo.Text = CStr(1)
        ShedulerSettings.MondayCheck.IsChecked = True
        ShedulerSettings.DayOption.IsChecked = True
        ShedulerSettings.MonthDayCombo.Text = CStr(1)
        ShedulerSettings.WeekPatternCombo.SelectedIndex = 0
        ShedulerSettings.DayPatternCombo.SelectedIndex = 0
        ShedulerSettings.MinuteCombo.Text = CStr(10)

    End Function

    ''' <summary>
    ''' Edit-mode loader: defaults first, then the stored job read by GetTaskDetails, then the page
    ''' 4 controls set from the stored values when the job exists. Each failure restores the cursor
    ''' and returns False.
    ''' </summary>
    Private Function GetScheduleDetails(ByRef strName As String, ByRef objInfo As ScheduleInfo) As Boolean
        On Error Resume Next

        Dim ScheduleExists As Boolean

        Me.Cursor = Cursors.Wait

        GetScheduleDetails = GetScheduleDetails(objInfo)
        If GetScheduleDetails = False Then
            Me.Cursor = Cursors.Arrow
            Exit Function
        End If

        ' IsTaskExists is asked before the details are read; its answer is stored negated in
        ' m_blnIsReCreated, so a job missing from the scheduler is flagged for re-creation.
        Err.Clear()
        ' ScheduleExists is True If task has Already been created
        ScheduleExists = mGlob.IsTaskExists(strName)

        ' GetTaskDetails overwrites the defaults just loaded with the stored values.
        GetScheduleDetails = GetTaskDetails(strName, objInfo)
        If Not (GetScheduleDetails) Then
            Me.Cursor = Cursors.Arrow
            Exit Function
        End If

        ' The control updates below run only when the job exists, so a missing job leaves the
        ' default controls with the stored name and account.
        objInfo.m_blnIsReCreated = Not ScheduleExists

        ' Name and account are set even when the job is missing, so page 4 shows them either way.
        ShedulerSettings.TaskNameBox.Text = objInfo.m_strTaskName
        ShedulerSettings.RunAsBox.Text = objInfo.m_strRunAs

        If ScheduleExists Then
            ' Schedule types below MonthlyByWeek use their enum value as the combo index;
            ' MonthlyByWeek and later types use the value minus one, one position earlier than
            ' their enum value.
            ShedulerSettings.ScheduleTaskCombo.SelectedIndex = IIf(objInfo.m_lScheduleType < ScheduleTaskRunType.MonthlyByWeek, objInfo.m_lScheduleType, objInfo.m_lScheduleType - 1)

            ' The branch is chosen by the combo's displayed text, so these strings must match the
            ' combo items exactly.
            Select Case ShedulerSettings.ScheduleTaskCombo.Text
                Case "Daily"
                    ShedulerSettings.DayCombo.Text = CStr(objInfo.m_varvnInterval)

                Case "Weekly"
                    ShedulerSettings.WeekCombo.Text = CStr(objInfo.m_varvnInterval)

                    ' A day box is ticked when its caption, with any '&' removed and upper-cased,
                    ' appears anywhere in m_varvmsMax. Example: caption "Monday" becomes "MONDAY",
                    ' and a stored value "MONDAY | FRIDAY" ticks Monday and Friday and clears the
                    ' other five boxes.
                    ShedulerSettings.SundayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.SundayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.MondayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.MondayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.TuesdayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.TuesdayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.WednesdayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.WednesdayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.ThursdayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.ThursdayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.FridayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.FridayCheck.Content, "&", ""))) > 0, True, False)
                    ShedulerSettings.SaturdayCheck.IsChecked = IIf(InStr(objInfo.m_varvmsMax, UCase(Replace(ShedulerSettings.SaturdayCheck.Content, "&", ""))) > 0, True, False)

                Case "Monthly"
                    ' MonthlyByDay enables only the day-of-month box; otherwise the week and
                    ' weekday pattern combos are enabled and set from the stored indices.
                    If objInfo.m_lScheduleType = ScheduleTaskRunType.MonthlyByDay Then
                        ShedulerSettings.DayOption.IsChecked = True
                        ShedulerSettings.DayPatternCombo.IsEnabled = False
                        ShedulerSettings.WeekPatternCombo.IsEnabled = False
                        ShedulerSettings.MonthDayCombo.IsEnabled = True
                        ' The stored interval is the day of the month for this type.
                        ShedulerSettings.MonthDayCombo.Text = objInfo.m_varvnInterval
                    Else
                        ShedulerSettings.TheOption.IsChecked = True
                        ShedulerSettings.MonthDayCombo.IsEnabled = False
                        ShedulerSettings.DayPatternCombo.IsEnabled = True
                        ShedulerSettings.WeekPatternCombo.IsEnabled = True
                        ' The stored week and weekday values are used directly as combo indices,
                        ' so their numbering must match the combo item order.
                        ShedulerSettings.WeekPatternCombo.SelectedIndex = objInfo.m_lRunWeek
                        ShedulerSettings.DayPatternCombo.SelectedIndex = objInfo.m_lWeekDays
                    End If

                Case "Once"
                    ' The stored start date goes into the once-only date picker; the time is set
                    ' in the Select below.
                    ShedulerSettings.OnceDatePicker.SelectedDate = objInfo.m_strStartDate

                Case "At System startup"
                    'Do Nothing

                Case "At Logon"
                    'Do Nothing

                Case "When idle"
                    ' For idle triggers the stored interval is the idle time shown in the minutes
                    ' combo.
                    ShedulerSettings.MinuteCombo.Text = CStr(objInfo.m_varvnInterval)
            End Select

            ' Indices 0 to 3 are the calendar-based entries; their start time is rebuilt from the
            ' stored date and time, joined by a space and wrapped in '#' before CDate.
            Select Case ShedulerSettings.ScheduleTaskCombo.SelectedIndex
                Case 0 To 3
                    ShedulerSettings.StartTimePicker.Value = CDate("#" & objInfo.m_strStartDate & " " & objInfo.m_strStartTime & "#")
            End Select
        End If

        ' Reached only after both loads succeeded.
        GetScheduleDetails = True

        Me.Cursor = Cursors.Arrow

    End Function

    ''' <summary>
    ''' Turns a month/day/year string with '/' or '-' separators into day-monthname-year. When no
    ''' '/' exists InStr returns 0, the Mid length becomes -1 and raises, and the cleared Err lets
    ''' the '-' form be tried. Example: month 3, day 15 in slash form gives "15-", the name
    ''' MonthName returns for 3, "-" and the year. If neither separator is found, month, day and
    ''' year stay 0.
    ''' </summary>
    Private Function ConvertToDisplayDate(ByVal strTime As String) As String

        On Error Resume Next

        Dim intMonth As Short
        Dim intDay As Short
        Dim intYear As Short

        Err.Clear()
        ' Assigning the Mid result to a Short converts it, so a non-numeric month also raises here
        ' and sends control to the '-' branch.
        intMonth = Mid(strTime, 1, InStr(strTime, "/") - 1)

        If Err.Number = 0 Then
            'MM/DD/YYYY
            strTime = Mid(strTime, InStr(strTime, "/") + 1)
            ' After the month is cut off, the remaining text starts with the day; the same cut is
            ' repeated to reach the year.
            intDay = Mid(strTime, 1, InStr(strTime, "/") - 1)
            strTime = Mid(strTime, InStr(strTime, "/") + 1)
            intYear = strTime
        Else
            'MM-DD-YYYY
            Err.Clear()
            ' Same parsing as the slash branch with '-' as separator.
            intMonth = Mid(strTime, 1, InStr(strTime, "-") - 1)
            If Err.Number = 0 Then
                strTime = Mid(strTime, InStr(strTime, "-") + 1)
                intDay = Mid(strTime, 1, InStr(strTime, "-") - 1)
                strTime = Mid(strTime, InStr(strTime, "-") + 1)
                intYear = strTime
            End If
        End If

        ' MonthName gives the month's name for the current culture, so the output text depends on
        ' the user's settings.
        Return intDay & "-" & MonthName(intMonth) & "-" & intYear

    End Function

    ''' <summary>
    ''' Fills objInfo with new-task defaults, then checks that the scheduler component can be
    ''' created and releases it right away. Returns False without changes when objInfo is Nothing,
    ''' and False with a message and a log entry when creation fails.
    ''' </summary>
    Private Function GetDefaultSchedule(ByRef objInfo As ScheduleInfo) As Boolean

        On Error Resume Next

        Const ONEDAY As Integer = 86400

        ' With no object to fill, the function returns before the defaults or the component check.
        If objInfo Is Nothing Then
            GetDefaultSchedule = False
            Exit Function
        End If

        Dim j As Short, intLastMonth As Short
        Dim objResult As Object
        Dim aryMonthNames As Object

        ' Set default values first
        With objInfo
            .m_strRunAs = Environ("USERDOMAIN") & "\" & Environ("USERNAME")
            ' 86400 / 288 = 300 seconds, so the default start time is five minutes after now.
            .m_strStartTime = CStr(DateAdd(DateInterval.Second, ONEDAY / 288, Now))
            .m_strStartDate = FormatDateTime(Today, DateFormat.GeneralDate)
            .m_blnEndDate = False
            .m_blnRepeat = False
            ' Month names are upper-cased and joined with " | ", e.g. "MARCH | APRIL" for two
            ' names. BINDLISTBOX splits this back on '|' and reads twelve entries as every month;
            ' CreateTask passes the string on as SelectedMonths.
            .m_varMonthsSel = ""
            .m_lScheduleType = ScheduleTaskRunType.Daily

            aryMonthNames = mGlob.GetMonthNames()
            If IsNothing(aryMonthNames) = False Then
                ' UBound gives the last index, so a twelve-name array loops j from 0 to 11 and
                ' appends the separator after every name except the last.
                intLastMonth = UBound(aryMonthNames)
                For j = 0 To intLastMonth
                    .m_varMonthsSel = .m_varMonthsSel & UCase(aryMonthNames(j))
                    If j < intLastMonth Then .m_varMonthsSel = .m_varMonthsSel & " | "
                Next j
            End If
            .m_strPassword = "."
        End With

        Err.Clear()
        ' Created only to confirm the component can be built; nothing is read from it before it is
        ' released.
        objResult = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")

        ' Under On Error Resume Next a failed CreateObject is seen only through Err, which was
        ' cleared just before the call.
        If Err.Number <> 0 Then
            MsgBox("Unable to create schedule component.", MsgBoxStyle.Critical, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "GetDefaultSchedule")
            Err.Clear()
            GetDefaultSchedule = False
            Exit Function
        End If

        ' The handle is assigned before the reference is dropped; any error from it is cleared and
        ' does not affect the result.
        objResult.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        Err.Clear()

        objResult = Nothing

        GetDefaultSchedule = True

    End Function

    ''' <summary>
    ''' Steps back one page and lets ToggleFrames redisplay it; because ToggleFrames runs the same
    ''' checks as on Next, returning to page 2 re-reads the report check boxes.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackButton.Click
        ' Page 1 has no earlier page, so Back does nothing there.
        If CurrentPageNumber > 1 Then
            'Setting the value so can go back to previous frame
            CurrentPageNumber = CurrentPageNumber - 1
            ToggleFrames()
        End If
    End Sub

    ''' <summary>
    ''' Header text follows CurrentPageNumber; a number outside 1 to 5 leaves the previous text.
    ''' </summary>
    Private Sub lblHeader_Init()
        If CurrentPageNumber = 1 Then
            HeaderLabel.Content = "Step 1 of 5: Report Selection"

        ElseIf CurrentPageNumber = 2 Then
            HeaderLabel.Content = "Step 2 of 5: Host/VM Selection"

        ElseIf CurrentPageNumber = 3 Then
            HeaderLabel.Content = "Step 3 of 5: Delivery Options"

        ElseIf CurrentPageNumber = 4 Then
            HeaderLabel.Content = "Step 4 of 5: Schedule Settings"

        ElseIf CurrentPageNumber = 5 Then
            HeaderLabel.Content = "Step 5 of 5: Summary"

        End If
    End Sub

    ''' <summary>
    ''' Same page mapping for the description line under the header.
    ''' </summary>
    Private Sub lblheaderdescription_Init()
        If CurrentPageNumber = 1 Then
            HeaderDescription.Text = " Select the desired report(s) using the checkboxes given below."

        ElseIf CurrentPageNumber = 2 Then
            HeaderDescription.Text = " Select the list of VMs for which you would like to generate the report."

        ElseIf CurrentPageNumber = 3 Then
            HeaderDescription.Text = " Select the report delivery options. You can Export and E-mail " &
                "the reports using the options below. In case of export option, for each task, a sub-folder " &
                "with the task name will be created under the specified export path. All selected reports " &
                "will be exported to a time-stamped folder in the format ""yyyy-mm-dd hh.mm.ss"" " &
                "under the task name folder."

        ElseIf CurrentPageNumber = 4 Then
            HeaderDescription.Text = " Enter a unique task name and specify its schedule settings. "

        ElseIf CurrentPageNumber = 5 Then
            HeaderDescription.Text = " Click Finish to save the task details."

        End If
    End Sub

    ''' <summary>
    ''' Closes without saving; the shown code writes nothing to the database before Finish.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' Builds a ScheduleTaskSettings from the page 4 controls and schedInfo, then saves it as a
    ''' scheduler task that runs HyperVSchedule.exe from the application folder under strRunAs with
    ''' strPassword. Returns the settings object, or Nothing after logging and showing the exception
    ''' message if any step throws.
    ''' </summary>
    Private Function CreateTask(ByVal strTaskName As String, ByVal strRunAs As String, ByVal strPassword As String) As ScheduleTaskSettings
        ' The function value is set at the start so the Try block fills it in place; the Catch
        ' replaces it with Nothing.
        CreateTask = New ScheduleTaskSettings
        Try
            'Once the task in database is created then the schedule is created and schedule Handle is registered
            Dim strDayonMonth As String = Nothing
            ' Both values are set on the ScheduleTaskSettings type itself, not on this instance,
            ' before the instance is filled.
            ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = System.Windows.Forms.Application.StartupPath & "\HyperVSchedule.exe"
            ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")

            ' Name, account and password come straight from the arguments; the Finish branch
            ' passes the trimmed name and run-as text.
            CreateTask.ScheduleTaskName = strTaskName
            CreateTask.UserName = strRunAs
            CreateTask.Password = strPassword

            ' New tasks are always created enabled.
            CreateTask.EnableSchedule = True

            ' Run-type fields are chosen by the combo's displayed text; Integer.Parse throws on
            ' non-numeric combo text, which the Catch turns into the failure message.
            Select Case ShedulerSettings.ScheduleTaskCombo.Text
                Case "Daily"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.Daily
                    CreateTask.DaysInterval = Integer.Parse(ShedulerSettings.DayCombo.Text.ToString)

                Case "Weekly"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.WeeklyTask
                    CreateTask.WeeksInterval = Integer.Parse(ShedulerSettings.WeekCombo.Text.ToString)
                    strDayonMonth = String.Empty
                    ' Day names are joined with " | " and upper-cased, so Monday and Friday ticked
                    ' give "MONDAY | FRIDAY"; the separator is added only once a name is already
                    ' present.
                    strDayonMonth = If(ShedulerSettings.SundayCheck.IsChecked, "Sunday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.MondayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Monday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.TuesdayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Tuesday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.WednesdayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Wednesday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.ThursdayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Thursday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.FridayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Friday", "")
                    strDayonMonth = strDayonMonth & If(ShedulerSettings.SaturdayCheck.IsChecked, If(strDayonMonth = String.Empty, "", " | ") & "Saturday", "")
                    ' Upper case matches the form GetScheduleDetails searches for when it ticks
                    ' the day boxes again.
                    CreateTask.SelectedWeekDays = strDayonMonth.ToUpper

                Case "Monthly"
                    ' The day option picks a day-of-month schedule; otherwise the week position
                    ' and weekday come from the two pattern combos' indices.
                    If ShedulerSettings.DayOption.IsChecked Then
                        CreateTask.ScheduleRunType = ScheduleTaskRunType.MonthlyDateTask
                        CreateTask.DayOfMonth = Integer.Parse(ShedulerSettings.MonthDayCombo.Text.ToString)
                    Else
                        CreateTask.ScheduleRunType = ScheduleTaskRunType.MonthlyDayTask
                        CreateTask.WeekPart = ShedulerSettings.WeekPatternCombo.SelectedIndex
                        CreateTask.WeekDays = ShedulerSettings.DayPatternCombo.SelectedIndex
                    End If

                    ' Months come from schedInfo in both monthly variants; the shown code sets
                    ' them only from the defaults or the stored job.
                    CreateTask.SelectedMonths = schedInfo.m_varMonthsSel

                Case "Once"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.Once
                    ' Once uses the picker's date, and its start time is set here because the
                    ' index-based Select below does not cover it.
                    CreateTask.StartDate = ShedulerSettings.OnceDatePicker.SelectedDate
                    CreateTask.StartTime = ShedulerSettings.StartTimePicker.Value.ToString("HH:mm")

                Case "At System startup"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.AtSystemStartup

                Case "At Logon"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.AtLogon

                Case "When idle"
                    CreateTask.ScheduleRunType = ScheduleTaskRunType.WhenIdle
                    CreateTask.IdleInterval = Integer.Parse(ShedulerSettings.MinuteCombo.Text.ToString)
            End Select

            ' The combo index is compared with run-type enum members: start time and the stored
            ' start date are set for indices equal to Daily, WeeklyTask or MonthlyDateTask, and
            ' only the start time for MonthlyDayTask.
            Select Case ShedulerSettings.ScheduleTaskCombo.SelectedIndex
                Case ScheduleTaskRunType.Daily, ScheduleTaskRunType.WeeklyTask, ScheduleTaskRunType.MonthlyDateTask
                    ' Times are written in 24-hour "HH:mm" form, e.g. 2:05 PM becomes "14:05".
                    CreateTask.StartTime = ShedulerSettings.StartTimePicker.Value.ToString("HH:mm")
                    CreateTask.StartDate = schedInfo.m_strStartDate
                Case ScheduleTaskRunType.MonthlyDayTask
                    CreateTask.StartTime = ShedulerSettings.StartTimePicker.Value.ToString("HH:mm")
            End Select
            ' End date and repeat values are copied from schedInfo only when their flags are set.
            If schedInfo.m_blnEndDate Then CreateTask.EndDate = schedInfo.m_strEndDate
            If schedInfo.m_blnRepeat Then
                CreateTask.RepeatInterval = schedInfo.m_varRepeatCnt
                CreateTask.RepeatDuration = schedInfo.m_varRepeatDur
            End If

            ' Nothing is saved to the scheduler until this call; any exception from it reaches the
            ' Catch below.
            CreateTask.SaveScheduleSettings()
        Catch ex As Exception
            ' Logs through the legacy Err object, then shows the exception's own message to the
            ' user.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ScheduleCreation", "CreateSchedule")
            MsgBox("The task could not be created. " & ex.Message, MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            ' Nothing signals failure to the Finish branch, which then skips its success message.
            CreateTask = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Clears lstReport and adds one name per ticked check box, in the fixed order below. The
    ''' "Category-Report" names are stored as Report Name and mapped back to check-box names by
    ''' SELECTPREVIOUSREPORTS.
    ''' </summary>
    Private Sub SELECTEDREPORTS()
        ' Clearing first keeps repeated visits to page 2 from adding the same name twice.
        lstReport.Clear()

        If ReportSelection.DiscoverySummaryCheckBox.IsChecked Then
            lstReport.Add("Discovery-Summary")
        End If
        If ReportSelection.DiscoveryManagementCheckBox.IsChecked Then
            lstReport.Add("Discovery-Management")
        End If

        If ReportSelection.MemorySummaryCheckBox.IsChecked Then
            lstReport.Add("Memory-Summary")
        End If

        If ReportSelection.NetworkingSummaryCheckBox.IsChecked Then
            lstReport.Add("Networking-Summary")
        End If
        If ReportSelection.NetworkingAdvancedFeaturesCheckBox.IsChecked Then
            lstReport.Add("Networking-Advanced Features")
        End If

        If ReportSelection.ProcessorSummaryCheckBox.IsChecked Then
            lstReport.Add("Processor-Summary")
        End If
        If ReportSelection.ProcessorConfigurationCheckBox.IsChecked Then
            lstReport.Add("Processor-Configuration")
        End If
        If ReportSelection.ProcessorNumaTopologyCheckBox.IsChecked Then
            lstReport.Add("Processor-NUMA Topology")
        End If

        If ReportSelection.ReplicationSummaryCheckBox.IsChecked Then
            lstReport.Add("Replication-Summary")
        End If
        If ReportSelection.CurrentStatusSummaryCheckBox.IsChecked Then
            lstReport.Add("CurrentStatus-Summary")
        End If

        If ReportSelection.SnapshotsSummaryCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Summary")
        End If
        If ReportSelection.SnapshotsIntegrationServicesCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Integration Services")
        End If
        If ReportSelection.SnapshotsManagementCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Management Actions")
        End If
        If ReportSelection.SnapshotsMemoryCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Memory")
        End If
        If ReportSelection.SnapshotsPermissionsCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Permissions")
        End If
        If ReportSelection.SnapshotsProcessorCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Processor")
        End If
        If ReportSelection.SnapshotsShowAllCheckBox.IsChecked Then
            lstReport.Add("Snapshots-Show All")
        End If

        If ReportSelection.HardDiskSummaryCheckBox.IsChecked Then
            lstReport.Add("HardDisk-Summary")
        End If
        If ReportSelection.HardDiskPermissionsCheckBox.IsChecked Then
            lstReport.Add("HardDisk-Permissions")
        End If

        If ReportSelection.IntegrationServicesSummaryCheckBox.IsChecked Then
            lstReport.Add("IntegrationServices-Summary")
        End If

        If ReportSelection.DvdDriveSummaryCheckBox.IsChecked Then
            lstReport.Add("DVDDrive-Summary")
        End If

        If ReportSelection.AllSettingsSummaryCheckBox.IsChecked Then
            lstReport.Add("VMSettings-All Settings")
        End If

    End Sub

    ''' <summary>
    ''' Opens the schedule database for the current backend and deletes every row for strTaskName
    ''' from tblScheduleTaskDetails and tblScheduledReports. Table names get the GetSQLTablesName
    ''' prefix and, on SQL, the resource suffix. Errors are logged and not rethrown, so the Finish
    ''' branch goes on inserting rows either way.
    ''' </summary>
    Private Sub CleanUpTaskSettings(ByVal strTaskName As String)
        Dim blnIsConnectionOpen As Boolean
        Dim cnTemp As Object = Nothing
        Dim rsTemp As Object = Nothing

        blnIsConnectionOpen = False

        Dim rsOpen As Boolean = False
        Dim strResSuffix As String = String.Empty
        Try
            ' MDB opens a new ADODB connection; SQL lets OpenDBConnectionEx supply the connection
            ' object.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                cnTemp = CreateObject("ADODB.Connection")
                blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, mGlob.GObj_DataHandler.DbName("Schedule"))
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
                'get the resource suffix to the database name
                strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
            End If
            If blnIsConnectionOpen Then
                ' The task name is wrapped by Quotes before being joined into the statement.
                cnTemp.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScheduleTaskDetails] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))
                cnTemp.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScheduledReports] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
                End If
            End If
        Catch ex As Exception
            ' Failures here are only logged; the user sees no message.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, cStrHelpFormName, "CleanUpTaskSettings")
        End Try
    End Sub

    ''' <summary>
    ''' Adds rows to tblScheduleTaskDetails for one report of one task. With blnIsHostResource True
    ''' a single row with an empty VM Name is written; otherwise one row per entry of lsthosts, so
    ''' an empty list with the flag False writes nothing. The two Y/N columns mirror the Boolean
    ''' arguments.
    ''' </summary>
    Private Sub SaveScheduledReports(ByVal strTaskname As String, ByVal strReportName As String, ByVal strDomainName As String, ByVal strHostname As String, ByVal lsthosts As List(Of String), ByVal blnIsHostResource As Boolean, ByVal blnIsScanProfile As Boolean)
        Dim blnOpen As Boolean
        Dim cnnAppDB As Object = Nothing
        Dim rsTaskDetails As Object = Nothing
        blnOpen = False
        Dim rsObj As Boolean = False
        Dim tableName As String = String.Empty
        ' Connection setup is the same as in the other save methods; on SQL the table name also
        ' gets the resource suffix.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnnAppDB = CreateObject("ADODB.Connection")
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnnAppDB, mGlob.GObj_DataHandler.DbName("Schedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnnAppDB, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            tableName = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTaskDetails = CreateObject("ADODB.Recordset")
                ' "where 1=2" matches no row, giving an empty recordset with the table's columns
                ' that AddNew can append to.
                rsObj = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTaskDetails, "Select * from tblScheduleTaskDetails where 1=2", cnnAppDB, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                rsObj = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnnAppDB, rsTaskDetails, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & tableName & "tblScheduleTaskDetails] where 1=2")
            End If
            If rsObj Then
                Dim lstAddress As New List(Of String)
                Dim strToAddress As String = String.Empty

                ' The host-resource row carries the domain and host arguments and no VM name.
                If blnIsHostResource Then
                    rsTaskDetails.AddNew()
                    rsTaskDetails("TaskName") = strTaskname
                    rsTaskDetails("Report Name") = strReportName
                    rsTaskDetails("Host Name") = strHostname
                    rsTaskDetails("Domain Name") = strDomainName
                    rsTaskDetails("VM Name") = ""
                    rsTaskDetails("IsHostResource") = IIf(blnIsHostResource, "Y", "N")
                    rsTaskDetails("IsScanProfile") = IIf(blnIsScanProfile, "Y", "N")
                    rsTaskDetails.Update()

                Else
                    ' One row per VM name, each committed by its own Update.
                    For Each strVMname As String In lsthosts
                        rsTaskDetails.AddNew()

                        rsTaskDetails("TaskName") = strTaskname
                        rsTaskDetails("Report Name") = strReportName
                        rsTaskDetails("Domain Name") = strDomainName
                        rsTaskDetails("Host Name") = strHostname
                        rsTaskDetails("VM Name") = strVMname
                        rsTaskDetails("IsHostResource") = IIf(blnIsHostResource, "Y", "N")
                        rsTaskDetails("IsScanProfile") = IIf(blnIsScanProfile, "Y", "N")
                        rsTaskDetails.Update()
                    Next

                End If
                ' Cleared after the rows are written; every save method here clears the same flag.
                m_clsExportSettings.IsDirty = False
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTaskDetails)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTaskDetails)
                End If

            End If
            ' Once the connection opened, it is closed whether or not the recordset did.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnnAppDB)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnnAppDB)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts the task name as a new row in tblScheduleMain, through an empty recordset on MDB and
    ''' an INSERT statement on SQL. m_blnTaskSaved starts True and is set False only by Err_Proc,
    ''' which logs the error and resumes at Exit_Proc.
    ''' </summary>
    Private Sub SaveScheduledTask(ByRef strTaskname As String)
        On Error GoTo Err_Proc
        ' Set before any work so that a run with no error reports success.
        m_blnTaskSaved = True
        Dim blnIsConnectionOpen As Boolean
        Dim cnTemp As Object = Nothing
        blnIsConnectionOpen = False
        Dim rsTemp As Object
        Dim rsOpen As Boolean
        Dim strSqlSelect As String
        Dim strResSuffix As String = String.Empty
        rsTemp = Nothing
        rsOpen = False
        strSqlSelect = String.Empty

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnTemp = CreateObject("ADODB.Connection")
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, mGlob.GObj_DataHandler.DbName("Schedule"))
            ' Only the MDB path uses this select; the SQL path builds its own INSERT below.
            strSqlSelect = "Select * From [tblScheduleMain] Where 1=2"
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnIsConnectionOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                ' A forward-only, optimistic recordset is enough for adding a single row.
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTemp, strSqlSelect, cnTemp, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                If rsOpen Then
                    rsTemp.AddNew()

                    rsTemp("TaskName") = strTaskname
                    rsTemp.Update()
                End If
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
            Else
                Dim strSqlInsert As String = "Insert Into [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScheduleMain] " & "Values (" & Hyper_V_Suite_Common.mGlob.Quotes(strTaskname) & ")"
                cnTemp.Execute(strSqlInsert, System.Reflection.Missing.Value, Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
            End If
        End If

' Reached from the normal path and from Err_Proc, so the backend's close helper runs on every
' exit.
Exit_Proc:
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
        End If
        Exit Sub

Err_Proc:
        ' Any error raised after On Error GoTo lands here, so a failed open or insert both report
        ' the task as not saved.
        m_blnTaskSaved = False
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmPowerExport", "SaveTaskInDB")
        Resume Exit_Proc

    End Sub

    ''' <summary>
    ''' Copies m_clsExportSettings onto page 3 and into the mail dialog. Mail fields are copied only
    ''' when e-mail is enabled; the export path is always copied, and the format combo selects the
    ''' last item whose Content equals ExportFormat, keeping its current selection when none
    ''' matches.
    ''' </summary>
    Private Sub EXPORTREPORTSETTINGS(ByRef objPowerExportSettings As Global.App.Scheduling.UI.ExportSettings)
        Dim objitemFrmat As ComboBoxItem
        ' The saved Booleans are turned into the nullable values the check boxes expect.
        ExportSettings.ExportCheckBox.IsChecked = IIf(objPowerExportSettings.ExportReport = True, True, False)
        ExportSettings.EmailCheckBox.IsChecked = IIf(objPowerExportSettings.EmailReport = True, True, False)
        If ExportSettings.EmailCheckBox.IsChecked Then
            ExportSettings.ToAddressBox.Text = objPowerExportSettings.DisplayName
            ' The e-mail format is assigned as the selected item; the loop below can then replace
            ' it with the matching export format item.
            ExportSettings.ExportTypeCombo.SelectedItem = objPowerExportSettings.EmailFormat
            ExportSettings.CompressCheckBox.IsChecked = IIf(objPowerExportSettings.ISZIP = True, True, False)
            mobjFormAdditionalMailSettings.SmtpServerBox.Text = objPowerExportSettings.SMTPServer
            mobjFormAdditionalMailSettings.FromBox.Text = objPowerExportSettings.FromAddress
            mobjFormAdditionalMailSettings.SubjectBox.Text = objPowerExportSettings.MailSubject
            mobjFormAdditionalMailSettings.ToBox.Text = ExportSettings.ToAddressBox.Text.Trim
            mobjFormAdditionalMailSettings.MailBodyBox.Text = objPowerExportSettings.MailBody
        End If
        ExportSettings.ExportPathBox.Text = objPowerExportSettings.ExportPath
        ' Each item is a ComboBoxItem, so matching is done on its Content text.
        For Each objitemFrmat In ExportSettings.ExportTypeCombo.Items
            If objitemFrmat.Content = objPowerExportSettings.ExportFormat Then
                ExportSettings.ExportTypeCombo.SelectedItem = objitemFrmat
            End If
        Next

    End Sub

#Region "Fill the reports in to DataBase with its Selected Host and Domain "
    ''' <summary>
    ''' GetSelectedReports reads the reports saved for the task from the database.
    ''' </summary>
    ''' <param name="strDatabaseName"></param>
    ''' <param name="strTaskName"></param>
    ''' <param name="lstReports"></param>
    ''' <remarks></remarks>
    Public Sub GetSelectedReports(ByVal strDatabaseName As String, ByVal strTaskName As String, ByRef lstReports As List(Of String))
        ' Appends the Report Name of each tblScheduledReports row for strTaskName to lstReport,
        ' opening strDatabaseName with the backend's own helpers. On SQL the table name gets
        ' "Info" before tblScheduledReports. Any error jumps to mycleanup, which closes recordset
        ' and connection and keeps whatever names were already added.
        On Error GoTo Err_Proc

        Dim blnopen As Boolean
        Dim cnTemp As Object = Nothing
        Dim rsTemp As Object = Nothing
        blnopen = False
        Dim rsOpen As Boolean = False
        Dim strWhereClause As String

        Dim strResSuffix As String = String.Empty
        ' On MDB the suffix stays empty, so only the GetSQLTablesName prefix precedes the table
        ' name.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then strResSuffix = "Info"
        Dim strQueryTable As String = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScheduledReports]"
        strWhereClause = " WHERE [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName)
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnTemp = CreateObject("ADODB.Connection")
            blnopen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, strDatabaseName)
        Else
            blnopen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, strDatabaseName)
        End If
        If blnopen Then

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTemp = CreateObject("ADODB.Recordset")
                ' A read-only, forward-only recordset is enough for one pass over the names.
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTemp, "SELECT [Report Name] FROM " & strQueryTable & strWhereClause, cnTemp, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnTemp, rsTemp, "SELECT [Report Name] FROM " & strQueryTable & strWhereClause)
            End If
            If rsOpen Then
                ' Names are appended in the order the database returns them; since
                ' CleanUpTaskSettings and the Finish branch write one row per report, each name
                ' appears once per save.
                Do While Not rsTemp.EOF
                    lstReport.Add(CStr(rsTemp("Report Name").Value))
                    rsTemp.MoveNext()
                Loop
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTemp)
            End If
        End If
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
        End If

' Both the normal path and the error path end here, so the backend's close helpers run before
' every exit.
mycleanup:
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTemp)
        End If
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
        End If
        Exit Sub

Err_Proc:
        Resume mycleanup
    End Sub
#End Region

#Region "SetInitialEmailSettings Check email settings and retrieve them if any are available"
    ''' <summary>
    ''' Loads previously saved SMTP server and sender into the shared mail globals, then sets the
    ''' default subject and body. Scheduler_Loaded calls it first, so in edit mode the task's saved
    ''' values overwrite these. Failures are only logged.
    ''' </summary>
    Public Sub SetInitialEmailSettings()
        Try
            'Check if email server or SMTP server has been set
            mGlob.GetPreviousSettings(Hyper_V_Suite_Common.mGlob.strmailserver, Hyper_V_Suite_Common.mGlob.strfromaddress)
            'if the settings are available assign those to variables used during email
            Hyper_V_Suite_Common.mGlob.strmailsubject = "Reports generated by Hyper-V Management Suite"
            ' Subject and body defaults are set even when no saved server or sender exists.
            Hyper_V_Suite_Common.mGlob.strmailbody = "Please find the attached report generated by Hyper-V Management Suite"
        Catch ex As Exception
            'This error message and absence of mail server info is not important at this stage
            ' Not showing this error message to the user
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, cStrHelpFormName, "SetInitialEmailSettings")
        End Try
    End Sub

    ''' <summary>
    ''' True only for a non-empty name accepted by IsValidAccountName; each False path shows its own
    ''' message. If IsValidAccountName throws, the error is logged and the function returns its
    ''' default False without a message.
    ''' </summary>
    Public Function IsValidRunAsName(ByVal strRunAsUserName As String) As Boolean
        Try
            If Not String.IsNullOrEmpty(strRunAsUserName) Then
                If Hyper_V_Suite_Common.mGlob.IsValidAccountName(strRunAsUserName) Then
                    IsValidRunAsName = True
                Else
                    IsValidRunAsName = False
                    System.Windows.MessageBox.Show("Enter a valid user name in domain\username format.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
            Else
                IsValidRunAsName = False
                System.Windows.MessageBox.Show("Enter a value for 'Run As'.", Hyper_V_Suite_Common.mVariables.GStr_MsgCap, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-frmScheduleSettings", "IsValidRunAsName")
        End Try
    End Function

    ''' <summary>
    ''' Splits the page 3 To text on ';', keeps entries containing '@' as typed (trimmed) and
    ''' resolves the others through a directory lookup, then blanks any entry IsValidMailAddress
    ''' rejects. Surviving entries are rejoined with ';' into strToAddress. Returns False for a
    ''' blank field or when any entry ends up blank, including the empty entry a trailing ';'
    ''' creates.
    ''' </summary>
    Public Function GetAndValidateEmailAddress(ByVal ToTextBox As System.Windows.Forms.RichTextBox, ByRef strToAddress As String) As Boolean
        GetAndValidateEmailAddress = False
        Dim intCounter As Integer
        Dim objADADHelper As ActiveDirectory
        Dim ToAddress() As String = {}
        Try
            'Put the values entered in the textbox into an array of email values. Keep in mind that there
            'is a chance the entries are separated with semi-colons.

            If Not String.IsNullOrEmpty(ExportSettings.ToAddressBox.Text.Trim) Then
                ' Split keeps empty entries, so ";;" gives three empty strings, each of which
                ' makes the result False below.
                ToAddress = ExportSettings.ToAddressBox.Text.Split(";"c)

                For intCounter = 0 To ToAddress.GetUpperBound(0)
                    ' Empty entries skip the lookup and are blanked directly.
                    If Not String.IsNullOrEmpty(ToAddress(intCounter)) Then
                        ' Any entry containing '@' is taken as an address without a directory
                        ' lookup; IsValidMailAddress then checks its form.
                        If ToAddress(intCounter).Contains("@") Then
                            'If the text contains "@" then this is a valid email address
                            strToAddress = ToAddress(intCounter).Trim
                        Else
                            'Resolve the display name to an e-mail address in the directory
                            objADADHelper = New ActiveDirectory("Hyper-V Management Suite", "HyperVManagementSuite", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVSuiteErrorLog.Log"))
                            ' A new directory helper is created for each entry that needs a
                            ' lookup; the result comes back through strToAddress.
                            objADADHelper.GetEMailAddressForADObjects(ToAddress(intCounter).Trim, strToAddress)
                        End If
                        ' The resolved or trimmed address replaces the raw entry in the array.
                        ToAddress(intCounter) = strToAddress
                    Else
                        'ie, address is empty string
                        ToAddress(intCounter) = String.Empty
                    End If
                    ' Entries failing the form check become empty, which the loop below turns into
                    ' a False result.
                    If Not IsValidMailAddress(ToAddress(intCounter)) Then
                        ToAddress(intCounter) = String.Empty
                    End If
                Next
                ' Set True after the first pass; the second loop can still set it back to False.
                GetAndValidateEmailAddress = True
            Else
                GetAndValidateEmailAddress = False
            End If

            ' strToAddress is rebuilt from the cleaned array. Two valid entries give True and both
            ' joined by ';'; a trailing ';' adds a blank entry, so the result is False while
            ' strToAddress holds only the first address.
            strToAddress = ""

            For intCounter = 0 To ToAddress.GetUpperBound(0)
                If String.IsNullOrEmpty(ToAddress(intCounter)) Then
                    GetAndValidateEmailAddress = False
                Else
                    ' Entry 0 is added without a separator and later entries after ';'.
                    If intCounter = 0 Then 'to avoid a semicolon at the beginning of the string
                        strToAddress = strToAddress & ToAddress(intCounter)
                    Else
                        strToAddress = strToAddress & ";" & ToAddress(intCounter)
                    End If

                End If
            Next

        Catch ex As Exception
            ' On an exception strToAddress is cleared and the result keeps whatever value it had
            ' when the error occurred.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-frmScheduleSettings", "GetAndValidateEmailAddress")
            strToAddress = ""
        End Try
    End Function

    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        'This function checks for validity of the email address.
        IsValidMailAddress = False
        Dim addressSplit() As String = {}
        Try
            'To account for cases when string is passed containing leading or trailing spaces
            'or when an empty string is passed.
            If Not String.IsNullOrEmpty(EmailAddress) Then
                ' Trimming happens before every check, so surrounding spaces never cause a
                ' rejection.
                EmailAddress = EmailAddress.Trim
                If Not EmailAddress.Contains("@") Then
                    Exit Function
                End If
                'First and last chars cannot be a dot
                If EmailAddress.StartsWith(".") Then
                    ' Each failed rule returns with the default False already set at the top.
                    Exit Function
                End If
                If EmailAddress.EndsWith(".") Then
                    Exit Function
                End If
                'double dots are not allowed
                If EmailAddress.Contains("..") Then
                    Exit Function
                End If
                'the @ cannot be the first or the last
                If EmailAddress.StartsWith("@") Then
                    Exit Function
                End If
                If EmailAddress.EndsWith("@") Then
                    Exit Function
                End If

                'split to get domain address
                addressSplit = EmailAddress.Split("@"c)
                ' Split on '@' yields one more part than there are '@' signs, so an upper bound
                ' above 1 means two or more '@'.
                If addressSplit.GetUpperBound(0) > 1 Then
                    'ie more than 1 "@"
                    Exit Function
                End If
                'The domain address should have at least one dot
                If Not addressSplit(1).Contains(".") Then
                    Exit Function
                End If
                'the domain name cannot start with a dash
                If addressSplit(1).StartsWith("-") Then
                    Exit Function
                End If
                'the local part cannot end with a dot
                If addressSplit(0).EndsWith(".") Then
                    Exit Function
                End If
                ' Reached only when every rule above passed.
                IsValidMailAddress = True
            End If
        Catch ex As Exception
            ' Any exception is logged and counts as an invalid address.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-frmScheduleSettings", "IsValidMailaddress")
            IsValidMailAddress = False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Saves the export settings entered on the delivery options page
    ''' </summary>
    ''' <param name="mexportsettings"></param>
    ''' <remarks></remarks>
    Private Sub SaveExportReportSettings(ByRef mexportsettings As Global.App.Scheduling.UI.ExportSettings)
        ' Copies page 3 into mexportsettings. SMTP server and sender go through
        ' GetPreviousSettings, while subject and body come from the shared mail globals set by the
        ' dialog or the loaded task.
        mexportsettings.ExportReport = ExportSettings.ExportCheckBox.IsChecked
        mexportsettings.ExportPath = ExportSettings.ExportPathBox.Text.Trim
        mexportsettings.ExportFormat = ExportSettings.ExportTypeCombo.Text.ToString
        mexportsettings.EmailReport = ExportSettings.EmailCheckBox.IsChecked
        ' The trimmed To text is stored twice, as SentAddress and as DisplayName; later code
        ' resolves SentAddress through the directory and shows DisplayName on page 3.
        mexportsettings.SentAddress = ExportSettings.ToAddressBox.Text.Trim
        mexportsettings.DisplayName = ExportSettings.ToAddressBox.Text.Trim
        'track the mail server / email address
        mGlob.GetPreviousSettings(mexportsettings.SMTPServer, mexportsettings.FromAddress)
        mexportsettings.MailBody = Hyper_V_Suite_Common.mGlob.strmailbody
        mexportsettings.MailSubject = Hyper_V_Suite_Common.mGlob.strmailsubject
        ' A null IsChecked counts as unchecked here, so ISZIP becomes False.
        If ExportSettings.CompressCheckBox.IsChecked Then
            mexportsettings.ISZIP = True
        Else
            mexportsettings.ISZIP = False
        End If
    End Sub

    ''' <summary>
    ''' Builds the one-line schedule text on the summary page. For the first four combo entries a
    ''' time part comes first: "At" plus the start time, or, with repeat on, "Every N
    ''' minute(s)/hour(s) from &lt;time&gt; for N minute(s)/hour(s)". The combo text then adds the
    ''' pattern, and calendar types end with the start date and, if set, the end date. Once,
    ''' startup, logon and idle return early, and the last three replace the whole text.
    ''' </summary>
    Private Sub BINDLISTBOX()
        Dim i As Short
        Dim Month() As String
        Dim strWeekDays As String
        ' Reads the values loaded for page 4; the method does not change schedInfo.
        Dim currScheduleInfo As ScheduleInfo = schedInfo

        Summary.ScheduleTextBox.Text = ""
        ' Indices below 4 are the calendar-based entries that have a start time.
        If ShedulerSettings.ScheduleTaskCombo.SelectedIndex < 4 Then
            If currScheduleInfo.m_blnRepeat Then
                Summary.ScheduleTextBox.Text = "Every "

                ' Values divisible by 60 are shown in hours: 120 gives "2 hour(s)", 90 gives "90
                ' minute(s)".
                If currScheduleInfo.m_varRepeatCnt Mod 60 = 0 Then
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & currScheduleInfo.m_varRepeatCnt / 60 & " hour(s)"
                Else
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & currScheduleInfo.m_varRepeatCnt & " minute(s)"
                End If

                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " from "
                ' MakeTime turns the picker value into the 12-hour text shown here.
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & MakeTime(ShedulerSettings.StartTimePicker.Value) & " for "

                If currScheduleInfo.m_varRepeatDur Mod 60 = 0 Then
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & currScheduleInfo.m_varRepeatDur / 60 & " hour(s)"
                Else
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & currScheduleInfo.m_varRepeatDur & " minute(s)"
                End If
            Else
                ' Without repeat, the text starts with the single start time.
                Summary.ScheduleTextBox.Text = "At "
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & MakeTime(ShedulerSettings.StartTimePicker.Value)
            End If
        End If

        ' The pattern is chosen by the combo's displayed text, the same strings CreateTask and
        ' GetScheduleDetails use.
        Select Case ShedulerSettings.ScheduleTaskCombo.Text
            Case "Daily"
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " every "

                ' Comparing combo text with 1 converts the text to a number, so "1" reads "every
                ' day" and "3" reads "every 3 days".
                If ShedulerSettings.DayCombo.Text = 1 Then
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & "day"
                Else
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & ShedulerSettings.DayCombo.Text & " days"
                End If

            Case "Weekly"
                strWeekDays = ""
                ' The first three letters of each ticked day's caption are used, e.g. "Monday"
                ' gives "Mon".
                If ShedulerSettings.SundayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.SundayCheck.Content), 3) & ", "
                If ShedulerSettings.MondayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.MondayCheck.Content), 3) & ", "
                If ShedulerSettings.TuesdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.TuesdayCheck.Content), 3) & ", "
                If ShedulerSettings.WednesdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.WednesdayCheck.Content), 3) & ", "
                If ShedulerSettings.ThursdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.ThursdayCheck.Content), 3) & ", "
                If ShedulerSettings.FridayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.FridayCheck.Content), 3) & ", "
                If ShedulerSettings.SaturdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.SaturdayCheck.Content), 3) & ", "

                If strWeekDays <> "" Then
                    ' Removes the trailing ", " left by the last day, e.g. "Mon, Fri, " becomes
                    ' "Mon, Fri". With no day ticked nothing is added for the weekly part.
                    strWeekDays = Strings.Left(strWeekDays, Len(strWeekDays) - 2)
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " every " & strWeekDays & " of every "

                    If ShedulerSettings.WeekCombo.Text = 1 Then
                        Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & "week"
                    Else
                        Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & ShedulerSettings.WeekCombo.Text & " weeks"
                    End If
                End If

            Case "Monthly"
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " on "
                If ShedulerSettings.DayOption.IsChecked Then
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & "day " & ShedulerSettings.MonthDayCombo.Text
                ElseIf ShedulerSettings.TheOption.IsChecked = True Then
                    ' The week pattern is lower-cased and the weekday cut to three letters,
                    ' producing text like "the first Mon".
                    Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & "the " & LCase(ShedulerSettings.WeekPatternCombo.Text) & " " & Strings.Left(ShedulerSettings.DayPatternCombo.Text, 3)
                End If
                strWeekDays = "every month"
                ' Twelve '|'-separated names (upper bound 11) read as "every month"; otherwise
                ' each trimmed name is shortened to a capital plus two lower-case letters, e.g.
                ' "MARCH" becomes "Mar".
                Month = Split(currScheduleInfo.m_varMonthsSel, "|")
                If UBound(Month) <> 11 Then
                    strWeekDays = ""
                    For i = 0 To UBound(Month)
                        Month(i) = Trim(Month(i))
                        strWeekDays = strWeekDays & UCase(Strings.Left(Month(i), 1)) & LCase(Mid(Month(i), 2, 2)) & ", "
                    Next
                    ' Len is non-zero whenever a name was added; the trailing ", " is then
                    ' removed.
                    If Len(strWeekDays) Then strWeekDays = Strings.Left(strWeekDays, Len(strWeekDays) - 2)
                End If
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " of " & strWeekDays

            Case "Once"
                ' Once uses the picker date and skips the start and end date text below.
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " on " & ShedulerSettings.OnceDatePicker.SelectedDate
                Exit Sub
            Case "At System startup"
                ' Event-triggered types replace any time text built above with a fixed sentence.
                Summary.ScheduleTextBox.Text = "Run at system startup"
                Exit Sub
            Case "At Logon"
                Summary.ScheduleTextBox.Text = "Run at user logon"
                Exit Sub
            Case "When idle"
                Summary.ScheduleTextBox.Text = "Run When idle"
                Exit Sub

        End Select
        ' The start date is formatted with the general date format and appended after the pattern.
        If Not IsNothing(currScheduleInfo.m_strStartDate) Then
            Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & ", starting " & FormatDateTime(currScheduleInfo.m_strStartDate, DateFormat.GeneralDate)
        End If
        ' The end date is shown only when the end-date flag is set and a value exists.
        If currScheduleInfo.m_blnEndDate Then
            If Not IsNothing(currScheduleInfo.m_strEndDate) Then
                Summary.ScheduleTextBox.Text = Summary.ScheduleTextBox.Text & " and ending " & FormatDateTime(currScheduleInfo.m_strEndDate, DateFormat.GeneralDate)
            End If
        End If
        currScheduleInfo = Nothing
    End Sub

    ''' <summary>
    ''' Formats a time as a two-digit 12-hour "hh:mm" plus AM or PM. Hours above 12 lose 12 while 12
    ''' and 0 stay, so 14:05 gives "02:05" and 0:30 gives "00:30"; the suffix already begins with a
    ''' space, and another space is placed before it.
    ''' </summary>
    Private Function MakeTime(ByVal strTime As DateTime) As String
        Dim intHour As Short
        Dim intMinute As Short
        Dim strAMPM As String
        Dim strResult As String

        intHour = Hour(strTime)
        intMinute = Minute(strTime)

        ' Hours 0 to 11 are AM, 12 to 23 PM.
        strAMPM = CStr(IIf(intHour < 12, " AM", " PM"))

        ' Hour 12 is kept, so noon reads "12:00" with PM.
        If intHour > 12 Then intHour = intHour - 12

        strResult = Format(intHour, "0#") & ":" & Format(intMinute, "0#") & " " & strAMPM

        MakeTime = strResult

    End Function

    ''' <summary>
    ''' Fills the summary list with one SummaryItem per report in lstReport. Export columns stay
    ''' blank when exporting is off; the e-mail column shows the directory-resolved addresses joined
    ''' by ';', or the raw To text when none resolve.
    ''' </summary>
    Private Sub BINDlISTBOXDETAILSLEVEL()
        Dim strHostReport As String
        Dim detaillistbox As ObservableCollection(Of SummaryItem) = New ObservableCollection(Of SummaryItem)()
        ' Export folder is the export path plus the task name with one '\' between: "D:\Out" and
        ' "D:\Out\" with task "Nightly" both give "D:\Out\Nightly"; an empty path gives
        ' "\Nightly".
        If Right(m_clsExportSettings.ExportPath, 1) <> "\" Then
            strHostReport = m_clsExportSettings.ExportPath & "\" & Trim(ShedulerSettings.TaskNameBox.Text)
        Else
            strHostReport = m_clsExportSettings.ExportPath & Trim(ShedulerSettings.TaskNameBox.Text)
        End If

        For Each strReport As String In lstReport

            Dim data As New SummaryItem
            data.ReportName = strReport

            ' Every report row shows the same folder and format, since one delivery setting covers
            ' the whole task.
            If m_clsExportSettings.ExportReport Then
                data.ExportFolder = strHostReport
                data.ExportAs = m_clsExportSettings.ExportFormat
            Else
                data.ExportFolder = ""
                data.ExportAs = ""
            End If

            ' Each report resolves the same To text again, so one directory lookup per entry runs
            ' per report.
            If m_clsExportSettings.EmailReport = True Then    'The email addresses can be seen in the summary page
                Dim strToAddressInOneString As String = String.Empty
                Dim EmailAddresss As List(Of String) = New List(Of String)
                EmailAddresss = GetEmailAddress(m_clsExportSettings.SentAddress)
                If EmailAddresss.Count > 0 Then
                    For Each strToAddress As String In EmailAddresss
                        ' Every address gets a ';' in front, so the leading one is removed below;
                        ' a trailing ';' is stripped too if present.
                        strToAddressInOneString = strToAddressInOneString & ";" & strToAddress
                    Next
                    'the string begins with a semicolon. this needs to be removed
                    If strToAddressInOneString.EndsWith(";") Then
                        strToAddressInOneString = strToAddressInOneString.Remove(strToAddressInOneString.Length - 1, 1)
                    End If
                    If strToAddressInOneString.StartsWith(";") Then
                        strToAddressInOneString = strToAddressInOneString.Remove(0, 1)
                    End If
                Else
                    ' When no entry resolves, the text as typed is shown unchanged.
                    strToAddressInOneString = m_clsExportSettings.SentAddress
                End If

                data.Email = strToAddressInOneString
            Else
                data.Email = ""
            End If
            detaillistbox.Add(data)

        Next
        ' A new collection is assigned each time, so revisiting the summary replaces the earlier
        ' rows.
        Summary.SummaryList.ItemsSource = detaillistbox

    End Sub

    ''' <summary>
    ''' Edit-mode only: reads the task's saved report names, ticks the matching check boxes on page
    ''' 1, then loads its delivery settings.
    ''' </summary>
    Private Sub SELECTPREVIOUSREPORTS()

        Dim strName As String
        ' Without a task name nothing is read, and page 1 keeps its default boxes.
        If Not String.IsNullOrWhiteSpace(gTaskSettings.TaskName) Then
            ' The database is the MDB file HyperVInfo.src in the application path, or the SQL
            ' schedule database name.
            GetSelectedReports(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVInfo.src"), mGlob.GObj_DataHandler.SingleSQLDbName("Schedule")), gTaskSettings.TaskName, lstReport)
            Dim myccontrolObj As Object

            For Each strReportName As String In lstReport
                ' Turns a stored name into a check-box name: dashes and spaces go, then fixed
                ' substitutions apply. "Processor-NUMA Topology" becomes "ProcessorNumaTopology",
                ' "Snapshots-Management Actions" becomes "SnapshotsManagement", and
                ' "VMSettings-All Settings" becomes "AllSettingsSummary", each followed by
                ' "CheckBox".
                strName = strReportName.Replace("-", "").Trim()
                strName = strName.Replace(" ", "").Replace("NUMA", "Numa").Replace("DVD", "Dvd").Replace("ManagementActions", "Management").Replace("VMSettingsAllSettings", "AllSettingsSummary")

                myccontrolObj = ReportSelection.FindName(strName & "CheckBox")

                ' FindName returns Nothing when no element has that name, so unmatched report
                ' names are skipped.
                If TypeOf myccontrolObj Is CheckBox Then
                    myccontrolObj.IsChecked = True
                End If
            Next
            ' Delivery settings are loaded after the reports, still in Scheduler_Loaded, so they
            ' override the defaults SetInitialEmailSettings set.
            SELECTPREVIOUSEXPORTSETTINGS(gTaskSettings.TaskName)
        End If
    End Sub

    ''' <summary>
    ''' Resets m_clsExportSettings, then for a non-blank task name loads the first row of the
    ''' distinct delivery settings stored with the task's reports. Besides m_clsExportSettings it
    ''' overwrites the shared mail globals for sender, subject, body and server, which page 4 and
    ''' SaveReportExportSettings read. No row leaves the reset values.
    ''' </summary>
    Private Sub SELECTPREVIOUSEXPORTSETTINGS(ByRef StrTaskName As String)
        Dim blnOpen As Boolean
        Dim cnnAppDB As Object = Nothing
        Dim rsTaskDetails As Object = Nothing
        blnOpen = False
        Dim rsObj As Boolean = False
        Dim strResSuffix As String = String.Empty
        ' Reset happens before the name check, so a blank name still clears earlier settings.
        m_clsExportSettings.Initialize()
        ' A blank name returns before any connection is opened.
        If Len(Trim(StrTaskName)) = 0 Then Exit Sub

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnnAppDB = CreateObject("ADODB.Connection")
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnnAppDB, mGlob.GObj_DataHandler.DbName("Schedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnnAppDB, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTaskDetails = CreateObject("ADODB.Recordset")
                ' DISTINCT collapses the identical per-report rows written by
                ' SaveReportExportSettings, so a task normally yields one row.
                rsObj = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTaskDetails, "select Distinct [Export], [Export Path], [Export Format], [Email], [Email Format], [To Address], [From Address],[Mail Subject], [Mail Body], [SMTP Server], [Is Zip], [Display Name] from tblscheduledreports Where [TaskName] =  " & Hyper_V_Suite_Common.mGlob.Quotes(StrTaskName), cnnAppDB, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                rsObj = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnnAppDB, rsTaskDetails, "select Distinct [Export], [Export Path], [Export Format], [Email], [Email Format], [To Address], [From Address],[Mail Subject], [Mail Body], [SMTP Server], [Is Zip], [Display Name] from " & "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblscheduledreports]" & " Where [TaskName] =  " & Hyper_V_Suite_Common.mGlob.Quotes(StrTaskName))
            End If
            If rsObj Then
                ' Only the first row is read; if the rows differ, later ones are ignored.
                If Not rsTaskDetails.EOF Then
                    ' Y/N columns become Booleans; any value other than "Y" reads as False.
                    m_clsExportSettings.ExportReport = (rsTaskDetails("Export").Value = "Y")
                    m_clsExportSettings.ExportPath = rsTaskDetails("Export Path").Value
                    m_clsExportSettings.ExportFormat = rsTaskDetails("Export Format").Value
                    m_clsExportSettings.EmailReport = (rsTaskDetails("Email").Value = "Y")
                    m_clsExportSettings.SentAddress = rsTaskDetails("To Address").value
                    m_clsExportSettings.FromAddress = rsTaskDetails("From Address").value
                    m_clsExportSettings.MailSubject = rsTaskDetails("Mail Subject").value
                    m_clsExportSettings.MailBody = rsTaskDetails("Mail Body").value
                    m_clsExportSettings.SMTPServer = rsTaskDetails("SMTP Server").value
                    m_clsExportSettings.ISZIP = (rsTaskDetails("Is Zip").Value = "Y")
                    m_clsExportSettings.DisplayName = rsTaskDetails("Display Name").value
                    ' The shared mail globals are replaced as well, so page 4 finds server and
                    ' sender already set and shows no dialog.
                    Hyper_V_Suite_Common.mGlob.strfromaddress = rsTaskDetails("From Address").value
                    Hyper_V_Suite_Common.mGlob.strmailsubject = rsTaskDetails("Mail Subject").value
                    Hyper_V_Suite_Common.mGlob.strmailbody = rsTaskDetails("Mail Body").value
                    Hyper_V_Suite_Common.mGlob.strmailserver = rsTaskDetails("SMTP Server").value
                End If

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTaskDetails)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTaskDetails)
                End If
            End If
        End If
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(cnnAppDB)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnnAppDB)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites tblHostsCredential for the task: deletes its rows, then inserts one per entry of
    ''' DomainSelection.HostsCredentials. Each value is a '|'-separated triple of user name,
    ''' password and a Boolean for IsLocal, e.g. "u|p|True" stores u, p and "Y". A value with fewer
    ''' than three parts throws IndexOutOfRangeException, which this method does not catch.
    ''' </summary>
    Private Sub SaveScheduledTaskDetails(ByRef strTaskname As String)
        Dim blnIsConnectionOpen As Boolean
        Dim cnTemp As Object = Nothing
        Dim rsTemp As Object = Nothing
        blnIsConnectionOpen = False
        Dim rsOpen As Boolean = False
        Dim strResSuffix As String = String.Empty

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnTemp = CreateObject("ADODB.Connection")
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, mGlob.GObj_DataHandler.DbName("Schedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            'Get the table suffix for res
            strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnIsConnectionOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTemp = CreateObject("ADODB.Recordset")
                ' "where 1=2" gives an empty recordset with the table's columns for AddNew.
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTemp, "Select * from tblHostsCredential where 1=2", cnTemp, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnTemp, rsTemp, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblHostsCredential] where 1=2")
            End If
            If rsOpen Then
                Dim lstAddress As List(Of String) = New List(Of String)
                Dim strToAddressInOneString As String = String.Empty
                ' The delete runs only once the empty recordset is open, and runs even when
                ' HostsCredentials is empty, which clears the task's credentials.
                cnTemp.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblHostsCredential] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskname))
                Dim strvalue As String
                For Each strstatic As String In DomainSelection.HostsCredentials.Keys
                    strvalue = String.Empty
                    DomainSelection.HostsCredentials.TryGetValue(strstatic, strvalue)
                    ' Split keeps empty parts, so "u||False" stores an empty password.
                    Dim arrValue As String() = strvalue.Split("|"c)
                    rsTemp.AddNew()
                    rsTemp("TaskName") = strTaskname
                    rsTemp("Domain Name") = strstatic
                    rsTemp("User Name") = arrValue(0)
                    rsTemp("Password") = arrValue(1)
                    ' CBool accepts "True" or "False"; other text throws before the row is
                    ' updated.
                    rsTemp("IsLocal") = IIf(CBool(arrValue(2)), "Y", "N")

                    rsTemp.Update()
                Next

                ' Cleared after the rows are written, as in the other save methods.
                m_clsExportSettings.IsDirty = False
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTemp)
                End If

            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends one tblScheduledReports row for one report, holding the delivery settings in
    ''' m_clsExportSettings and the shared mail globals. To Address holds the addresses
    ''' GetEmailAddress resolves from SentAddress joined by ';', or SentAddress as typed when none
    ''' resolve.
    ''' </summary>
    Private Sub SaveReportExportSettings(ByRef strTaskname As String, ByRef strReportName As String, Optional ByRef strDomainName As String = "", Optional ByRef objHosts As Object = Nothing)
        Dim blnIsConnectionOpen As Boolean
        Dim cnTemp As Object = Nothing
        Dim rsTemp As Object = Nothing
        blnIsConnectionOpen = False
        Dim rsOpen As Boolean = False
        Dim strResSuffix As String = String.Empty

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnTemp = CreateObject("ADODB.Connection")
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, mGlob.GObj_DataHandler.DbName("Schedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnIsConnectionOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTemp = CreateObject("ADODB.Recordset")
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTemp, "Select * from tblScheduledReports where 1=2", cnTemp, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnTemp, rsTemp, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScheduledReports] where 1=2")
            End If
            If rsOpen Then
                Dim lstAddress As List(Of String) = New List(Of String)
                Dim strToAddressInOneString As String = String.Empty
                ' Each ';' entry is looked up in the directory and duplicates are dropped, so two
                ' entries resolving to the same address are stored once.
                lstAddress = GetEmailAddress(m_clsExportSettings.SentAddress)

                ' Nothing is deleted here; CleanUpTaskSettings removes the task's old rows first
                ' in the Finish branch.
                rsTemp.AddNew()
                rsTemp("TaskName") = strTaskname
                rsTemp("Report Name") = strReportName
                rsTemp("Export") = IIf(m_clsExportSettings.ExportReport, "Y", "N")
                rsTemp("Export Path") = m_clsExportSettings.ExportPath
                rsTemp("Export Format") = m_clsExportSettings.ExportFormat
                rsTemp("Email") = IIf(m_clsExportSettings.EmailReport, "Y", "N")
                rsTemp("Email Format") = m_clsExportSettings.EmailFormat
                rsTemp("Display Name") = m_clsExportSettings.DisplayName
                ' Same joining as the summary page: a ';' before each address, then leading and
                ' trailing separators removed.
                If lstAddress.Count > 0 Then
                    For Each strToAddress As String In lstAddress
                        strToAddressInOneString = strToAddressInOneString & ";" & strToAddress
                    Next
                    If strToAddressInOneString.EndsWith(";") Then
                        strToAddressInOneString = strToAddressInOneString.Remove(strToAddressInOneString.Length - 1, 1)
                    End If
                    If strToAddressInOneString.StartsWith(";") Then
                        strToAddressInOneString = strToAddressInOneString.Remove(0, 1)
                    End If
                Else
                    ' With no resolved address the typed text is stored unchanged.
                    strToAddressInOneString = m_clsExportSettings.SentAddress
                End If
                rsTemp("To Address") = strToAddressInOneString
                ' Sender, subject, body and server come from the shared globals set at load, by
                ' the dialog or by SELECTPREVIOUSEXPORTSETTINGS.
                rsTemp("From Address") = Hyper_V_Suite_Common.mGlob.strfromaddress
                rsTemp("Mail Subject") = Hyper_V_Suite_Common.mGlob.strmailsubject
                rsTemp("Mail Body") = Hyper_V_Suite_Common.mGlob.strmailbody
                rsTemp("SMTP Server") = Hyper_V_Suite_Common.mGlob.strmailserver
                ' Y/N text is what SELECTPREVIOUSEXPORTSETTINGS compares with "Y" when reading it
                ' back.
                If m_clsExportSettings.ISZIP Then
                    rsTemp("Is Zip") = "Y"
                Else
                    rsTemp("Is Zip") = "N"
                End If
                rsTemp.Update()

                m_clsExportSettings.IsDirty = False
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTemp)
                End If
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
            End If
        End If
    End Sub

#Region "Get email address for AD Objects - used when passing display names alone as distribution groups/ username"
    ''' <summary>
    ''' Returns Email address for objects in the AD
    ''' </summary>
    Public Function GetEmailAddress(ByVal displayname As String) As List(Of String)
        ' Splits displayname on ';', looks each non-empty entry up in the directory and collects
        ' distinct non-empty results in order. On an exception it logs and returns the addresses
        ' found so far; callers fall back to the raw text only when the list is empty.
        Dim ADHelper As ActiveDirectory
        Dim addresses As New List(Of String)
        Dim temp As String = ";"
        Try
            ADHelper = New ActiveDirectory("Hyper-V Management Suite", String.Empty, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVSuiteErrorLog.Log"))

            ' The separator string is turned into a single Char for Split.
            Dim strADname() As String = displayname.Split(CChar(temp))
            Dim strTempaddress As String
            For Each ADname As String In strADname
                If Not String.IsNullOrEmpty(ADname) Then
                    strTempaddress = String.Empty
                    ADHelper.GetEMailAddressForADObjects(ADname, strTempaddress)
                    If Not String.IsNullOrEmpty(strTempaddress) Then
                        ' Addresses are compared exactly, so case differences count as different
                        ' addresses.
                        If addresses.Contains(strTempaddress) Then
                            'Don't Add
                        Else
                            addresses.Add(strTempaddress)
                        End If
                    End If

                End If

            Next

        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, cStrHelpFormName, "GetEmailAddress")
        End Try
        ' An empty list is returned when nothing resolved or the helper could not be created.
        Return addresses
    End Function

    ''' <summary>
    ''' Replaces the task's tblScanProfile entry: deletes all its rows, then adds one row naming
    ''' strReportName and strScanProfileName, so each call leaves exactly that one row for the task.
    ''' </summary>
    Private Sub RecordinScanprofile(ByVal strTaskname As String, ByVal strReportName As String, ByVal strScanProfileName As String)
        Dim blnIsConnectionOpen As Boolean
        Dim cnTemp As Object = Nothing
        Dim rsTemp As Object = Nothing
        blnIsConnectionOpen = False
        Dim rsOpen As Boolean = False
        Dim strResSuffix As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            cnTemp = CreateObject("ADODB.Connection")
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(cnTemp, mGlob.GObj_DataHandler.DbName("Schedule"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(cnTemp, mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            'Get the table res suffix
            strResSuffix = mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnIsConnectionOpen Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                rsTemp = CreateObject("ADODB.Recordset")
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsTemp, "Select * from tblScanProfile where 1=2", cnTemp, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                rsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(cnTemp, rsTemp, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScanProfile] where 1=2")
            End If

            If rsOpen Then
                Dim lstAddress As List(Of String) = New List(Of String)
                Dim strToAddressInOneString As String = String.Empty
                lstAddress = GetEmailAddress(m_clsExportSettings.SentAddress)

                ' The delete covers every row of the task, not only the given report.
                cnTemp.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & strResSuffix & "tblScanProfile] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskname))

                rsTemp.AddNew()
                rsTemp("TaskName") = strTaskname
                rsTemp("Report Name") = strReportName
                rsTemp("ScanProfileName") = strScanProfileName
                rsTemp.Update()

                m_clsExportSettings.IsDirty = False
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(rsTemp)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsTemp)
                End If

            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(cnTemp)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(cnTemp)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Validates page 4 before the summary: in new mode the task name through IsTaskNameValid,
    ''' focusing the name box on failure; a monthly day-of-month schedule through ValidDayofMonth
    ''' against the months in schedInfo; and a weekly schedule needs at least one ticked day. Any
    ''' failure exits with the default False, and only full success returns True.
    ''' </summary>
    Private Function TASKNAMEVALIDATION(ByVal strTaskName As String, ByVal strMode As String) As Boolean
        Dim blnValid As Boolean
        Dim strWeekDays As String
        blnValid = False

        ' Caller and this method both check the mode, so the name check never runs while editing.
        If gTaskSettings.Mode <> "Edit" Then
            blnValid = mGlob.IsTaskNameValid(strTaskName, strMode)
            If Not blnValid Then
                ' Focus is moved only when the box can take it.
                If ShedulerSettings.TaskNameBox.IsEnabled And ShedulerSettings.TaskNameBox.IsVisible Then
                    ShedulerSettings.TaskNameBox.Focus()
                End If
                Exit Function
            End If
        End If

        ' Pattern checks apply in both modes, chosen by the combo's displayed text.
        Select Case ShedulerSettings.ScheduleTaskCombo.Text
            Case "Monthly"
                If ShedulerSettings.DayOption.IsChecked = True Then
                    ' ValidDayofMonth receives the months string and the chosen day; its result
                    ' alone decides.
                    If Not mGlob.ValidDayofMonth(CStr(schedInfo.m_varMonthsSel), ShedulerSettings.MonthDayCombo.Text) Then
                        Exit Function
                    End If
                End If
            Case "Weekly"
                strWeekDays = ""
                If ShedulerSettings.SundayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.SundayCheck.Content), 3) & ", "
                If ShedulerSettings.MondayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.MondayCheck.Content), 3) & ", "
                If ShedulerSettings.TuesdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.TuesdayCheck.Content), 3) & ", "
                If ShedulerSettings.WednesdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.WednesdayCheck.Content), 3) & ", "
                If ShedulerSettings.ThursdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.ThursdayCheck.Content), 3) & ", "
                If ShedulerSettings.FridayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.FridayCheck.Content), 3) & ", "
                If ShedulerSettings.SaturdayCheck.IsChecked Then strWeekDays = strWeekDays & Strings.Left(CStr(ShedulerSettings.SaturdayCheck.Content), 3) & ", "
                ' Only the weekly case shows a message here; other failures depend on messages
                ' from the called helpers.
                If strWeekDays = "" Then
                    MsgBox("Invalid weekly task. Ensure one or more days are checked", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                    Exit Function
                End If
        End Select

        ' Reached only after every check above passed.
        blnValid = True
        TASKNAMEVALIDATION = blnValid
    End Function

End Class
End Namespace
