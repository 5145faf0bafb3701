' Runs one scheduled report task with no user input. The task name comes from the command line,
' and Form_Load checks the schedule XML files, picks the MDB or SQL Server back end, fills the
' shared connection settings and sizes the progress bar. Form_Activated then opens the task's rows
' from the scheduled-reports table into RSADO and calls ExportReports, which creates a timestamped
' output folder and handles those rows one report at a time. For each report, ExportReport_Local
' collects data per selected host through a collector chosen by CreateObjectForHyperVManager, then
' may export it through ExportReportInSchedule and mail it through SendPowerMail and
' SendEmailSchedule. State passes between these methods through form fields and the shared
' ADConnectionManager settings, so Form_Load must end with bTaskLoadSuccess set before Activated
' runs, and RSADO must stay on the current row while a report is processed.
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Common
Imports HyperVSchedule
Imports System.IO
Namespace ScheduledReports
Partial Class ScheduleForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the per-report task log: ExportReports replaces it with a new ValidatorStreamInfo for
    ''' each report row, opens its stream on that report's TaskInfo file and records the start and
    ''' end times written there.
    ''' </summary>
    Public Property ValidatorInfo() As Hyper_V_Suite_Common.ValidatorStreamInfo
        Get
            Return _ValidatorInfo
        End Get
        Set(value As ValidatorStreamInfo)
            _ValidatorInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Set on the first Activated event so the export runs only once, even though Activated fires
    ''' again whenever the form regains focus.
    ''' </summary>
    Dim bIsFormVisible As Boolean
    Dim objConnection As Object
    ''' <summary>
    ''' Stays False unless Form_Load reaches its last line; Form_Activated ends the application when
    ''' it is False.
    ''' </summary>
    Dim bTaskLoadSuccess As Boolean
    ''' <summary>
    ''' Late-bound ADO recordset used twice: Form_Load opens it on the task's schedule-main rows
    ''' only to count them, then Form_Activated reopens it on the task's scheduled-report rows,
    ''' whose current row ExportReports and ExportReport_Local read.
    ''' </summary>
    Dim RSADO As Object
    ''' <summary>
    ''' Replaced with a fresh DataHandler in Form_Activated and set to Nothing once ExportReports
    ''' returns, so it is only usable during the export pass.
    ''' </summary>
    Dim gobj_DataHandler As New DataHandler
    ''' <summary>
    ''' Task name from the command line with double quotes removed; every task query matches it
    ''' case-insensitively through LCase or LOWER.
    ''' </summary>
    Dim strTaskName As String
    ''' <summary>
    ''' Created in Form_Load; ExportReport_Local calls Increment on it once per report, so it must
    ''' exist before ExportReports runs.
    ''' </summary>
    Dim VSSP As HyperVSchedule.VssProgressControl = Nothing
    Dim _ValidatorInfo As ValidatorStreamInfo
    ''' <summary>
    ''' True when the current row's Export column is "Y"; ExportReport_Local then writes the report
    ''' file before any email is sent.
    ''' </summary>
    Private bIsAttachmentNeeded As Boolean
    ''' <summary>
    ''' Report name of the row being processed, used by ExportReport_Local as the export name and
    ''' the mail report name.
    ''' </summary>
    Dim strOldReportName As String

    ''' <summary>
    ''' Does the whole scheduled run on the first activation: opens the report rows, copies
    ''' connection settings, exports, logs and closes the form. Under On Error Resume Next a failing
    ''' statement is skipped and the next one runs.
    ''' </summary>
    Private Sub Form_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        On Error Resume Next

        ' When Form_Load stopped early, the End statement terminates the application at once, with
        ' no export and no end log entry.
        If bTaskLoadSuccess = False Then
            End
        End If

        If bIsFormVisible = True Then Exit Sub
        bIsFormVisible = True

        Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), 0, "Schedule Start - " & strTaskName, "Schedule", "Activate", Nothing)

        ' A forward-only, read-only recordset is enough for the single pass in ExportReports.
        If BackEndDatabase = DatabaseOption.MDB Then
            'For MDB ...
            RSADO.open("Select * From tblScheduledReports Where lcase(TaskName) = " & Quotes(LCase(strTaskName)), objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
        Else
            'For SQLDB...
            RSADO.open("Select * From [" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports] Where LOWER(TaskName) = " & Quotes(LCase(strTaskName)), objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
        End If

        ' A new handler per run; ExportReports fills its export path, file name and resource
        ' fields for each report.
        gobj_DataHandler = New DataHandler()

        ADConnectionManager.BackEndDatabase = BackEndDatabase
        ADConnectionManager.SQLServerName = SQLServerName
        ADConnectionManager.SQLServerUserName = SQLServerUserName
        ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
        ' This overwrites what Form_Load put on ADConnectionManager with the module-level values.
        ' For example, when FindDatabase reports Windows authentication, Form_Load sets
        ' CurrentAuthMode = 0 but ADConnectionManager.CurrentAuthMode = 1, and this line makes the
        ' latter 0.
        ADConnectionManager.CurrentAuthMode = CurrentAuthMode

        With gobj_DataHandler
            .GStr_Interactive = "N" : .GFrm = Me
        End With

        ' ExportReports handles its own errors with On Error Resume Next, so execution continues
        ' to the end log entry and Close below.
        Call ExportReports()

        gobj_DataHandler = Nothing
        Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), 0, "Schedule End - " & strTaskName, "Schedule", "Activate", Nothing)

        Me.Close()


    End Sub

    ''' <summary>
    ''' Looks up the back end stored for a task in the schedules XML file. It reads the file into a
    ''' DataSet, filters the "Database Details" table by TaskName and returns the first match's
    ''' BackEnd text, setting bIsSingleDatabaseSupported from that row. A missing file or no
    ''' matching row returns an empty string; a missing table raises an exception that is logged,
    ''' also leaving it empty. Form_Load treats the empty result as a failed load.
    ''' </summary>
    Private Function FindTaskBackEndDB(ByVal strDBPath As String, ByVal strTaskName As String, ByRef bIsSingleDatabaseSupported As Boolean) As String

        Dim lodataset As DataSet
        Dim r As DataRow

        ' Empty is the default result, so the early exits report "not found".
        FindTaskBackEndDB = String.Empty
        lodataset = New DataSet("Schedules")

        Try
            If System.IO.File.Exists(strDBPath) = False Then Exit Function
            lodataset.ReadXml(strDBPath)

            If lodataset.Tables.Count > 0 Then

                ' Only the first matching row is used, because the loop exits after one pass.
                Dim dr As DataRow() = lodataset.Tables("Database Details").Select("[TaskName]=" & Quotes(strTaskName))
                For Each r In dr
                    FindTaskBackEndDB = r("BackEnd").ToString
                    ' A table with two or fewer columns has no IsSingleDatabaseSupported column,
                    ' so the flag falls back to False instead of reading a column that is not
                    ' there.
                    If lodataset.Tables("Database Details").Columns.Count <= 2 Then
                        bIsSingleDatabaseSupported = False
                    Else
                        ' CBool of the column text: "True" gives True and "False" gives False;
                        ' other text raises an exception caught below, and the BackEnd value
                        ' already assigned is still returned.
                        bIsSingleDatabaseSupported = CBool(r("IsSingleDatabaseSupported").ToString)
                    End If
                    Exit For
                Next
            End If

        Catch ex As Exception
            Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, "Exporter", "FindTaskBackEndDB", "")
        End Try
    End Function


    ''' <summary>
    ''' Walks the task's report rows in RSADO once, forward only. It first makes &lt;Export
    ''' Path&gt;\&lt;task&gt; and a timestamped subfolder. Then, for each row, it derives the
    ''' resource and tab from the report name, opens that report's TaskInfo log, copies the row's
    ''' settings into the data handler and locals, runs ExportReport_Local, and closes the log. On
    ''' Error Resume Next is active throughout, and an error raised inside ExportReport_Local, which
    ''' has no handler of its own, returns control here at the statement after the call.
    ''' </summary>
    Private Sub ExportReports()

        Dim STRRESOURCEFLAG As String = String.Empty

        Dim STREXPORTPATH As String
        Dim STRTEMPPATH As String
        Dim STREMAILFLAG As String
        Dim STRREPORTNAME As String
        Dim STRTAB As String
        Dim STREMAILFORMAT As String
        Dim STRFROMADDRESS As String
        Dim STRTOADDRESS As String
        Dim STRMAILSUBJECT As String
        Dim STRMAILBODY As String
        Dim STRSMTPSERVER As String
        Dim STRISZIP As String

        On Error Resume Next

        STRTEMPPATH = ""

        With gobj_DataHandler

            ' Example: Export Path "D:\Out" and task "Daily" give "D:\Out\Daily"; the run's own
            ' folder is created beneath it.
            STREXPORTPATH = RSADO("Export Path").Value & "\" & strTaskName
            ' Dir returns an empty string when no entry of that name exists; the attribute flags
            ' let an existing hidden, read-only or system folder count as found. If creation
            ' fails, the sub returns before the recordset loop.
            If Len(Dir(STREXPORTPATH, vbDirectory Or vbHidden Or vbReadOnly Or vbSystem)) = 0 Then
                If CreateFolder(STREXPORTPATH) = False Then Exit Sub
            End If
            Err.Clear()
            ' The run folder name is the date as yyyy-MM-dd, a space, then the time of day as text
            ' with every colon turned into a dot, because Windows folder names cannot hold colons.
            ' Runs started at different seconds therefore get different folders.
            .Gstr_ExportPath = STREXPORTPATH & "\" & Format(Today, "yyyy-MM-dd") & " " & Replace(CStr(TimeOfDay), ":", ".")
            ReportExportPath = .Gstr_ExportPath

            If Len(Dir(.Gstr_ExportPath, vbDirectory Or vbHidden Or vbReadOnly Or vbSystem)) = 0 Then
                If CreateFolder(.Gstr_ExportPath) = False Then Exit Sub
            End If

            ' One pass per report row of the task; the loop ends at EOF or at the repeated-name
            ' check below.
            While Not RSADO.EOF

                ' Compares with the previous row's name: when two consecutive rows carry the same
                ' Report Name, processing jumps to ExitProcedure. For rows A, A, B only the first
                ' A is exported.
                If STRREPORTNAME = RSADO("Report Name").Value Then
                    GoTo ExitProcedure
                End If

                STRREPORTNAME = RSADO("Report Name").Value
                strOldReportName = STRREPORTNAME
                ' The resource is the text before the first "-": "Memory - Host Memory" gives
                ' "Memory", and the line below gives the tab "Host Memory". A name without "-"
                ' makes the Mid length -1, which raises an error; under On Error Resume Next the
                ' flag then keeps its previous value.
                STRRESOURCEFLAG = Mid(STRREPORTNAME, 1, InStr(STRREPORTNAME, "-") - 1).Trim
                ' Discovery reports use the Summary collector created by
                ' CreateObjectForHyperVManager.
                If STRRESOURCEFLAG = "Discovery" Then STRRESOURCEFLAG = "Summary"

                STRTAB = Mid(STRREPORTNAME, InStr(STRREPORTNAME, "-") + 1).Trim
                ValidatorInfo = New ValidatorStreamInfo
                ' The StreamWriter opens in append mode, so a TaskInfo file of the same name in
                ' this folder is extended rather than replaced.
                ValidatorInfo.OpenStream = New StreamWriter(.Gstr_ExportPath & "\" & "TaskInfo(" & RSADO("Report Name").Value & ").txt", True)
                Call InitTaskLog(.Gstr_ExportPath & "\" & "TaskInfo(" & RSADO("Report Name").Value & ").txt", ValidatorInfo.OpenStream)
                ValidatorInfo.OpenStream.WriteLine("Task Name: " & strTaskName)
                ValidatorInfo.OpenStream.WriteLine("Report Name: " & RSADO("Report Name").Value)
                ValidatorInfo.TaskStartTime = DateTime.Now.ToLocalTime.ToString
                ValidatorInfo.OpenStream.WriteLine("Started at: " & ValidatorInfo.TaskStartTime)

                ' These handler fields are what the collector and exporter see for this report;
                ' GStr_Path ends with a backslash so a file pattern can be appended directly, as
                ' the *.ark cleanup below does.
                gobj_DataHandler.GStr_Resource = STRRESOURCEFLAG
                .GStr_FileName = STRREPORTNAME
                .GStr_Tab = STRTAB
                .GStr_Path = .Gstr_ExportPath & "\"
                ReportExportPath = .Gstr_ExportPath

                .Gstr_ExportFormat = RSADO("Export Format").value

                bIsAttachmentNeeded = IIf(RSADO("Export").value = "Y", True, False)

                STREMAILFLAG = RSADO("Email").value
                STREMAILFORMAT = RSADO("Email Format").value
                STRTOADDRESS = RSADO("To Address").value
                STRFROMADDRESS = RSADO("From Address").value
                STRMAILSUBJECT = RSADO("Mail Subject").value
                STRMAILBODY = RSADO("Mail Body").value
                STRSMTPSERVER = RSADO("SMTP Server").value
                STRISZIP = RSADO("Is Zip").value

                ' ExportReport_Local reads the current row's Report Name from RSADO itself, so the
                ' cursor must stay on this row until the call returns.
                Call ExportReport_Local(STREMAILFLAG, STREMAILFORMAT, STRTOADDRESS, STRFROMADDRESS, STRMAILSUBJECT, STRMAILBODY, STRSMTPSERVER, STRISZIP)

                ' Because MoveNext follows the call directly, an error that ends
                ' ExportReport_Local early still advances to the next row.
                RSADO.movenext()

                ValidatorInfo.TaskEndTime = DateTime.Now.ToLocalTime.ToString
                ValidatorInfo.OpenStream.WriteLine("Ended at: " & ValidatorInfo.TaskEndTime.ToString)
                ValidatorInfo.OpenStream.WriteLine("Total Time Elapsed: " & ValidatorInfo.GetTotalTimeElapsed)
                ValidatorInfo.OpenStream.Flush()
                ValidatorInfo.OpenStream.Close()
                ' Removes the .ark files left in the run folder for this report. Kill raises an
                ' error when nothing matches, and On Error Resume Next skips it.
                Kill(.GStr_Path & "*.ark")
            End While

        End With
' Reached at EOF or on a repeated report name; closes and releases the report recordset.
ExitProcedure:
        RSADO.Close()
        RSADO = Nothing
    End Sub

    ''' <summary>
    ''' Exports one report for every host stored against it. It opens a temporary connection for the
    ''' back end, creates the collector for GStr_Resource and loads this report's host selections
    ''' for the task. For each host it sets host, domain and credentials on the collector and, when
    ''' the host is not marked "Y", a VM list. It then collects and writes the attachment and email
    ''' as the row's flags ask. With no error handler here, any exception returns to ExportReports'
    ''' On Error Resume Next and the remaining hosts are skipped.
    ''' </summary>
    Private Sub ExportReport_Local(ByVal STREMAILFLAG As String, ByVal STREMAILFORMAT As String, ByVal STRTOADDRESS As String, ByVal STRFROMADDRESS As String, ByVal STRMAILSUBJECT As String, ByVal STRMAILBODY As String, ByVal STRSMTPSERVER As String, ByVal STRISZIP As String)
        Dim objTempSQLDb As Object = Nothing
        Dim objManager As Object
        Dim dict_VMHostSelections As New Generic.Dictionary(Of String, String)
        Dim strDataValue As String
        Dim strKeyValue As String
        Dim strTempPath As String
        Dim strDBName As String
        Dim blnIsZipNeeded As Boolean

        LblStatus.Text = "Collecting report settings..."
        With gobj_DataHandler

            ' MDB: CheckDb(".") runs before the Jet connection is opened on the resource's
            ' database file from DbName. SQL: CheckSQLDBTables runs before the schedule database
            ' is opened.
            If BackEndDatabase = DatabaseOption.MDB Then
                .CheckDb(".")
                objTempSQLDb = CreateObject("ADODB.Connection")
                objTempSQLDb.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .DbName(.GStr_Resource))
            Else
                .CheckSQLDBTables("Schedule")
                Call OpenDBConnectionEx(objTempSQLDb, .SingleSQLDbName("Schedule"))
            End If

            ' A resource name not in CreateObjectForHyperVManager's list yields Nothing, and the
            ' first late-bound member access on it in the host loop raises the error that ends
            ' this call.
            objManager = CreateObjectForHyperVManager(.GStr_Resource)
            ' Host selections, domains, credentials and VM lists come from HyperVInfo.src for MDB
            ' and from the schedule SQL database otherwise; each lookup below picks the source the
            ' same way.
            strDBName = IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule"))
            GetSelectedHosts(strDBName, RSADO("Report Name").Value, strTaskName, dict_VMHostSelections)
            For Each strKeyValue In dict_VMHostSelections.Keys
                'Get the Second value of the key i.e. selected as Y.
                strDataValue = String.Empty
                ' The key comes from the dictionary's own Keys, so TryGetValue finds it.
                dict_VMHostSelections.TryGetValue(strKeyValue, strDataValue)

                ' A host flagged "Y" gets no VM list (ScheduleVMCollection = Nothing); any other
                ' flag loads that host's stored VM names into collectvms for the collector.
                If strDataValue = "Y" Then
                    Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True

                    .GStr_Host = strKeyValue
                    Dim strCurrentHostDomain As String = String.Empty
                    ' The domain is looked up per host and then drives the credential lookup, so
                    ' hosts in different domains connect with the account stored for their own
                    ' domain.
                    GetHostDomain(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule")), RSADO("Report Name").Value, strTaskName, strKeyValue, strCurrentHostDomain)
                    .GStr_Domain = strCurrentHostDomain
                    Dim strCurrentHostCredential As String = String.Empty
                    Dim strCurrentHostPassword As String = String.Empty
                    GetDomainCredential(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule")), strTaskName, strCurrentHostDomain, strCurrentHostCredential, strCurrentHostPassword)
                    objManager.ConnectAsUserName = strCurrentHostCredential
                    objManager.ConnectAsUserPassword = strCurrentHostPassword
                    objManager.ScheduleVMCollection = Nothing

                Else
                    Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST = True
                    .GStr_Host = strKeyValue

                    Dim strCurrentHostDomain As String = String.Empty
                    GetHostDomain(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule")), RSADO("Report Name").Value, strTaskName, strKeyValue, strCurrentHostDomain)
                    .GStr_Domain = strCurrentHostDomain
                    Dim strCurrentHostCredential As String = String.Empty
                    Dim strCurrentHostPassword As String = String.Empty

                    GetDomainCredential(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule")), strTaskName, strCurrentHostDomain, strCurrentHostCredential, strCurrentHostPassword)
                    objManager.ConnectAsUserName = strCurrentHostCredential
                    objManager.ConnectAsUserPassword = strCurrentHostPassword

                    Dim collectvms As New List(Of String)
                    GetSelectedHostVMS(IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVInfo.src", True), .SingleSQLDbName("Schedule")), RSADO("Report Name").Value, strTaskName, strKeyValue, collectvms)
                    objManager.ScheduleVMCollection = collectvms

                End If

                ' Passes the form's handler, now carrying this host and domain, to the collector
                ' before each Collect call.
                objManager.gobj_DataHandler = gobj_DataHandler

                ' Re-applied before each host, so each host's Collect, export and mail start from
                ' the module-level back-end settings.
                ADConnectionManager.BackEndDatabase = BackEndDatabase
                ADConnectionManager.SQLServerName = SQLServerName
                ADConnectionManager.SQLServerUserName = SQLServerUserName
                ADConnectionManager.SQLServerUserPassword = SQLServerUserPassword
                ADConnectionManager.CurrentAuthMode = CurrentAuthMode


                ' Both are cleared before Collect receives them; strDBName held the selection
                ' source only for the lookups above.
                strTempPath = ""
                strDBName = ""
                LblStatus.Text = "Collecting report..."
                IsSchedule = True
                objManager.Collect(strTempPath, True, 0, , , strDBName)
                LblStatus.Text = "Exporting report..."
                ' The attachment goes to the run folder. The source database is DbName(".") for
                ' MDB and the "Schedule" database for SQL, and VMSettings reports are exported
                ' with section colours. strKeyValue becomes the "Source" header, and
                ' strOldReportName is both the export name and TaskName.
                If bIsAttachmentNeeded = True Then
                    Dim strSourcedbname As String = String.Empty

                    If BackEndDatabase = DatabaseOption.MDB Then
                        strSourcedbname = .DbName(".")

                    Else
                        strSourcedbname = .SingleSQLDbName("Schedule")

                    End If
                    If .GStr_Resource = "VMSettings" Then
                        ExportReportInSchedule(strOldReportName, objManager.Query, strSourcedbname, .Gstr_ExportPath, .Gstr_ExportFormat, strKeyValue, strOldReportName, True)
                    Else

                        ExportReportInSchedule(strOldReportName, objManager.Query, strSourcedbname, .Gstr_ExportPath, .Gstr_ExportFormat, strKeyValue, strOldReportName, False)
                    End If

                End If
                LblStatus.Text = "Emailing report..."
                ' Mail is sent only when the row's Email column is "Y"; SendPowerMail then also
                ' needs SMTP server, sender and recipient, or it sends nothing.
                If STREMAILFLAG = "Y" Then

                    ' blnIsZipNeeded carries the "Is Zip" setting into SendPowerMail's IsZipNeed
                    ' parameter.
                    If STRISZIP = "Y" Then
                        blnIsZipNeeded = True
                    Else
                        blnIsZipNeeded = False
                    End If

                    Dim strSourcedbname As String = String.Empty

                    ' For mail the SQL source is SingleSQLDbName("."), not the "Schedule" name
                    ' used for the attachment above.
                    If BackEndDatabase = DatabaseOption.MDB Then
                        strSourcedbname = .DbName(".")

                    Else
                        strSourcedbname = .SingleSQLDbName(".")
                    End If
                    ' VMSettings mail passes FrmVmSettings = True, so SendEmailSchedule builds the
                    ' same section colours as the export.
                    If .GStr_Resource = "VMSettings" Then
                        SendPowerMail(.Gstr_ExportPath, STRTOADDRESS, STRFROMADDRESS, STRSMTPSERVER, STRMAILSUBJECT, STRMAILBODY, .Gstr_ExportFormat, blnIsZipNeeded, strKeyValue, strOldReportName, objManager.Query, strSourcedbname, True, RSADO("Report Name").Value, , True)

                    Else

                        SendPowerMail(.Gstr_ExportPath, STRTOADDRESS, STRFROMADDRESS, STRSMTPSERVER, STRMAILSUBJECT, STRMAILBODY, .Gstr_ExportFormat, blnIsZipNeeded, strKeyValue, strOldReportName, objManager.Query, strSourcedbname, True, RSADO("Report Name").Value)

                    End If
                End If

            Next
            ' The temporary connection is closed the same way it was opened: directly for Jet,
            ' through CloseDBConnectionEx for SQL.
            If BackEndDatabase = DatabaseOption.MDB Then
                objTempSQLDb.Close()
            Else
                CloseDBConnectionEx(objTempSQLDb)
            End If
            objTempSQLDb = Nothing
            ' One progress step per report row, after all of its hosts.
            VSSP.Increment()
        End With
    End Sub

    ''' <summary>
    ''' Writes one report file for a host through the ScheduleExporter. It returns early on an empty
    ''' query, cleans the report name and builds the report headers, plus section colours for VM
    ''' settings. It then runs the MDB or SQL export according to
    ''' ADConnectionManager.BackEndDatabase and ends the custom export. Errors are logged with the
    ''' source host. The Finally block assigns the return value from blnIsExportSuccess on every
    ''' path, including the early exit.
    ''' </summary>
    Private Function ExportReportInSchedule(ByVal reportName As String, ByVal strQuery As String, _
                                                    ByVal DBFullPath As String, ByVal ReportFolder As String, ByVal Reportformat As String, _
                                                    ByVal source As String, Optional ByVal TaskName As String = "", Optional ByVal frmVmsetting As Boolean = False) As Boolean

        Dim ISLite As Boolean
        Dim blnIsExportSuccess As Boolean
        Dim dictSectionBackColors As Dictionary(Of String, String)
        Dim objCustomFormat As Object
        Dim objScheduleExporter As Pelvera.ReportServices.ScheduleExporter
        Dim dictReportHeaders As Dictionary(Of String, String) = Nothing

        objScheduleExporter = Nothing
        objCustomFormat = Nothing
        blnIsExportSuccess = False
        dictSectionBackColors = Nothing

        Try

            If ISEmpty(strQuery) Then
                Exit Function
            End If
            ' ":", "/" and "=" become "-": "Memory - Host:01" becomes "Memory - Host-01".
            reportName = reportName.Replace(":", "-")
            reportName = reportName.Replace("/", "-")
            reportName = reportName.Replace("=", "-")
            dictReportHeaders = New Dictionary(Of String, String)
            With dictReportHeaders
                ' Headers are added only for non-empty values, so a blank source host leaves out
                ' the Source entry.
                If Not String.IsNullOrEmpty(reportName) Then
                    .Add("Report Name", reportName)
                End If
                If Not ISEmpty(source) Then .Add("Source", source)
            End With

            If GB_FullVersion Then
                ISLite = False
            Else
                ISLite = True
            End If

            ' Eight settings sections get the Bisque back colour only for VM settings reports;
            ' other reports pass Nothing.
            If frmVmsetting Then
                dictSectionBackColors = New Dictionary(Of String, String)
                With dictSectionBackColors
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If
            objScheduleExporter = New Pelvera.ReportServices.ScheduleExporter("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", ReportFolder, _
                CurrentPath("HyperVSuiteErrorLog.Log", True), ISLite, reportName, Now.ToString, Reportformat, objCustomFormat, dictReportHeaders, 10, 0)

            ' ADConnectionManager.BackEndDatabase matches the module-level BackEndDatabase here,
            ' because ExportReport_Local copies it before each host. The SQL branch converts
            ' CurrentAuthMode to the exporter's AuthenticationMode enum by its numeric value.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objScheduleExporter.ScheduleReportExportMDB(objCustomFormat, DBFullPath, strQuery, frmVmsetting, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictSectionBackColors, "")
                objScheduleExporter.EndCustomExportprocess(objCustomFormat, "")
            Else
                objScheduleExporter.ScheduleReportExportSQL(objCustomFormat, strQuery, DBFullPath, ADConnectionManager.SQLServerName, CType(ADConnectionManager.CurrentAuthMode, Pelvera.ReportServices.mGlob.AuthenticationMode), _
                    ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, frmVmsetting, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictSectionBackColors, "")
                objScheduleExporter.EndCustomExportprocess(objCustomFormat, "")
            End If

            dictReportHeaders = Nothing
            objScheduleExporter = Nothing

        Catch ex As Exception

            Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "ExportReportInSchedule", source)
            blnIsExportSuccess = False
        Finally
            ExportReportInSchedule = blnIsExportSuccess
            dictReportHeaders = Nothing
            objScheduleExporter = Nothing
            objCustomFormat = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Mails one report only when SMTP server, sender and recipient are all non-empty; otherwise it
    ''' returns without sending or logging. It makes the report name fit for a file name, then
    ''' passes the run folder, query and database to SendEmailSchedule, with displayheader as
    ''' FieldDisplayName and the host as strHostName.
    ''' </summary>
    Public Sub SendPowerMail(ByVal Reportexportpath As String, ByVal ToAddress As String, ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, ByVal body As String, _
                      ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal DomainOrServerName As String, ByVal Reportname As String, _
                      ByVal SQLQUERY As String, ByVal DBName As String, ByVal istablexport As Boolean, ByVal displayheader As String, Optional ByVal dtResulttable As DataTable = Nothing, Optional ByVal FrmVmSettings As Boolean = False)

        Try
            If Not String.IsNullOrEmpty(smtpServerName) AndAlso (Not String.IsNullOrEmpty(senderaddress) And Not String.IsNullOrEmpty(ToAddress)) Then
                Dim Attachmentname As String = String.Empty
                Attachmentname = Reportexportpath
                Dim strDomain As String = String.Empty
                If Not String.IsNullOrEmpty(DomainOrServerName) Then
                    strDomain = DomainOrServerName
                Else
                    strDomain = DomainOrServerName
                End If

                ' Each of the nine characters Windows forbids in file names becomes "_": "Memory -
                ' A/B:C" becomes "Memory - A_B_C". Names without them pass through unchanged.
                If Reportname.Contains("/") Or Reportname.Contains("\") Or Reportname.Contains("|") Or Reportname.Contains("<") Or Reportname.Contains(">") Or Reportname.Contains("*") Or Reportname.Contains("?") Or Reportname.Contains(":") Or Reportname.Contains(Chr(34)) Then
                    Reportname = Reportname.Replace("/", "_")
                    Reportname = Reportname.Replace("\", "_")
                    Reportname = Reportname.Replace("|", "_")
                    Reportname = Reportname.Replace("<", "_")
                    Reportname = Reportname.Replace(">", "_")
                    Reportname = Reportname.Replace("*", "_")
                    Reportname = Reportname.Replace("?", "_")
                    Reportname = Reportname.Replace(":", "_")
                    Reportname = Reportname.Replace(Chr(34), "_")
                End If

                SendEmailSchedule(Reportname, SQLQUERY, DBName, Attachmentname, AttachmentFormat, ToAddress, senderaddress, smtpServerName, Subject, body, IsZipNeed, displayheader, "", strDomain, FrmVmSettings)

            End If

        Catch ex As Exception
            ' Failures are logged via ReportExportFolderPath rather than CurrentPath, as in
            ' SendEmailSchedule.
            Call WriteToLogFile(ReportExportFolderPath("HyperVSuiteErrorLog.Log"), Err.Number, Err.Description, "Mglob", "SendPowerMail", "")
        End Try
    End Sub


    ''' <summary>
    ''' Sends the report by mail through the Mailer. It builds the mail header from the title, sets
    ''' lite mode and the VM-settings section colours, then calls the MDB or SQL send method
    ''' according to the module-level BackEndDatabase. The return value is computed in Finally from
    ''' result, on every path.
    ''' </summary>
    Public Function SendEmailSchedule(ByVal strReportTitle As String, ByVal strQuery As String, ByVal strDBFullPath As String, _
                       ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal ToAddress As String, _
                       ByVal senderaddress As String, ByVal smtpServerName As String, ByVal Subject As String, _
                       ByVal body As String, ByVal IsZipNeed As Boolean, Optional ByVal FieldDisplayName As String = "", _
                       Optional ByVal strDomainName As String = "Nothing", Optional ByVal strHostName As String = "Nothing", Optional ByVal FrmVmSettings As Boolean = False) As Boolean


        Dim mailheader As String = ""
        Dim result As Short = 0
        Dim ISLite As Boolean = False
        Dim emailer As Pelvera.DirectoryServices.Mailer
        Dim dictSectionBackColors As Dictionary(Of String, String) = Nothing

        Try
            mailheader = strReportTitle
            If GB_FullVersion Then
                ISLite = False
            Else
                ISLite = True
            End If
            If FrmVmSettings Then
                dictSectionBackColors = New Dictionary(Of String, String)
                With dictSectionBackColors
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If
            ' An empty query ends the call before any Mailer is created; Finally still sets the
            ' return value.
            If ISEmpty(strQuery) = True Then
                Exit Function
            End If

            ' Only the header is rewritten; the Mailer receives the unmodified strReportTitle.
            ' Names coming from SendPowerMail already have ":" and "/" as "_", so here only "="
            ' still changes: "CPU=2" becomes "CPU-2".
            mailheader = mailheader.Replace(":", "-")
            mailheader = mailheader.Replace("/", "-")
            mailheader = mailheader.Replace("=", "-")
            emailer = New Pelvera.DirectoryServices.Mailer("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", strReportTitle, strTimeStampFolderPath, ReportExportFolderPath("HyperVSuiteErrorLog.Log"), ISLite, 10, smtpServerName, senderaddress)

            emailer.AddReportHeader("Report Name", mailheader)

            ' BackEndDatabase is MDB when Form_Load found the backend "MDB".
            If BackEndDatabase = DatabaseOption.MDB Then

                emailer.SendMailInScheduleModeUsingMDB(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, _
                                         strDBFullPath, "", FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictSectionBackColors, "", "", Nothing)
            Else

                ' The SQL send takes auth mode, server and credentials from ADConnectionManager,
                ' which ExportReport_Local refreshed before this host.
                emailer.SendMailInScheduleMode(ToAddress, Subject, body, strExportFormat, IsZipNeed, strQuery, _
                                        ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, "", FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, dictSectionBackColors, "", "")
            End If

        Catch ex As Exception
            Call WriteToLogFile(ReportExportFolderPath("HyperVSuiteErrorLog.Log"), Err.Number, Err.Description, "mGlob", "SendEmailSchedule", "")
            result = 0
        Finally
            emailer = Nothing
            SendEmailSchedule = (result <> 0)
        End Try

    End Function


    ''' <summary>
    ''' On the SQL back end only, drops each table in strDatabase whose name starts with the table
    ''' prefix followed by the handler's Gstr_TableTimeStamp; for MDB it does nothing. Errors are
    ''' logged under "DropSQLTables".
    ''' </summary>
    Public Function DropTaskSQLTables_test(ByVal strDatabase As String) As Boolean

        Dim objSQLDb As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strQuery As String = String.Empty

        Try
            If BackEndDatabase = DatabaseOption.SQL Then
                If OpenDBConnectionEx(objSQLDb, strDatabase) Then
                    ' LIKE with a trailing % matches every object name that begins with the prefix
                    ' plus the timestamp.
                    strQuery = "Select name from sys.objects where name like " & Quotes(ADConnectionManager.GetSQLTablesName() & gobj_DataHandler.Gstr_TableTimeStamp & "%")
                    If OpenRecordsetEx(objSQLDb, objRS, strQuery) Then
                        While Not objRS.Eof
                            ' Each name is bracketed, so names holding spaces or symbols can still
                            ' be dropped.
                            objSQLDb.Execute("Drop table [dbo]. [" & objRS("name").Value & "]")
                            objRS.MoveNext()
                        End While
                    End If
                    ' CloseRecordsetEx runs whether or not OpenRecordsetEx succeeded, and
                    ' CloseDBConnectionEx runs after a failed open too.
                    CloseRecordsetEx(objRS)
                End If
                CloseDBConnectionEx(objSQLDb)
            End If

        Catch ex As Exception
            Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, "Schedule", "DropSQLTables", "")
        End Try

    End Function

    ''' <summary>
    ''' Maps a resource name to a new collector or data handler object. The name is taken from the
    ''' report name prefix in ExportReports, with Discovery already turned into Summary. Any name
    ''' not listed returns Nothing.
    ''' </summary>
    Public Function CreateObjectForHyperVManager(ByVal strClassName As String) As Object
        Try

            Select Case strClassName
                Case "DataHandler" : Return New DataHandler()
                Case "CurrentStatus" : Return New VMCurrentStatusInfo()
                Case "DVDDrive" : Return New VMDVDDriveInfo()
                Case "IntegrationServices" : Return New VMIntegerationServicesInfo()
                Case "HardDisk" : Return New VMHardDiskInfo()
                Case "Snapshots" : Return New VMSnapshotsInfo()
                Case "Replication" : Return New VMReplicationStatusInfo()
                Case "Networking" : Return New VMNetworkingStatusInfo()
                Case "Memory" : Return New VMMemoryStatusInfo()
                Case "Processor" : Return New VMProcessorInfo()
                Case "Summary" : Return New VMSummaryInfo()
                Case "VMSettings" : Return New VMSettingsInfo()
                Case Else : Return Nothing
            End Select
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "Main", "CreateObjectForManager")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates or checks the schedule database in the application folder through a separate
    ''' DataHandler and returns CheckDb's result; Form_Load stops when it is False.
    ''' </summary>
    Private Function CreateTaskNeededDatabase() As Boolean
        Dim objDataHandler As New DataHandler
        objDataHandler.GStr_Path = CurrentPath("", True)
        CreateTaskNeededDatabase = objDataHandler.CheckDb("Schedule")
    End Function

    ''' <summary>
    ''' Prepares the run before the first activation. It reads the task name, checks the schedule
    ''' database and two XML files, sets the back end and SQL Server settings, confirms the task
    ''' exists, and opens the task's schedule-main rows to size the progress bar. bTaskLoadSuccess
    ''' is set only at the end, so an early Exit Sub leaves it False and Form_Activated then ends
    ''' the application. A missing task row or a failed SQL connection ends it here with End.
    ''' </summary>
    Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim taskname As String
        taskname = String.Empty

        taskname = Command()
        ' The command line is the task name, possibly quoted: a quoted Daily Report becomes Daily
        ' Report.
        strTaskName = taskname.Replace("""", "")
        Me.Text = "HyperVManagementSuite - Schedule Task - " & strTaskName

        If CreateTaskNeededDatabase() = False Then
            bTaskLoadSuccess = False
            Exit Sub
        End If
        Dim strBackEnd As String = String.Empty
        Dim bIsSingleDbSupported As Boolean = False
        ' Dir with FileAttribute.Normal returns the file name when the file exists, so a zero
        ' length means the schedules XML is missing.
        If Len(Dir(CurrentPath("Schedules.XML", True), FileAttribute.Normal)) = 0 Then
            Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), 0, "Could not find the Schedule database information(XML).", "Schedule", "form_load", Nothing)
            bTaskLoadSuccess = False
            Exit Sub
        Else
            strBackEnd = FindTaskBackEndDB(CurrentPath("Schedules.XML", True), strTaskName, bIsSingleDbSupported)
            If String.IsNullOrEmpty(strBackEnd) Then
                bTaskLoadSuccess = False
                Exit Sub
            End If
        End If




        ' SQLServerDetails.xml is required for both back ends, because this check runs before the
        ' MDB or SQL decision below.
        If Len(Dir(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), FileAttribute.Normal)) = 0 Then
            Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), 0, "Could not find the Schedule database information(XML).", "Schedule", "form_load", Nothing)
            bTaskLoadSuccess = False
            Exit Sub
        Else
            Dim blnIsWindows As Boolean
            blnIsWindows = False

            ' Only the exact text "MDB" selects the MDB back end; any other non-empty value
            ' selects SQL Server.
            If strBackEnd = "MDB" Then
                BackEndDatabase = DatabaseOption.MDB
            Else
                BackEndDatabase = DatabaseOption.SQL
            End If

            Dim strDatabaseName As String
            If BackEndDatabase = DatabaseOption.SQL Then

                ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                ' IsSingleDatabaseSupported holds the schedule wizard's new-database choice: True
                ' selects MultipleDB; otherwise SingleDB is used.
                If bIsSingleDbSupported = True Then
                    ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.MultipleDB
                Else
                    ADConnectionManager.SQLDatabaseCreation = SQLDatabaseCreation.SingleDB
                End If
                ' FindDatabase is given blnIsWindows, SQLServerName and SQLServerUserName, and the
                ' branch below reads all three afterwards.
                strDatabaseName = FindDatabase(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), blnIsWindows, SQLServerName, SQLServerUserName)
                If blnIsWindows = True Then
                    CurrentAuthMode = AuthenticationMode.WindowsAuthentication
                    ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication
                Else
                    ' With SQL Server authentication, the password is read from the stored profile
                    ' for the SQL user name.
                    CurrentAuthMode = AuthenticationMode.SQLAuthentication
                    SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(SQLServerUserName)
                    ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication

                    ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(SQLServerUserName)
                    ADConnectionManager.SQLServerUserName = SQLServerUserName
                End If
                ADConnectionManager.SQLServerName = SQLServerName

            End If

        End If

        ' The MDB back end also needs HyperVInfo.src, which the task and host-selection lookups
        ' read later.
        If BackEndDatabase = DatabaseOption.MDB Then
            If Len(Dir(CurrentPath("HyperVInfo.src", True), FileAttribute.Normal)) = 0 Then
                Call WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), 0, "Could not find the Schedule information database.", "Schedule", "form_load", Nothing)
                bTaskLoadSuccess = False
                Exit Sub
            End If
        End If

        LblStatus.Text = "Initializing..."
        txtStatus.Text = "Initializing..."

        ' When HasData returns False for the task's schedule-main query, End terminates the
        ' application before the form is shown.
        If BackEndDatabase = DatabaseOption.MDB Then
            If HasData("Select * from tblScheduleMain where lcase(TaskName) = " & Quotes(LCase(strTaskName)), CurrentPath("HyperVInfo.src", True)) = False Then
                End
            End If
        Else
            If HasData("Select * from [" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain] where LOWER(TaskName) = " & Quotes(LCase(strTaskName)), ADConnectionManager.GetSQLDBName()) = False Then
                End
            End If
        End If


        If BackEndDatabase = DatabaseOption.MDB Then
            objConnection = CreateObject("ADODB.Connection")
            RSADO = CreateObject("ADODB.Recordset")
            objConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CurrentPath("HyperVInfo.src", True))
            ' Client-side cursor, so RecordCount below is filled; this recordset is used only for
            ' that count.
            RSADO.CursorLocation = CursorLocationEnum.adUseClient
            RSADO.open("Select * from tblScheduleMain where lcase(TaskName) = " & Quotes(LCase(strTaskName)), objConnection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        Else
            If Not OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName()) Then
                End
            End If
            Call OpenRecordsetEx_WithLocation(objConnection, RSADO, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain] where LOWER(TaskName) = " & Quotes(LCase(strTaskName)), CursorLocationEnum.adUseClient)
        End If

        VSSP = New HyperVSchedule.VssProgressControl

        VSSP.Initialize()

        ' RecordCount is only reliable with the client-side cursor chosen above (adUseClient for
        ' both back ends). A server-side forward-only cursor can return -1.
        VSSP.Maximum = RSADO.recordcount * 2
        ' Closing here frees RSADO for Form_Activated, which reopens it on the scheduled-reports
        ' table through the still-open objConnection.
        RSADO.close()

        txtStatus.Visible = False
        txtFolderName.Visible = False
        vssProgBar.Visible = True
        LblStatus.Visible = True
        ' Reached only when every check above passed; this is what lets Form_Activated go on to
        ' the export.
        bTaskLoadSuccess = True


    End Sub

End Class
End Namespace
