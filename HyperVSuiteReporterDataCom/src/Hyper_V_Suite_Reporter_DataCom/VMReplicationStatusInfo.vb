' Collects Hyper-V replication status for a whole domain, a single host or chosen VMs, and writes
' one row per VM into the tblReplicationInfo table of the report database. Callers set the
' credential, host, domain and VM properties and then call CollectData, which stores the report
' parameters in shared module fields and creates the progress dialog. PrepareReport relies on that
' dialog: it picks one of three gathering routines from the resource flags and then records a D or
' C collection status. Each routine pings a host, runs the IsHostingComputerSystem check, connects
' to the root\virtualization\v2 WMI namespace and reads VM states, then asks HyperVFunctions for
' replication info and settings for each VM. The cancel flag set by the dialog event is polled
' between hosts and between VMs.
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.clsCommon
Imports HyperVMonitoring
Imports HyperVMonitoring.HyperVFunctions
Imports HyperVMonitoring.ApplicationState
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Windows.Forms

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId attribute gives the COM registration name for this class. The mstr, mbln and other
''' m-prefixed fields used below are not declared in this class; they are inherited or imported, so
''' values written here live outside this class.
''' </summary>
<ProgId("ComputerStatusInfo_NET.VMReplicationStatusInfo")> _
Public Class VMReplicationStatusInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Passed to WriteToLog and SetErrorInfo so that every log and error entry names this
    ''' collector.
    ''' </summary>
    Private Const mModuleName As String = "DataCollection-VMReplicationStatusInfo"
    ''' <summary>
    ''' Declared WithEvents so that objProcessingDlg_onReportCollectionCanceled is wired to the
    ''' dialog. It stays Nothing until CollectData assigns it, and every report routine writes
    ''' progress through it, so those routines need CollectData to have run first.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Read only by the scan option 2 branch, where it narrows the host list to one profile.
    ''' </summary>
    Private mstrScanProfileName As String
    Private m_objConnMgr As Object
    Private miTotalVMs As Integer
    Private _EnumMode As Integer
    ''' <summary>
    ''' Starts as an empty list. The ScheduleVMCollection setter can replace it with Nothing, and
    ''' PrepareReport treats Nothing and an empty list the same way.
    ''' </summary>
    Private arrScheduleVMs As New List(Of String)

    ''' <summary>
    ''' Compared against ADGM_DIRECTORY when a domain scan runs. With ADGM_DIRECTORY, the server
    ''' table is filled from the domain first; any other value reads the existing AD server table.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller's list reference, not a copy, so the caller's later changes to that list
    ''' are seen when PrepareReport iterates it.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            arrScheduleVMs = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            m_objConnMgr = value
        End Set
    End Property

    ''' <summary>Application Path</summary>
    ''' <returns>Returns the Application Path in string</returns>
    ''' <remarks>Sets the Application specific global variable for Application Path</remarks>
    Public Shadows Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal strAppPath As String)
            ' The setter fills both the module copy and the global gstrAppPath. The getter reads
            ' back only mstrAppPath.
            mstrAppPath = strAppPath
            gstrAppPath = strAppPath
        End Set
    End Property

    ''' <summary>Error Log File Name</summary>
    ''' <value>String value containing error log file name</value>
    ''' <remarks>Sets the Error Log file name as a global variable</remarks>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal vNewValue As String)
            mstrErrorLogFile = vNewValue
        End Set
    End Property

    ''' <summary>Host specific property to DataCollection object</summary>
    ''' <value>String value containing Host Name</value>
    ''' <remarks>Sets The Hostname to be collected as global variable</remarks>
    Public WriteOnly Property HostName() As String
        Set(ByVal vNewValue As String)
            ' Read by the host and single-VM routines as the machine to query, and by
            ' PrepareReport as the status key when the resource is a host.
            mstrHostName = vNewValue
        End Set
    End Property

    ''' <summary>Set the ConnectAs password to DataCollection object</summary>
    ''' <value>String value containing ConnectAs password</value>
    ''' <remarks>Sets the ConnectAs User Password for further usage as a global variable</remarks>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal vNewValue As String)
            ' The user name and password are applied to the WMI scope only when both are non-empty
            ' and the host is not the local machine. They are still passed to every
            ' HyperVFunctions call.
            mstrPassword = vNewValue
        End Set
    End Property

    ''' <summary>Set the Domain name to DataCollection object</summary>
    ''' <value>String value containing Domainname</value>
    ''' <remarks>Sets the Domain Name to be collected as a global variable</remarks>
    Public WriteOnly Property DomainName() As String
        Set(ByVal vNewValue As String)
            mstrDomainName = vNewValue
        End Set
    End Property

    ''' <summary>Set the Virtual Machine Name to DataCollection object</summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal strVMName As String)
            ' Read by GetReplicationStatusReportForVM. When a host has a non-empty schedule list,
            ' PrepareReport overwrites this value with each scheduled VM name in turn.
            mstrVMName = strVMName
        End Set
    End Property

    ''' <summary>Set the ConnectAs user names to DataCollection object</summary>
    ''' <value>String value containing ConnectAs Username</value>
    ''' <remarks>Sets the ConnectAs User Name as a global variable</remarks>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal vNewValue As String)
            mstrUserName = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Joins the application path and a file name, adding a backslash only when the path lacks one.
    ''' For example, "C:\App" with "a.ini" gives "C:\App\a.ini", and "C:\App\" with "a.ini" gives
    ''' the same result.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\") & strFileName
    End Function

    ''' <summary>
    ''' Copies the report parameters into the shared fields that PrepareReport and the gathering
    ''' routines read, then builds and shows the progress dialog. Any error is logged through
    ''' WriteToLog and is not raised to the caller.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Int16, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        On Error GoTo Err_Handler

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName

        ' A new dialog wrapper is created on every call, which also rebinds the WithEvents cancel
        ' handler to it.
        objProcessingDlg = New ProgressDialog

        Dim objdialog As HyperVMonitoring.ProgressDialog2
        objdialog = New HyperVMonitoring.ProgressDialog2
        objProcessingDlg.ProgressDialog = objdialog
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 means there is no client window, so the dialog runs in schedule
        ' mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but starts disabled. PrepareReport disables it again before
        ' collection starts.
        objProcessingDlg.CancelButtonEnabled = False
        objProcessingDlg.ShowDialog()
        Exit Sub
Err_Handler:
        WriteToLog(Err.Number, Err.Description, mModuleName, "CollectData")

    End Sub

    ''' <summary>
    ''' Runs the collection chosen by the tab name and the resource flags, closes the dialog and
    ''' records the report status. It uses objProcessingDlg, so CollectData must have run first. An
    ''' error jumps to Err_Handler, is logged, and then leaves through Exit_Handler.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo Err_Handler
        Dim strReportGenTime As String = String.Empty
        objProcessingDlg.EnableCancelButton(False)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' The cursor is reset to Default while collecting. Exit_Handler sets it to WaitCursor on
        ' every exit path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' Only the "Summary" tab, after trimming, collects anything. Any other tab name skips
        ' straight to closing the dialog and writing the status.
        Select Case mstrTabName.Trim
            Case Is = "Summary"
                ' The resource flags are tested in the order domain, host, VM, and the first one
                ' that is true wins. If none is true, nothing is collected.
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetReplicationStatusReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then
                    If Not IsNothing(arrScheduleVMs) Then
                        If arrScheduleVMs.Count >= 1 Then
                            ' Each scheduled name is written into the shared mstrVMName before the
                            ' single-VM routine reads it, so after the loop that field holds the
                            ' last name in the list.
                            For Each vmName As String In arrScheduleVMs
                                mstrVMName = vmName
                                GetReplicationStatusReportForVM(mstrReportDBName)
                            Next
                        Else
                            ' A host whose schedule list is empty or Nothing gets every VM on it
                            ' collected.
                            GetReplicationStatusReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetReplicationStatusReportForHost(mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetReplicationStatusReportForVM(mstrReportDBName)
                End If
        End Select

        ' The dialog is closed before the status is written, whether or not collection was
        ' cancelled.
        objProcessingDlg.CloseDialog()

        ' A cancellation leaves the completion flag as it was, so cancelling produces status C
        ' unless the flag was already true.
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If

        ' D is recorded for a completed collection and C for a cancelled one.
        Dim strReportStatus As String = "D"

        If Not mblnReportCollectionComplete Then
            strReportStatus = "C"
        End If
        ' The generation time is stored as text using a 12-hour clock with an AM/PM designator,
        ' and the month written as an abbreviated name.
        strReportGenTime = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row is keyed by domain, host or VM name, matching whichever resource flag
        ' chose the collection branch above.
        If mVariables.IS_RESOURCE_DOMAIN Then
            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, CategoryType.Replication.ToString, TimeStamp, strReportGenTime)
        ElseIf mVariables.IS_RESOURCE_HOST Then
            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, CategoryType.Replication.ToString, TimeStamp, strReportGenTime)
        ElseIf mVariables.IS_RESOURCE_VM Then
            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, CategoryType.Replication.ToString, TimeStamp, strReportGenTime)
        End If

' Reached both after a normal run and through Resume after an error, so the cursor is always set
' to WaitCursor on the way out.
Exit_Handler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Exit Sub

Err_Handler:
        WriteToLog(Err.Number, Err.Description, mModuleName, "PrepareReport")
        Resume Exit_Handler

    End Sub

    ''' <summary>
    ''' Only sets the flag. The loops check it between hosts or VMs, so a WMI call already in
    ''' progress runs to completion first.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Walks the host list for the domain and writes a row for each VM found on each reachable
    ''' host. It keeps two database connections open at once: adoRS reads the host list
    ''' forward-only, and adoRSForAdd receives the new rows. A failure on one host is recorded and
    ''' the loop moves on. A failure outside the loop is recorded against the domain.
    ''' </summary>
    Private Sub GetReplicationStatusReport(ByVal iScanOption As Short, ByVal strDatabaseName As String)

        Dim blnRecordsetOpen As Boolean
        Dim blnConnectionOpen As Boolean
        Dim blnRecordsetOpenForAdd As Boolean
        Dim blnConnectionOpenForAdd As Boolean
        Dim strSQLQuery As String
        Dim lngRecCount As Integer
        Dim lngProcRecCount As Integer
        Dim adoCNForAdd As Object = Nothing
        Dim adoRSForAdd As Object = Nothing
        Dim adoCN As Object = Nothing
        Dim adoRS As Object = Nothing
        Dim strHostName As String = ""
        Dim objADRow As Object = Nothing
        Dim strDomainName As String
        Dim aResName() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim strRepState As String = String.Empty
        Dim strRepHealth As String = String.Empty
        Dim strReptime As String = String.Empty
        Dim strRSDesc As String = String.Empty
        Dim strSourceDatabase As String
        Dim strReplicationType As String = String.Empty
        Dim strClusterName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strPrimServerName As String = String.Empty
        Dim strReplicaServerName As String = String.Empty
        Dim strHostListTable As String = String.Empty
        Dim objWmiPath As ManagementPath = Nothing
        Dim objWmiScope As ManagementScope = Nothing
        Dim intPingStatus As Long
        Try
            Dim iConMGRConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' The same filter is used for both the record count and the SELECT, so the progress
            ' maximum matches the number of rows the loop visits.
            Dim strFilterExp As String = "[Domain Name] = " & Quotes(mstrDomainName) 'for filter 

            ' The scan option picks the host list table: 0 uses the domain server tables, 1 uses
            ' the domain summary host list, and 2 uses the profile computer list.
            If iScanOption = 0 Then '-- 0 ->Domain 
                ' In directory mode, GetComputersInDomain fills the tblServers table before it is
                ' read. Otherwise the existing tblADServers table is used as it is.
                If Me.EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, CategoryType.Replication.ToString, TimeStamp)
                    strSourceDatabase = strDatabaseName
                    strHostListTable = GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblServers"
                Else
                    strSourceDatabase = strDatabaseName
                    strHostListTable = GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strSourceDatabase = strDatabaseName
                strHostListTable = GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strSourceDatabase = strDatabaseName
                strHostListTable = GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblProfileComputerList"
                ' For a profile scan, the filter also requires the profile name, so only that
                ' profile's computers in the domain are counted and read.
                strFilterExp = strFilterExp & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' The table name and filter are joined into SQL text. Domain and profile names reach
            ' the query only through Quotes.
            strSQLQuery = "SELECT * from " & strHostListTable & " WHERE " & strFilterExp

            lngRecCount = HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, CategoryType.Replication.ToString, strFilterExp)
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)

            ' The MDB backend uses the OpenConnection and OpenRecordSet helpers with explicit
            ' cursor and lock types. Any other backend uses the Ex helpers.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpenForAdd = mGlob.OpenConnection(adoCNForAdd, strDatabaseName)
                ' The WHERE 1=2 condition is always false, so the recordset opens empty but
                ' carries the table's columns, ready for AddNew. It uses an optimistic lock so
                ' that rows can be written.
                blnRecordsetOpenForAdd = mGlob.OpenRecordSet(adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2", _
                                                    adoCNForAdd, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ' The read connection and host list are opened only after both write objects have
                ' opened.
                If blnConnectionOpenForAdd And blnRecordsetOpenForAdd Then
                    blnConnectionOpen = mGlob.OpenConnection(adoCN, strDatabaseName)
                    blnRecordsetOpen = mGlob.OpenRecordSet(adoRS, strSQLQuery, adoCN, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnConnectionOpenForAdd = mGlob.OpenDBConnectionEx(adoCNForAdd, strDatabaseName)
                blnRecordsetOpenForAdd = mGlob.OpenRecordsetEx(adoCNForAdd, adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2")
                If blnConnectionOpenForAdd And blnRecordsetOpenForAdd Then
                    blnConnectionOpen = mGlob.OpenDBConnectionEx(adoCN, strDatabaseName)
                    blnRecordsetOpen = mGlob.OpenRecordsetEx(adoCN, adoRS, strSQLQuery)
                End If
            End If

            ' The nested checks make sure that each recordset and connection is closed only if it
            ' was opened. Inner objects are closed before outer ones: the read recordset, then the
            ' read connection, then the write recordset, then the write connection.
            If blnConnectionOpenForAdd Then
                If blnRecordsetOpenForAdd Then
                    If blnConnectionOpen Then
                        If blnRecordsetOpen Then
                            ' The loop ends at the end of the host list, or before the next host
                            ' once cancellation has been flagged.
                            While (mblnReportCollectionCanceled = False) And Not adoRS.EOF
                                Try
                                    ' Windows messages are pumped only when GetInputState reports
                                    ' pending input. This keeps the dialog and its cancel button
                                    ' responsive without pumping on every host.
                                    If GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' The scope and path are cleared for each host so that nothing
                                    ' from the previous host is reused.
                                    objWmiScope = Nothing
                                    objWmiPath = Nothing
                                    strHostName = adoRS("Host Name").Value()
                                    strDomainName = adoRS("Domain Name").Value()

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                                                        mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))

                                    ' IsHostPinging fills intPingStatus, which becomes the error
                                    ' number in the SetErrorInfo record when the ping fails.
                                    intPingStatus = 0
                                    If HyperVFunctions.IsHostPinging(strHostName, intPingStatus) Then
                                        ' A host that answers the ping but fails this check is
                                        ' passed over without writing a row or an error record.
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            objWmiScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            ' WMI does not accept explicit credentials for a local
                                            ' connection, so the credentials are set only for
                                            ' remote hosts, and only when both the user name and
                                            ' password are present.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objWmiScope.Options.Username = mstrUserName
                                                objWmiScope.Options.Password = mstrPassword
                                            End If
                                            objWmiScope.Connect()

                                            If objWmiScope.IsConnected Then
                                                Dim strWinVerison As String = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                                ' The dictionary is keyed by VM name, and each value
                                                ' is that VM's state text, which is written to the
                                                ' State column.
                                                dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWinVerison, "", Nothing)
                                                If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                                                    For Each strVMKVPair As KeyValuePair(Of String, String) In dictVMStates
                                                        strVMName = strVMKVPair.Key
                                                        ' An entry whose key equals the host name is
                                                        ' skipped. The comparison is ordinal and
                                                        ' case-sensitive.
                                                        If String.Equals(strVMName, strHostName) Then
                                                            Continue For
                                                        End If
                                                        ' The new row is started before the replication
                                                        ' lookups run, so a VM whose lookups fail still gets
                                                        ' a row with empty replication columns.
                                                        adoRSForAdd.AddNew()
                                                        adoRSForAdd("Domain Name") = strDomainName
                                                        Erase aResName
                                                        ReDim Preserve aResName(0)
                                                        aResName(0) = strVMName
                                                        ' All the out-parameter strings are cleared for each
                                                        ' VM, so one VM never inherits the previous VM's
                                                        ' replication values.
                                                        strRepHealth = String.Empty
                                                        strRepState = String.Empty
                                                        strReptime = String.Empty
                                                        strRSDesc = String.Empty
                                                        strReplicationType = String.Empty
                                                        strClusterName = String.Empty
                                                        strPrimServerName = String.Empty
                                                        strReplicaServerName = String.Empty

                                                        ' Lookup failures for one VM are only logged, so the
                                                        ' remaining columns are still written and the loop
                                                        ' continues with the next VM.
                                                        Try
                                                            HyperVFunctions.GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strRepState, strRepHealth, strReplicationType, strReptime)
                                                            HyperVFunctions.GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strPrimServerName, strReplicaServerName)
                                                        Catch ex As Exception
                                                            WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, mModuleName, "GetReplicationStatusReport")
                                                        End Try

                                                        adoRSForAdd("Host Name") = strHostName
                                                        adoRSForAdd("VM Name") = strVMName
                                                        adoRSForAdd("State") = strVMKVPair.Value
                                                        adoRSForAdd("Replication Type") = strReplicationType
                                                        adoRSForAdd("Replication State") = strRepState
                                                        adoRSForAdd("Replication Health") = strRepHealth
                                                        adoRSForAdd("Current Primary Server") = strPrimServerName
                                                        adoRSForAdd("Current Replica Server") = strReplicaServerName
                                                        ' An empty or whitespace time, or one that starts
                                                        ' with "1/1/1601", is stored as an empty string
                                                        ' instead of a synchronization time.
                                                        If String.IsNullOrWhiteSpace(strReptime) Or strReptime.StartsWith("1/1/1601") Then
                                                            adoRSForAdd("Last synchronized at") = ""
                                                        Else
                                                            adoRSForAdd("Last synchronized at") = strReptime
                                                        End If
                                                        ' Each row is stamped with the time it was written,
                                                        ' so rows from the same run can differ by a few
                                                        ' seconds.
                                                        adoRSForAdd("Status Recorded as on") = Date.Now
                                                        adoRSForAdd.Update()
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, intPingStatus, "Unable to Bind to computer", _
                                                     mModuleName, "GetReplicationStatusReport", CategoryType.Replication.ToString, TimeStamp)
                                    End If

                                Catch ex As Exception
                                    ' Any failure while handling this host, including connection
                                    ' errors and row writes, is recorded against the host name.
                                    ' The loop then continues.
                                    SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                     mModuleName, "GetReplicationStatusReport", CategoryType.Replication.ToString, TimeStamp)
                                End Try

                                ' The counter and MoveNext come after the Try, so the loop
                                ' advances even when a host fails. Without that placement, a
                                ' failing host would be retried forever.
                                lngProcRecCount = lngProcRecCount + 1
                                objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)
                                adoRS.MoveNext()
                            End While

                            ' The host list recordset is closed with the helper that matches the
                            ' backend that opened it.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(adoRS, True)
                            Else
                                mGlob.CloseRecordsetEx(adoRS)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(adoCN)
                        Else
                            mGlob.CloseDBConnectionEx(adoCN)
                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(adoRSForAdd, True)
                    Else
                        mGlob.CloseRecordsetEx(adoRSForAdd)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(adoCNForAdd)
                Else
                    mGlob.CloseDBConnectionEx(adoCNForAdd)
                End If
            End If
        Catch ex As Exception
            ' This catch covers failures before or after the host loop, such as opening the
            ' database, and records them against the domain name.
            SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, mModuleName, "GetReplicationStatusReport", CategoryType.Replication.ToString, TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collects replication rows for every VM on the single host in mstrHostName. WMI is queried
    ''' first and the database is opened only once there is at least one VM to write. One connection
    ''' and an empty recordset are used only for adding rows.
    ''' </summary>
    Private Sub GetReplicationStatusReportForHost(ByVal strDatabaseName As String)
        Dim blnRecordsetOpen As Boolean
        Dim blnConnectionOpen As Boolean
        Dim lngRecCount As Integer
        Dim lngProcRecCount As Integer
        Dim blnConnectionOpenForAdd As Boolean
        Dim blnRecordsetOpenForAdd As Boolean
        'tblReplicationInfo
        Dim objADRow As Object = Nothing

        Dim adoCNForAdd As Object = Nothing
        Dim adoRSForAdd As Object = Nothing
        Dim aResName() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim strRepState As String = String.Empty
        Dim strRepHealth As String = String.Empty
        Dim strReptime As String = String.Empty
        Dim strRSDesc As String = String.Empty
        Dim strReplicationType As String = String.Empty
        Dim strClusterName As String = String.Empty
        Dim strVMName As String = String.Empty
        Dim strPrimServerName As String = String.Empty
        Dim strReplicaServerName As String = String.Empty
        Dim objWmiPath As ManagementPath = Nothing
        Dim objWmiScope As ManagementScope = Nothing
        Dim intPingStatus As Long

        Try
            Dim iConMGRConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objWmiScope = Nothing
            objWmiPath = Nothing
            ' Local copies of the shared host and domain fields are used for the whole run.
            Dim hostname As String = mstrHostName
            Dim domainName As String = mstrDomainName

            intPingStatus = 0
            ' An unreachable host is recorded with its ping status and the routine returns without
            ' opening the database.
            If HyperVFunctions.IsHostPinging(hostname, intPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(hostname, mstrUserName, mstrPassword, domainName) Then
                    objWmiScope = New ManagementScope("\\" & hostname & "\root\virtualization\v2")
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not hostname.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objWmiScope.Options.Username = mstrUserName
                        objWmiScope.Options.Password = mstrPassword
                    End If
                    objWmiScope.Connect()

                    If objWmiScope.IsConnected Then
                        Dim strWinVerison As String = HyperVFunctions.GetWindowsVersion(hostname, mstrUserName, mstrPassword)

                        dictVMStates = HyperVFunctions.GetVMState(hostname, mstrUserName, mstrPassword, strWinVerison, "", Nothing)
                        If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                            ' The progress maximum counts every dictionary entry, including any
                            ' entry named after the host, which is skipped when rows are written.
                            lngRecCount = dictVMStates.Count
                        Else
                            ' When no VMs are found, the routine returns before the database is
                            ' opened, so no rows are written.
                            Exit Sub
                        End If
                    End If
                End If
            Else
                SetErrorInfo(strDatabaseName, hostname, mstrTabName, mstrTabName, intPingStatus, "Unable to Bind to computer", _
                                                    mModuleName, "GetReplicationStatusReportForHost", CategoryType.Replication.ToString, TimeStamp)
                Exit Sub
            End If


            ' If the IsHostingComputerSystem check fails or the scope does not connect,
            ' lngRecCount stays 0 and the dictionary stays empty. The recordset is then opened,
            ' but the loop adds nothing.
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpenForAdd = mGlob.OpenConnection(adoCNForAdd, strDatabaseName)
                blnRecordsetOpenForAdd = mGlob.OpenRecordSet(adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2", _
                                                    adoCNForAdd, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpenForAdd = mGlob.OpenDBConnectionEx(adoCNForAdd, strDatabaseName)
                blnRecordsetOpenForAdd = mGlob.OpenRecordsetEx(adoCNForAdd, adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2")
            End If

            If blnConnectionOpenForAdd Then
                If blnRecordsetOpenForAdd Then
                    Try
                        ' Messages are pumped once before the VM loop, not for each VM.
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        For Each vmName As KeyValuePair(Of String, String) In dictVMStates
                            ' Once cancellation is flagged, the remaining entries are still
                            ' iterated but write nothing and do not advance the progress bar.
                            If Not mblnReportCollectionCanceled Then
                                strVMName = vmName.Key
                                ' As in the domain routine, the entry matching the host name is
                                ' skipped by an ordinal, case-sensitive comparison.
                                If String.Equals(strVMName, hostname) = False Then
                                    adoRSForAdd.AddNew()
                                    adoRSForAdd("Domain Name") = domainName
                                    Erase aResName
                                    ReDim Preserve aResName(0)
                                    aResName(0) = strVMName
                                    strRepHealth = String.Empty
                                    strRepState = String.Empty
                                    strReptime = String.Empty
                                    strRSDesc = String.Empty
                                    strReplicationType = String.Empty
                                    strClusterName = String.Empty
                                    strPrimServerName = String.Empty
                                    strReplicaServerName = String.Empty
                                    Try
                                        HyperVFunctions.GetReplicationInfo(hostname, strVMName, mstrUserName, mstrPassword, strRepState, strRepHealth, strReplicationType, strReptime)
                                        HyperVFunctions.GetReplicationSettings(hostname, strVMName, mstrUserName, mstrPassword, strPrimServerName, strReplicaServerName)
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, mModuleName, "GetReplicationStatusReport")
                                    End Try
                                    adoRSForAdd("Host Name") = hostname
                                    adoRSForAdd("VM Name") = strVMName
                                    adoRSForAdd("State") = vmName.Value
                                    adoRSForAdd("Replication Type") = strReplicationType
                                    adoRSForAdd("Replication State") = strRepState
                                    adoRSForAdd("Replication Health") = strRepHealth
                                    adoRSForAdd("Current Primary Server") = strPrimServerName
                                    adoRSForAdd("Current Replica Server") = strReplicaServerName
                                    If String.IsNullOrWhiteSpace(strReptime) Or strReptime.StartsWith("1/1/1601") Then
                                        adoRSForAdd("Last synchronized at") = ""
                                    Else
                                        adoRSForAdd("Last synchronized at") = strReptime
                                    End If
                                    adoRSForAdd("Status Recorded as on") = Date.Now
                                    adoRSForAdd.Update()
                                End If
                                ' The counter advances for skipped host entries too, so the bar
                                ' still reaches its maximum. For example, three entries, one of
                                ' them the host, give two rows and a final progress of 3 of 3.
                                lngProcRecCount = lngProcRecCount + 1
                                objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)
                            End If
                        Next

                    Catch ex As Exception
                        ' This catch wraps the whole VM loop, so a failed row write ends
                        ' processing of the remaining VMs on this host and is recorded against the
                        ' host.
                        SetErrorInfo(strDatabaseName, hostname, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                         mModuleName, "GetReplicationStatusReportForHost", CategoryType.Replication.ToString, TimeStamp)
                    End Try

                    ' The write recordset is closed inside the check that it opened, and the
                    ' connection is closed after it.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(adoRSForAdd, True)
                    Else
                        mGlob.CloseRecordsetEx(adoRSForAdd)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(adoCNForAdd)
                Else
                    mGlob.CloseDBConnectionEx(adoCNForAdd)
                End If
            End If
        Catch ex As Exception
            SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mModuleName, "GetReplicationStatusReportForHost", CategoryType.Replication.ToString, TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collects one replication row for the VM named in mstrVMName on the host in mstrHostName.
    ''' PrepareReport can call it repeatedly with a different mstrVMName each time. It reads the
    ''' host's full VM state list and takes only the state for this VM.
    ''' </summary>
    Private Sub GetReplicationStatusReportForVM(ByVal strDatabaseName As String)
        Dim blnRecordsetOpen As Boolean
        Dim blnConnectionOpen As Boolean
        Dim lngRecCount As Integer
        Dim lngProcRecCount As Integer
        Dim blnConnectionOpenForAdd As Boolean
        Dim blnRecordsetOpenForAdd As Boolean
        'tblReplicationInfo
        Dim objADRow As Object = Nothing

        Dim adoCNForAdd As Object = Nothing
        Dim adoRSForAdd As Object = Nothing
        Dim aResName() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim strRepState As String = String.Empty
        Dim strRepHealth As String = String.Empty
        Dim strReptime As String = String.Empty
        Dim strRSDesc As String = String.Empty
        Dim strReplicationType As String = String.Empty
        Dim strClusterName As String = String.Empty
        Dim strPrimServerName As String = String.Empty
        Dim strReplicaServerName As String = String.Empty
        Dim objWmiPath As ManagementPath = Nothing
        Dim objWmiScope As ManagementScope = Nothing
        Dim intPingStatus As Long

        Try
            Dim iConMGRConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objWmiScope = Nothing
            objWmiPath = Nothing
            Dim hostname As String = mstrHostName
            Dim domainName As String = mstrDomainName
            ' The VM name is copied into vmName, but the code below reads mstrVMName directly.
            Dim vmName As String = mstrVMName

            intPingStatus = 0
            If HyperVFunctions.IsHostPinging(hostname, intPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(hostname, mstrUserName, mstrPassword, domainName) Then
                    objWmiScope = New ManagementScope("\\" & hostname & "\root\virtualization\v2")
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not hostname.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objWmiScope.Options.Username = mstrUserName
                        objWmiScope.Options.Password = mstrPassword
                    End If
                    objWmiScope.Connect()

                    If objWmiScope.IsConnected Then
                        Dim strWinVerison As String = HyperVFunctions.GetWindowsVersion(hostname, mstrUserName, mstrPassword)

                        dictVMStates = HyperVFunctions.GetVMState(hostname, mstrUserName, mstrPassword, strWinVerison, "", Nothing)
                        If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                            ' Exactly one row is expected, so the progress maximum is 1.
                            lngRecCount = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' When the scope does not connect, an error is recorded and the routine
                        ' returns without writing a row.
                        SetErrorInfo(strDatabaseName, hostname, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                                mModuleName, "GetReplicationStatusReportforVM", CategoryType.Replication.ToString, TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                SetErrorInfo(strDatabaseName, hostname, mstrTabName, mstrTabName, intPingStatus, "Unable to Bind to computer", _
                                                    mModuleName, "GetReplicationStatusReportforVM", CategoryType.Replication.ToString, TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)
            ' Unlike the host and domain routines, the description names the VM rather than the
            ' domain.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpenForAdd = mGlob.OpenConnection(adoCNForAdd, strDatabaseName)
                blnRecordsetOpenForAdd = mGlob.OpenRecordSet(adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2", _
                                                    adoCNForAdd, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpenForAdd = mGlob.OpenDBConnectionEx(adoCNForAdd, strDatabaseName)
                blnRecordsetOpenForAdd = mGlob.OpenRecordsetEx(adoCNForAdd, adoRSForAdd, "select * from " & GetSQLTablesPrefixName(CategoryType.Replication.ToString, TimeStamp) & "tblReplicationInfo where 1=2")
            End If

            If blnConnectionOpenForAdd Then
                If blnRecordsetOpenForAdd Then
                    Try
                        If GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", _
                                                            mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))
                        ' A row is written only when the VM name differs from the host name and
                        ' cancellation has not been flagged. Otherwise nothing is added and the
                        ' progress stays at 0.
                        If Not String.Equals(mstrVMName, hostname) And Not mblnReportCollectionCanceled Then
                            adoRSForAdd.AddNew()
                            adoRSForAdd("Domain Name") = domainName
                            Erase aResName
                            ReDim Preserve aResName(0)
                            aResName(0) = mstrVMName
                            strRepHealth = String.Empty
                            strRepState = String.Empty
                            strReptime = String.Empty
                            strRSDesc = String.Empty
                            strReplicationType = String.Empty
                            strClusterName = String.Empty
                            strPrimServerName = String.Empty
                            strReplicaServerName = String.Empty
                            Try
                                HyperVFunctions.GetReplicationInfo(hostname, mstrVMName, mstrUserName, mstrPassword, strRepState, strRepHealth, strReplicationType, strReptime)
                                HyperVFunctions.GetReplicationSettings(hostname, mstrVMName, mstrUserName, mstrPassword, strPrimServerName, strReplicaServerName)
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & mstrVMName, mModuleName, "GetReplicationStatusReport")
                            End Try
                            adoRSForAdd("Host Name") = hostname
                            adoRSForAdd("VM Name") = mstrVMName
                            ' The State column comes from the dictionary entry for this VM. A name
                            ' that is not a key makes the lookup throw, and the Catch below
                            ' records the exception.
                            adoRSForAdd("State") = dictVMStates(mstrVMName).ToString
                            adoRSForAdd("Replication Type") = strReplicationType
                            adoRSForAdd("Replication State") = strRepState
                            adoRSForAdd("Replication Health") = strRepHealth
                            adoRSForAdd("Current Primary Server") = strPrimServerName
                            adoRSForAdd("Current Replica Server") = strReplicaServerName
                            If String.IsNullOrWhiteSpace(strReptime) Or strReptime.StartsWith("1/1/1601") Then
                                adoRSForAdd("Last synchronized at") = ""
                            Else
                                adoRSForAdd("Last synchronized at") = strReptime
                            End If
                            adoRSForAdd("Status Recorded as on") = Date.Now
                            adoRSForAdd.Update()

                            ' Progress is advanced only after the row has been written, so a
                            ' failed write leaves the bar at 0 of 1.
                            lngProcRecCount = lngProcRecCount + 1
                            objProcessingDlg.SetProgress(lngProcRecCount, lngRecCount)
                        End If


                    Catch ex As Exception
                        ' Errors from writing the row are recorded against the host name.
                        SetErrorInfo(strDatabaseName, hostname, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                         mModuleName, "GetReplicationStatusReportforVM", CategoryType.Replication.ToString, TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(adoRSForAdd, True)
                    Else
                        mGlob.CloseRecordsetEx(adoRSForAdd)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(adoCNForAdd)
                Else
                    mGlob.CloseDBConnectionEx(adoCNForAdd)
                End If
            End If
        Catch ex As Exception
            ' Failures outside the database section, such as the ping or WMI connection steps, are
            ' recorded against the shared host name.
            SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mModuleName, "GetReplicationStatusReportforVM", CategoryType.Replication.ToString, TimeStamp)
        End Try
    End Sub

End Class

End Namespace
