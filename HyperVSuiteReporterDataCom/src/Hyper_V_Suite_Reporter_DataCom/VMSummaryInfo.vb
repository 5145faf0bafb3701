Imports DataCollectorBase = Hyper_V_Suite_Common.DataCollectionBase
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId attribute exposes the class to COM clients under the given ProgId. Fields used below
''' but not declared here, such as mstrHostName, mstrTabName, mstrReportID, TimeStamp and the cancel
''' and complete flags, come from DataCollectorBase or the imported modules, and all methods of this
''' class communicate through them.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMSummaryInfo")> _
Public Class VMSummaryInfo
    Inherits DataCollectorBase

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the object. It does no setup, so
    ''' the properties and CollectData must supply all state before PrepareReport runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' This module name is passed to every WriteToLog and SetErrorInfo call in this class, so log
    ''' and error entries from this collector can be told apart from those of other collectors.
    ''' </summary>
    Const MODULE_DATA_COLLECTORNAME As String = "DataCollection-VMSummaryInfo"

    ''' <summary>
    ''' Declared WithEvents so that the onReportCollectionCanceled handler below is wired to the
    ''' dialog. CollectData creates it, and PrepareReport and all six collection routines use it for
    ''' progress and description text. Calling any of them before CollectData therefore finds it set
    ''' to Nothing.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialog

    ''' <summary>
    ''' Profile name taken from CollectData. Among the collection routines, only the profile scan
    ''' (scan type 2) of the two domain routines reads it, adding a [Profile Name] condition to the
    ''' host list query.
    ''' </summary>
    Private mstrScanProfileName As String
    Private mobjConnectionMgr As Object
    Private mintListID As Integer
    ''' <summary>
    ''' VM names supplied through ScheduleVMCollection. In PrepareReport, a non-empty list makes a
    ''' host-resource run collect each named VM in turn, while an empty list or Nothing makes it
    ''' collect every VM the host reports. The field starts as an empty list, so host-wide
    ''' collection is the default.
    ''' </summary>
    Private mVMNamesCol As New List(Of String)

    ''' <summary>
    ''' Used only by the domain full scan (scan type 0). When it equals ADGM_DIRECTORY, the domain
    ''' routines first refresh the server table from the domain with GetComputersInDomain and then
    ''' read tblServers. Any other value makes them read the tblADServers table as it already
    ''' stands.
    ''' </summary>
    Public Property EnumMode As Integer

    ''' <summary>
    ''' Write-only: the object is stored in mobjConnectionMgr and cannot be read back through this
    ''' property.
    ''' </summary>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal objConMgr As Object)
            mobjConnectionMgr = objConMgr
        End Set
    End Property

    ''' <summary>
    ''' The setter writes both the instance field and the shared ApplicationState.gstrAppPath, so
    ''' setting the path on one collector also changes the global value that other code reads. The
    ''' getter returns the instance field, which CurrentPath also uses.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            ApplicationState.gstrAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' These write-only properties put their values straight into shared fields (mstrErrorLogFile,
    ''' mstrHostName, mstrPassword, mstrDomainName, mstrVMName, mstrUserName) that the collection
    ''' routines read. They must therefore be set before CollectData for a run to use them.
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property


    ''' <summary>
    ''' Host targeted by the host and VM routines. The domain routines do not read it; they take
    ''' each host name from the host list table instead, and PrepareReport uses it as the status key
    ''' for host resources.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property

    ''' <summary>
    ''' Used together with ConnectAsUser. The credentials are placed on the WMI scope only when both
    ''' are non-empty and the host is not the local machine. They are also handed to the
    ''' HyperVFunctions helpers for each host checked.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the [Domain Name] condition of the domain routines' host list query, fills the Domain
    ''' Name column in host and VM rows, and is the status key when the resource is a domain.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property

    ''' <summary>
    ''' The VM routines read mstrVMName. PrepareReport overwrites it with each name from the
    ''' schedule list, so after a scheduled host run it holds the last name in that list.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' The field now refers to the caller's list itself rather than a copy, so changes the caller
    ''' makes before PrepareReport runs are seen. Passing Nothing is accepted and leads to host-wide
    ''' collection.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            mVMNamesCol = Value
        End Set
    End Property

    ' Functions returns App.Path If "\" appended to it


    Public Function CurrentPath(ByRef strFileName As String) As String
        ' A backslash is added only when the path does not already end in one. "C:\App" with
        ' "a.log" gives "C:\App\a.log", and "C:\App\" gives the same result. An empty app path
        ' yields "\a.log". strFileName is passed ByRef but is not changed.
        Return mstrAppPath & IIf(Strings.Right(mstrAppPath, 1) = "\", "", "\") & strFileName

    End Function
    ' **********   Sub : CollectData *****************
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")


        ' Any error raised in this method jumps to ErrHandler, which logs it under "CollectData"
        ' and returns without rethrowing, so the caller does not see the failure.
        On Error GoTo ErrHandler

        ' The request parameters are kept in shared fields rather than passed along, because
        ' PrepareReport takes no arguments and reads them from here. mstrTabName chooses the
        ' report, miScanOption chooses the host list, and mstrReportDBName names the database that
        ' receives the rows.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        ' Defaults to an empty string when omitted. Only the profile scan reads it.
        mstrScanProfileName = strScanProfileName

        ' Create an instance of the progress dialog. The progress dialog shows the progress of the data collection
        objProcessingDlg = New ProgressDialog
        ' A second dialog object is attached to the main one, and Me is handed over as
        ' DataCollectorObject, so the dialog holds a reference back to this collector.
        Dim objProgress As New ProgressDialog2

        objProcessingDlg.ProgressDialog = objProgress

        objProcessingDlg.DataCollectorObject = Me
        ' Show the dialog in modal mode again. So that the portion of code after this statement will not execute until this modal dialog is unloaded (hidden actually).
        ' So we are going to unload the same dialog in one of the methods of the class that this modal dialog Represents
        If mClientWndHandle = 0 Then
            objProcessingDlg.IsScheduleMode = True
        Else
            objProcessingDlg.IsScheduleMode = False
        End If

        'To show Cancel Button on Progress Dialog BEFORE the progress dialog is shown

        objProcessingDlg.ShowCancelButton(True)
        ' The Cancel button is made visible but disabled before the dialog opens. PrepareReport
        ' also calls EnableCancelButton(False) at its start.
        objProcessingDlg.CancelButtonEnabled = False

        ' ShowDialog is modal, so CollectData does not return until the dialog is dismissed.
        ' PrepareReport ends its normal path by calling CloseDialog on this same object.
        objProcessingDlg.ShowDialog()

        ' Stops the normal path from falling through into ErrHandler.
        Exit Sub

ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "CollectData")
    End Sub

    ' ****** Function : PrepareReport ******
    Public Sub PrepareReport()
        ' Errors jump to Err_Handler, which logs them and resumes at Exit_Handler. A failure
        ' before CloseDialog therefore skips both closing the dialog and writing the report
        ' status.
        On Error GoTo Err_Handler

        Dim strReportStatus As String

        ' The cancel control is disabled again once collection starts.
        objProcessingDlg.EnableCancelButton(False)

        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        ' The default cursor is shown during collection. Exit_Handler sets the wait cursor on the
        ' way out, on both the normal and the error path.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' The tab name is trimmed before matching, so " Summary " selects the summary branch. A
        ' name that matches neither case collects nothing, but the dialog is still closed and a
        ' status row is still written.
        Select Case mstrTabName.Trim
            Case "Summary"

                ' Only the first true flag among IS_RESOURCE_DOMAIN, IS_RESOURCE_HOST and
                ' IS_RESOURCE_VM is acted on. When none is true, nothing is collected for this
                ' tab.
                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetSummaryInfo(miScanOption, mstrReportDBName)

                ElseIf mVariables.IS_RESOURCE_HOST = True Then

                    ' For a host resource, the schedule list decides the scope. With a list of
                    ' "VM1" and "VM2", mstrVMName is set to VM1 and GetSummaryReportforVM runs,
                    ' then the same happens for VM2, and each call pings the host and opens the
                    ' table anew. With an empty list or Nothing, GetSummaryReportForHost collects
                    ' all VMs in one pass.
                    If Not IsNothing(mVMNamesCol) Then
                        If mVMNamesCol.Count >= 1 Then


                            For Each strVMItem As String In mVMNamesCol
                                mstrVMName = strVMItem
                                GetSummaryReportforVM(mstrReportDBName)
                            Next

                        ElseIf mVMNamesCol.Count < 1 Then

                            GetSummaryReportForHost(mstrReportDBName)

                        End If
                    Else
                        GetSummaryReportForHost(mstrReportDBName)

                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    ' For a VM resource, the single VM is whatever the VMName property last set.
                    GetSummaryReportforVM(mstrReportDBName)

                End If


            ' This branch mirrors the Summary dispatch case by case, but fills tblManagementInfo
            ' through the three management routines.
            Case "Management"

                If mVariables.IS_RESOURCE_DOMAIN = True Then
                    GetManagementReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST = True Then

                    If Not IsNothing(mVMNamesCol) Then
                        If mVMNamesCol.Count >= 1 Then

                            For Each strVMItem As String In mVMNamesCol
                                mstrVMName = strVMItem
                                GetManagementReportforVM(mstrReportDBName)
                            Next

                        ElseIf mVMNamesCol.Count < 1 Then

                            GetManagementReportForHost(mstrReportDBName)

                        End If
                    Else
                        GetManagementReportForHost(mstrReportDBName)

                    End If
                ElseIf mVariables.IS_RESOURCE_VM = True Then
                    GetManagementReportforVM(mstrReportDBName)

                End If
        End Select

        ' The dialog is closed before the status is computed, so the status reflects the cancel
        ' flag as it stood when collection returned.
        objProcessingDlg.CloseDialog()

        ' Here the completion flag is only ever set to true. A run that was not canceled is marked
        ' complete, while a canceled run leaves the shared flag as it was.
        If mblnReportCollectionCanceled = False Then
            mblnReportCollectionComplete = True
        End If

        ' Status code for the run: "D" when the complete flag is true, otherwise "C". For example,
        ' a canceled run whose flag is still false writes "C".
        strReportStatus = "D"
        If Not mblnReportCollectionComplete Then
            strReportStatus = "C"
        End If

        Dim dt As String
        ' The finish time is written as a two-digit day, an abbreviated month name, a four-digit
        ' year, and a 12-hour time with an AM/PM designator. It is passed to
        ' SetReportCollectionStatus alongside TimeStamp.
        dt = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row is keyed by the resource's own name: the domain, the host, or the VM. A
        ' scheduled host run is keyed by mstrHostName even though VM routines did the work. The
        ' literal "Summary" is the table-prefix argument for both tabs, matching the
        ' GetSQLTablesPrefixName calls in the routines.
        If mVariables.IS_RESOURCE_DOMAIN = True Then
            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Summary", TimeStamp, dt)

        ElseIf mVariables.IS_RESOURCE_HOST = True Then
            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Summary", TimeStamp, dt)

        ElseIf mVariables.IS_RESOURCE_VM = True Then
            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportStatus, "Summary", TimeStamp, dt)
        End If

