' Collects a schedule, export and e-mail options and a task name, then registers the job with the
' scheduler and records the task in the Schedule database, using Access (MDB) or SQL Server
' storage as ADConnectionManager.BackEndDatabase selects. The Finish handler drives the whole
' path: IsValid, CreateSchedule, SaveTask, the settings file, UpdateScheduleTaskSettings,
' SaveTaskInDB and then either the host list or the scan profile. The month and password dialogs
' receive m_objSchedule, and later steps read the months and password from it. The mail dialog
' edits module-level mail values that the report row stores later. The row-writing helpers after
' SaveTask each open and close their own connection and normally delete the task's existing rows
' before adding new ones.
Option Strict Off
Option Explicit On
Namespace App.Scheduling.UI
Friend Class ScheduleSettingsForm
    Inherits System.Windows.Forms.Form


#Region "... Variables ..."
    Const g_cModuleName As String = "Hyper-V_Suite-Main-frmScheduleSettings"
    ''' <summary>
    ''' Schedule details shared with child dialogs: cmdMonths_Click and cmdSetpassword_Click hand
    ''' this object to the month and password forms, and IsValid, CreateSchedule and CmdFinish_Click
    ''' read m_varMonthsSel and m_strPassword from it afterwards.
    ''' </summary>
    Dim m_objSchedule As Pelvera.Hyper_V.UI.ScheduleInfo = New Pelvera.Hyper_V.UI.ScheduleInfo
    Dim g_blnInLoad As Boolean
    ''' <summary>
    ''' Outcome of SaveTask, checked by CmdFinish_Click right after the call. SaveTask sets it True
    ''' on entry, so a failure from an earlier click does not stick, and its error handler is the
    ''' one place that sets it False.
    ''' </summary>
    Dim m_blnTaskSaved As Boolean
    ''' <summary>
    ''' Export and e-mail options for the task. Load shows its ExportPath,
    ''' UpdateScheduleTaskSettings copies its fields into the report row, and every save helper
    ''' resets IsDirty to False after writing.
    ''' </summary>
    Dim g_objExportSetting As ExportSettings = New ExportSettings
    ''' <summary>
    ''' Only its Mode is read here: cmdAdditionalSettings_Click compares it with "Create" to choose
    ''' how the mail dialog is prefilled.
    ''' </summary>
    Public gTaskSettings As Pelvera.Hyper_V.UI.ScheduledTask = New Pelvera.Hyper_V.UI.ScheduledTask()
    ''' <summary>
    ''' One mail dialog lives as long as this form, so text left in its boxes from an earlier
    ''' opening is still there the next time it is shown; the Create branch of
    ''' cmdAdditionalSettings_Click skips reloading when server and sender are already filled.
    ''' </summary>
    Dim g_frmAdditionalMailSettings As Pelvera.Hyper_V.UI.frmAdditionalMailSettings = New Pelvera.Hyper_V.UI.frmAdditionalMailSettings()

    ''' <summary>
    ''' Scope of the task, set by the code that opens this form before Finish is pressed.
    ''' SaveTaskInDB stores the three flags as Y or N; when _IsSelectedHosts is True the names in
    ''' lstHosts are saved, otherwise when _IsScanProfile is True strScanPrileName is saved.
    ''' </summary>
    Public _DomainName As String
    Public _IsEntireDomain As Boolean
    Public _IsSelectedHosts As Boolean
    Public _IsScanProfile As Boolean
    ''' <summary>
    ''' Filled by the caller with host names; CmdFinish_Click converts each item to String when
    ''' _IsSelectedHosts is True.
    ''' </summary>
    Public lstHosts As System.Windows.Forms.ListBox = New System.Windows.Forms.ListBox()
    Public strScanPrileName As String

    ''' <summary>
    ''' Written into the Report Name column of the details, host and scan profile rows.
    ''' </summary>
    Public strReportName As String

    ''' <summary>
    ''' Runs the create sequence in a fixed order. Validation comes first, then the scheduler
    ''' registration, so a rejected schedule leaves no rows behind; the task name row in
    ''' tblScheduleMain comes next, and a failure there stops before any settings are written. The
    ''' later steps return no status, so the success message follows them unless one of them raises
    ''' an exception.
    ''' </summary>
    Private Sub CmdFinish_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles FinishButton.Click


        Dim mTmpDBName As String
        Dim blnSQLDBCreation As Boolean
        Dim strTaskName As Object
        Dim strPath As String

        strTaskName = TxtTaskName.Text.Trim
        ' The name and the schedule are checked here. The form stays open if either is invalid.
        If IsValid(strTaskName, "Create") Then
            ' Backend tag and creation flag for CheckandCreateTaskSettings: "MDB" for Access,
            ' "SQL" for SQL Server, with the flag True only when SQL is set to MultipleDB. A
            ' backend that is neither leaves the tag empty and the flag False.
            mTmpDBName = String.Empty
            blnSQLDBCreation = False
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                mTmpDBName = "MDB"
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                mTmpDBName = "SQL"
                If Hyper_V_Suite_Common.ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB Then
                    blnSQLDBCreation = True
                Else : blnSQLDBCreation = False
                End If
            End If

            'Create the schedule
            If CreateSchedule(TxtTaskName.Text.Trim, txtRunas.Text, m_objSchedule.m_strPassword) Is Nothing Then
                ' The scheduler call has already shown its message, so leaving here keeps the form
                ' open with the user's entries for another try.
                Exit Sub
            End If
            'Save the task name
            Call SaveTask(TxtTaskName.Text.Trim)
            ' A connection that does not open leaves this flag True, because SaveTask clears it
            ' only when an error is raised.
            If Not m_blnTaskSaved Then
                MsgBox("The task could not be saved.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
                Exit Sub
            End If
            ' The settings file name is resolved through CurrentPath and passed with the task
            ' name, backend tag and creation flag. The IIf passes BrowserService when that is the
            ' configured enumeration mode and ActiveDirectory for any other mode, and CShort
            ' narrows the result to Short.
            strPath = "Schedules.XML"
            'Check and create Task Settings
            Call Hyper_V_Suite_Common.mGlob.CheckandCreateTaskSettings(Hyper_V_Suite_Common.mGlob.CurrentPath(strPath, True), Trim(TxtTaskName.Text.Trim), mTmpDBName, blnSQLDBCreation, CShort(IIf(Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService, Hyper_V_Suite_Common.mGlob.ServerEnumeration.BrowserService, Hyper_V_Suite_Common.mGlob.ServerEnumeration.ActiveDirectory)))

            'Get and Save Schedule Settings

            Call UpdateScheduleTaskSettings(TxtTaskName.Text.Trim, "", Nothing)
            'Save Schedule Task
            Call SaveTaskInDB(TxtTaskName.Text.Trim, strReportName, _DomainName, _IsEntireDomain, _IsSelectedHosts, _IsScanProfile)

            'Save List of Hosts only when IsSelectedHosts is true
            If _IsSelectedHosts Then
                ' The list box items are copied into a List(Of String) for
                ' SaveTaskSelectedHostsInDB, each converted by the For Each. An empty list box
                ' still makes the call, which deletes the task's old host rows and inserts none.
                Dim lstItem As List(Of String)
                lstItem = New List(Of String)
                For Each strList As String In lstHosts.Items
                    lstItem.Add(strList)
                Next
                SaveTaskSelectedHostsInDB(TxtTaskName.Text.Trim, strReportName, lstItem)
            ElseIf _IsScanProfile Then
                ' Because this is an ElseIf, a task with both flags set saves hosts and not the
                ' profile; an entire-domain task writes no extra table.
                SaveTaskScanProfileInDB(TxtTaskName.Text.Trim, strReportName, strScanPrileName)
            End If
            MsgBox("Task created successfully.", MsgBoxStyle.Information, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Me.Close()
        End If

    End Sub


    ''' <summary>
    ''' Shows the panel for the chosen schedule type: indexes 0 to 3 show panels 0 to 3, index 6
    ''' shows panel 4, and indexes 4 and 5 show none. Start time and Advanced are enabled for 0 to 3
    ''' and disabled for 4 to 6; any other index, such as -1 after the selection is cleared, hides
    ''' every panel and leaves both controls as they were. CreateSchedule writes a start time only
    ''' for indexes 0 to 3, the same range that is enabled here.
    ''' </summary>
    Private Sub cboScheduleTask_SelectedIndexChanged(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cboScheduleTask.SelectedIndexChanged
        FrmScheduleInfo0.Visible = cboScheduleTask.SelectedIndex = 0
        FrmScheduleInfo1.Visible = cboScheduleTask.SelectedIndex = 1
        FrmScheduleInfo2.Visible = cboScheduleTask.SelectedIndex = 2
        FrmScheduleInfo3.Visible = cboScheduleTask.SelectedIndex = 3
        FrmScheduleInfo4.Visible = cboScheduleTask.SelectedIndex = 6
        Select Case cboScheduleTask.SelectedIndex
            Case 0, 1, 2, 3
                dtpStartTime.Enabled = True
                cmdAdvanced.Enabled = True

            Case 4, 5, 6
                dtpStartTime.Enabled = False
                cmdAdvanced.Enabled = False

        End Select

    End Sub


    ''' <summary>
    ''' Checks the Schedule store before any save can run, using CheckDb for Access and
    ''' CheckSQLDBTables for every other backend, then fills the defaults: export on, the saved
    ''' export path, and the first entry of each combo.
    ''' </summary>
    Private Sub frmScheduleTask_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' This methods loads the form and set the form title.

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckDb("Schedule")
        Else
            Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.CheckSQLDBTables("Schedule")
        End If

        g_blnInLoad = True

        ChkExport.Checked = True
        txtExportPath.Text = g_objExportSetting.ExportPath

        ' Assigning an item's text selects that item; the Count checks avoid indexing an empty
        ' combo.
        If FileFormatCombo.Items.Count > 0 Then
            FileFormatCombo.Text = FileFormatCombo.Items.Item(0).ToString
        End If

        ' When this changes the selection it raises cboScheduleTask_SelectedIndexChanged, which
        ' shows the panel for the first schedule type.
        If cboScheduleTask.Items.Count > 0 Then
            cboScheduleTask.Text = cboScheduleTask.Items.Item(0).ToString
        End If

    End Sub

    ''' <summary>
    ''' The function result keeps its default of False on every Exit Function, so True comes back
    ''' only when the end is reached. The task name is checked only in "Create" mode, and only
    ''' Monthly (run by day) and Weekly have schedule checks; every other type passes.
    ''' </summary>
    Private Function IsValid(ByVal strTaskName As String, ByVal sMode As String) As Boolean

        ' This method checks for all validation. If all conditions are met, then returns TRUE
        ' else if any validation fails, returns FALSE.

        Dim blnReturnValue As Boolean = False
        Dim blnValid As Boolean

        ' First, check for task name
        blnValid = False
        ' Any mode other than "Create" skips the name check. Focus moves only when the box is
        ' enabled and visible, since a hidden or disabled box cannot take it.
        If sMode = "Create" Then
            blnValid = Pelvera.Hyper_V.UI.mGlob.IsTaskNameValid(strTaskName, sMode)
            If Not blnValid Then
                If TxtTaskName.Enabled = True And TxtTaskName.Visible Then
                    TxtTaskName.Focus()
                End If
                Exit Function
            End If
        End If


        ' Now validate task criteria
        Select Case cboScheduleTask.Text
            Case "Monthly"

                ' We need to validate the months (only if RunDay option is selected)
                If OptDay.Checked Then
                    '
                    Dim iDayOfMonth As Short
                    Dim strDayOfMonth As String
                    '
                    strDayOfMonth = m_objSchedule.m_varMonthsSel
                    ' UDMonthDay.Value is Decimal; Convert.ToInt16 rounds it to a whole day
                    ' number, which is checked against the chosen months and written back to the
                    ' control on both paths.
                    iDayOfMonth = Convert.ToInt16(UDMonthDay.Value)
                    ' No months chosen is the month dialog's default of every month, in which
                    ' every day occurs, so only a chosen list is checked.
                    If Len(Trim(strDayOfMonth)) > 0 AndAlso Not Pelvera.Hyper_V.UI.mGlob.ValidDayofMonth(strDayOfMonth, iDayOfMonth) Then
                        UDMonthDay.Value = iDayOfMonth
                        Exit Function
                    End If
                    UDMonthDay.Value = iDayOfMonth
                End If


            ' Collects the first three letters of each checked day, so a box labelled Monday adds
            ' "Mon, "; the text is only tested for being empty, so any one checked box passes.
            Case "Weekly"

                ' Validate if "Days" are selected
                Dim s As String
                s = ""

                If chkday0.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday0.Text, 3) & ", "
                End If

                If chkday1.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday1.Text, 3) & ", "
                End If


                If chkday2.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday2.Text, 3) & ", "
                End If

                If chkday3.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday3.Text, 3) & ", "
                End If

                If chkday4.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday4.Text, 3) & ", "
                End If

                If chkday5.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday5.Text, 3) & ", "
                End If

                If chkday6.CheckState = System.Windows.Forms.CheckState.Checked Then
                    s = s & Strings.Left(chkday6.Text, 3) & ", "
                End If

                If s = "" Then
                    MsgBox("Invalid weekly task. Ensure one or more days are checked", MsgBoxStyle.Exclamation, "Schedule")
                    Exit Function
                End If

        End Select

        ' Reached only after every check that applies to the chosen type has passed.
        blnReturnValue = True
        IsValid = blnReturnValue

    End Function

    ''' <summary>
    ''' The dialog's result is not read: later steps take m_varMonthsSel from m_objSchedule
    ''' whichever button closed the dialog.
    ''' </summary>
    Private Sub cmdMonths_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmdMonths.Click

        Dim ofrmTaskMonthsSel As MonthSelectionForm
        ofrmTaskMonthsSel = New MonthSelectionForm
        ofrmTaskMonthsSel.m_TaskMonthsSel = m_objSchedule
        ofrmTaskMonthsSel.ShowDialog()

    End Sub

    ''' <summary>
    ''' This registers the job with the scheduler and returns the settings object, or Nothing if
    ''' the save failed.
    ''' </summary>
    Private Function CreateSchedule(ByVal sTask As String, ByVal sUserName As String, ByVal sPassword As String) As Pelvera.Windows.Application.Schedule.ScheduleTaskSettings

        Dim objSchedule As Pelvera.Windows.Application.Schedule.ScheduleTaskSettings
        objSchedule = New Pelvera.Windows.Application.Schedule.ScheduleTaskSettings()
        Dim szWeekDays As String

        Try
            szWeekDays = Nothing


            ' Both are shared settings on ScheduleTaskSettings, assigned before every save; the
            ' runner executable is expected in this application's startup folder.
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = (System.Windows.Forms.Application.StartupPath() & "\HyperVSchedule.exe")
            Pelvera.Windows.Application.Schedule.ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")

            ' The run-as account comes from txtRunas and the password from m_objSchedule, which
            ' the password dialog fills; neither is checked here.
            objSchedule.ScheduleTaskName = sTask
            objSchedule.UserName = sUserName
            objSchedule.Password = sPassword

            objSchedule.EnableSchedule = True

            Select Case cboScheduleTask.Text
                Case "Daily"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Daily
                    ' The up-down Decimal goes through its string form, so a whole value such as 3
                    ' parses to 3; text that is not a whole number makes Integer.Parse throw, and
                    ' the Catch below reports it.
                    objSchedule.DaysInterval = Integer.Parse(UDDay.Value.ToString())

                Case "Weekly"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Weekly
                    objSchedule.WeeksInterval = Integer.Parse(UDWeek.Value.ToString())

                    ' Builds a " | "-separated list of checked days, starting with Sunday
                    ' (chkday6) and then Monday to Saturday (chkday0 to chkday5). The Else
                    ' branches append an empty string and leave the text unchanged. Example:
                    ' chkday6, chkday1 and chkday4 checked give "Sunday | Tuesday | Friday", sent
                    ' as "SUNDAY | TUESDAY | FRIDAY".
                    szWeekDays = String.Empty

                    If chkday6.Checked = True Then
                        szWeekDays = "Sunday"
                    Else
                        szWeekDays = ""
                    End If

                    If chkday0.Checked = True Then
                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Monday"
                        Else
                            szWeekDays = "Monday"
                        End If
                    Else
                        szWeekDays = szWeekDays & ""
                    End If

                    If chkday1.Checked = True Then

                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Tuesday"
                        Else
                            szWeekDays = "Tuesday"
                        End If

                    Else
                        szWeekDays = szWeekDays & ""
                    End If

                    If chkday2.Checked = True Then

                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Wednesday"
                        Else
                            szWeekDays = "Wednesday"
                        End If

                    Else
                        szWeekDays = szWeekDays & ""
                    End If

                    If chkday3.Checked = True Then

                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Thursday"
                        Else
                            szWeekDays = "Thursday"
                        End If

                    Else
                        szWeekDays = szWeekDays & ""
                    End If

                    If chkday4.Checked = True Then

                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Friday"
                        Else
                            szWeekDays = "Friday"
                        End If

                    Else
                        szWeekDays = szWeekDays & ""
                    End If

                    If chkday5.Checked = True Then

                        If szWeekDays <> String.Empty Then
                            szWeekDays = szWeekDays & " | Saturday"
                        Else
                            szWeekDays = "Saturday"
                        End If
                    Else
                        szWeekDays = szWeekDays & ""
                    End If
                    objSchedule.SelectedWeekDays = szWeekDays.ToUpper

                Case "Monthly"

                    If OptDay.Checked = True Then
                        ' Run by day uses the day number that IsValid checked against the chosen
                        ' months.
                        objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.MonthlyByDay
                        objSchedule.DayOfMonth = Integer.Parse(UDMonthDay.Value.ToString())
                    Else

                        objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.MonthlyByWeek
                        ' The combo index is cast straight to the enum, so the order of the
                        ' designer items ("First" to "last", "Sunday" to "Saturday") must match the
                        ' enum order. No selection gives -1.
                        objSchedule.WeekPart = CType(cboWeek.SelectedIndex, Pelvera.Windows.Application.Schedule.ScheduleTaskWeekPart)
                        objSchedule.WeekDays = CType(cboday.SelectedIndex, Pelvera.Windows.Application.Schedule.ScheduleTaskWeekDays)

                    End If
                    ' Months apply to both monthly forms; an empty selection is passed on as it
                    ' is.
                    objSchedule.SelectedMonths = m_objSchedule.m_varMonthsSel

                Case "Once"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.Once
                    ' StartDate takes the full date-time text in the current culture's format,
                    ' while StartTime is 24-hour, so 2:05 PM becomes "14:05".
                    objSchedule.StartDate = DtpOnce.Value.ToString
                    objSchedule.StartTime = dtpStartTime.Value.ToString("HH:mm")

                Case "At System startup"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.OnSystemStart

                Case "At Logon"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.OnLogon

                Case "When idle"
                    objSchedule.ScheduleRunType = Pelvera.Windows.Application.Schedule.ScheduleTaskRunType.OnIdle
                    ' The idle minutes come from UDMin and are parsed the same way as the
                    ' intervals above.
                    objSchedule.IdleInterval = Integer.Parse(UDMin.Value.ToString())

            End Select

            ' Set Start Time if user has chosen to start on schedule Create
            ' or set StartNow option.
            Select Case cboScheduleTask.SelectedIndex
                ' Indexes 4 to 6 send no start time, which matches the picker being disabled for
                ' them. Once (index 3) has already set this same value above.
                Case 0, 1, 2
                    objSchedule.StartTime = dtpStartTime.Value.ToString("HH:mm")

                Case 3
                    objSchedule.StartTime = dtpStartTime.Value.ToString("HH:mm")
            End Select
            ' A failure here skips the save and is caught below.
            objSchedule.SaveScheduleSettings()

        Catch ex As Exception
            ' A failure is logged and shown, and Nothing is returned so the caller writes no
            ' database rows.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ScheduleCreation", "CreateSchedule")
            MsgBox("The task could not be created. " & ex.Message, MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            Return Nothing
        End Try

        ' CmdFinish_Click only tests this result against Nothing.
        Return objSchedule
    End Function

    ''' <summary>
    ''' Places the password dialog over the schedule frame and hands it m_objSchedule, whose
    ''' m_strPassword CmdFinish_Click later passes to CreateSchedule. Example: with form Top 100,
    ''' client height 400, frame height 300, label Top 20 and label height 13, the dialog Top is 100
    ''' + 100 + 7 + 15 = 222; with form Left 50, frame Left 10 and label Left 8, its Left is 50 + 10
    ''' + 8 + 30 = 98.
    ''' </summary>
    Private Sub cmdSetpassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSetpassword.Click

        Dim frmPS As PasswordForm = New PasswordForm()
        frmPS.m_TaskPWD = m_objSchedule

        With frmPS
            .Top = Me.Top + (Me.ClientRectangle.Height - fraScheduleSettings.Height) + (lblScheduledTask.Top - lblScheduledTask.Height) + 15
            .Left = Me.Left + fraScheduleSettings.Left + lblScheduledTask.Left + 30
            .ShowDialog()
        End With
        frmPS = Nothing
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Replaces the task's tblScheduledReports row with the current export and e-mail settings,
    ''' keyed by strTaskName in the Report Name column. Under Option Strict Off, blnMode = 1 with
    ''' the default Nothing compares as 0 = 1, which is False, so the old row is deleted; passing 1
    ''' keeps existing rows and only adds one.
    ''' </summary>
    Private Sub UpdateScheduleTaskSettings(ByRef strTaskName As String, Optional ByRef strReportName As String = "", Optional ByRef blnMode As Object = Nothing)

        'THIS PROCEDURE IS USED TO UPDATE THE GENERAL SETTINGS FOR A PARTICULAR TASK.

        Dim oRecsetObj As Object = Nothing
        Dim oConnObj As Object = Nothing
        Dim blnOpenConnect As Boolean = False
        Dim blnOpen As Boolean = False

        Dim tmpSQLTableName As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            oConnObj = CreateObject("ADODB.Connection")
            ' For Access a new ADODB connection object is created before opening; the SQL path
            ' passes oConnObj to OpenDBConnectionEx and also looks up the table prefix used in the
            ' bracketed table names below.
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenConnection(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.DbName("Schedule"))

        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            tmpSQLTableName = Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If

        If blnOpenConnect Then

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                oRecsetObj = CreateObject("ADODB.Recordset")
                ' The 1=2 filter opens an empty recordset that still carries the table's columns,
                ' so AddNew can add a row without reading existing data. Access uses a client-side
                ' dynamic cursor with pessimistic locking.
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRecsetObj, "Select * from tblScheduledReports where 1=2", oConnObj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oConnObj, oRecsetObj, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScheduledReports] where 1=2")
            End If

            If blnOpen Then
                Dim lstEmail As List(Of String)
                lstEmail = New List(Of String)
                ' SentAddress is treated as a ";"-separated list of directory display names, which
                ' GetEmailAddress resolves to e-mail addresses.
                lstEmail = GetEmailAddress(g_objExportSetting.SentAddress)

                Dim strTempAddress As String
                strTempAddress = String.Empty

                'if blnMode is REPORT, there is no need to delete the tblScheduledReports table based on the report name in the Report.
                If Not blnMode = 1 Then
                    ' Removes the task's previous row so that one row per task remains after the
                    ' insert below.
                    oConnObj.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScheduledReports] where [Report Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))
                End If

                oRecsetObj.AddNew()
                oRecsetObj("Report Name") = strTaskName
                oRecsetObj("Export") = IIf(g_objExportSetting.ExportReport, "Y", "N")
                oRecsetObj("Export Path") = g_objExportSetting.ExportPath
                oRecsetObj("Export Format") = g_objExportSetting.ExportFormat

                oRecsetObj("Email") = IIf(g_objExportSetting.EmailReport, "Y", "N")
                oRecsetObj("Email Format") = g_objExportSetting.EmailFormat
                oRecsetObj("Display Name") = g_objExportSetting.DisplayName

                ' an address may contain multiple email addresses.
                If lstEmail.Count > 0 Then

                    ' Resolved addresses are joined with ";". Example: addresses A and B give
                    ' ";A;B", and the leading ";" is trimmed to leave "A;B". When nothing
                    ' resolves, the raw SentAddress text is stored instead.
                    For Each strEmail As String In lstEmail
                        strTempAddress = strTempAddress & ";" & strEmail
                    Next

                    If strTempAddress.EndsWith(";") Then
                        strTempAddress = strTempAddress.Remove(strTempAddress.Length - 1, 1)
                    End If
                    If strTempAddress.StartsWith(";") Then
                        strTempAddress = strTempAddress.Remove(0, 1)
                    End If
                Else
                    strTempAddress = g_objExportSetting.SentAddress
                End If

                oRecsetObj("To Address") = strTempAddress

                ' Sender, subject, body and server come from the module-level mail values that
                ' cmdAdditionalSettings_Click updates when its dialog is confirmed.
                oRecsetObj("From Address") = Hyper_V_Suite_Common.mGlob.strfromaddress
                oRecsetObj("Mail Subject") = Hyper_V_Suite_Common.mGlob.strmailsubject
                oRecsetObj("Mail Body") = Hyper_V_Suite_Common.mGlob.strmailbody
                oRecsetObj("SMTP Server") = Hyper_V_Suite_Common.mGlob.strmailserver

                ' Like Export and Email, the zip option is stored as Y or N.
                If g_objExportSetting.ISZIP = True Then
                    oRecsetObj("Is Zip") = "Y"
                Else
                    oRecsetObj("Is Zip") = "N"
                End If

                ' Update writes the added row; an exception here skips the IsDirty reset and the
                ' closing steps.
                oRecsetObj.Update()
                g_objExportSetting.IsDirty = False

                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(oRecsetObj, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRecsetObj)
                End If

            End If
            ' The connection is closed whether or not the recordset opened, but only when the
            ' connection itself opened; each backend uses its own close helper.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Replaces the task's single row in tblScheduleTaskDetails with the domain and scope flags,
    ''' stored as Y or N; the IsSelectedDomain argument fills the IsSelectedHosts column. Opening,
    ''' closing and the backend split follow the same pattern as UpdateScheduleTaskSettings.
    ''' </summary>
    Private Sub SaveTaskInDB(ByVal strTaskName As String, ByVal strReportName As String, ByVal strDomainName As String, ByVal IsEntireDomain As Boolean, ByVal IsSelectedDomain As Boolean, ByVal IsScanProfilers As Boolean)

        Dim oRecsetObj As Object = Nothing
        Dim oConnObj As Object = Nothing
        Dim blnOpenConnect As Boolean = False
        Dim blnOpen As Boolean = False

        Dim tmpSQLTableName As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then

            oConnObj = CreateObject("ADODB.Connection")
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenConnection(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.DbName("Schedule"))

        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            tmpSQLTableName = Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If


        If blnOpenConnect Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                oRecsetObj = CreateObject("ADODB.Recordset")
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRecsetObj, "Select * from tblScheduleTaskDetails where 1=2", oConnObj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oConnObj, oRecsetObj, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScheduleTaskDetails] where 1=2")
            End If
            If blnOpen Then
                Dim lstEmail As List(Of String)
                lstEmail = New List(Of String)

                Dim strTempAddress As String
                strTempAddress = String.Empty
                lstEmail = GetEmailAddress(g_objExportSetting.SentAddress)
                ' Deleting by TaskName first means that pressing Finish again for the same name
                ' still leaves one details row.
                oConnObj.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScheduleTaskDetails] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))

                oRecsetObj.AddNew()
                oRecsetObj("TaskName") = strTaskName
                oRecsetObj("Report Name") = strReportName
                oRecsetObj("Domain Name") = strDomainName
                oRecsetObj("IsEntireDomain") = IIf(IsEntireDomain, "Y", "N")
                oRecsetObj("IsSelectedHosts") = IIf(IsSelectedDomain, "Y", "N")
                oRecsetObj("IsScanProfile") = IIf(IsScanProfilers, "Y", "N")

                oRecsetObj.Update()
                g_objExportSetting.IsDirty = False

                ' Close the RecordSet
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(oRecsetObj, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRecsetObj)
                End If

            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces the task's host rows: every existing row for the task is deleted, then one row is
    ''' added per list entry, each committed by its own Update. Entries are written as given, so a
    ''' name listed twice gives two rows.
    ''' </summary>
    Private Sub SaveTaskSelectedHostsInDB(ByVal strTaskName As String, ByVal strReportName As String, ByVal lstSelectedHosts As List(Of String))

        Dim oRecsetObj As Object = Nothing
        Dim oConnObj As Object = Nothing
        Dim blnOpenConnect As Boolean = False
        Dim blnOpen As Boolean = False

        Dim tmpSQLTableName As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then

            oConnObj = CreateObject("ADODB.Connection")
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenConnection(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.DbName("Schedule"))

        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            tmpSQLTableName = Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If


        If blnOpenConnect Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                oRecsetObj = CreateObject("ADODB.Recordset")
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRecsetObj, "Select * from tblSelectedHosts where 1=2", oConnObj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oConnObj, oRecsetObj, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblSelectedHosts] where 1=2")
            End If
            If blnOpen Then
                Dim lstEmail As List(Of String)
                lstEmail = New List(Of String)

                Dim strTempAddress As String
                strTempAddress = String.Empty
                lstEmail = GetEmailAddress(g_objExportSetting.SentAddress)
                oConnObj.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblSelectedHosts] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))
                For Each strElement As String In lstSelectedHosts
                    oRecsetObj.AddNew()
                    oRecsetObj("TaskName") = strTaskName
                    oRecsetObj("Report Name") = strReportName
                    oRecsetObj("Host Name") = strElement
                    oRecsetObj.Update()
                Next
                g_objExportSetting.IsDirty = False

                ' Close the RecordSet
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(oRecsetObj, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRecsetObj)
                End If

            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces the task's tblScanProfile row with one row naming the chosen profile; an empty name
    ''' is written as it is.
    ''' </summary>
    Private Sub SaveTaskScanProfileInDB(ByVal strTaskName As String, ByVal strReportName As String, ByVal strScanProfileName As String)

        Dim oRecsetObj As Object = Nothing
        Dim oConnObj As Object = Nothing
        Dim blnOpenConnect As Boolean = False
        Dim blnOpen As Boolean = False

        Dim tmpSQLTableName As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then

            oConnObj = CreateObject("ADODB.Connection")
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenConnection(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.DbName("Schedule"))

        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            tmpSQLTableName = Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If


        If blnOpenConnect Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                oRecsetObj = CreateObject("ADODB.Recordset")
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(oRecsetObj, "Select * from tblScanProfile where 1=2", oConnObj, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oConnObj, oRecsetObj, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScanProfile] where 1=2")
            End If
            If blnOpen Then
                Dim lstEmail As List(Of String)
                lstEmail = New List(Of String)

                Dim strTempAddress As String
                strTempAddress = String.Empty
                lstEmail = GetEmailAddress(g_objExportSetting.SentAddress)
                oConnObj.Execute("Delete from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & tmpSQLTableName & "tblScanProfile] where [TaskName] = " & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName))


                oRecsetObj.AddNew()
                oRecsetObj("TaskName") = strTaskName
                oRecsetObj("Report Name") = strReportName
                oRecsetObj("ScanProfileName") = strScanProfileName

                oRecsetObj.Update()
                g_objExportSetting.IsDirty = False

                ' Close the RecordSet
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(oRecsetObj, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(oRecsetObj)
                End If

            End If

            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds the task name as a new tblScheduleMain row. Without a column list the insert has to
    ''' match the table's column count, so it expects one column. Any raised error, such as the
    ''' database rejecting the insert, jumps to ErrorHandler, which clears m_blnTaskSaved, logs the
    ''' error and resumes at CleanUp.
    ''' </summary>
    Private Sub SaveTask(ByRef strTaskName As String)

        ' This method saves the Task in the database 
        On Error GoTo ErrorHandler
        ' Set before anything can fail, so CmdFinish_Click sees True unless the handler below
        ' runs.
        m_blnTaskSaved = True
        Dim blnOpenConnect As Boolean
        Dim oConnObj As Object = Nothing
        Dim strSqlQuery As String
        Dim strTableResName As String

        blnOpenConnect = False
        strTableResName = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            oConnObj = CreateObject("ADODB.Connection")
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenConnection(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.DbName("Schedule"))

        ElseIf (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL) Then
            blnOpenConnect = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnObj, Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.SingleSQLDbName("Schedule"))
            strTableResName = Pelvera.Hyper_V.UI.mGlob.GObj_DataHandler.GetTableResName("Schedule")
        End If


        If blnOpenConnect Then
            strSqlQuery = "Insert Into [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & strTableResName & "tblScheduleMain] Values (" & Hyper_V_Suite_Common.mGlob.Quotes(strTaskName) & ")"
            oConnObj.Execute(strSqlQuery, , Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
            End If
        End If

' Reached both after the normal path and by Resume from ErrorHandler, so the close helper also
' runs after a failure.
CleanUp:
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseConnection(oConnObj)
        Else
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnObj)
        End If
        Exit Sub

ErrorHandler:
        m_blnTaskSaved = False
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmPowerExport", "SaveTaskInDB")
        Resume CleanUp

    End Sub
    ''' <summary>
    ''' Splits the text on ";", skips empty pieces, and asks the directory helper for each piece's
    ''' e-mail address, keeping each distinct non-empty address once, in first-seen order. Pieces
    ''' are not trimmed, so "X; Y" looks up " Y" with its space. Example: "X;;Y;X" looks up X, Y and
    ''' X again, and X's address is added once. Any exception, including a Nothing input failing at
    ''' Split, is logged and the addresses found so far are returned.
    ''' </summary>
    Public Function GetEmailAddress(ByVal displayname As String) As List(Of String)
        ' This method gets the e-mail address for a given display name.

        Dim lstEmail As List(Of String)
        lstEmail = New List(Of String)
        Dim strSeparator As String = ";"


        Try

            Dim objActiveDirectory As Pelvera.DirectoryServices.ActiveDirectory
            ' A new directory helper is created on each call, given the product name, an empty
            ' string and the path of the error log.
            objActiveDirectory = New Pelvera.DirectoryServices.ActiveDirectory("Hyper-V Management Suite", System.String.Empty, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVSuiteErrorLog.Log", True))

            For Each element As String In displayname.Split(CChar(strSeparator))
                If Not String.IsNullOrEmpty(element) Then
                    Dim strEmailId As String
                    strEmailId = String.Empty
                    objActiveDirectory.GetEMailAddressForADObjects(element, strEmailId)
                    If Not String.IsNullOrEmpty(strEmailId) Then
                        If Not lstEmail.Contains(strEmailId) Then
                            lstEmail.Add(strEmailId)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-frmScheduleSettings", "GetEmailAddress")
        End Try


        Return lstEmail
    End Function

    ''' <summary>
    ''' No entries are saved on this path.
    ''' </summary>
    Private Sub CmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles CancelButton.Click

        ' This method closes the form.  
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

    End Sub

    ''' <summary>
    ''' Shows the shared mail dialog prefilled with mail values and the To box. On OK the dialog's
    ''' values replace the module-level mail values and the To box; on any other result they stay as
    ''' they were. Outside Create mode the dialog is loaded from the module values every time. In
    ''' Create mode it keeps what it already holds, and falls back to GetPreviousSettings and then
    ''' to the module values when server or sender is blank. Errors are logged and not shown.
    ''' </summary>
    Private Sub cmdAdditionalSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles AdditionalSettingsButton.Click
        Try
            Dim DialogResult As System.Windows.Forms.DialogResult
            If Not gTaskSettings.Mode = "Create" Then
                g_frmAdditionalMailSettings.SmtpServerBox.Text = Hyper_V_Suite_Common.mGlob.strmailserver
                g_frmAdditionalMailSettings.FromBox.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
                g_frmAdditionalMailSettings.SubjectBox.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
                g_frmAdditionalMailSettings.MailBodyBox.Text = Hyper_V_Suite_Common.mGlob.strmailbody
                g_frmAdditionalMailSettings.ToBox.Text = ToAddressBox.Text.Trim

                DialogResult = g_frmAdditionalMailSettings.ShowDialog()

                'save the settings 
                If DialogResult = System.Windows.Forms.DialogResult.OK Then

                    Hyper_V_Suite_Common.mGlob.strmailbody = g_frmAdditionalMailSettings.MailBodyBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailsubject = g_frmAdditionalMailSettings.SubjectBox.Text
                    Hyper_V_Suite_Common.mGlob.strfromaddress = g_frmAdditionalMailSettings.FromBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailserver = g_frmAdditionalMailSettings.SmtpServerBox.Text
                    ToAddressBox.Text = g_frmAdditionalMailSettings.ToBox.Text.Trim
                End If
            Else
                If g_frmAdditionalMailSettings.SmtpServerBox.Text = "" Or _
                g_frmAdditionalMailSettings.FromBox.Text = "" Then
                    ' The Text properties are passed ByRef, so VB copies whatever
                    ' GetPreviousSettings assigns back into the two boxes after the call.
                    Call Pelvera.Hyper_V.UI.mGlob.GetPreviousSettings(g_frmAdditionalMailSettings.SmtpServerBox.Text, g_frmAdditionalMailSettings.FromBox.Text)
                End If
                If g_frmAdditionalMailSettings.SmtpServerBox.Text = "" Or _
                g_frmAdditionalMailSettings.FromBox.Text = "" Then
                    ' Server or sender is still blank after the previous settings, so all four
                    ' boxes take the module-level values, which may themselves be empty.
                    g_frmAdditionalMailSettings.MailBodyBox.Text = Hyper_V_Suite_Common.mGlob.strmailbody
                    g_frmAdditionalMailSettings.SubjectBox.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
                    g_frmAdditionalMailSettings.FromBox.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
                    g_frmAdditionalMailSettings.SmtpServerBox.Text = Hyper_V_Suite_Common.mGlob.strmailserver
                End If
                ' The To text is always refreshed from this form's box, trimmed, so this form's
                ' recipients replace whatever the dialog held.
                g_frmAdditionalMailSettings.ToBox.Text = ToAddressBox.Text.Trim
                DialogResult = g_frmAdditionalMailSettings.ShowDialog()

                'save the settings 
                If DialogResult = System.Windows.Forms.DialogResult.OK Then

                    Hyper_V_Suite_Common.mGlob.strmailbody = g_frmAdditionalMailSettings.MailBodyBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailsubject = g_frmAdditionalMailSettings.SubjectBox.Text
                    Hyper_V_Suite_Common.mGlob.strfromaddress = g_frmAdditionalMailSettings.FromBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailserver = g_frmAdditionalMailSettings.SmtpServerBox.Text
                    ToAddressBox.Text = g_frmAdditionalMailSettings.ToBox.Text.Trim
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V_Suite-Main-frmScheduleSettings", "cmdAdditionalSettings_Click")
        End Try
    End Sub

#End Region




End Class
End Namespace
