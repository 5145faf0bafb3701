' Collects Hyper-V integration service status for virtual machines and writes one row per VM into
' the tblIntegerationServices table of the report database. A caller sets the credential, host, VM
' and scope properties, then calls CollectData, which stores the report parameters in shared
' fields and shows a progress dialog that is given this object. PrepareReport picks the domain,
' host or single-VM routine from the resource-type flags, then records a done or cancelled status
' once collection ends. Each routine pings the host, checks it with IsHostingComputerSystem,
' connects a WMI scope chosen by Windows version and reads VM states. It queries the services only
' for running VMs and logs failures through SetErrorInfo instead of throwing. Cancellation is a
' shared flag, set by the dialog's event and polled inside the loops.
Imports HyperVMonitoring
Imports HyperVMonitoring.ApplicationState
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mVariables
Imports System.Runtime.InteropServices
Imports System.Management
Imports HyperVMonitoring.HyperVFunctions

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId attribute gives the COM name this class is registered under, so COM clients create it
''' by that string rather than by the .NET type name.
''' </summary>
<ProgId("ComputerStatusInfo_NET.VMIntegerationServicesInfo")> _
Public Class VMIntegerationServicesInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Passed as the module name to WriteToLog and SetErrorInfo on every error path, so all log
    ''' entries from this collector can be grouped together.
    ''' </summary>
    Const DATA_COLLECTION_MODULE As String = "DataCollection-VMIntegerationServicesInfo"

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on objProcessingDlg_onReportCollectionCanceled
    ''' binds to whichever dialog instance CollectData last assigned here.
    ''' </summary>
    WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Set from CollectData's optional argument and read only when the domain routine runs in scan
    ''' mode 2, where it filters the profile computer list by [Profile Name].
    ''' </summary>
    Dim mScanProfileName As String
    Dim objConnectionManager As Object
    Dim mintProgressBarCount As Integer
    ''' <summary>
    ''' Backing field for EnumMode; the domain routine compares it with ADGM_DIRECTORY to choose
    ''' between the directory-refreshed tblServers table and tblADServers.
    ''' </summary>
    Dim _EnumMode As Integer
    ''' <summary>
    ''' List of VM names for scheduled host collection. When it is non-empty, PrepareReport runs the
    ''' single-VM routine once per name instead of collecting the whole host.
    ''' </summary>
    Private vmRetrieved As New List(Of String)

    Public Property EnumMode As Integer
        Get
            Return _EnumMode
        End Get
        Set(value As Integer)
            _EnumMode = value
        End Set
    End Property
    ''' <summary>
    ''' Replaces the list reference outright, so a caller may pass Nothing; PrepareReport checks for
    ''' that and falls back to whole-host collection.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection As List(Of String)
        Set(ByVal value As List(Of String))
            vmRetrieved = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject As Object
        Set(ByVal value As Object)
            objConnectionManager = value
        End Set
    End Property
    ''' <summary>
    ''' The setter writes both the member field and the global gstrAppPath, so helpers that read the
    ''' global see the same folder as CurrentPath does.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value
            gstrAppPath = value
        End Set
    End Property
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property
    ''' <summary>
    ''' Read by the host and VM routines as the machine to ping and to query over WMI. The domain
    ''' routine takes host names from the database instead.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property
    ''' <summary>
    ''' PrepareReport overwrites this field with each name in the scheduled VM list before calling
    ''' the VM routine, so its final value is the last name processed.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property
    ''' <summary>
    ''' Used together with ConnectAsUser: both go to the helper calls, and both are applied to the
    ''' WMI scope only when both are non-empty.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Used in the domain routine's WHERE clause and progress text. It is also the resource name
    ''' under which domain-level collection status is recorded.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the application path and a file name with exactly one backslash. For example, "C:\App"
    ''' plus "x.log" becomes "C:\App\x.log", and "C:\App\" gives the same result. An empty path
    ''' gives "\x.log", because Right of an empty string is not a backslash.
    ''' </summary>
    Function CurrentPath(ByRef strFileName As String) As String
        Return mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function
    ''' <summary>
    ''' Entry point for a collection run. It stores the report parameters in shared fields that
    ''' PrepareReport and the collection routines read later, then shows the progress dialog
    ''' modally. A handle of zero marks the run as scheduled, with no client window. Any error is
    ''' logged and the sub returns quietly.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
    ByVal strDatabaseName As String, ByVal iScanOption As Int16, ByVal blnRefreshData As Boolean, _
    ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        On Error GoTo ErrHandler
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mScanProfileName = strScanProfileName
        ' A new dialog is created on every call, and the WithEvents field is rebound to it.
        ' PrepareReport drives the dialog through this field, so it must be assigned here before
        ' PrepareReport runs.
        objProcessingDlg = New ProgressDialog

        Dim objProgressDialog As New ProgressDialog2
        objProcessingDlg.ProgressDialog = objProgressDialog
        ' The dialog gets a reference back to this collector. The collection methods in turn
        ' report progress and description text to the dialog through objProcessingDlg.
        objProcessingDlg.DataCollectorObject = Me
        ' IIf yields True only when no client window handle was passed, which is how a scheduled,
        ' windowless run is told apart from an interactive one.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but starts disabled. PrepareReport also calls
        ' EnableCancelButton(False) before collecting.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, DATA_COLLECTION_MODULE, "CollectData")

    End Sub
    ''' <summary>
    ''' Runs the collection for the current tab and resource type, closes the dialog, then writes a
    ''' status row stamped with the current time. Only the "Summary" tab, after trimming, triggers
    ''' collection. Any other tab name skips straight to closing the dialog and recording status.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo ErrHandler
        Dim strStatusString As String = String.Empty
        Dim strCollectionStatus As String
        objProcessingDlg.EnableCancelButton(False)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        System.Windows.Forms.Cursor.Current = Cursors.Default

        ' Trim lets a tab name with surrounding spaces still match "Summary". The match is
        ' otherwise exact and case-sensitive under Select Case string comparison.
        Select Case mstrTabName.Trim
            Case "Summary"

                ' The resource flags are tested in order, domain then host then VM, so the first
                ' one that is set wins if more than one is True.
                If IS_RESOURCE_DOMAIN = True Then
                    ' miScanOption is passed as the domain routine's mode. 0 reads server tables,
                    ' 1 reads the domain hosts list, and 2 reads a scan profile's computer list.
                    Call GetIntegerationServicesReportForDomain(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST = True Then
                    If Not IsNothing(vmRetrieved) Then
                        ' With a scheduled VM list of, say, two names, the VM routine runs twice
                        ' against the same host, setting mstrVMName before each call. That routine
                        ' reads the name from the field, not from a parameter.
                        If vmRetrieved.Count >= 1 Then
                            For Each vmName As String In vmRetrieved
                                mstrVMName = vmName
                                Call GetIntegerationServicesReportforVM(mstrReportDBName)
                            Next
                        Else
                            Call GetIntegerationServicesReportForHost(mstrReportDBName)

                        End If
                    Else
                        Call GetIntegerationServicesReportForHost(mstrReportDBName)
                    End If

                ElseIf IS_RESOURCE_VM = True Then
                    Call GetIntegerationServicesReportforVM(mstrReportDBName)

                End If

        End Select

        ' The dialog is closed before the status row is written, so the status write happens after
        ' the progress window is gone.
        objProcessingDlg.CloseDialog()
        ' Completion is marked only if no cancel was seen. If the complete flag is still False,
        ' for example after a cancel, the status code below becomes "C" instead of "D".
        If Not mblnReportCollectionCanceled Then mblnReportCollectionComplete = True
        strCollectionStatus = "D"
        If mblnReportCollectionComplete = False Then strCollectionStatus = "C"
        ' The status text uses a two-digit day, abbreviated month, four-digit year and 12-hour
        ' time with an AM/PM designator, formatted in the current culture.
        strStatusString = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")
        ' The status is keyed by the name that matches the resource type: domain name, host name,
        ' or VM name. The same flag order as the collection branch is used, so the row is recorded
        ' for the resource that was collected.
        If IS_RESOURCE_DOMAIN Then
            SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus _
                                      , "IntegrationServices", TimeStamp, strStatusString)
        ElseIf IS_RESOURCE_HOST Then
            SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus _
                                      , "IntegrationServices", TimeStamp, strStatusString)
        ElseIf IS_RESOURCE_VM Then
            SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus _
                                     , "IntegrationServices", TimeStamp, strStatusString)
        End If