Exit_Handler:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Exit Sub

Err_Handler:
        mGlob.WriteToLog(Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "PrepareReport")
        Resume Exit_Handler
    End Sub

    ''' <summary>
    ''' Raised by the progress dialog. Setting the shared flag is its only effect. Each routine
    ''' checks the flag before the next host, VM or row, so a cancel stops further rows but does not
    ''' interrupt the item already being processed.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Domain-wide summary. It reads the host list chosen by iScanType (0 = full scan, 1 = stored
    ''' domain host list, 2 = profile computer list). For each listed host that pings, passes the
    ''' hosting check and connects, it writes one tblSummaryInfo row per VM that GetVMState reports.
    ''' A failure on one host is recorded through SetErrorInfo and the loop moves on; a failure
    ''' outside the loop is logged through WriteToLog.
    ''' </summary>
    Private Sub GetSummaryInfo(ByVal iScanType As Short, ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim blnHostListConOpen, blnHostListRecOpen As Boolean
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objHostListCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim objHostListRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strSQL As String
        Dim strHostName As String = ""
        Dim strDomainName As String
        Dim strDBName As String
        Dim strHostListTable As String = ""

        Dim strVMName As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim strMemoryUsage As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim dtCreatedTime As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOS As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer
        Dim iNumProcs As UInt16
        Dim shtProcessorLoad As UInt16
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)
        Dim kvpVMState As KeyValuePair(Of String, String)


        Try


            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            ' This variable first holds the WHERE condition for the host list. Inside the loop it
            ' is reused for each row's domain name, after the SQL text and the record count have
            ' already been built from it.
            strDomainName = "[Domain Name] = " & Quotes(mstrDomainName)

            ' The scan type only chooses which host list table to read. All three cases read from
            ' strReportDBName, and every table name here carries the same "Summary"/TimeStamp
            ' prefix as the insert table.
            If iScanType = 0 Then 'Full Scan

                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    '*** Collect the Computers in Domain and store in the Database table tblServers
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strReportDBName, "Summary", TimeStamp)

                    strDBName = strReportDBName
                    strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblServers"
                Else
                    strDBName = strReportDBName
                    strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblADServers"
                End If

            ElseIf iScanType = 1 Then

                strDBName = strReportDBName
                strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblDomainSummaryHostsList"

            ElseIf iScanType = 2 Then

                strDBName = strReportDBName
                strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblProfileComputerList"
                ' Profile scans narrow the filter further: the WHERE text becomes the domain
                ' condition AND the profile condition, each value wrapped by Quotes.
                strDomainName = strDomainName & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)

            End If

            ' The host list query reuses the same filter text that is passed to GetRecordCount
            ' below, so the progress maximum and the loop cover the same rows.
            strSQL = "SELECT * from " & strHostListTable & " WHERE " & strDomainName

            '*** Get the number of records in the table
            lngRecCount = HyperVFunctions.GetRecordCount(strHostListTable, strReportDBName, "Summary", strDomainName)

            ' The progress maximum is the number of host rows, and i rises by one per host row
            ' whatever that host's outcome. A full run therefore ends with i equal to that count,
            ' unless a cancel stops the loop early.
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)


            ' The Jet (MDB) and SQL back ends use different open and close helpers. The same
            ' BackEndDatabase test picks the matching close helper at each step below, so both
            ' sides of every test must stay paired.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                ' The condition 1=2 matches no rows, giving an empty recordset that still carries
                ' the table's columns. It is opened for optimistic locking so that AddNew and
                ' Update can insert rows through it.
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                ' The host list is opened only when the insert side opened. It is read-only and
                ' forward-only, because it is read once, top to bottom.
                If blnInsertConOpen And blnInsertRecOpen Then
                    blnHostListConOpen = OpenConnection(objHostListCon, strReportDBName)
                    blnHostListRecOpen = OpenRecordSet(objHostListRecordset, strSQL, objHostListCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If

            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2")

                If blnInsertConOpen And blnInsertRecOpen Then
                    blnHostListConOpen = OpenDBConnectionEx(objHostListCon, strReportDBName)
                    blnHostListRecOpen = OpenRecordsetEx(objHostListCon, objHostListRecordset, strSQL)
                End If

            End If

            ' These nested checks follow the open order. Each resource is closed only when its own
            ' open succeeded, and closing runs in reverse: host list recordset, host list
            ' connection, insert recordset, insert connection.
            If blnInsertConOpen Then
                If blnInsertRecOpen Then
                    If blnHostListConOpen Then
                        If blnHostListRecOpen Then

                            ' Now loop for all the records in the COMPUTERS table
                            Do While (Not mblnReportCollectionCanceled) And Not objHostListRecordset.EOF

                                ' Per-host Try. Any exception for this host, including a failed
                                ' scope connection, is recorded with SetErrorInfo against the host
                                ' name. The loop then still advances the progress counter and the
                                ' recordset.
                                Try

                                    ' When GetInputState returns non-zero, DoEvents processes
                                    ' pending window messages between hosts, so the dialog keeps
                                    ' repainting during long scans.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        Call System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' The scope is cleared for each host, so a host that fails
                                    ' early does not reuse the previous host's connection.
                                    objScope = Nothing
                                    objManagementPath = Nothing

                                    ' Host list rows must carry Host Name and Domain Name columns.
                                    ' A missing column, or a Null value assigned to these strings,
                                    ' throws and is handled by the per-host Catch.
                                    strHostName = objHostListRecordset("Host Name").Value
                                    strDomainName = objHostListRecordset("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))


                                    Dim lngPingStatus As Long = 0

                                    ' IsHostPinging fills lngPingStatus. When the ping fails, that
                                    ' status is recorded as the error number with the text "Unable
                                    ' to Bind to computer". A pinging host that fails
                                    ' IsHostingComputerSystem, or whose scope does not connect,
                                    ' produces neither a row nor an error entry.
                                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                                        ' If yes 
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                                            strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Versions 6.0 and 6.1 use root\virtualization; any
                                            ' other version string selects root\virtualization\v2.
                                            If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are placed on the scope only when user
                                            ' and password are both non-empty and the host is not
                                            ' this machine (compared case-insensitively with
                                            ' MachineName). WMI rejects explicit credentials on
                                            ' local connections, so the local host connects under
                                            ' the current identity.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If

                                            ' Connect throws when the namespace cannot be reached
                                            ' or access is denied. The per-host Catch records the
                                            ' exception and the loop goes on to the next host.
                                            objScope.Connect()

                                            If objScope.IsConnected Then


                                                ' VM states come from a separate helper call that
                                                ' receives the host, credentials and version string
                                                ' rather than objScope. The dictionary maps each VM
                                                ' name to its state text, and that text is written
                                                ' to the State column.
                                                dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                                                If dictVMStates IsNot Nothing Then
                                                    If dictVMStates.Count > 0 Then
                                                        For Each kvpVMState In dictVMStates

                                                            strVMName = kvpVMState.Key
                                                            ' Entries whose name equals the host name exactly
                                                            ' are skipped. The comparison is ordinal and
                                                            ' case-sensitive, so an entry "HV01" is skipped for
                                                            ' host "HV01" but an entry "hv01" is not.
                                                            If Not String.Equals(strVMName, strHostName) Then
                                                                ' AddNew comes before the data call and Update after
                                                                ' it, so a row is written for each listed VM even
                                                                ' when GetSummaryInformation fails. In that case the
                                                                ' fields hold the reset values.
                                                                objInsertRecordset.AddNew()
                                                                objInsertRecordset("Domain Name") = strDomainName

                                                                ' Each VM's outputs are reset before the call, so a
                                                                ' failed or partial lookup leaves blanks and zeros
                                                                ' rather than the previous VM's values. The name is
                                                                ' passed as a one-element array.
                                                                ReDim strVMNames(0)
                                                                strVMNames(0) = strVMName
                                                                strUpTime = ""
                                                                strHeartbeat = ""
                                                                strMemoryUsage = ""
                                                                strMemoryAvailable = ""
                                                                strGuestOS = ""
                                                                intAvailableMemoryBuffer = 0
                                                                iNumProcs = 0
                                                                shtProcessorLoad = 0
                                                                dtCreatedTime = ""
                                                                strNotes = ""

                                                                ' A failure here is logged under "GetSummaryReport"
                                                                ' together with the VM name and does not stop the
                                                                ' host; the row is still completed below.
                                                                Try
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, dtCreatedTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intAvailableMemoryBuffer, iNumProcs, shtProcessorLoad, strNotes)

                                                                Catch ex As Exception
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetSummaryReport")
                                                                End Try

                                                                objInsertRecordset("Host Name") = strHostName
                                                                objInsertRecordset("VM Name") = strVMName
                                                                objInsertRecordset("State") = kvpVMState.Value

                                                                ' Created Date is blanked only when the raw value is
                                                                ' blank and its converted value compares equal to
                                                                ' the date 1/1/1601; otherwise the converted text is
                                                                ' stored. Because And evaluates both operands,
                                                                ' WMIDateToString runs even when dtCreatedTime holds
                                                                ' a value.
                                                                If String.IsNullOrWhiteSpace(dtCreatedTime) And DateTime.Compare(HyperVFunctions.WMIDateToString(dtCreatedTime), "#1/1/1601#") = 0 Then
                                                                    objInsertRecordset("Created Date") = ""
                                                                Else
                                                                    objInsertRecordset("Created Date") = HyperVFunctions.WMIDateToString(dtCreatedTime)
                                                                End If
                                                                ' Clustered is always written as empty text in this
                                                                ' routine.
                                                                objInsertRecordset("Clustered") = ""
                                                                objInsertRecordset("Notes") = strNotes
                                                                objInsertRecordset("Heartbeat") = strHeartbeat

                                                                ' The processor count is 0 when the lookup failed,
                                                                ' because of the reset above.
                                                                objInsertRecordset("Number of Processors") = iNumProcs
                                                                objInsertRecordset("Guest Operating System") = strGuestOS
                                                                ' The DNS lookup is a separate helper call per VM,
                                                                ' made outside the inner Try. An exception here
                                                                ' skips Update for this VM and is caught by the
                                                                ' per-host Catch, which ends processing of that
                                                                ' host's remaining VMs.
                                                                objInsertRecordset("DNS Name") = HyperVFunctions.GetVirtualSystemDNS(strVMName, strHostName, mstrUserName, mstrPassword)

                                                                ' Each row carries its own write time from the local
                                                                ' clock, so rows of one run can differ by the time
                                                                ' the scan took.
                                                                objInsertRecordset("Status Recorded as on") = DateTime.Now

                                                                objInsertRecordset.Update()

                                                            End If


                                                        Next
                                                    End If

                                                End If

                                            End If
                                        End If ' Hosting check
                                    Else 'Ping Status
                                        ' Error entry for a host that did not answer the ping. The
                                        ' ping status becomes the error number, and the entry is
                                        ' filed under the tab name with the "Summary" prefix.
                                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetSummaryReport", "Summary", TimeStamp)
                                    End If ' Ping Status

                                Catch ex As Exception
                                    HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReport", "Summary", TimeStamp)

                                End Try

                                ' Increment progress counter.
                                i = i + 1
                                ' Progress advances once per host row, after its Try block, so
                                ' hosts that failed or were skipped still count.
                                objProcessingDlg.SetProgress(i, lngRecCount)

                                ' MoveNext must stay outside the per-host Try; otherwise an
                                ' exception would leave the loop on the same row and repeat it.
                                objHostListRecordset.MoveNext()

                            Loop 'objHostListRecordset.EOF

                            '*** If there are no more records, close the Recordset
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                                ' After the loop, whether it reached EOF or was canceled, the host
                                ' list recordset is closed with the helper that matches the back
                                ' end.
                                CloseRecordset(objHostListRecordset, True)

                            Else
                                CloseRecordsetEx(objHostListRecordset)

                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                            CloseConnection(objHostListCon)

                        Else
                            CloseDBConnectionEx(objHostListCon)

                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If
            End If

            ' This runs after all connections are closed, including after a cancel or when nothing
            ' could be opened. The table name is passed without the run prefix used above.
            Call HyperVFunctions.MoveContentToMonitorDB(strReportDBName, "tblSummaryInfo")

        Catch ex As Exception
            ' Only errors outside the per-host block reach here, such as a failure to build the
            ' host list or count its rows. They are logged, and no error entry is written to the
            ' report database.
            WriteToLog(Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReport")
        End Try

    End Sub ' Sub GetSummaryReport ends


    ''' <summary>
    ''' Host-wide summary for mstrHostName: one tblSummaryInfo row per VM that GetVMState returns,
    ''' except an entry named exactly like the host. Unlike the domain routine, an unreachable host
    ''' writes an error entry and returns before any table is opened, and an empty or missing VM
    ''' dictionary returns silently.
    ''' </summary>
    Private Sub GetSummaryReportForHost(ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strHostName As String = ""
        Dim strDomainName As String

        Dim strVMName As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim strMemoryUsage As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim dtCreatedTime As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOS As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer
        Dim iNumProcs As UInt16
        Dim shtProcessorLoad As UInt16
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)
        Dim kvpVMState As KeyValuePair(Of String, String)


        Try


            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            objScope = Nothing
            objManagementPath = Nothing
            ' Host and domain come from the properties rather than a table, so this routine
            ' handles exactly one host per call.
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            Dim lngPingStatus As Long = 0

            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                ' If yes 
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                    strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")

                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    ' When the host is not a hosting system or the scope does not connect, nothing
                    ' is recorded. The method goes on with zero records and the still-empty
                    ' dictVMStates, so no row is written.
                    If objScope.IsConnected Then


                        dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                        If dictVMStates IsNot Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' The progress maximum is the full dictionary count, including any
                                ' entry named like the host; that entry is skipped but still
                                ' counted, so the bar can still reach its end.
                                lngRecCount = dictVMStates.Count
                            Else
                                ' Returns before the table is opened, so nothing is written and no
                                ' error entry is made for a host that reports no VMs.
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else 'Ping Status
                HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetSummaryReportForHost", "Summary", TimeStamp)
                ' Returning here keeps an unreachable host from opening the database at all; the
                ' error entry above is the only record of it.
                Exit Sub
            End If ' Ping Status

            ' lngRecCount is still 0 here when the hosting check failed or the scope did not
            ' connect, so the progress bar is set to a maximum of zero.
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)


            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2")

            End If

            If blnInsertConOpen Then
                If blnInsertRecOpen Then

                    ' One Try wraps the whole VM loop. An exception outside the inner Try ends the
                    ' loop and is recorded once through SetErrorInfo, and the VMs after it are not
                    ' written.
                    Try
                        ' DoEvents runs once before the loop, not once per VM, so the dialog is
                        ' not repainted between VMs of a single host.
                        If ApplicationState.GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If

                        For Each kvpVMState In dictVMStates

                            ' A cancel does not break out of the loop. The remaining entries are
                            ' passed over with no row and no progress step.
                            If Not mblnReportCollectionCanceled Then

                                strVMName = kvpVMState.Key
                                ' The same case-sensitive, exact-name exclusion as in the domain
                                ' routine.
                                If Not String.Equals(strVMName, strHostName) Then
                                    objInsertRecordset.AddNew()
                                    objInsertRecordset("Domain Name") = strDomainName

                                    ReDim strVMNames(0)
                                    strVMNames(0) = strVMName
                                    strUpTime = ""
                                    strHeartbeat = ""
                                    strMemoryUsage = ""
                                    strMemoryAvailable = ""
                                    strGuestOS = ""
                                    intAvailableMemoryBuffer = 0
                                    iNumProcs = 0
                                    shtProcessorLoad = 0
                                    dtCreatedTime = ""
                                    strNotes = ""

                                    Try
                                        HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, dtCreatedTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intAvailableMemoryBuffer, iNumProcs, shtProcessorLoad, strNotes)

                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetSummaryReportForHost")
                                    End Try

                                    ' These column assignments follow the same order and rules as
                                    ' the domain routine, so a row from either path has the same
                                    ' shape in tblSummaryInfo.
                                    objInsertRecordset("Host Name") = strHostName
                                    objInsertRecordset("VM Name") = strVMName
                                    objInsertRecordset("State") = kvpVMState.Value
                                    If String.IsNullOrWhiteSpace(dtCreatedTime) And DateTime.Compare(HyperVFunctions.WMIDateToString(dtCreatedTime), "#1/1/1601#") = 0 Then
                                        objInsertRecordset("Created Date") = ""
                                    Else
                                        objInsertRecordset("Created Date") = HyperVFunctions.WMIDateToString(dtCreatedTime)
                                    End If
                                    objInsertRecordset("Clustered") = ""
                                    objInsertRecordset("Notes") = strNotes
                                    objInsertRecordset("Heartbeat") = strHeartbeat

                                    objInsertRecordset("Number of Processors") = iNumProcs

                                    objInsertRecordset("Guest Operating System") = strGuestOS
                                    objInsertRecordset("DNS Name") = HyperVFunctions.GetVirtualSystemDNS(strVMName, strHostName, mstrUserName, mstrPassword)

                                    objInsertRecordset("Status Recorded as on") = DateTime.Now

                                    objInsertRecordset.Update()

                                End If
                                ' Progress counts every entry handled while not canceled,
                                ' including a skipped host-named one, so the bar reaches the
                                ' dictionary count after a full pass.
                                i = i + 1
                                objProcessingDlg.SetProgress(i, lngRecCount)
                            End If
                        Next


                    Catch ex As Exception
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportForHost", "Summary", TimeStamp)

                    End Try


                    ' The insert recordset is closed even when the loop ended through its Catch,
                    ' because the Try sits inside the open checks.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If
            End If

        Catch ex As Exception
            ' Errors raised before the table opens, such as a failed Connect, land here and are
            ' recorded against the host. Any connections already open stay as they are.
            HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportForHost", "Summary", TimeStamp)
        End Try      'Sub GetSummaryReportForHost ends

    End Sub

    ''' <summary>
    ''' Single-VM summary for mstrVMName on mstrHostName. It still fetches the host's whole state
    ''' dictionary, both to confirm the host reports VMs and to read this VM's state, and then
    ''' writes at most one row. When PrepareReport calls it in a loop, each call repeats the ping,
    ''' the WMI connection and the table open.
    ''' </summary>
    Private Sub GetSummaryReportforVM(ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strHostName As String = ""
        Dim strDomainName As String

        Dim strVMName As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim strMemoryUsage As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim dtCreatedTime As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOS As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer
        Dim iNumProcs As UInt16
        Dim shtProcessorLoad As UInt16
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)


        Try


            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            objScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' strVMName is copied from mstrVMName and used in the name array and the row, while
            ' mstrVMName itself drives the checks and the state lookup; both hold the same value
            ' throughout.
            strVMName = mstrVMName
            Dim lngPingStatus As Long = 0

            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                ' If yes 
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                    strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)


                    If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")

                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    If objScope.IsConnected Then


                        dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                        If dictVMStates IsNot Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' The progress maximum is 1 because at most one row is written. At
                                ' this point the dictionary only has to be non-empty; whether it
                                ' contains this VM is settled at the lookup below.
                                lngRecCount = 1
                            Else
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    Else

                        ' Unlike the host routine, a scope that fails to connect is recorded as an
                        ' error entry before returning.
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportforVM", "Summary", TimeStamp)

                        Exit Sub
                    End If
                End If
            Else 'Ping Status
                HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetSummaryReportforVM", "Summary", TimeStamp)
                Exit Sub
            End If ' Ping Status

            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            ' The description names the VM here, while the later per-item text names the host and
            ' lists the VM under Processing.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)


            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblSummaryInfo where 1=2")

            End If

            If blnInsertConOpen Then
                If blnInsertRecOpen Then

                    Try
                        If ApplicationState.GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If


                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))
                        ' No row is written when the VM name equals the host name or the run was
                        ' canceled; the progress counter then stays at 0.
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            objInsertRecordset.AddNew()
                            objInsertRecordset("Domain Name") = strDomainName

                            ReDim strVMNames(0)
                            strVMNames(0) = strVMName
                            strUpTime = ""
                            strHeartbeat = ""
                            strMemoryUsage = ""
                            strMemoryAvailable = ""
                            strGuestOS = ""
                            intAvailableMemoryBuffer = 0
                            iNumProcs = 0
                            shtProcessorLoad = 0
                            dtCreatedTime = ""
                            strNotes = ""

                            Try
                                HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, dtCreatedTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOS, intAvailableMemoryBuffer, iNumProcs, shtProcessorLoad, strNotes)

                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetSummaryReportForVM")
                            End Try

                            objInsertRecordset("Host Name") = strHostName
                            objInsertRecordset("VM Name") = strVMName
                            ' The state comes from the dictionary indexer. If mstrVMName is not a
                            ' key, KeyNotFoundException is raised, and the Catch below records it
                            ' through SetErrorInfo.
                            objInsertRecordset("State") = dictVMStates(mstrVMName).ToString

                            If String.IsNullOrWhiteSpace(dtCreatedTime) And DateTime.Compare(HyperVFunctions.WMIDateToString(dtCreatedTime), "#1/1/1601#") = 0 Then
                                objInsertRecordset("Created Date") = ""
                            Else
                                objInsertRecordset("Created Date") = HyperVFunctions.WMIDateToString(dtCreatedTime)
                            End If
                            objInsertRecordset("Clustered") = ""
                            objInsertRecordset("Notes") = strNotes
                            objInsertRecordset("Heartbeat") = strHeartbeat

                            objInsertRecordset("Number of Processors") = iNumProcs
                            objInsertRecordset("Guest Operating System") = strGuestOS
                            objInsertRecordset("DNS Name") = HyperVFunctions.GetVirtualSystemDNS(strVMName, strHostName, mstrUserName, mstrPassword)

                            objInsertRecordset("Status Recorded as on") = DateTime.Now

                            objInsertRecordset.Update()

                            ' Progress reaches 1 of 1 only when the row was written.
                            i = i + 1
                            objProcessingDlg.SetProgress(i, lngRecCount)

                        End If

                    Catch ex As Exception
                        ' Any exception between AddNew and Update, including a missing VM key or a
                        ' failed DNS lookup, is recorded here against the host. The recordset and
                        ' connection are still closed below.
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportforVM", "Summary", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If
            End If
        Catch ex As Exception
            HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportforVM", "Summary", TimeStamp)
        End Try     'Sub GetSummaryReportforVM ends

    End Sub

    ''' <summary>
    ''' Domain-wide management report. It uses the same host list selection, ping, hosting check and
    ''' WMI connection as GetSummaryInfo, but each VM row in tblManagementInfo holds automatic start
    ''' and stop settings and file locations. Unlike GetSummaryInfo, it does not call
    ''' MoveContentToMonitorDB afterwards.
    ''' </summary>
    Private Sub GetManagementReport(ByVal iScanType As Short, ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim blnHostListConOpen, blnHostListRecOpen As Boolean
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objHostListCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim objHostListRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strSQL As String
        Dim strHostName As String = ""
        Dim strDomainName As String
        Dim strDBName As String
        Dim strHostListTable As String = ""

        Dim strVMName As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim nAutomaticStartDelay As TimeSpan
        Dim nAutomaticStartAction As String = String.Empty
        Dim nAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileInUse As String = String.Empty
        Dim strSnapshotFileLocation As String = String.Empty
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)
        Dim kvpVMState As KeyValuePair(Of String, String)

        ' True when the v2 namespace is used, which selects GetManagementActions. False for
        ' versions starting with 6.0 or 6.1, which selects GetManagementActionsForV. It is set
        ' alongside the scope, so the namespace and the reader always agree.
        Dim bIsDefaultNamespace As Boolean

        Try

            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            ' As in GetSummaryInfo, this starts as the WHERE condition and is later reused to hold
            ' each host row's domain name.
            strDomainName = "[Domain Name] = " & Quotes(mstrDomainName)

            If iScanType = 0 Then 'Full Scan

                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then

                    ' Collect the Computers in Domain and store in the Database table tblServers
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strReportDBName, "Summary", TimeStamp)

                    strDBName = strReportDBName
                    strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblServers"
                Else
                    strDBName = strReportDBName
                    strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblADServers"
                End If


            ElseIf iScanType = 1 Then


                strDBName = strReportDBName
                strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblDomainSummaryHostsList"


            ElseIf iScanType = 2 Then


                strDBName = strReportDBName
                strHostListTable = GetSQLTablesPrefixName("Summary", TimeStamp) & "tblProfileComputerList"
                ' The profile scan adds the profile condition to the same filter, and that filter
                ' feeds both the count and the query.
                strDomainName = strDomainName & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)

            End If

            strSQL = "SELECT * from " & strHostListTable & " WHERE " & strDomainName

            '*** Get the number of records in the table
            lngRecCount = HyperVFunctions.GetRecordCount(strHostListTable, strReportDBName, "Summary", strDomainName)

            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)




            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                ' The empty 1=2 recordset on tblManagementInfo provides the column layout for
                ' AddNew; the host list below is opened only if this succeeds.
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                If blnInsertConOpen And blnInsertRecOpen Then
                    blnHostListConOpen = OpenConnection(objHostListCon, strReportDBName)
                    blnHostListRecOpen = OpenRecordSet(objHostListRecordset, strSQL, objHostListCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If

            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2")

                If blnInsertConOpen And blnInsertRecOpen Then
                    blnHostListConOpen = OpenDBConnectionEx(objHostListCon, strReportDBName)
                    blnHostListRecOpen = OpenRecordsetEx(objHostListCon, objHostListRecordset, strSQL)
                End If

            End If

            If blnInsertConOpen Then
                If blnInsertRecOpen Then
                    If blnHostListConOpen Then
                        If blnHostListRecOpen Then


                            ' Now loop for all the records in the COMPUTERS table
                            Do While (Not mblnReportCollectionCanceled) And Not objHostListRecordset.EOF


                                Try

                                    If ApplicationState.GetInputState() <> 0 Then
                                        Call System.Windows.Forms.Application.DoEvents()
                                    End If

                                    objScope = Nothing
                                    objManagementPath = Nothing


                                    strHostName = objHostListRecordset("Host Name").Value
                                    strDomainName = objHostListRecordset("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))


                                    Dim lngPingStatus As Long = 0

                                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                                        ' If yes 
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                                            strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' For versions starting with 6.0 or 6.1 the older
                                            ' namespace is used and bIsDefaultNamespace becomes
                                            ' False; every other version string takes the v2
                                            ' namespace with the flag set to True.
                                            If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                                                bIsDefaultNamespace = False

                                            Else
                                                objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                bIsDefaultNamespace = True
                                            End If

                                            ' Same credential rule as the other routines: explicit
                                            ' credentials go on the scope only for remote hosts
                                            ' and only when both user and password are non-empty.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If

                                            objScope.Connect()

                                            If objScope.IsConnected Then


                                                ' The states dictionary supplies both the list of
                                                ' VMs to walk and the State column value for each
                                                ' row.
                                                dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                                                If dictVMStates IsNot Nothing Then
                                                    If dictVMStates.Count > 0 Then
                                                        For Each kvpVMState In dictVMStates

                                                            strVMName = kvpVMState.Key
                                                            ' Host-named entries are skipped with the same
                                                            ' ordinal, case-sensitive comparison used elsewhere.
                                                            If Not String.Equals(strVMName, strHostName) Then
                                                                objInsertRecordset.AddNew()
                                                                objInsertRecordset("Domain Name") = strDomainName

                                                                ReDim strVMNames(0)
                                                                strVMNames(0) = strVMName

                                                                ' These outputs are reset before each VM (the delay
                                                                ' by parsing a string made only of zero digits), so
                                                                ' a failed lookup writes blanks rather than the
                                                                ' previous VM's settings.
                                                                nAutomaticStartAction = ""
                                                                nAutomaticStopAction = ""
                                                                nAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                strSmartPagingFileInUse = ""
                                                                strSnapshotFileLocation = ""
                                                                strNotes = ""

                                                                Try
                                                                    ' The management reader is chosen by the namespace
                                                                    ' flag; both readers receive the same connected
                                                                    ' scope and output variables, and a failure in
                                                                    ' either is logged with the VM name while the row is
                                                                    ' still written.
                                                                    If bIsDefaultNamespace Then
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetManagementActions(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)
                                                                    Else
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetManagementActionsForV(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)

                                                                    End If
                                                                Catch ex As Exception
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetManagementReport")
                                                                End Try

                                                                objInsertRecordset("Host Name") = strHostName
                                                                objInsertRecordset("VM Name") = strVMName
                                                                objInsertRecordset("State") = kvpVMState.Value
                                                                objInsertRecordset("Automatic Start Action") = nAutomaticStartAction
                                                                ' The delay is stored as whole seconds followed by "
                                                                ' Seconds": a 90-second delay gives "90 Seconds".
                                                                ' CLng rounds halves to even, so 2.5 seconds gives
                                                                ' "2 Seconds".
                                                                objInsertRecordset("Automatic Start Delay") = CLng(nAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                                                objInsertRecordset("Automatic Stop Action") = nAutomaticStopAction
                                                                objInsertRecordset("Smart Paging File Location") = strSmartPagingFileInUse
                                                                objInsertRecordset("Snapshot File Location") = strSnapshotFileLocation
                                                                objInsertRecordset("Status Recorded as on") = DateTime.Now
                                                                ' Each VM's row is committed here, one Update per
                                                                ' AddNew; an exception before this point leaves the
                                                                ' per-host Catch to record the failure.
                                                                objInsertRecordset.Update()

                                                            End If
                                                        Next
                                                    End If

                                                End If
                                            End If
                                        End If ' Hosting check
                                    Else 'Ping Status
                                        ' A host that did not answer the ping gets an error entry
                                        ' carrying the ping status, and the loop continues.
                                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetManagementReport", "Summary", TimeStamp)

                                    End If 'Ping Status

                                Catch ex As Exception
                                    HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReport", "Summary", TimeStamp)

                                End Try

                                ' Increment progress counter.
                                i = i + 1
                                ' Progress advances once per host row, whatever that host's
                                ' outcome.
                                objProcessingDlg.SetProgress(i, lngRecCount)

                                ' MoveNext sits outside the per-host Try, so a failing host cannot
                                ' stall the loop on the same row.
                                objHostListRecordset.MoveNext()

                            Loop 'objHostListRecordset.EOF

                            '*** If there are no more records, close the Recordset
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                                CloseRecordset(objHostListRecordset, True)

                            Else
                                CloseRecordsetEx(objHostListRecordset)

                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                            CloseConnection(objHostListCon)

                        Else
                            CloseDBConnectionEx(objHostListCon)

                        End If
                    End If

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If

            End If


        Catch ex As Exception
            ' Only errors outside the per-host block reach here; they are logged and no error
            ' entry is written to the report database.
            WriteToLog(Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReport")
        End Try   ' End Sub GetManagementReport ends

    End Sub

    ''' <summary>
    ''' Host-wide management report for mstrHostName: one tblManagementInfo row per VM that
    ''' GetVMState returns, except an entry named like the host. An unreachable host writes an error
    ''' entry and returns, and an empty or missing dictionary returns before any table is opened.
    ''' </summary>
    Private Sub GetManagementReportForHost(ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strHostName As String = ""
        Dim strDomainName As String

        Dim strVMName As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)
        Dim kvpVMState As KeyValuePair(Of String, String)
        Dim nAutomaticStartDelay As TimeSpan
        Dim nAutomaticStartAction As String = String.Empty
        Dim nAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileInUse As String = String.Empty
        Dim strSnapshotFileLocation As String = String.Empty
        Dim bIsDefaultNamespace As Boolean

        Try


            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            objScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            Dim lngPingStatus As Long = 0

            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                ' If yes 
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                    strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' The namespace and bIsDefaultNamespace are set together here, and the flag
                    ' later picks GetManagementActions for v2 or GetManagementActionsForV
                    ' otherwise.
                    If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        bIsDefaultNamespace = False

                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        bIsDefaultNamespace = True
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    If objScope.IsConnected Then

                        dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                        If dictVMStates IsNot Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' The progress maximum is the full dictionary count; a host-named
                                ' entry is skipped but still counted in progress.
                                lngRecCount = dictVMStates.Count
                            Else
                                ' Returns before the table is opened when the host reports no VMs,
                                ' so no row and no error entry are written.
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else 'Ping Status
                HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetManagementReportForHost", "Summary", TimeStamp)
                ' Returning here keeps an unreachable host from opening the database.
                Exit Sub
            End If ' Ping Status

            ' lngRecCount stays 0 when the hosting check failed or the scope did not connect, and
            ' the table is still opened below with nothing to add.
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2")

            End If

            If blnInsertConOpen Then
                If blnInsertRecOpen Then

                    ' One Try wraps the whole loop, so an exception outside the inner Try ends the
                    ' host's remaining VMs and is recorded once.
                    Try
                        If ApplicationState.GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If


                        For Each kvpVMState In dictVMStates

                            ' A cancel does not leave the loop; the remaining entries are passed
                            ' over without rows or progress steps.
                            If Not mblnReportCollectionCanceled Then

                                strVMName = kvpVMState.Key
                                If Not String.Equals(strVMName, strHostName) Then
                                    objInsertRecordset.AddNew()
                                    objInsertRecordset("Domain Name") = strDomainName

                                    ReDim strVMNames(0)
                                    strVMNames(0) = strVMName

                                    ' These outputs are reset per VM, so a failed management
                                    ' lookup leaves blanks instead of the previous VM's settings.
                                    nAutomaticStartAction = ""
                                    nAutomaticStopAction = ""
                                    nAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                    strSmartPagingFileInUse = ""
                                    strSnapshotFileLocation = ""
                                    strNotes = ""

                                    Try
                                        If bIsDefaultNamespace Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetManagementActions(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetManagementActionsForV(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)
                                        End If

                                    Catch ex As Exception
                                        WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetManagementReportForHost")
                                    End Try

                                    objInsertRecordset("Host Name") = strHostName
                                    objInsertRecordset("VM Name") = strVMName
                                    objInsertRecordset("State") = kvpVMState.Value
                                    objInsertRecordset("Automatic Start Action") = nAutomaticStartAction
                                    ' The delay is converted to seconds text in the same way as in
                                    ' the domain routine, including the round-half-to-even
                                    ' behaviour of CLng.
                                    objInsertRecordset("Automatic Start Delay") = CLng(nAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                    objInsertRecordset("Automatic Stop Action") = nAutomaticStopAction
                                    objInsertRecordset("Smart Paging File Location") = strSmartPagingFileInUse
                                    objInsertRecordset("Snapshot File Location") = strSnapshotFileLocation
                                    objInsertRecordset("Status Recorded as on") = DateTime.Now

                                    objInsertRecordset.Update()

                                End If
                                ' Progress counts each entry handled while not canceled, including
                                ' a skipped host-named one.
                                i = i + 1
                                objProcessingDlg.SetProgress(i, lngRecCount)
                            End If
                        Next


                    Catch ex As Exception
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetSummaryReportForHost", "Summary", TimeStamp)

                    End Try


                    ' The insert recordset and connection are closed even after the loop's Catch,
                    ' because the Try sits inside the open checks.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If
            End If
        Catch ex As Exception
            ' Errors raised before the table opens, such as a failed Connect, are recorded here
            ' against the host.
            HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReportForHost", "Summary", TimeStamp)
        End Try      'Sub GetManagementReportForHost ends

    End Sub

    ''' <summary>
    ''' Single-VM management report for mstrVMName on mstrHostName: it reads the host's state
    ''' dictionary, then writes at most one tblManagementInfo row. Each call repeats the ping, the
    ''' WMI connection and the table open, which matters when PrepareReport calls it once per
    ''' scheduled VM.
    ''' </summary>
    Private Sub GetManagementReportforVM(ByVal strReportDBName As String)

        Dim lngRecCount As Integer
        Dim iConMGRConnectionStatus As ApplicationState.ConnectionStatus
        Dim i As Integer = 0
        Dim objInsertCon As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim blnInsertConOpen, blnInsertRecOpen As Boolean

        Dim strHostName As String = ""
        Dim strDomainName As String

        Dim strVMName As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strOS As String = String.Empty
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim objScope As System.Management.ManagementScope = Nothing
        Dim strVMNames() As String = Nothing
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim colGuid As New Dictionary(Of String, ULong)
        Dim nAutomaticStartDelay As TimeSpan
        Dim nAutomaticStartAction As String = String.Empty
        Dim nAutomaticStopAction As String = String.Empty
        Dim strSmartPagingFileInUse As String = String.Empty
        Dim strSnapshotFileLocation As String = String.Empty
        Dim bIsDefaultNamespace As Boolean

        Try


            iConMGRConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            objScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' strVMName feeds the management reader and the row, while mstrVMName drives the
            ' checks and the state lookup; both hold the same value.
            strVMName = mstrVMName
            Dim lngPingStatus As Long = 0

            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                ' If yes 
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True Then

                    strOS = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strOS.StartsWith("6.0") Or strOS.StartsWith("6.1") Then
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization")
                        ' For 6.0 and 6.1 the flag is False, so GetManagementActionsForV reads the
                        ' settings; otherwise v2 and GetManagementActions are used.
                        bIsDefaultNamespace = False
                    Else
                        objScope = New System.Management.ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        bIsDefaultNamespace = True

                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    objScope.Connect()

                    If objScope.IsConnected Then


                        dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strOS, "", Nothing)

                        If dictVMStates IsNot Nothing Then
                            If dictVMStates.Count > 0 Then
                                ' The progress maximum is 1; a non-empty dictionary is all that is
                                ' required here, and the VM's presence is tested by the indexer
                                ' below.
                                lngRecCount = 1
                            Else
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If
                    Else

                        ' A scope that fails to connect is recorded as an error entry before
                        ' returning, as in the summary VM routine.
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReportforVM", "Summary", TimeStamp)

                        Exit Sub
                    End If
                End If
            Else 'Ping Status
                HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", MODULE_DATA_COLLECTORNAME, "GetManagementReportforVM", "Summary", TimeStamp)
                Exit Sub
            End If ' Ping Status

            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            ' The description names the VM first; the per-item text set below names the host and
            ' lists the VM under Processing.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(i, lngRecCount)


            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then 'Jet database connection

                '-----------------------------------------------
                'Open the physical table
                '-----------------------------------------------

                blnInsertConOpen = OpenConnection(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2", objInsertCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else 'SQL database connection

                blnInsertConOpen = OpenDBConnectionEx(objInsertCon, strReportDBName)
                blnInsertRecOpen = OpenRecordsetEx(objInsertCon, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Summary", TimeStamp) & "tblManagementInfo where 1=2")

            End If

            If blnInsertConOpen Then
                If blnInsertRecOpen Then

                    Try
                        If ApplicationState.GetInputState() <> 0 Then
                            Call System.Windows.Forms.Application.DoEvents()
                        End If


                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' No row is written when the VM name equals the host name or the run was
                        ' canceled, and progress then stays at 0.
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            objInsertRecordset.AddNew()
                            objInsertRecordset("Domain Name") = strDomainName

                            ReDim strVMNames(0)
                            strVMNames(0) = strVMName

                            nAutomaticStartAction = ""
                            nAutomaticStopAction = ""
                            ' The outputs are reset before the lookup, so a failed reader call
                            ' leaves blank settings in the row rather than stale ones.
                            nAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                            strSmartPagingFileInUse = ""
                            strSnapshotFileLocation = ""
                            strNotes = ""

                            Try
                                If bIsDefaultNamespace Then
                                    HyperVCommonUtilities.VMSummaryInformation.GetManagementActions(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)

                                Else
                                    HyperVCommonUtilities.VMSummaryInformation.GetManagementActionsForV(strVMName, objScope, nAutomaticStartAction, nAutomaticStartDelay, nAutomaticStopAction, strSnapshotFileLocation, strSmartPagingFileInUse, strNotes)
                                End If
                            Catch ex As Exception
                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, MODULE_DATA_COLLECTORNAME, "GetManagementReportforVM")
                            End Try

                            objInsertRecordset("Host Name") = strHostName
                            objInsertRecordset("VM Name") = strVMName
                            ' If mstrVMName is not a key in the dictionary, the indexer throws
                            ' KeyNotFoundException, which the Catch below records through
                            ' SetErrorInfo.
                            objInsertRecordset("State") = dictVMStates(mstrVMName).ToString
                            objInsertRecordset("Automatic Start Action") = nAutomaticStartAction
                            ' The delay is written as whole seconds with " Seconds" appended, for
                            ' example "30 Seconds" for a 30-second delay.
                            objInsertRecordset("Automatic Start Delay") = CLng(nAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                            objInsertRecordset("Automatic Stop Action") = nAutomaticStopAction
                            objInsertRecordset("Smart Paging File Location") = strSmartPagingFileInUse
                            objInsertRecordset("Snapshot File Location") = strSnapshotFileLocation
                            objInsertRecordset("Status Recorded as on") = DateTime.Now

                            objInsertRecordset.Update()

                            ' Progress reaches 1 of 1 only when the row was written.
                            i = i + 1
                            objProcessingDlg.SetProgress(i, lngRecCount)


                        End If

                    Catch ex As Exception
                        ' Any exception between AddNew and Update is recorded here against the
                        ' host, and closing still follows.
                        HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReportforVM", "Summary", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(objInsertRecordset, True)

                    Else
                        CloseRecordsetEx(objInsertRecordset)

                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(objInsertCon)

                Else
                    CloseDBConnectionEx(objInsertCon)

                End If
            End If
        Catch ex As Exception
            ' Errors outside the row-writing block, such as a failed Connect, are recorded against
            ' the host name.
            HyperVFunctions.SetErrorInfo(strReportDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_DATA_COLLECTORNAME, "GetManagementReportforVM", "Summary", TimeStamp)
        End Try         'Sub GetManagementReportforVM ends

    End Sub
End Class 'VMSummaryInfo
End Namespace
