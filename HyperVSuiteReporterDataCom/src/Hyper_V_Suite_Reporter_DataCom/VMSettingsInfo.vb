Option Explicit On
Imports System.Management
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports HyperVMonitoring


Namespace Hyper_V_Suite_Reporter_DataCom
    ''' <summary>
    ''' Registers the COM ProgId under which COM clients create this collector. The string differs
    ''' from the class name, so late-bound callers must use it exactly as written.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMSettingsInfo")> _
    Public Class VMSettingsInfo
        Inherits Hyper_V_Suite_Common.DataCollectionBase

        '-------------------------------------------------------------------------
        'CONSTANTS
        '-------------------------------------------------------------------------

        Public Const adExecuteNoRecords As Short = 128

        ''' <summary>
        ''' Passed as the class argument to every WriteToLog and SetErrorInfo call in this
        ''' collector, which keeps its log entries and error rows distinguishable from those of
        ''' other collectors.
        ''' </summary>
        Private Const CLASS_NAME As String = "DataCollection-VMSettingsInfo"

        '-----------------------------------------------------------------------
        'PRIVATE DECLARATIONS
        '-----------------------------------------------------------------------
        Private WithEvents objProcessingDlg As ProgressDialog
        ''' <summary>
        ''' Copied from the optional last argument of CollectData, so it is an empty string whenever
        ''' the caller leaves that argument out.
        ''' </summary>
        Private mstrScanProfileName As String

        ''' <summary>
        ''' Holds whatever object is passed to ConnectionMGRObject. TableSQLAlreadyExists declares a
        ''' parameter with this same name, which hides this field inside that function, so that
        ''' check always uses the connection its caller passes in.
        ''' </summary>
        Private m_DBAllCon As Object
        Private m_IntNumber As Integer
        Private _EnumMode As Integer
        ''' <summary>
        ''' Working table for the section currently being collected. Each section replaces it with a
        ''' new DataTable, fills it, hands it to fillDataTableinDB and then sets it to Nothing. Only
        ''' one section's rows are held at a time, and the sections depend on running one after
        ''' another.
        ''' </summary>
        Private m_objUserColl As DataTable = New DataTable
        ''' <summary>
        ''' Map from VM name to state text, replaced by PrepareReport with the result of
        ''' HyperVFunctions.GetVMState. Its keys decide the report columns and the loop order of
        ''' every section, and a key equal to the host name is skipped everywhere. The value
        ''' "Running" decides whether live data, such as assigned memory or adapter details, is
        ''' queried for that VM.
        ''' </summary>
        Private m_objDicVMState As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ''' <summary>
        ''' Name of the report table. CreateTableForMDB sets it without brackets, and
        ''' CreateTableForSql sets it with brackets already included. The two writers match this:
        ''' the Access path wraps it in brackets, and the SQL path appends it as is after the
        ''' database and schema.
        ''' </summary>
        Private _MainTable As String
        ''' <summary>
        ''' Column list built by GetVMAllSettingInfo and exposed through Field, for example
        ''' "[Attributes],[VM1],[VM2]" for two VMs.
        ''' </summary>
        Public _Fields As String
        ''' <summary>
        ''' Value written to [S No]. GetVMAllSettingInfo resets it to 0 at the start of every run,
        ''' and both writers add 1 before each row. All rows of one run are therefore numbered 1, 2,
        ''' 3 and so on across sections, in the order they were written.
        ''' </summary>
        Private mlngRecordNumber As Integer 'Number of record identifier
        ''' <summary>
        ''' VM name list handed to GetVMState when the resource is a host. It starts as an empty
        ''' list and is replaced through ScheduleVMCollection.
        ''' </summary>
        Private m_objScheduleVMCOl As List(Of String) = New List(Of String)

        'Enum
        Public Property EnumMode() As Integer
            Get
                EnumMode = _EnumMode

            End Get
            Set(ByVal value As Integer)
                _EnumMode = value

            End Set
        End Property
        ''' <summary>
        ''' Read by fillDataTableinDB and StoreBasicFolderSecuritySQL as the target of every insert.
        ''' One of the create methods has to set it before any section writes.
        ''' </summary>
        Public Property MainTable() As String
            Get
                MainTable = _MainTable
            End Get
            Set(ByVal value As String)
                _MainTable = value
            End Set
        End Property
        ''' <summary>
        ''' Stores the caller's list reference rather than a copy, so changes the caller later makes
        ''' to that list are seen by PrepareReport.
        ''' </summary>
        Public WriteOnly Property ScheduleVMCollection() As System.Collections.Generic.List(Of String)
            Set(ByVal value As System.Collections.Generic.List(Of String))
                m_objScheduleVMCOl = value
            End Set
        End Property

        ''' <summary>
        ''' Public wrapper over _Fields. GetVMAllSettingInfo sets it through this property after
        ''' building the VM column list.
        ''' </summary>
        Public Property Field() As String
            Get
                Field = _Fields
            End Get
            Set(ByVal value As String)
                _Fields = value
            End Set
        End Property

        '-----------------------------------------------------------------------
        'WRITEONLY PROPERTIES
        '-----------------------------------------------------------------------
        Public WriteOnly Property ConnectionMGRObject()
            Set(ByVal value)
                ' The property has no declared type, so any object is accepted and kept as Object
                ' in m_DBAllCon.
                m_DBAllCon = value
            End Set
        End Property

        '-----------------------------------------------------------------------
        'READ/WRITE PROPERTIES
        '-----------------------------------------------------------------------
        Public Property AppPath() As String
            Get
                AppPath = mstrAppPath
            End Get
            Set(ByVal value As String)
                mstrAppPath = value
                ' The path is also copied into the shared ApplicationState.gstrAppPath, so code
                ' that reads the application path from there sees the same value that CurrentPath
                ' uses.
                ApplicationState.gstrAppPath = value
            End Set
        End Property

        Public WriteOnly Property ErrorLogFileName() As String
            Set(ByVal value As String)
                ' Stored in the inherited mstrErrorLogFile field.
                mstrErrorLogFile = value
            End Set
        End Property

        Public WriteOnly Property HostName() As String
            Set(ByVal value As String)
                ' The host that every section connects to. It also forms the report table name and
                ' the WMI namespace path, and it is the skip test in each VM loop, where a map key
                ' equal to it is not treated as a VM.
                mstrHostName = value
            End Set
        End Property
        Public WriteOnly Property ConnectAsPassword() As String
            Set(ByVal value As String)
                ' Used together with ConnectAsUser. Both are applied to the WMI scope only when
                ' both are non-empty and the host is not the local machine. They are also passed
                ' to every HyperVFunctions query.
                mstrPassword = value
            End Set
        End Property

        Public WriteOnly Property DomainName() As String
            Set(ByVal value As String)
                ' Passed to IsHostingComputerSystem, shown in progress text, and used as the
                ' status key when the resource is a domain.
                mstrDomainName = value
            End Set
        End Property
        Public WriteOnly Property VMName() As String
            Set(ByVal value As String)
                ' For a VM resource, PrepareReport passes this name to GetVMState to limit the
                ' map, and uses it as the key for the final status.
                mstrVMName = value
            End Set
        End Property
        Public WriteOnly Property ConnectAsUser() As String
            Set(ByVal value As String)
                ' Account name for remote WMI and HyperVFunctions calls. ConnectAsPassword's rule
                ' decides when it is applied to the scope.
                mstrUserName = value
            End Set
        End Property


        '-----------------------------------------------------------------------
        'READ-ONLY PROPERTIES
        '-----------------------------------------------------------------------
        Public Function CurrentPath(ByRef strFileName As String) As String
            ' Joins the application folder and a file name with exactly one backslash between
            ' them. "C:\App" with "r.mdb" gives "C:\App\r.mdb", and "C:\App\" with "r.mdb" gives
            ' the same result, because the separator is added only when the last character is not
            ' already a backslash.
            CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
        End Function


        '-----------------------------------------------------------------------
        Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
            ' Unstructured error handling: a failure anywhere in the setup below, including one
            ' raised from ShowDialog, jumps to CollectData_Err. There it is only logged, and the
            ' method returns normally.
            On Error GoTo CollectData_Err

            ' These copies into inherited fields must happen before the dialog opens.
            ' PrepareReport and every section read the tab name, database path and resource name
            ' from these fields rather than from arguments.
            mstrReportID = strReportID

            mClientWndHandle = lngWndHandle
            miScanOption = iScanOption
            mstrReportDBName = strDatabaseName
            mstrResourceName = strResourceName
            mstrTabName = strTabName
            mstrScanProfileName = strScanProfileName

            ' A new dialog wrapper is created for each call and assigned to the WithEvents field,
            ' which attaches the cancel handler below to this instance. PrepareReport and the
            ' sections all call methods on objProcessingDlg, so they depend on CollectData having
            ' run first; otherwise the first dialog call raises an error.
            objProcessingDlg = New ProgressDialog
            Dim frmProgressDlg As New ProgressDialog2
            objProcessingDlg.ProgressDialog = frmProgressDlg
            ' The dialog receives a reference to this collector alongside the form it wraps.
            objProcessingDlg.DataCollectorObject = Me
            ' A window handle of 0 means no client window was supplied, and that case is treated
            ' as a scheduled run. Any non-zero handle gives False.
            objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
            objProcessingDlg.ShowCancelButton(True)


            ' The cancel button is visible but disabled while the dialog opens. PrepareReport
            ' enables it once collection starts.
            objProcessingDlg.CancelButtonEnabled = False
            'Launch the dialog to collect report...
            objProcessingDlg.ShowDialog()
            ' Keeps the normal path from falling through into the error label.
            Exit Sub
CollectData_Err:
            ' Logs the number and text from the Err object filled in by On Error. Nothing is
            ' rethrown to the caller.
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "CollectData")

        End Sub
        '-----------------------------------------------------------------------
        Public Sub PrepareReport()
            ' Any error below jumps to PrepareReport_Err, which logs it and resumes at
            ' PrepareReport_Exit. A failure therefore skips the remaining steps, including closing
            ' the dialog and writing the status.
            On Error GoTo PrepareReport_Err

            Dim strMessage As String = String.Empty

            'Allow the user to cancel report generation...
            objProcessingDlg.EnableCancelButton(True)
            ' The cancel button was disabled in CollectData. Enabling it here means the cancel
            ' event can arrive from now on and set mblnReportCollectionCanceled.
            objProcessingDlg.SetReportDescription("Preparing to collect report...")

            ' The cursor is set to the default arrow for the collection phase and switched to the
            ' wait cursor at PrepareReport_Exit.
            Cursor.Current = System.Windows.Forms.Cursors.Default

            Dim strOSVersion As String = ""
            ' The two accepted tab names run identical steps. Any other name, after trimming
            ' surrounding spaces, skips collection but still closes the dialog and writes a
            ' status, which is "D" unless a cancel was already received.
            Select Case mstrTabName.Trim
                Case "VMSettings"
                    ' For a host, GetVMState receives an empty VM name and the schedule list; for
                    ' a single VM, it receives mstrVMName and Nothing. The OS version is looked up
                    ' first because GetVMState takes it as an argument.
                    If IS_RESOURCE_HOST Then
                        strOSVersion = HyperVFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        m_objDicVMState = HyperVFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVersion, "", m_objScheduleVMCOl)

                    ElseIf IS_RESOURCE_VM Then
                        strOSVersion = HyperVFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        m_objDicVMState = HyperVFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVersion, mstrVMName, Nothing)

                    End If
                    ' If neither the host nor the VM flag is set, the map keeps its previous
                    ' contents (an empty dictionary on a fresh object), and GetVMAllSettingInfo
                    ' still runs with it.
                    GetVMAllSettingInfo(mstrReportDBName)

                Case "All Settings"

                    If IS_RESOURCE_HOST Then
                        strOSVersion = HyperVFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        m_objDicVMState = HyperVFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVersion, "", m_objScheduleVMCOl)
                    ElseIf IS_RESOURCE_VM Then
                        strOSVersion = HyperVFunctions.GetWindowsVersion(mstrHostName, mstrUserName, mstrPassword)
                        m_objDicVMState = HyperVFunctions.GetVMState(mstrHostName, mstrUserName, mstrPassword, strOSVersion, mstrVMName, Nothing)
                    End If


                    GetVMAllSettingInfo(mstrReportDBName)

            End Select
            ' The dialog is closed before the status is written, so the status write happens after
            ' the user can no longer cancel.
            objProcessingDlg.CloseDialog()
            'Assume report collection status by default is complete
            If Not mblnReportCollectionCanceled Then
                mblnReportCollectionComplete = True
            End If

            ' Status code for the run: "D" when the complete flag is set, and "C" otherwise, which
            ' after the check above means a cancel was received.
            Dim strStatus As String = "D"
            If Not mblnReportCollectionComplete Then
                strStatus = "C"
            End If
            ' Completion time text passed as the message. It is formatted as a two-digit day,
            ' abbreviated month, four-digit year and a 12-hour time with seconds and an AM/PM
            ' marker.
            strMessage = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
            ' The status row is keyed by the domain, host or VM name, tested in that order, with
            ' the same report ID, tab name and database. If no resource flag is set, no status is
            ' written.
            If IS_RESOURCE_DOMAIN Then
                HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strMessage)
            ElseIf IS_RESOURCE_HOST Then
                HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strMessage)
            ElseIf IS_RESOURCE_VM Then
                HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strMessage)
            End If
PrepareReport_Exit:
            ' Reached both after normal completion and, through Resume, after an error, so the
            ' cursor is switched to the wait cursor on every way out.
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Exit Sub

PrepareReport_Err:
            ' Logs the error. Resume then clears the error state and continues at the exit label.
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "PrepareReport")
            Resume PrepareReport_Exit

        End Sub
        ''' <summary>
        ''' Handler for the dialog's cancel event. It only sets the flag, which GetVMAllSettingInfo
        ''' checks before each section and PrepareReport reads at the end. A section already in
        ''' progress runs to completion before the cancel takes effect.
        ''' </summary>
        Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
            'Report generation has been canceled...
            mblnReportCollectionCanceled = True

        End Sub
        ''' <summary>
        ''' Prepares the report table and runs all sections. It first checks the host and connects a
        ''' WMI scope, but that scope serves only as a gate; each section later pings, checks and
        ''' connects again on its own. If any gate returns False, no table is created, no section
        ''' runs, and no error row is written here.
        ''' </summary>
        Private Sub GetVMAllSettingInfo(ByVal strDBFilePath As String)
            Dim strFields As String = ""
            Dim strSqlFields As String = ""

            Dim lngPingStatus As Long = 0


            Dim strHostName As String
            Dim strDomainName As String
            Dim strOsversion As String = String.Empty

            Try
                ' Resetting the row counter here makes [S No] restart at 1 for every run, matching
                ' the freshly created table.
                mlngRecordNumber = 0
                Dim objScope As ManagementScope = Nothing
                Dim objPath As ManagementPath = Nothing
                strHostName = mstrHostName
                strDomainName = mstrDomainName


                ' Three gates in order: the host answers ping, IsHostingComputerSystem accepts it,
                ' and the WMI scope connects.
                If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                    If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                        strOsversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                        ' Version strings beginning with 6.0 or 6.1 use the root\virtualization
                        ' namespace; every other version string uses root\virtualization\v2. Most
                        ' sections below repeat this test, and it also decides which helper family
                        ' those sections call.
                        If (strOsversion.StartsWith("6.0") Or strOsversion.StartsWith("6.1")) Then
                            objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                        Else
                            objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        End If

                        'if username and password are entered then
                        'put the connection options to the scope and connect the namespace
                        If Not String.IsNullOrEmpty(mstrUserName) And _
                            Not String.IsNullOrEmpty(mstrPassword) And _
                            Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                            ' Credentials are attached only when user name and password are both
                            ' non-empty and the host name differs, ignoring case, from this
                            ' machine's name, because WMI refuses explicit credentials on local
                            ' connections. The And operators evaluate all three tests.
                            objScope.Options.Username = mstrUserName
                            objScope.Options.Password = mstrPassword
                        End If
                        ' Connect throws when the namespace cannot be reached or access is denied.
                        ' The Catch below logs it, and no table is created.
                        objScope.Connect()
                        If objScope.IsConnected Then
                            ' Builds two comma-separated lists from the map keys, skipping the
                            ' host's own entry. For keys VM1 and VM2, strFields becomes
                            ' "[VM1],[VM2]", and strSqlFields becomes "[VM1] Text(255),[VM2]
                            ' Text(255)" for Access or "[VM1] nvarchar(255),[VM2] nvarchar(255)"
                            ' for SQL Server. Every VM column is text limited to 255 characters,
                            ' so values from every section have to fit that size.
                            For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                If Not String.Equals(kvp.Key, strHostName) Then
                                    strFields = strFields + "[" & kvp.Key & "],"
                                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                        strSqlFields = strSqlFields + "[" & kvp.Key & "] Text(255),"
                                    Else
                                        strSqlFields = strSqlFields + "[" & kvp.Key & "] nvarchar(255),"
                                    End If
                                End If
                            Next
                            ' Removes the trailing comma left by the loop. TrimEnd removes every
                            ' trailing comma, not just one.
                            strSqlFields = strSqlFields.TrimEnd(",")
                            strFields = strFields.TrimEnd(",")
                            ' The full column list starts with Attributes, matching the first
                            ' column of every section table.
                            Me.Field = "[Attributes]," & strFields
                            ' Chooses the table layout by back end: the Access version declares
                            ' Text and Integer columns, the SQL version nvarchar and int.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CreateTableForMDB(strDBFilePath, strSqlFields)

                            Else
                                CreateTableForSql(strDBFilePath, strSqlFields)

                            End If
                            'Collect All the Setting information
                            If Not mblnReportCollectionCanceled Then
                                ' Memory is written first, so its rows get the lowest [S No]
                                ' values. The order of these calls is the order of the report's
                                ' sections.
                                GetMemorySettingsReport(0, strDBFilePath)
                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetProcessorSettingsReport(0, strDBFilePath)
                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetNetworkingSettingsReport(0, strDBFilePath)
                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetReplicationSettingsReport(0, strDBFilePath)
                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetHardDiskSettingsReport(0, strDBFilePath)

                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetIntegrationServicesReport(0, strDBFilePath)

                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetDVDDriveReport(0, strDBFilePath)

                            End If
                            If Not mblnReportCollectionCanceled Then
                                GetSnapshotsReport(0, strDBFilePath)

                            End If

                        End If
                    End If
                End If

            Catch ex As Exception
                ' The create methods and the sections catch their own errors, so this handler
                ' covers the host checks, the scope connection and the building of the column
                ' lists.
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetVMAllSettingInfo")

            End Try

        End Sub
        ''' <summary>
        ''' Builds the Access table for this run. The name is the host name followed by
        ''' "-tblAllSettingInfo", so each host has its own table, and a new run for the same host
        ''' reuses that name.
        ''' </summary>
        Private Sub CreateTableForMDB(ByVal strDBPath As String, ByVal strFields As String)
            Dim objDBCon
            Try
                MainTable = mstrHostName & "-" & "tblAllSettingInfo"

                ' An existing table with that name is first handed to ZapTable, because CREATE
                ' TABLE fails when the name is already taken.
                If TableAlreadyExists(strDBPath, MainTable) Then
                    ZapTable(MainTable, strDBPath)
                End If

                ' Late-bound ADO connection created through COM. The Jet 4.0 OLE DB provider
                ' string below opens the Access file at strDBPath.
                objDBCon = CreateObject("ADODB.Connection")
                'open the connection for opening database recordset object
                objDBCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDBPath)


                ' Creates the table with Attributes and [S No] first, followed by the VM columns,
                ' for example "[Attributes] Text(255),[S No] Integer,[VM1] Text(255)".
                ' adExecuteNoRecords, 128 in ADO, tells the provider that the command returns no
                ' rows.
                objDBCon.execute("Create Table [" & MainTable & "] ([Attributes] Text(255),[S No] Integer," & strFields & ")", , adExecuteNoRecords)
            Catch ex As Exception
                ' A failure is only logged, and GetVMAllSettingInfo continues with the sections.
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "CreateTableForMDB")
            End Try

        End Sub
        ''' <summary>
        ''' SQL Server version of the table setup, working through a connection opened from the
        ''' database path.
        ''' </summary>
        Private Sub CreateTableForSql(ByVal strDBPath As String, ByVal strFields As String)
            Dim objDBCon = Nothing
            Dim strTableName = ""

            Try
                ' Nothing is created if the connection cannot be opened, and MainTable then keeps
                ' its previous value.
                If OpenDBConnectionEx(objDBCon, strDBPath) Then
                    ' Two forms of the same name. MainTable carries brackets for use in SQL text,
                    ' while strTableName is bare because sys.objects stores names without them.
                    ' With a prefix of "p_" from GetSQLTablesName and host HV1, they are
                    ' "[p_HV1-tblAllSettingInfo]" and "p_HV1-tblAllSettingInfo".
                    MainTable = "[" & ADConnectionManager.GetSQLTablesName & mstrHostName & "-" & "tblAllSettingInfo]"
                    strTableName = ADConnectionManager.GetSQLTablesName & mstrHostName & "-" & "tblAllSettingInfo"
                    ' If any object with that name exists, ZapTableSQL receives the bracketed name
                    ' and the database path before the table is created.
                    If TableSQLAlreadyExists(objDBCon, strTableName) Then
                        ZapTableSQL(MainTable, strDBPath)
                    End If

                    ' Here [S No] is the last column, unlike the Access layout.
                    ' StoreBasicFolderSecuritySQL names every column in its inserts, so the
                    ' position does not matter to it.
                    objDBCon.Execute("Create Table " & MainTable & "([Attributes] nvarchar(255)," & strFields & ",[S No] int)", , adExecuteNoRecords)
                    ' The connection is closed after the create, and sections open their own
                    ' connections for writing.
                    CloseDBConnectionEx(objDBCon)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "CreateTableForSql")
            End Try

        End Sub
        ''' <summary>
        ''' Checks an Access file for a user table of the given name by listing the ADOX catalog.
        ''' Only entries whose Type is "TABLE" count, so a view or system table with that name is
        ''' not reported.
        ''' </summary>
        Private Function TableAlreadyExists(ByVal strPath As String, ByRef strTableName As String) As Boolean

            Dim objDBCon = Nothing
            Dim objCatalog
            Dim objTbl
            Dim blnTableexists As Boolean = False

            ' An empty path returns False at once, without touching the database.
            If Len(strPath) = 0 Then
                Exit Function
            End If

            objCatalog = CreateObject("ADOX.Catalog")
            objTbl = CreateObject("ADOX.Table")
            objDBCon = CreateObject("ADODB.Connection")

            ' Opens its own Jet connection just for the catalog scan and closes it before
            ' returning.
            objDBCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)
            objCatalog.ActiveConnection = objDBCon

            ' Scans every entry without stopping at the first match. The name test uses =, so its
            ' handling of case follows the project's Option Compare setting.
            For Each objTbl In objCatalog.Tables
                If objTbl.Type = "TABLE" Then
                    If objTbl.Name = strTableName Then
                        blnTableexists = True
                    End If
                End If
            Next
            objCatalog = Nothing
            objTbl = Nothing

            CloseConnection(objDBCon)
            objDBCon = Nothing


            TableAlreadyExists = blnTableexists
        End Function
        ''' <summary>
        ''' Checks SQL Server for an object with the given bare name. The first parameter hides the
        ''' class field of the same name, so the query runs on the connection passed in.
        ''' </summary>
        Private Function TableSQLAlreadyExists(ByVal m_DBAllCon As Object, ByRef strTableName As String) As Boolean

            Dim m_DBRS As Object = Nothing
            Dim mstrSQLCmd As String

            Dim blnTableExists As Boolean = False
            m_DBRS = CreateObject("ADODB.Recordset")
            ' Counts rows in sys.objects with that name. Any object type matches, not only tables,
            ' and the schema is not considered.
            mstrSQLCmd = "Select count(*) as FldCount from sys.objects where name = " & Quotes(strTableName)

            ' Execute returns a new recordset, replacing the one created just above.
            m_DBRS = m_DBAllCon.Execute(mstrSQLCmd)

            ' State is nonzero only for an open recordset; if the query returned none, the
            ' function returns False.
            If m_DBRS.state Then
                If m_DBRS("FldCount").Value = 0 Then
                    blnTableExists = False
                Else
                    If m_DBRS("FldCount").Value > 0 Then
                        blnTableExists = True
                    End If
                End If
            End If

            ' The recordset is closed before returning, while the connection stays open for the
            ' caller.
            CloseRecordsetEx(m_DBRS)

            TableSQLAlreadyExists = blnTableExists

        End Function
        'Get Memory Details
        Private Sub GetMemorySettingsReport(ByVal iTabIndex As Short, ByVal strPath As String)

            ' Memory section: a header row "Memory" and seven labelled rows, with one column per
            ' VM. Configured values (startup, dynamic flag, minimum, maximum and buffer) are read
            ' for every VM, while assigned memory and demand come only from running VMs.
            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim Flag As String = ""

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim lngIndex As Integer
            Dim lngRCount As Integer
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim strOSVersion As String

            Dim strMemory() As String = Nothing

            Dim strUpTime As String = String.Empty
            Dim intMaximumMemory As UInt64 = 0
            Dim blnDynamicMemoryEnabled As Boolean
            Dim intMinMemory As UInt64 = 0
            Dim intStartMemory As UInt64 = 0
            Dim MemoryBuffer As UInt32 = 0
            Dim intMemoryDemand As UInt64 = 0
            Dim intMemoryWeight As UInt32 = 0
            Dim strAllocationUnits As String = String.Empty
            Dim strDomainName As String
            Dim DicMemoryFree As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

            Dim strHostName As String
            Dim strHyperVName As String = String.Empty
            Dim strHeartbeat As String = String.Empty
            Dim strAssignedMemory As String = String.Empty
            Dim strMemoryAvailable As String = String.Empty
            Dim strGuestOperatingSystem As String = String.Empty
            Dim strNotes As String = String.Empty
            Dim strPerformance As String = String.Empty
            Dim intAvailableMemoryBuffer As Integer = 0
            Dim shtNumberOfProcessors As UInt16 = 0
            Dim shtProcessorLoad As UInt16 = 0
            Dim intRecCount As Integer = 0
            Try
                ' A new table is made on each call, so the Contains test always succeeds and the
                ' header row "Memory" is always row 0, which the row matching below relies on.
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("Memory")

                End If
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

                Try
                    ' When ApplicationState.GetInputState reports pending input, DoEvents
                    ' processes queued window messages. The progress dialog then repaints, and a
                    ' cancel click can be handled before the slow remote calls start.
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If


                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    strHostName = mstrHostName
                    strDomainName = mstrDomainName
                    ' Progress text for the section; the per-VM text set inside the loop replaces
                    ' it.
                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "Memory Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    '
                    Dim lngPingStatus As Long = 0
                    ' Same ping, host and namespace gates as GetVMAllSettingInfo, repeated so the
                    ' section works on its own. A failed ping writes an error row instead of data.
                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                            End If
                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If
                            objScope.Connect()

                            ' If the scope does not connect, nothing at all is written for this
                            ' section, not even the header row.
                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count


                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)

                                ' The label rows are added only when at least one map entry
                                ' exists, so with an empty map only the "Memory" row is written.
                                ' The progress maximum set above counts every entry, including a
                                ' host entry that the loop skips.
                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then

                                        ' These labels must stay in the same order as the checks
                                        ' below. intNumber walks the rows top to bottom, and each
                                        ' check writes only when the current row carries its
                                        ' label. Renaming or reordering a label without its
                                        ' matching check can leave that cell and the ones after it
                                        ' empty for every VM.
                                        m_objUserColl.Rows.Add("Startup Memory (MB)")
                                        m_objUserColl.Rows.Add("Dynamic Memory Enabled")
                                        m_objUserColl.Rows.Add("Minimum Memory (MB)")
                                        m_objUserColl.Rows.Add("Maximum Memory (MB)")
                                        m_objUserColl.Rows.Add("Assigned Memory (MB)")
                                        m_objUserColl.Rows.Add("Memory Buffer (%)")
                                        m_objUserColl.Rows.Add("Memory Demand (MB)")
                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            ' String.Equals is case-sensitive, so only a key
                                            ' exactly equal to the host name is skipped.
                                            If Not String.Equals(strHyperVName, strHostName) Then
                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Memory", Quotes(strHostName), vbNewLine, strHyperVName))
                                                ' lngIndex counts every entry seen so far, host
                                                ' entry included, so the bar reaches lngRCount after
                                                ' the last entry.
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                ' Each VM fills its own column over the same rows,
                                                ' so the row pointer restarts at the top for every
                                                ' VM.
                                                intNumber = 0

                                                ' DataTable column names are matched here without
                                                ' regard to case, so two keys that differ only in
                                                ' case would share one column.
                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable to fill Memory info of virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))
                                                End If
                                                ' All outputs are reset before the queries. A value
                                                ' from the previous VM therefore cannot appear for
                                                ' this VM when a helper leaves an argument
                                                ' untouched, for example for a VM that is not
                                                ' running.
                                                strMemory = Nothing
                                                strMemory = New String() {strHyperVName}
                                                strUpTime = ""
                                                strHeartbeat = ""
                                                strAssignedMemory = ""
                                                strMemoryAvailable = ""
                                                strGuestOperatingSystem = ""
                                                intAvailableMemoryBuffer = 0
                                                shtNumberOfProcessors = 0
                                                shtProcessorLoad = 0
                                                intMaximumMemory = 0
                                                intMinMemory = 0
                                                intStartMemory = 0
                                                blnDynamicMemoryEnabled = False
                                                intMemoryWeight = 0
                                                MemoryBuffer = 0
                                                strAllocationUnits = ""
                                                strNotes = ""
                                                strPerformance = ""
                                                intMemoryDemand = 0

                                                HyperVFunctions.GetVMMemoryStatus(strHostName, strHyperVName, mstrUserName, mstrPassword, strPerformance)
                                                ' Configured memory values come back through the
                                                ' ByRef arguments for every VM, running or not.
                                                ' strMemory is a one-element array holding just this
                                                ' VM's name.
                                                VMSummaryInformation.GetMemoryInformation(strMemory, objScope, intMaximumMemory, intMinMemory, intStartMemory, blnDynamicMemoryEnabled, MemoryBuffer, intMemoryWeight, strAllocationUnits)

                                                ' Only running VMs return live summary data. For
                                                ' other VMs the assigned memory cell stays empty,
                                                ' and the demand stays 0.
                                                If kvp.Value = "Running" Then
                                                    'Get Summary information 

                                                    VMSummaryInformation.GetSummaryInformation(strMemory, objScope, strUpTime, "", strHeartbeat, strAssignedMemory, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, shtNumberOfProcessors, shtProcessorLoad, strNotes)

                                                End If

                                                Try
                                                    ' Derived value: assigned memory reduced by the
                                                    ' memory-available percentage. For example, 2048 MB
                                                    ' assigned with 20% available gives 2048 * (100 - 20)
                                                    ' / 100 = 1638.4, which CULng rounds to 1638. For a VM
                                                    ' that is not running, strAssignedMemory and
                                                    ' strMemoryAvailable stay "", so CDbl throws. The
                                                    ' empty Catch then leaves the value at 0.
                                                    intMemoryDemand = CULng(CDbl(strAssignedMemory) * (100 - CDbl(strMemoryAvailable)) / 100)
                                                Catch ex As Exception
                                                End Try

                                                ' Pattern used for every row: if the current row's
                                                ' label matches, the value is written and intNumber
                                                ' advances. Otherwise nothing is written and
                                                ' intNumber stays, so the next check looks at the
                                                ' same row. The header row gets a single space so it
                                                ' is not left empty.
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Memory" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Startup Memory (MB)" Then

                                                Else

                                                    ' Numbers are stored in a String column, so they are
                                                    ' converted to text: a startup memory of 1024 is
                                                    ' stored as "1024".
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intStartMemory
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Dynamic Memory Enabled" Then

                                                Else

                                                    ' Booleans are written as "True" or "False".
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = blnDynamicMemoryEnabled.ToString
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Minimum Memory (MB)" Then

                                                Else

                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intMinMemory
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Maximum Memory (MB)" Then

                                                Else

                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intMaximumMemory
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Assigned Memory (MB)" Then

                                                Else

                                                    ' Written as the text the summary returned, or as an
                                                    ' empty string for a VM that is not running.
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strAssignedMemory
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Memory Buffer (%)" Then

                                                Else

                                                    ' Buffer percentage from the configuration; a value
                                                    ' of 20 is stored as "20".
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = MemoryBuffer
                                                    intNumber += 1
                                                End If


                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Memory Demand (MB)" Then

                                                Else

                                                    ' Demand calculated above, or 0 when the assigned
                                                    ' memory or the available percentage could not be
                                                    ' parsed.
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intMemoryDemand
                                                    intNumber += 1
                                                End If

                                            End If
                                            ' Counted for every entry, skipped or not, so it
                                            ' matches the denominator used for the progress bar.
                                            lngIndex += 1
                                        Next
                                    End If
                                End If
                                'Insert the Collected datatable to the db

                                fillDataTableinDB(m_objUserColl, strPath)

                                ' The section's table is released after being written, and the
                                ' next section builds its own.
                                m_objUserColl = Nothing
                            End If

                        End If
                    Else
                        ' The error row passes the ping reply status where the other calls pass
                        ' an error number.
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetCurrentStatusReport", "Memory", TimeStamp)

                    End If

                Catch ex As Exception
                    ' Any exception in the gates or the VM loop ends the section here with an
                    ' error row holding the Err number and text. Rows collected before the failure
                    ' are not written, because the write comes after the loop.
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                End Try

            Catch ex As Exception
                ' Outer handler for failures outside the collection block, such as setting up the
                ' table; it only logs.
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetMemorySettingsReport")

            End Try
        End Sub
        ''' <summary>
        ''' Processor section: the header row "Processor" and seven labelled rows. Processor count,
        ''' limit and reserve come from running VMs only, while the role, characteristics and clock
        ''' rows are filled from GetVMProcessorInfo for every VM.
        ''' </summary>
        Private Sub GetProcessorSettingsReport(ByVal iTabIndex As Short, ByVal strPath As String)
            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagTableexists As Boolean = False
            Dim strClockspeed As String = String.Empty
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim intLimit As UInt64 = 0
            Dim lngIndex As Integer
            Dim lngRCount As Integer
            Dim iNoOfNumaNodes As UInt16 = 0
            Dim intNoofvCPU As UInt16 = 0
            Dim shtNumberOfSockets As UInt16 = 0

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim blnProcessorCompatibility As Boolean
            Dim shtProcessorLoad As UInt16 = 0
            Dim intReservation As UInt64 = 0
            Dim strroleName As String = String.Empty
            Dim strperformance As String
            Dim strFlagexists As String
            Dim strDomainName As String
            Dim Flag As String = ""
            Dim strExternalClockspeed As String = String.Empty
            Dim strGuestOperatingSystem As String = String.Empty
            Dim strHeartbeat As String = String.Empty
            Dim strHostName As String
            Dim strMemoryAvailable As String = String.Empty
            Dim strMemoryUsage As String = String.Empty
            Dim strNotes As String = String.Empty
            Dim strUpTime As String = String.Empty
            Dim strHyperVName As String = String.Empty
            Dim strOSVersion As String
            Dim strCharacteristics As String = String.Empty
            Dim DicVmprocessor As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)
            Dim strVMNames() As String = Nothing
            Dim intWeight As UInt32 = 0
            Dim intAvailableMemoryBuffer As Integer = 0
            Dim strArch As String = String.Empty
            Dim strCreationTime As String = String.Empty

            Try
                ' New table per call, so row 0 is always the "Processor" header.
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("Processor")
                End If
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

                strFlagexists = "[Domain Name] = " + Quotes(mstrDomainName)
                Try
                    ' Same message pumping as the memory section, letting the dialog handle a
                    ' cancel click before the remote calls.
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If


                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    strHostName = mstrHostName
                    strDomainName = mstrDomainName
                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "Processor Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    '
                    Dim lngPingStatus As Long = 0
                    ' Same gates as the other sections; a failed ping produces an error row rather
                    ' than data.
                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            If (strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                            End If
                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If


                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count

                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)


                                ' Unlike memory, these label rows are added before the map is
                                ' checked. A connected host with no VMs therefore still writes all
                                ' eight rows, with only the Attributes column filled.
                                m_objUserColl.Rows.Add("Number of Processor")
                                m_objUserColl.Rows.Add("Role")
                                m_objUserColl.Rows.Add("Characteristics")
                                m_objUserColl.Rows.Add("CurrentClockSpeed")
                                m_objUserColl.Rows.Add("ExternalBusClockSpeed")
                                m_objUserColl.Rows.Add("Virtual machine limit (Percentage)")
                                m_objUserColl.Rows.Add("Virtual machine reserve (Percentage)")
                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then

                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then
                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Processor", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                ' The row pointer restarts at the top for each VM's
                                                ' column.
                                                intNumber = 0

                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))

                                                End If
                                                ' These outputs are reset per VM, so a stopped VM
                                                ' shows 0 processors, limit and reserve rather than
                                                ' the previous VM's values.
                                                strVMNames = Nothing
                                                strVMNames = New String() {strHyperVName}
                                                strUpTime = ""
                                                strHeartbeat = ""
                                                strMemoryUsage = ""
                                                strMemoryAvailable = ""
                                                strGuestOperatingSystem = ""
                                                intAvailableMemoryBuffer = 0
                                                intNoofvCPU = 0
                                                shtProcessorLoad = 0
                                                strCreationTime = ""
                                                strNotes = ""
                                                iNoOfNumaNodes = 0
                                                intLimit = 0
                                                intReservation = 0
                                                intWeight = 0
                                                shtNumberOfSockets = 0
                                                strperformance = ""
                                                HyperVFunctions.GetVMProcessorStatus(strHostName, strHyperVName, mstrUserName, mstrPassword, strperformance)


                                                'Get Processor Summary information
                                                If kvp.Value = "Running" Then


                                                    ' For running VMs, the summary call supplies the
                                                    ' virtual processor count through intNoofvCPU.
                                                    VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, intNoofvCPU, shtProcessorLoad, strNotes)
                                                    ' The limit and reserve rows come only
                                                    ' from running VMs. Stopped VMs show "0" in those
                                                    ' rows.
                                                    VMSummaryInformation.GetProcessorInformation(strVMNames(0), _
                                                                objScope, _
                                                               intLimit, _
                                                               intReservation, _
                                                               intWeight, _
                                                               shtNumberOfSockets, _
                                                               blnProcessorCompatibility)

                                                End If

                                                iNoOfNumaNodes = HyperVFunctions.GetNumberofNUMAnodes(strHostName, strHyperVName, mstrUserName, mstrPassword)

                                                'Get Processor details
                                                HyperVFunctions.GetVMProcessorInfo(strHostName, strHyperVName, mstrUserName, mstrPassword, strroleName, strCharacteristics, strArch, strClockspeed, strExternalClockspeed)

                                                ' The header row receives an empty string here,
                                                ' where the memory section used a single space; both
                                                ' read as blank in the report.
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Processor" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = ""
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Number of Processor" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intNoofvCPU
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Number of Processor" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intNoofvCPU
                                                    intNumber += 1
                                                End If
                                                ' Role from GetVMProcessorInfo, which is queried for
                                                ' every VM, running or not.
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Role" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strroleName
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Characteristics" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strArch
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "CurrentClockSpeed" Then

                                                Else
                                                    ' Clock speed text exactly as returned by
                                                    ' GetVMProcessorInfo.
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strClockspeed
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "ExternalBusClockSpeed" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strExternalClockspeed
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Virtual machine limit (Percentage)" Then

                                                Else
                                                    ' The limit is converted with ToString, so a value
                                                    ' of 100 becomes "100".
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intLimit.ToString
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Virtual machine reserve (Percentage)" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = intReservation.ToString
                                                    intNumber += 1
                                                End If

                                            End If
                                            ' Advances for every entry, so the progress
                                            ' denominator is reached at the end of the loop.
                                            lngIndex += 1
                                        Next
                                    End If
                                End If

                            End If

                            ' Unlike the other sections, this write sits outside the IsConnected
                            ' check, so it runs whenever the host checks pass and Connect returns.
                            ' If IsConnected were false, the table written would hold only the
                            ' "Processor" row.
                            fillDataTableinDB(m_objUserColl, strPath)


                            m_objUserColl = Nothing


                        End If
                    Else
                        ' The error row for an unreachable host passes the ping status as the
                        ' error number and "VMSettings" as the category, where the memory section
                        ' used "Memory".
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetProcessorSettingsReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    ' An exception in the gates or the loop becomes an error row, and the rows
                    ' collected so far are dropped.
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetProcessorSettingsReport", "VMSettings", TimeStamp)


                End Try


            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetProcessorSettingsReport")

            End Try
        End Sub
        ''' <summary>
        ''' Networking section: the header "Network" and four rows for adapter, connection,
        ''' connection type and IP addresses. Details are queried only for running VMs, so stopped
        ''' VMs get empty cells.
        ''' </summary>
        Private Sub GetNetworkingSettingsReport(ByVal iTabIndex As Short, ByVal strPath As String)

            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim fIsV2 As Boolean = False
            Dim lngIndex As Integer
            Dim lngRCount As Integer

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim Flag As String = ""

            Dim strDomainName As String
            Dim strHostName As String
            Dim strIPaddress As String = Nothing
            Dim strHyperVName As String = String.Empty
            Dim strOSversion As String = String.Empty
            Dim strAdapter As String = String.Empty
            Dim strConnection As String = String.Empty
            Dim strVirtualSwitchID As String = String.Empty
            Dim strConnectionType As String = String.Empty

            Try
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
                ' Fresh table, with the header row "Network" at row 0.
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("Network")

                End If

                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If
                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    strHostName = mstrHostName
                    strDomainName = mstrDomainName

                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "Networking Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0
                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            ' fIsV2 records which namespace was chosen, so the loop can call the
                            ' matching helper family.
                            If (strOSversion.StartsWith("6.0") Or strOSversion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                fIsV2 = False
                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                fIsV2 = True
                            End If

                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count

                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)
                                ' Label rows are added only when the map has entries; an empty map
                                ' writes just the header.
                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then
                                        m_objUserColl.Rows.Add("Adapter")
                                        m_objUserColl.Rows.Add("Connection")
                                        m_objUserColl.Rows.Add("Connection Type")
                                        m_objUserColl.Rows.Add("IP Addresses")
                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then
                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Networking", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                intNumber = 0

                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))
                                                End If

                                                strAdapter = ""
                                                strConnection = ""
                                                strVirtualSwitchID = ""
                                                strIPaddress = ""
                                                strConnectionType = ""
                                                'Get The Networking information
                                                If kvp.Value = "Running" Then
                                                    ' Per-VM error handling: a failure is recorded as an
                                                    ' error row under the VM's name, and the loop
                                                    ' carries on. Whatever values were set before the
                                                    ' failure are still written for that VM.
                                                    Try
                                                        ' On the v2 namespace, GetVirtualSwitch also returns
                                                        ' a connection type. The older helper does not, so
                                                        ' Connection Type stays empty on hosts whose version
                                                        ' begins with 6.0 or 6.1.
                                                        If fIsV2 Then
                                                            VMSummaryInformation.GetAdapterInformation(strHyperVName, objScope, strAdapter)
                                                            VMSummaryInformation.GetVirtualSwitch(strHyperVName, objScope, strConnection, strConnectionType, strVirtualSwitchID)
                                                            ' IP addresses come from HyperVFunctions on both
                                                            ' paths, using the host name and credentials rather
                                                            ' than the WMI scope.
                                                            strIPaddress = HyperVFunctions.GetVMIPAddress(strHyperVName, strHostName, mstrUserName, mstrPassword)
                                                        Else
                                                            VMSummaryInformation.GetAdapterInformation(strHyperVName, objScope, strAdapter)
                                                            VMSummaryInformation.GetVirtualSwitchForV(strHyperVName, objScope, strConnection, strVirtualSwitchID)
                                                            strIPaddress = HyperVFunctions.GetVMIPAddress(strHyperVName, strHostName, mstrUserName, mstrPassword)
                                                        End If

                                                    Catch ex As Exception
                                                        HyperVFunctions.SetErrorInfo(strPath, strHyperVName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetNetworkingStatusReport", "Networking", TimeStamp)
                                                    End Try
                                                End If 'running

                                                ' The header gets an empty string, and the remaining
                                                ' four rows follow the label-matching pattern.
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Network" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = ""
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Adapter" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strAdapter
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Connection" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strConnection
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Connection Type" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strConnectionType
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "IP Addresses" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strIPaddress
                                                    intNumber += 1
                                                End If
                                            End If
                                            lngIndex += 1
                                        Next
                                    End If
                                End If
                                ' Written only when the scope connected; a failed connection
                                ' leaves this section out of the report.
                                fillDataTableinDB(m_objUserColl, strPath)

                                m_objUserColl = Nothing

                            End If
                        End If
                    Else
                        ' A ping failure is recorded with the ping status as the error number.
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetNetworkingSettingsReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    ' An exception ends the section with an error row, and the rows collected so
                    ' far are dropped.
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetNetworkingSettingsReport", "VMSettings", TimeStamp)
                End Try

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetNetworkingSettingsReport")

            End Try
        End Sub
        ''' <summary>
        ''' Replication section: the header "Replication" and five rows. Replication data is
        ''' requested through HyperVFunctions for every VM, running or not.
        ''' </summary>
        Private Sub GetReplicationSettingsReport(ByVal iTabIndex As Short, ByVal strPath As String)
            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim lngIndex As Integer
            Dim lngRCount As Integer

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim strNetwokingStatus() As String = Nothing
            Dim Flag As String = ""

            Dim strHostName As String = String.Empty
            Dim strHyperVName As String = String.Empty
            Dim strDomainName As String
            Dim strFlagexists As String
            Dim strAdapter As String = String.Empty
            Dim strConnection As String = String.Empty
            Dim strReplicationType As String = String.Empty
            Dim strHealthState As String = String.Empty
            Dim strstate As String = String.Empty
            Dim strMessages As String = String.Empty
            Dim ipTargetServer As String = String.Empty
            Dim ipReplicationServer As String = String.Empty
            Try
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("Replication")

                End If
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

                strFlagexists = "[Domain Name] = " + Quotes(mstrDomainName)
                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If
                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    strHostName = mstrHostName
                    strDomainName = mstrDomainName

                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "Replication Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0
                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        ' This section uses the v2 namespace without checking the OS version.
                        ' Where that namespace is not available, Connect throws and the section
                        ' ends with an error row.
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            'Now we need to retrieve information for HyperV
                            objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")

                            ' Same credential rule as the other sections: both values must be
                            ' non-empty, and the host must not be this machine.
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                               Not String.IsNullOrEmpty(mstrPassword) And _
                               Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                ' The progress maximum counts every entry, including a host entry
                                ' that the loop skips.
                                lngRCount = m_objDicVMState.Count

                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)

                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then
                                        ' Label rows are added only when there is at least one
                                        ' entry.
                                        m_objUserColl.Rows.Add("Replication Type")
                                        m_objUserColl.Rows.Add("Replication State")
                                        m_objUserColl.Rows.Add("Replication Health")
                                        m_objUserColl.Rows.Add("Current Primary Server")
                                        m_objUserColl.Rows.Add("Current Replica Server")

                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then
                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Replication", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                intNumber = 0

                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))

                                                End If

                                                ' All outputs are reset per VM, so a failed lookup
                                                ' leaves empty cells rather than the previous VM's
                                                ' values.
                                                strNetwokingStatus = Nothing
                                                strNetwokingStatus = New String() {strHyperVName}
                                                strReplicationType = String.Empty
                                                strHealthState = String.Empty
                                                strConnection = String.Empty
                                                strAdapter = String.Empty
                                                strMessages = String.Empty
                                                strstate = String.Empty
                                                ipTargetServer = String.Empty
                                                ipReplicationServer = String.Empty
                                                ' A failure in either call is logged with the VM's
                                                ' name, and the loop continues, writing whatever
                                                ' values were set before the failure.
                                                Try
                                                    ' Health, type, state and messages arrive through
                                                    ' ByRef arguments; GetReplicationSettings then
                                                    ' supplies the two server values.
                                                    HyperVFunctions.GetReplicationInfo(strHostName, strHyperVName, mstrUserName, mstrPassword, strHealthState, strReplicationType, strstate, strMessages)
                                                    HyperVFunctions.GetReplicationSettings(strHostName, strHyperVName, mstrUserName, mstrPassword, ipTargetServer, ipReplicationServer)
                                                Catch ex As Exception
                                                    WriteToLog(Err.Number, ex.Message + " Collecting data for " + strHyperVName, CLASS_NAME, "GetReplicationStatusReport")
                                                End Try


                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Replication" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Replication Type" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strstate
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Replication State" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strHealthState
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Replication Health" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strReplicationType
                                                    intNumber += 1
                                                End If


                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Current Primary Server" Then

                                                Else
                                                    ' The primary server row takes ipTargetServer as
                                                    ' returned by GetReplicationSettings.
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = ipTargetServer
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Current Replica Server" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = ipReplicationServer
                                                    intNumber += 1
                                                End If

                                            End If
                                            lngIndex += 1
                                        Next

                                    End If
                                End If
                                ' Written only inside the connected branch; an exception before
                                ' this point drops the section's rows.
                                fillDataTableinDB(m_objUserColl, strPath)

                                m_objUserColl = Nothing
                            End If
                        End If

                    Else
                        ' A ping failure is recorded with the ping status as the error number.
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetReplicationSettingsReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    ' An exception in the gates or the loop becomes an error row for the host.
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetReplicationSettingsReport", "VMSettings", TimeStamp)
                End Try

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetReplicationSettingsReport")

            End Try
        End Sub
        ''' <summary>
        ''' Hard disk section: the header "Hard Disk" and seven rows per disk, with extra seven-row
        ''' blocks appended when a VM has more than one disk. Disks are read for every VM, running
        ''' or not, through the v2 or older helper family chosen by fIsV2.
        ''' </summary>
        Private Sub GetHardDiskSettingsReport(ByVal iTabIndex As Short, ByVal strPath As String)

            Dim lngIndex As Integer
            Dim strHostName As String
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim uCurrentdisklocation As Long = 0
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim strvhdformat As String = String.Empty
            Dim fIsV2 As Boolean = False
            Dim lngRCount As Integer
            Dim strDisklocation As String = String.Empty

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim strParentpath As String = String.Empty
            Dim uMaxdisklocation As Long = 0
            Dim strDomainName As String
            Dim Flag As String = ""
            Dim strvhddiskName As String = String.Empty
            Dim strvhdType As String = String.Empty
            Dim strHyperVName As String = String.Empty
            Dim strOSversion As String = String.Empty
            Dim strVHDpath As List(Of String) = Nothing
            Dim strForce() As String = Nothing
            Dim intNumber As Integer
            Dim DataTab1 As DataTable


            Try
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
                ' Fresh table per call, with "Hard Disk" as row 0.
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("Hard Disk")

                End If

                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If


                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    Dim DicUserLogined As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                    strHostName = mstrHostName
                    strDomainName = mstrDomainName


                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "HardDisk Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0

                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            ' fIsV2 selects GetvirtualHardDiskPath and GetVirtualHardDiskSettings
                            ' for v2, and the ForV helpers otherwise.
                            If (strOSversion.StartsWith("6.0") Or strOSversion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                fIsV2 = False
                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                fIsV2 = True
                            End If
                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count
                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)


                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then
                                        ' The first disk block. Further blocks are added inside
                                        ' the loop only when needed.
                                        m_objUserColl.Rows.Add("Hard Disk Name")
                                        m_objUserColl.Rows.Add("Format")
                                        m_objUserColl.Rows.Add("Type")
                                        m_objUserColl.Rows.Add("Location")
                                        m_objUserColl.Rows.Add("Parent Path")
                                        m_objUserColl.Rows.Add("Maximum Disk Size (GB)")
                                        m_objUserColl.Rows.Add("Current File Size (GB)")
                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            ' The Try is per VM, so one VM's failure is logged and
                                            ' the loop continues with the next VM, keeping the
                                            ' rows already filled for the failed one.
                                            Try
                                                strHyperVName = kvp.Key
                                                If Not String.Equals(strHyperVName, strHostName) Then
                                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "HardDisk", Quotes(strHostName), vbNewLine, strHyperVName))
                                                    objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                    intNumber = 0
                                                    If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                        'Add a column in the Datatable for the virtual machine
                                                        m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))

                                                    End If
                                                    strForce = Nothing
                                                    strForce = New String() {strHyperVName}

                                                    ' strVHDpath is reset and then filled by the path
                                                    ' helper. If it comes back as Nothing, the For Each
                                                    ' throws, and the per-VM handler logs it, leaving
                                                    ' that VM's column empty.
                                                    strVHDpath = Nothing
                                                    strvhddiskName = String.Empty
                                                    strvhdType = String.Empty
                                                    strvhdformat = String.Empty
                                                    strDisklocation = String.Empty
                                                    uMaxdisklocation = 0
                                                    strParentpath = String.Empty
                                                    uCurrentdisklocation = 0
                                                    If fIsV2 Then
                                                        VMSummaryInformation.GetvirtualHardDiskPath(strHyperVName, objScope, strVHDpath)
                                                        ' Each disk uses one block of rows. For a VM with
                                                        ' two disks, the first disk uses rows 0 to 7 (header
                                                        ' plus seven labels) and leaves intNumber at 8. For
                                                        ' the second disk, intNumber is not below the row
                                                        ' count of 8, so seven labelled rows (8 to 14) are
                                                        ' added without another header, and the header check
                                                        ' skips because row 8 is "Hard Disk Name". A later
                                                        ' VM with fewer disks leaves the extra rows of its
                                                        ' column empty.
                                                        For Each strvhdpath1 As String In strVHDpath
                                                            ' A block is appended only for multi-disk VMs and
                                                            ' only once the existing rows are used up, so rows
                                                            ' added for an earlier VM are reused.
                                                            If strVHDpath.Count > 1 Then
                                                                If Not intNumber < m_objUserColl.Rows.Count Then
                                                                    m_objUserColl.Rows.Add("Hard Disk Name")

                                                                    m_objUserColl.Rows.Add("Format")
                                                                    m_objUserColl.Rows.Add("Type")
                                                                    m_objUserColl.Rows.Add("Location")
                                                                    m_objUserColl.Rows.Add("Parent Path")
                                                                    m_objUserColl.Rows.Add("Maximum Disk Size (GB)")
                                                                    m_objUserColl.Rows.Add("Current File Size (GB)")
                                                                End If
                                                            End If
                                                            ' Reads one disk's settings, identified by its path,
                                                            ' into the output variables shared across the loop.
                                                            VMSummaryInformation.GetVirtualHardDiskSettings(strHyperVName, objScope, strvhdpath1, strvhddiskName, strvhdformat, strvhdType, strDisklocation, uMaxdisklocation, strParentpath, uCurrentdisklocation)
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Hard Disk" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Hard Disk Name" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhddiskName
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Format" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhdformat
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Type" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhdType
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Location" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strDisklocation
                                                                intNumber += 1
                                                            End If

                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Parent Path" Then
                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strParentpath
                                                                intNumber += 1

                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Maximum Disk Size (GB)" Then

                                                            Else
                                                                ' Bytes are converted to gigabytes with floating
                                                                ' division, so fractions remain: 42949672960 bytes /
                                                                ' 1073741824 gives 40, and 1610612736 gives 1.5,
                                                                ' stored as text.
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = (uMaxdisklocation / (1024 * 1024 * 1024))
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Current File Size (GB)" Then

                                                            Else
                                                                ' Same byte-to-gigabyte conversion for the current
                                                                ' file size.
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = uCurrentdisklocation / (1024 * 1024 * 1024)
                                                                intNumber += 1
                                                            End If
                                                        Next

                                                    Else
                                                        ' Older namespace helpers for hosts whose version
                                                        ' begins with 6.0 or 6.1. The row layout and block
                                                        ' handling are identical to the v2 branch.
                                                        VMSummaryInformation.GetVirtualHardDiskPathforV(strHyperVName, objScope, strVHDpath)
                                                        For Each strvhdpath1 As String In strVHDpath
                                                            If strVHDpath.Count > 1 Then
                                                                If Not intNumber < m_objUserColl.Rows.Count Then
                                                                    m_objUserColl.Rows.Add("Hard Disk Name")
                                                                    m_objUserColl.Rows.Add("Format")
                                                                    m_objUserColl.Rows.Add("Type")
                                                                    m_objUserColl.Rows.Add("Location")
                                                                    m_objUserColl.Rows.Add("Parent Path")
                                                                    m_objUserColl.Rows.Add("Maximum Disk Size (GB)")
                                                                    m_objUserColl.Rows.Add("Current File Size (GB)")
                                                                End If
                                                            End If
                                                            VMSummaryInformation.GetVirtualHardDiskInfoForV(strHyperVName, objScope, strvhdpath1, strvhddiskName, strvhdformat, strvhdType, strDisklocation, uMaxdisklocation, strParentpath, uCurrentdisklocation)

                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Hard Disk" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Hard Disk Name" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhddiskName
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Format" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhdformat
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Type" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strvhdType
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Location" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strDisklocation
                                                                intNumber += 1
                                                            End If

                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Parent Path" Then
                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = strParentpath
                                                                intNumber += 1

                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Maximum Disk Size (GB)" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = (uMaxdisklocation / (1024 * 1024 * 1024))
                                                                intNumber += 1
                                                            End If
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Current File Size (GB)" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = uCurrentdisklocation / (1024 * 1024 * 1024)
                                                                intNumber += 1
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' Logged with the Err values of the caught
                                                ' exception, after which the loop moves on to the
                                                ' next VM.
                                                WriteToLog(Err.Number, Err.Description, CLASS_NAME, "GetHardDiskReport")
                                            End Try
                                            ' Advances for every entry, including skipped and
                                            ' failed ones.
                                            lngIndex += 1
                                        Next
                                    End If
                                End If

                                DataTab1 = New DataTable
                                DataTab1 = m_objUserColl.Clone
                                ' Rows are written only when the scope connected; an exception
                                ' during the gate steps skips the write.
                                fillDataTableinDB(m_objUserColl, strPath)
                                m_objUserColl = Nothing
                            End If
                        End If

                    Else
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetHardDiskSettingsReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetHardDiskSettingsReport", "VMSettings", TimeStamp)
                End Try

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetHardDiskSettingsReport")

            End Try
        End Sub
        ''' <summary>
        ''' Integration services section: the header "Integration Services" and five rows, queried
        ''' through a single HyperVFunctions call for running VMs only.
        ''' </summary>
        Private Sub GetIntegrationServicesReport(ByVal iTabIndex As Short, ByVal strPath As String)

            Dim strMessage As String = String.Empty
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim strDataExchange As String = String.Empty
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim strHearbeat As String = String.Empty
            Dim intNumber As Integer
            Dim lngIndex As Integer
            Dim lngRCount As Integer

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim strShutdown As String = String.Empty
            Dim strDomainName As String
            Dim Flag As String = ""
            Dim strHostName As String
            Dim strHyperVName As String = String.Empty
            Dim strOSversion As String
            Dim strTimeSynchronization As String = String.Empty
            Dim strForce() As String = Nothing
            Try
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    ' New table per call, so the header is row 0.
                    m_objUserColl.Rows.Add("Integration Services")

                End If
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If


                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    Dim DicUserLogined As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                    strHostName = mstrHostName
                    strDomainName = mstrDomainName


                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "IntegerationServices Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0

                    ' Same gates as the other sections; a failed ping produces an error row.
                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            If (strOSversion.StartsWith("6.0") Or strOSversion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")

                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")

                            End If
                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count
                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)

                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then

                                        ' The order of these labels must match the order of the
                                        ' checks below.
                                        m_objUserColl.Rows.Add("Operating system shutdown")
                                        m_objUserColl.Rows.Add("Time synchronization")
                                        m_objUserColl.Rows.Add("Data Exchange")
                                        m_objUserColl.Rows.Add("Heartbeat")
                                        m_objUserColl.Rows.Add("Backup (Volume snapshot)")
                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then

                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "Integration Services", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                intNumber = 0
                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))
                                                End If
                                                strForce = Nothing
                                                strForce = New String() {strHyperVName}
                                                strShutdown = ""
                                                strTimeSynchronization = ""
                                                strDataExchange = ""
                                                strHearbeat = ""
                                                strMessage = ""
                                                'Get IntegerationServices Infromation
                                                If kvp.Value = "Running" Then

                                                    ' One call returns all five values; strMessage ends
                                                    ' up in the backup row. Stopped VMs keep the empty
                                                    ' values set just above.
                                                    HyperVFunctions.GetVMIntegerationServices(strHostName, strHyperVName, mstrUserName, mstrPassword, strShutdown, strTimeSynchronization, strDataExchange, strHearbeat, strMessage)
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Integration Services" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Operating system shutdown" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strShutdown
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Time synchronization" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strTimeSynchronization
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Data Exchange" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strDataExchange
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Heartbeat" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strHearbeat
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Backup (Volume snapshot)" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strMessage
                                                    intNumber += 1
                                                End If
                                            End If

                                            lngIndex += 1

                                        Next
                                    End If
                                End If


                                fillDataTableinDB(m_objUserColl, strPath)
                                m_objUserColl = Nothing
                            End If
                        End If
                    Else
                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetIntegrationServicesReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetIntegrationServicesReport", "VMSettings", TimeStamp)
                End Try
                ' Progress is updated once more after the section. After a full loop lngIndex
                ' equals the entry count; after an exception it shows how far the loop got.
                objProcessingDlg.SetProgress(lngIndex, lngRCount)

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetIntegrationServicesReport")

            End Try
        End Sub
        ''' <summary>
        ''' DVD section: the header "DVD Drives" and three rows for mounted media, controller and
        ''' location, read for every VM, running or not.
        ''' </summary>
        Private Sub GetDVDDriveReport(ByVal iTabIndex As Short, ByVal strPath As String)

            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim fIsV2 As Boolean = False
            Dim lngIndex As Integer
            Dim lngRCount As Integer
            Dim strMounted As String = String.Empty

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim strController As String = String.Empty
            Dim strDomainName As String
            Dim Flag As String = ""
            Dim strHostName As String
            Dim strLocation As String = String.Empty
            Dim strHyperVName As String = String.Empty
            Dim strOSversion As String = String.Empty
            Dim strForce() As String = Nothing


            Try
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("DVD Drives")

                End If

                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If

                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    Dim DicUserLogined As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                    strHostName = mstrHostName
                    strDomainName = mstrDomainName


                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "DVD Drive Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0

                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            If (strOSversion.StartsWith("6.0") Or strOSversion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                fIsV2 = False
                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                fIsV2 = True
                            End If

                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count
                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)

                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then

                                        m_objUserColl.Rows.Add("Mounted Media")
                                        m_objUserColl.Rows.Add("Controller")
                                        m_objUserColl.Rows.Add("Location")

                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then

                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "DVD Drive", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                intNumber = 0
                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))
                                                End If
                                                strForce = Nothing
                                                strForce = New String() {strHyperVName}
                                                strMounted = ""
                                                strController = ""
                                                strLocation = ""

                                                'Get DVD Drive Infromation

                                                Try
                                                    ' The namespace flag picks the helper. A failure
                                                    ' records an error row under the VM's name, and the
                                                    ' loop continues with empty or partial values.
                                                    If fIsV2 Then
                                                        VMSummaryInformation.GetMountedMedia(strHyperVName, objScope, strMounted, strController, strLocation)
                                                    Else
                                                        VMSummaryInformation.GetMountedMediaforV(strHyperVName, objScope, strMounted, strController, strLocation)
                                                    End If
                                                Catch ex As Exception
                                                    HyperVFunctions.SetErrorInfo(strPath, strHyperVName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetDVDDriveReport", "DVDDrive", TimeStamp)
                                                End Try


                                                ' The header gets a single space; one DVD entry per
                                                ' VM fills the next three rows.
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "DVD Drives" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                    intNumber += 1
                                                End If
                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Mounted Media" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strMounted
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Controller" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strController
                                                    intNumber += 1
                                                End If

                                                If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "Location" Then

                                                Else
                                                    m_objUserColl.Rows(intNumber)(strHyperVName) = strLocation
                                                    intNumber += 1
                                                End If


                                            End If

                                            lngIndex += 1

                                        Next
                                    End If
                                End If


                                ' The section's table is written and released.
                                fillDataTableinDB(m_objUserColl, strPath)
                                m_objUserColl = Nothing

                            End If
                        End If
                    Else

                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetDVDDriveReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetDVDDriveReport", "VMSettings", TimeStamp)
                End Try

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetDVDDriveReport")

            End Try
        End Sub
        ''' <summary>
        ''' Snapshot section: the header "SnapShots" and one row per snapshot name. Rows grow on
        ''' demand, so the VM with the most snapshots sets the row count.
        ''' </summary>
        Private Sub GetSnapshotsReport(ByVal iTabIndex As Short, ByVal strPath As String)


            Dim intNumber As Integer
            Dim blnCreateListObject As Boolean = False
            Dim blnCheck As Boolean = False
            Dim blnUseriOption As Boolean = False
            Dim fFlagexists As Boolean = False
            Dim conMGR As ApplicationState.ConnectionStatus
            Dim lngIndex As Integer
            Dim lngRCount As Integer

            Dim objMonitorColl As Object = Nothing
            Dim objSubMonitorColl As Object = Nothing
            Dim DBAllRS As Object = Nothing
            Dim DBAllCon As Object = Nothing
            Dim m_DBAllCommand As Object = Nothing
            Dim strMessage As String = String.Empty
            Dim strSnapshots() As ManagementBaseObject
            Dim strDomainName As String
            Dim Flag As String = ""
            Dim strHostName As String
            Dim strHyperVName As String = String.Empty
            Dim strOSversion As String


            Try
                m_objUserColl = New DataTable
                If Not m_objUserColl.Columns.Contains("Attributes") Then
                    m_objUserColl.Columns.Add("Attributes")
                    m_objUserColl.Rows.Add("SnapShots")

                End If
                conMGR = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

                Try
                    If ApplicationState.GetInputState() Then
                        Application.DoEvents()
                    End If


                    Dim objScope As ManagementScope = Nothing
                    Dim objPath As ManagementPath = Nothing
                    Dim DicUserLogined As Dictionary(Of String, LoggedOnUsersDetails) = Nothing

                    strHostName = mstrHostName
                    strDomainName = mstrDomainName


                    objProcessingDlg.SetReportDescription("Collecting " & _
                    "Snapshots Information for " & Quotes(strHostName) & _
                    Space(1) & "in" & Space(1) & Quotes(mstrDomainName) & "...")
                    Dim lngPingStatus As Long = 0

                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                            strOSversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                            If (strOSversion.StartsWith("6.0") Or strOSversion.StartsWith("6.1")) Then
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                            Else
                                objScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                            End If

                            'if username and password are entered then
                            'put the connection options to the scope and connect the namespace
                            If Not String.IsNullOrEmpty(mstrUserName) And _
                                Not String.IsNullOrEmpty(mstrPassword) And _
                                Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                objScope.Options.Username = mstrUserName
                                objScope.Options.Password = mstrPassword
                            End If

                            objScope.Connect()

                            If objScope.IsConnected Then
                                'Now we need to retrieve information for HyperV
                                lngRCount = m_objDicVMState.Count
                                'Display processing information...
                                objProcessingDlg.SetMaxProgressBarValue(lngRCount)

                                If Not m_objDicVMState Is Nothing Then
                                    If m_objDicVMState.Count > 0 Then

                                        ' Starts with a single name row; further rows are added in
                                        ' the loop.
                                        m_objUserColl.Rows.Add("Snapshots Name")

                                        For Each kvp As KeyValuePair(Of String, String) In m_objDicVMState
                                            strHyperVName = kvp.Key
                                            If Not String.Equals(strHyperVName, strHostName) Then

                                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", "SnapShots", Quotes(strHostName), vbNewLine, strHyperVName))
                                                objProcessingDlg.SetProgress(lngIndex, lngRCount)
                                                ' Reset to Nothing so that a failed lookup falls
                                                ' into the no-snapshot branch instead of reusing the
                                                ' previous VM's list.
                                                strSnapshots = Nothing
                                                strMessage = ""

                                                intNumber = 0

                                                If m_objUserColl.Columns.Contains(strHyperVName) = False Then
                                                    'Add a column in the Datatable for the virtual machine
                                                    m_objUserColl.Columns.Add(strHyperVName, GetType(System.String))

                                                End If
                                                'Get Snapshots Infromation
                                                Try
                                                    ' A failure is logged, and the VM is then treated as
                                                    ' having no snapshots.
                                                    VMSummaryInformation.GetSnapshotsInformation(strHyperVName, objScope, strSnapshots)
                                                Catch ex As Exception
                                                    WriteToLog(Err.Number, ex.Message + " Collecting data for " + strHyperVName, CLASS_NAME, "GetSnapshotsReport")
                                                End Try

                                                ' Each snapshot takes one row. The first iteration
                                                ' writes a space to the header row and the first
                                                ' name to row 1. With three snapshots A, B and C on
                                                ' a two-row table, row 1 gets A, and rows 2 and 3
                                                ' are appended for B and C. A later VM with one
                                                ' snapshot reuses rows 0 and 1.
                                                If Not IsNothing(strSnapshots) Then
                                                    For Each managementObj As ManagementBaseObject In strSnapshots
                                                        ' Existing rows, from the start or from an earlier
                                                        ' VM, are reused; otherwise a new blank row is
                                                        ' appended. A new row's Attributes cell is empty, so
                                                        ' the header test never matches it.
                                                        If intNumber < m_objUserColl.Rows.Count Then
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "SnapShots" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                                intNumber += 1

                                                            End If

                                                            ' ElementName is the snapshot's display name in the
                                                            ' WMI object, and it is stored as text in the String
                                                            ' column.
                                                            m_objUserColl.Rows(intNumber)(strHyperVName) = managementObj.Item("ElementName")
                                                            intNumber += 1
                                                        Else
                                                            m_objUserColl.Rows.Add()
                                                            If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "SnapShots" Then

                                                            Else
                                                                m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                                intNumber += 1

                                                            End If

                                                            m_objUserColl.Rows(intNumber)(strHyperVName) = managementObj.Item("ElementName")
                                                            intNumber += 1
                                                        End If
                                                    Next
                                                Else
                                                    ' With no snapshot list, the header gets a space and
                                                    ' the next row an empty name, so the VM still has a
                                                    ' column with the same first two rows.
                                                    If intNumber < m_objUserColl.Rows.Count Then
                                                        If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "SnapShots" Then

                                                        Else
                                                            m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                            intNumber += 1

                                                        End If

                                                        m_objUserColl.Rows(intNumber)(strHyperVName) = ""
                                                        intNumber += 1
                                                    Else
                                                        m_objUserColl.Rows.Add()
                                                        If Not m_objUserColl.Rows(intNumber)("Attributes").ToString = "SnapShots" Then

                                                        Else
                                                            m_objUserColl.Rows(intNumber)(strHyperVName) = " "
                                                            intNumber += 1

                                                        End If

                                                        m_objUserColl.Rows(intNumber)(strHyperVName) = ""
                                                        intNumber += 1
                                                    End If

                                                End If

                                            End If

                                            lngIndex += 1

                                        Next
                                    End If
                                End If


                                ' The section's table is written and released.
                                fillDataTableinDB(m_objUserColl, strPath)
                                m_objUserColl = Nothing

                            End If
                        End If
                    Else

                        HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", CLASS_NAME, "GetSnapshotsReport", "VMSettings", TimeStamp)
                    End If
                Catch ex As Exception
                    HyperVFunctions.SetErrorInfo(strPath, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, CLASS_NAME, "GetSnapshotsReport", "VMSettings", TimeStamp)
                End Try

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "GetSnapshotsReport")

            End Try

        End Sub
        ''' <summary>
        ''' Appends every row of a section table to MainTable. Access files are written here through
        ''' an ADO recordset, and any other back end goes to StoreBasicFolderSecuritySQL.
        ''' </summary>
        Private Sub fillDataTableinDB(ByVal DataTab As DataTable, ByVal strPath As String)
            Dim DBCon As Object
            Dim DBRS As Object
            Dim fUpdateSucesss As Boolean = False
            DBCon = Nothing
            DBRS = Nothing
            Dim strSql As String = ""
            Dim DataRow As DataRow
            Dim i As Integer
            Try
                'updates the record as we move through the recordset
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    If OpenConnection(DBCon, strPath) Then
                        ' The WHERE 1=2 condition returns no rows. The result is an empty
                        ' recordset with the table's columns, used only to add new records.
                        strSql = "SELECT * FROM [" & MainTable & "] Where 1=2"

                        ' Client-side cursor with optimistic locking, which lets AddNew and Update
                        ' work on the empty recordset.
                        If OpenRecordSet(DBRS, strSql, DBCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient) Then
                            ' Columns are matched by name, so every column of the section table
                            ' (Attributes and each VM name) has to exist in MainTable.
                            ' GetVMAllSettingInfo built that table from the same map keys,
                            ' skipping the host entry exactly as the sections do.
                            For Each DataRow In DataTab.Rows
                                DBRS.AddNew()

                                For i = 0 To DataTab.Columns.Count - 1
                                    ' Values are written as text through ToString. Empty DBNull
                                    ' cells become empty strings, for example the extra disk rows
                                    ' of a VM with fewer disks than another.
                                    DBRS(DataTab.Columns(i).ColumnName) = DataRow.ItemArray(i).ToString
                                Next
                                ' The counter is incremented before use, so when the memory
                                ' section writes eight rows they get 1 to 8, and the first
                                ' processor row gets 9.
                                mlngRecordNumber = mlngRecordNumber + 1
                                DBRS("S No") = mlngRecordNumber
                                If Err.Number <> 0 Then
                                    fUpdateSucesss = False
                                    DBRS.CancelUpdate()
                                    WriteToLog(Err.Number, Err.Description, CLASS_NAME, "FillDataTableinDB")
                                End If
                                ' Update commits the new record to the recordset.
                                DBRS.Update()
                                fUpdateSucesss = True
                            Next
                        End If
                        CloseRecordset(DBRS, True)
                    End If
                    ' The connection is closed after the rows, with the recordset closed first.
                    CloseConnection(DBCon)
                Else
                    ' The SQL Server path uses parameterised inserts instead of a recordset.
                    StoreBasicFolderSecuritySQL(DataTab, strPath)
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "fillDataTableinDB")
            End Try
        End Sub
        Private Sub StoreBasicFolderSecuritySQL(ByVal DataTab As DataTable, ByVal strPath As String)
            Dim DBCon As SqlConnection
            Dim DBSQLCmd As SqlCommand
            Dim fUpdateSuccess As Boolean = False


            DBCon = New SqlConnection
            Dim strSql As String = String.Empty
            Dim strSqlTemp As String = String.Empty
            Dim sqlString As String = String.Empty

            Dim strSqlFields As String = ""
            Dim strSqlValues As String = ""
            Dim DataRow As DataRow
            Dim i As Integer
            Try
                strSql = "SELECT * FROM [" & ADConnectionManager.GetSQLDBName & "].dbo." & MainTable & " Where 1=2"


                ' A failed insert ends the loop, and the Catch below logs it. Rows after the failing
                ' one are not written, and the failing row's [S No] number is not used again.
                If OpenSQLConnection(DBCon, ADConnectionManager.GetSQLDBName) Then
                    ' Column and placeholder lists are rebuilt for each row from the same columns.
                    ' With Attributes, VM1 and VM2 they are "[Attributes],[VM1],[VM2]" and
                    ' "@p0,@p1,@p2".
                    For Each DataRow In DataTab.Rows
                        strSqlFields = ""
                        strSqlValues = ""
                        For i = 0 To DataTab.Columns.Count - 1
                            strSqlFields = strSqlFields & "[" & DataTab.Columns(i).ColumnName & "]" & ","
                            strSqlValues = strSqlValues & "@p" & i & ","
                        Next
                        ' The row number is taken before the insert runs.
                        mlngRecordNumber = mlngRecordNumber + 1
                        strSqlFields = strSqlFields.TrimEnd(",")
                        strSqlValues = strSqlValues.TrimEnd(",")
                        ' The statement has the form INSERT INTO
                        ' [database].dbo.[table]([Attributes],[VM1],[VM2],[S No]) VALUES
                        ' (@p0,@p1,@p2,@SNo). MainTable already carries its brackets from
                        ' CreateTableForSql.
                        sqlString = "Insert into [" & ADConnectionManager.GetSQLDBName & "].dbo." & MainTable & "(" & _
                        strSqlFields & ",[S No]) Values (" & strSqlValues & ",@SNo)"

                        DBSQLCmd = New SqlCommand(sqlString, DBCon)
                        For i = 0 To DataTab.Columns.Count - 1
                            ' AddWithValue with a String infers an nvarchar parameter, and DBNull
                            ' cells arrive as empty strings through ToString.
                            DBSQLCmd.Parameters.AddWithValue("@p" & i, DataRow.ItemArray(i).ToString)
                        Next
                        DBSQLCmd.Parameters.AddWithValue("@SNo", mlngRecordNumber)
                        ' Each row is a separate command on the one open connection, and no
                        ' transaction wraps the section.
                        DBSQLCmd.ExecuteNonQuery()
                        If Err.Number <> 0 Then
                            fUpdateSuccess = False
                            DBSQLCmd.Cancel()
                            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "StoreBasicFolderSecuritySQL")
                        End If
                        fUpdateSuccess = True
                    Next

                    CloseSQLConnection(DBCon, True)
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, ex.Message, CLASS_NAME, "StoreBasicFolderSecuritySQL")
            End Try
        End Sub


    End Class

End Namespace