Cleanup:

        ' Both the normal path and the error path reach this label, the latter through Resume
        ' Cleanup, so the cursor assignment here runs on every exit.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        Exit Sub

ErrHandler:
        WriteToLog(Err.Number, Err.Description, DATA_COLLECTION_MODULE, "PrepareReport")
        ' Resume Cleanup clears the error state and continues at Cleanup, so a failure in
        ' collection or status writing still ends with the cursor reset and no exception raised to
        ' the caller.
        Resume Cleanup
    End Sub

    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' Setting the flag is the only effect of a cancel. The collection loops check it between
        ' hosts or VMs, so the current host or VM finishes before the loop stops.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Collects every Hyper-V host listed for the domain in a source table and writes one row per
    ''' VM, excluding any entry named like its host. The host list and the insert target use
    ''' separate connections, and each is closed only if its own open succeeded. Per-host failures
    ''' are logged and the loop moves on; a failure outside the loop is logged against the domain
    ''' name.
    ''' </summary>
    Private Sub GetIntegerationServicesReportForDomain(ByVal ienumMode As Int16, ByVal strDBName As String)
        Dim lngComputers As Integer
        Dim adoInsertConnection As Object = Nothing
        Dim adoInsertRecordset As Object = Nothing
        Dim adoHostListConnection As Object = Nothing
        Dim adoHostListRecordset As Object = Nothing
        Dim blnInsertConnectionOpened As Boolean = False
        Dim blnInsertRecordsetOpened As Boolean = False
        Dim blnHostListConnectionOpened As Boolean = False
        Dim blnHostListRecordsetOpened As Boolean = False
        Dim strWhereClause As String = String.Empty
        Dim strKeyArray() As String = Nothing
        Dim strTableName As String = ""
        Dim intADState As ApplicationState.ConnectionStatus
        Dim dictVMStates As New Dictionary(Of String, String)

        Dim strVMName As String
        Dim strDomainName As String
        Dim strOSshotdown As String = String.Empty
        Dim strTimeSync As String = String.Empty
        Dim strDataExchange As String = String.Empty
        Dim strHeatbeat As String = String.Empty
        Dim strVolumeSnapshot As String = String.Empty
        Dim strWMIVersion As String = String.Empty
        Dim intProcessCount As Int32
        Dim strSQL As String
        Dim lngPingStatus As Long
        Dim strHostName As String
        Dim strSourceDatabase As String
        Try

            intADState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every mode filters by [Domain Name]. Mode 2 adds a profile-name condition, for
            ' example giving "[Domain Name] = ... AND [Profile Name] = ...".
            strWhereClause = "[Domain Name] = " & Quotes(mstrDomainName)
            If ienumMode = 0 Then
                If EnumMode = Hyper_V_Suite_Common.mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    ' In directory mode, GetComputersInDomain is called first, before tblServers
                    ' is counted and read below.
                    Call GetComputersInDomain(mstrDomainName, strDBName, "IntegrationServices", TimeStamp)
                    strSourceDatabase = strDBName
                    strTableName = GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblServers"
                Else
                    strSourceDatabase = strDBName
                    strTableName = GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblADServers"
                End If
            ElseIf ienumMode = 1 Then
                strSourceDatabase = strDBName
                strTableName = GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf ienumMode = 2 Then
                strSourceDatabase = strDBName
                strTableName = GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblProfileComputerList"
                strWhereClause = strWhereClause & " AND [Profile Name] = " & Quotes(mScanProfileName)
            End If
            strSQL = "SELECT * from " & strTableName & " WHERE " & strWhereClause
            ' The record count uses the same table and WHERE clause as strSQL, so the progress
            ' maximum matches the number of hosts the loop will visit.
            lngComputers = HyperVFunctions.GetRecordCount(strTableName, strDBName, "IntegrationServices", strWhereClause)
            objProcessingDlg.SetMaxProgressBarValue(lngComputers)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intProcessCount, lngComputers)
            'Retrieve Server(s) details from AD or Non-AD DB Tables...
            If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                blnInsertConnectionOpened = OpenConnection(adoInsertConnection, strDBName)
                ' The condition 1=2 is never true, so the recordset opens empty but carries the
                ' table's columns. It is used only as a target for AddNew and Update.
                blnInsertRecordsetOpened = OpenRecordSet(adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", _
                adoInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ' The host list is opened only when the insert side opened. Without a place to
                ' write rows, reading hosts would be pointless, and the nested checks below would
                ' skip the loop anyway.
                If blnInsertConnectionOpened And blnInsertRecordsetOpened Then
                    blnHostListConnectionOpened = OpenConnection(adoHostListConnection, strDBName)
                    blnHostListRecordsetOpened = OpenRecordSet(adoHostListRecordset, strSQL, adoHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            Else
                'SQL
                blnInsertConnectionOpened = OpenDBConnectionEx(adoInsertConnection, strDBName)
                blnInsertRecordsetOpened = OpenRecordsetEx(adoInsertConnection, adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
                If blnInsertConnectionOpened And blnInsertRecordsetOpened Then
                    blnHostListConnectionOpened = OpenDBConnectionEx(adoHostListConnection, strDBName)
                    blnHostListRecordsetOpened = OpenRecordsetEx(adoHostListConnection, adoHostListRecordset, strSQL)
                End If
            End If
            ' The nested checks mirror the open order. Resources are closed innermost first: host
            ' recordset, host connection, insert recordset, insert connection. Each close uses the
            ' MDB or SQL helper that matches the one used to open it.
            If blnInsertConnectionOpened Then
                If blnInsertRecordsetOpened Then
                    If blnHostListConnectionOpened Then
                        If blnHostListRecordsetOpened Then
                            ' The loop stops at end of the host list or as soon as the cancel flag
                            ' is seen. Hosts not yet reached get neither rows nor error entries.
                            While Not mblnReportCollectionCanceled And _
                                 Not adoHostListRecordset.EOF
                                Try
                                    If GetInputState() Then
                                        ' Pending window messages are processed between hosts,
                                        ' which is what lets the dialog raise its cancel event
                                        ' while this loop is running.
                                        Application.DoEvents()
                                    End If
                                    Dim objScope As Management.ManagementScope = Nothing
                                    strHostName = adoHostListRecordset("Host Name").Value
                                    strDomainName = adoHostListRecordset("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))
                                    lngPingStatus = 0
                                    ' A host that does not answer gets an "Unable to Bind to
                                    ' computer" error row with the ping reply status. A host
                                    ' that answers but fails IsHostingComputerSystem produces no
                                    ' row and no error.
                                    If IsHostPinging(strHostName, lngPingStatus) Then
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            strWMIVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            ' Windows version strings starting with "6.0" or "6.1"
                                            ' use the older root\virtualization namespace. Any
                                            ' other version, such as "6.2" or "10.0", uses
                                            ' root\virtualization\v2.
                                            If strWMIVersion.StartsWith("6.0") Or strWMIVersion.StartsWith("6.1") Then
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both are supplied and
                                            ' the host is not the local machine, because WMI
                                            ' refuses explicit credentials on a local connection.
                                            ' The name check ignores case.
                                            If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And _
                                            strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host refuses the connection.
                                            ' The inner Catch then logs the error against this
                                            ' host, and the loop carries on with the next one.
                                            objScope.Connect()
                                            If objScope.IsConnected Then
                                                ' The returned dictionary maps each name to its
                                                ' state text. A Nothing or empty result writes no
                                                ' rows for this host and logs nothing.
                                                dictVMStates = GetVMState(strHostName, mstrUserName, mstrPassword, strWMIVersion, "", Nothing)
                                                If Not dictVMStates Is Nothing Then
                                                    If dictVMStates.Count > 0 Then
                                                        For Each listItem As KeyValuePair(Of String, String) In dictVMStates
                                                            strVMName = listItem.Key
                                                            ' String.Equals here is an ordinal, case-sensitive
                                                            ' comparison, so only an entry whose name matches
                                                            ' the host name exactly is left out.
                                                            If Not String.Equals(strVMName, strHostName) Then
                                                                adoInsertRecordset.AddNew()
                                                                adoInsertRecordset("Domain Name").Value = strDomainName
                                                                ReDim strKeyArray(0)
                                                                strKeyArray(0) = strVMName
                                                                ' The five service values are cleared for every VM.
                                                                ' A VM that is not running then gets empty service
                                                                ' columns rather than values left over from the
                                                                ' previous VM.
                                                                strOSshotdown = ""
                                                                strTimeSync = ""
                                                                strDataExchange = ""
                                                                strHeatbeat = ""
                                                                strVolumeSnapshot = ""
                                                                ' Service status is queried only when the state text
                                                                ' is exactly "Running". Other states still get a
                                                                ' row, with their state and empty service columns.
                                                                If listItem.Value = "Running" Then
                                                                    Call GetVMIntegerationServices(strHostName, strVMName, mstrUserName, mstrPassword, strOSshotdown, strTimeSync, strDataExchange, strHeatbeat, strVolumeSnapshot)
                                                                End If
                                                                adoInsertRecordset("Host Name").Value = strHostName
                                                                adoInsertRecordset("VM Name").Value = strVMName
                                                                adoInsertRecordset("State").Value = listItem.Value
                                                                adoInsertRecordset("Operating system shutdown").Value = strOSshotdown
                                                                adoInsertRecordset("Time synchronization").Value = strTimeSync
                                                                adoInsertRecordset("Data Exchange").Value = strDataExchange
                                                                adoInsertRecordset("Heartbeat").Value = strHeatbeat
                                                                adoInsertRecordset("Backup (Volume snapshot)").Value = strVolumeSnapshot
                                                                ' Each row is stamped with the local time at which
                                                                ' it was written, not with the start of the run.
                                                                adoInsertRecordset("Status Recorded as on").Value = Date.Now()
                                                                adoInsertRecordset.Update()
                                                            End If
                                                        Next
                                                    End If
                                                End If

                                            End If

                                        End If
                                    Else
                                        ' The logged procedure name is "GetCurrentStatusReport"
                                        ' for every error path in this method.
                                        SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, lngPingStatus, _
                                              "Unable to Bind to computer", _
                                              DATA_COLLECTION_MODULE, "GetCurrentStatusReport", "IntegrationServices", TimeStamp)


                                    End If

                                Catch ex As Exception
                                    ' Err.Number and Err.Description reflect the caught exception,
                                    ' because Visual Basic fills the Err object when a Try block
                                    ' catches.
                                    SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                                              Err.Description, _
                                              DATA_COLLECTION_MODULE, "GetCurrentStatusReport", "IntegrationServices", TimeStamp)
                                End Try

                                ' Progress advances for every host visited, including hosts that
                                ' failed, were unreachable or were skipped, so the bar reaches
                                ' lngComputers when the list is exhausted.
                                intProcessCount = intProcessCount + 1
                                objProcessingDlg.SetProgress(intProcessCount, lngComputers)
                                ' MoveNext sits outside the inner Try, so an exception while
                                ' processing a host can never stop the cursor from advancing and
                                ' repeat that host.
                                adoHostListRecordset.MoveNext()
                            End While
                            If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                CloseRecordset(adoHostListRecordset, True)
                            Else
                                CloseRecordsetEx(adoHostListRecordset)
                            End If
                        End If
                        If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                            CloseConnection(adoHostListConnection)
                        Else
                            CloseDBConnectionEx(adoHostListConnection)
                        End If
                    End If
                    If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        CloseRecordset(adoInsertRecordset, True)
                    Else
                        CloseRecordsetEx(adoInsertRecordset)
                    End If

                End If
                If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseConnection(adoInsertConnection)
                Else
                    CloseDBConnectionEx(adoInsertConnection)
                End If

            End If
        Catch ex As Exception
            ' Reached only for failures outside the per-host Try, such as opening the databases.
            ' It is logged under the domain name, and any open connections are left as they were.
            SetErrorInfo(strDBName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, DATA_COLLECTION_MODULE, "GetCurrentStatusReport", "IntegrationServices", TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collects all VMs on the single host in mstrHostName. All WMI work happens before any
    ''' database connection opens, so early exits need no cleanup. If the host is not a hosting
    ''' system or the scope does not connect, the dictionary stays empty: the table is opened and
    ''' closed with no rows written and no error logged.
    ''' </summary>
    Private Sub GetIntegerationServicesReportForHost(ByVal strDBName As String)
        Dim adoInsertConnection As Object = Nothing
        Dim adoInsertRecordset As Object = Nothing
        Dim blnInsertConnectionOpened As Boolean = False
        Dim blnInsertRecordsetOpened As Boolean = False
        Dim strKeyArray() As String = Nothing
        Dim intADState As ApplicationState.ConnectionStatus
        Dim dictVMStates As New Dictionary(Of String, String)

        Dim strVMName As String
        Dim strDomainName As String
        Dim strOSshotdown As String = String.Empty
        Dim strTimeSync As String = String.Empty
        Dim strDataExchange As String = String.Empty
        Dim strHeatbeat As String = String.Empty
        Dim strVolumeSnapshot As String = String.Empty
        Dim strWMIVersion As String = String.Empty

        Dim intProcessCount As Int32
        Dim intTotalCount As Integer
        Dim lngPingStatus As Long
        Dim strHostName As String
        Try

            intADState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            Dim objScope As Management.ManagementScope = Nothing

            strHostName = mstrHostName
            strDomainName = mstrDomainName

            lngPingStatus = 0
            If IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strWMIVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If strWMIVersion.StartsWith("6.0") Or strWMIVersion.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If
                    If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And _
                    strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    objScope.Connect()
                    If objScope.IsConnected Then
                        dictVMStates = GetVMState(strHostName, mstrUserName, mstrPassword, strWMIVersion, "", Nothing)
                        If Not dictVMStates Is Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' The progress maximum is the full dictionary count. An entry
                                ' skipped for matching the host name still counts toward it, and
                                ' progress still advances for it below.
                                intTotalCount = dictVMStates.Count
                            Else
                                ' An empty or missing VM list ends the method before the progress
                                ' bar or database are touched, and no error is recorded.
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else
                SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, lngPingStatus, _
                             "Unable to Bind to computer", _
                             DATA_COLLECTION_MODULE, "GetIntegerationServicesReportForHost", "IntegrationServices", TimeStamp)
                ' An unreachable host is logged with its ping status and returns before any
                ' database work, so no rows are written for it.
                Exit Sub

            End If

            objProcessingDlg.SetMaxProgressBarValue(intTotalCount)
            ' The description names the domain even here, where a single host is being collected.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intProcessCount, intTotalCount)
            If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                blnInsertConnectionOpened = OpenConnection(adoInsertConnection, strDBName)
                blnInsertRecordsetOpened = OpenRecordSet(adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", _
                adoInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                'SQL
                blnInsertConnectionOpened = OpenDBConnectionEx(adoInsertConnection, strDBName)
                blnInsertRecordsetOpened = OpenRecordsetEx(adoInsertConnection, adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
            End If
            If blnInsertConnectionOpened Then
                If blnInsertRecordsetOpened Then
                    ' One Try covers the whole loop, so an exception on any VM ends collection for
                    ' the remaining VMs on this host. The recordset and connection are still
                    ' closed after the Catch.
                    Try
                        ' Messages are pumped only once, before the loop, so a cancel issued while
                        ' this host's VMs are being read may not be seen until the next pump.
                        If GetInputState() Then
                            Application.DoEvents()
                        End If
                        For Each listItem As KeyValuePair(Of String, String) In dictVMStates
                            strVMName = listItem.Key
                            ' After a cancel, the loop still runs to the end of the dictionary but
                            ' writes nothing and stops advancing progress.
                            If Not mblnReportCollectionCanceled Then
                                If Not String.Equals(strVMName, strHostName) Then
                                    adoInsertRecordset.AddNew()
                                    adoInsertRecordset("Domain Name").Value = strDomainName
                                    ReDim strKeyArray(0)
                                    strKeyArray(0) = strVMName
                                    strOSshotdown = ""
                                    strTimeSync = ""
                                    strDataExchange = ""
                                    strHeatbeat = ""
                                    strVolumeSnapshot = ""
                                    If listItem.Value = "Running" Then
                                        Call GetVMIntegerationServices(strHostName, strVMName, mstrUserName, mstrPassword, strOSshotdown, strTimeSync, strDataExchange, strHeatbeat, strVolumeSnapshot)
                                    End If
                                    adoInsertRecordset("Host Name").Value = strHostName
                                    adoInsertRecordset("VM Name").Value = strVMName
                                    adoInsertRecordset("State").Value = listItem.Value
                                    adoInsertRecordset("Operating system shutdown").Value = strOSshotdown
                                    adoInsertRecordset("Time synchronization").Value = strTimeSync
                                    adoInsertRecordset("Data Exchange").Value = strDataExchange
                                    adoInsertRecordset("Heartbeat").Value = strHeatbeat
                                    adoInsertRecordset("Backup (Volume snapshot)").Value = strVolumeSnapshot
                                    adoInsertRecordset("Status Recorded as on").Value = Date.Now()
                                    adoInsertRecordset.Update()
                                End If
                                intProcessCount = intProcessCount + 1
                                objProcessingDlg.SetProgress(intProcessCount, intTotalCount)
                            End If

                        Next

                    Catch ex As Exception
                        SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                              Err.Description, _
                              DATA_COLLECTION_MODULE, "GetIntegerationServicesReportForHost", "IntegrationServices", TimeStamp)
                    End Try

                    If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        CloseRecordset(adoInsertRecordset, True)
                    Else
                        CloseRecordsetEx(adoInsertRecordset)
                    End If
                End If
                If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseConnection(adoInsertConnection)
                Else
                    CloseDBConnectionEx(adoInsertConnection)
                End If

            End If
        Catch ex As Exception
            SetErrorInfo(strDBName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, DATA_COLLECTION_MODULE, "GetIntegerationServicesReportForHost", "IntegrationServices", TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collects one row for the VM in mstrVMName on the host in mstrHostName. It reads the host's
    ''' full state dictionary and then picks that VM out of it. The progress bar has a fixed maximum
    ''' of 1, and all WMI checks finish before any database connection opens.
    ''' </summary>
    Private Sub GetIntegerationServicesReportforVM(ByVal strDBName As String)
        Dim adoInsertConnection As Object = Nothing
        Dim adoInsertRecordset As Object = Nothing
        Dim blnInsertConnectionOpened As Boolean = False
        Dim blnInsertRecordsetOpened As Boolean = False
        Dim strKeyArray() As String = Nothing
        Dim intADState As ApplicationState.ConnectionStatus
        Dim dictVMStates As New Dictionary(Of String, String)

        Dim strVMName As String
        Dim strDomainName As String
        Dim strOSshotdown As String = String.Empty
        Dim strTimeSync As String = String.Empty
        Dim strDataExchange As String = String.Empty
        Dim strHeatbeat As String = String.Empty
        Dim strVolumeSnapshot As String = String.Empty
        Dim strWMIVersion As String = String.Empty
        Dim intProcessCount As Int32
        Dim intTotalCount As Integer
        Dim lngPingStatus As Long
        Dim strHostName As String
        Try
            intADState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            Dim objScope As Management.ManagementScope = Nothing

            strHostName = mstrHostName
            strDomainName = mstrDomainName
            strVMName = mstrVMName

            lngPingStatus = 0
            If IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    strWMIVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If strWMIVersion.StartsWith("6.0") Or strWMIVersion.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If
                    If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And _
                    strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    objScope.Connect()
                    If objScope.IsConnected Then
                        dictVMStates = GetVMState(strHostName, mstrUserName, mstrPassword, strWMIVersion, "", Nothing)
                        If Not dictVMStates Is Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' Only the named VM is written, so the total is 1 whatever the
                                ' number of VMs the host reports.
                                intTotalCount = 1
                            Else
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        ' When the scope does not connect, this routine logs an error and returns.
                        ' The host routine in the same situation carries on with an empty list.
                        SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                              Err.Description, _
                              DATA_COLLECTION_MODULE, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
                        Exit Sub
                    End If
                End If

            Else
                SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, lngPingStatus, _
                             "Unable to Bind to computer", _
                             DATA_COLLECTION_MODULE, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
                Exit Sub
            End If
            objProcessingDlg.SetMaxProgressBarValue(intTotalCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intProcessCount, intTotalCount)
            If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                blnInsertConnectionOpened = OpenConnection(adoInsertConnection, strDBName)
                blnInsertRecordsetOpened = OpenRecordSet(adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2", _
                adoInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                'SQL
                blnInsertConnectionOpened = OpenDBConnectionEx(adoInsertConnection, strDBName)
                blnInsertRecordsetOpened = OpenRecordsetEx(adoInsertConnection, adoInsertRecordset, "select * from " & _
                GetSQLTablesPrefixName("IntegrationServices", TimeStamp) & "tblIntegerationServices where 1=2")
            End If
            If blnInsertConnectionOpened Then
                If blnInsertRecordsetOpened Then
                    Try
                        If GetInputState() Then
                            Application.DoEvents()
                        End If
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))
                        ' No row is written when the VM name equals the host name exactly, or when
                        ' a cancel has already been seen. In that case progress stays at zero.
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            adoInsertRecordset.AddNew()
                            adoInsertRecordset("Domain Name").Value = strDomainName
                            ReDim strKeyArray(0)
                            strKeyArray(0) = strVMName
                            strOSshotdown = ""
                            strTimeSync = ""
                            strDataExchange = ""
                            strHeatbeat = ""
                            strVolumeSnapshot = ""
                            ' The Dictionary indexer throws KeyNotFoundException if the named VM
                            ' is not on this host. The Catch below logs that against the host, and
                            ' no Update is called for the row.
                            If dictVMStates(mstrVMName).ToString = "Running" Then
                                Call GetVMIntegerationServices(strHostName, strVMName, mstrUserName, mstrPassword, strOSshotdown, strTimeSync, strDataExchange, strHeatbeat, strVolumeSnapshot)
                            End If
                            adoInsertRecordset("Host Name").Value = strHostName
                            adoInsertRecordset("VM Name").Value = strVMName
                            adoInsertRecordset("State").Value = dictVMStates(mstrVMName).ToString
                            adoInsertRecordset("Operating system shutdown").Value = strOSshotdown
                            adoInsertRecordset("Time synchronization").Value = strTimeSync
                            adoInsertRecordset("Data Exchange").Value = strDataExchange
                            adoInsertRecordset("Heartbeat").Value = strHeatbeat
                            adoInsertRecordset("Backup (Volume snapshot)").Value = strVolumeSnapshot
                            adoInsertRecordset("Status Recorded as on").Value = Date.Now()
                            adoInsertRecordset.Update()
                            ' Progress reaches 1 of 1 only after a row has been written
                            ' successfully.
                            intProcessCount = intProcessCount + 1
                            objProcessingDlg.SetProgress(intProcessCount, intTotalCount)

                        End If
                    Catch ex As Exception
                        ' A failure here is logged under the host name rather than the VM name.
                        ' The recordset and connection are still closed after the Catch.
                        SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, _
                              Err.Description, _
                              DATA_COLLECTION_MODULE, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
                    End Try

                    If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        CloseRecordset(adoInsertRecordset, True)
                    Else
                        CloseRecordsetEx(adoInsertRecordset)
                    End If
                End If
                If BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseConnection(adoInsertConnection)
                Else
                    CloseDBConnectionEx(adoInsertConnection)
                End If

            End If
        Catch ex As Exception
            ' Catches failures outside the inner Try, such as from the ping, WMI or database-open
            ' calls, and logs them under mstrHostName.
            SetErrorInfo(strDBName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, DATA_COLLECTION_MODULE, "GetIntegerationServicesReportforVM", "IntegrationServices", TimeStamp)
        End Try
    End Sub


End Class
End Namespace
