' Collects per-VM networking data for a domain, one host or one virtual machine, stores it as rows
' in the Networking report tables, then records the collection status. The caller sets the target
' and credential properties and calls CollectData, which shows a progress dialog that holds this
' object; PrepareReport picks one of six collectors from the tab name and resource type. Each
' collector pings a host, connects WMI to the virtualization namespace for its Windows version,
' lists VMs through GetVMState and appends rows through an empty insert recordset. The collectors
' share the dialog, the inherited fields and the cancel flag, and log failures through
' SetErrorInfo.
Imports Hyper_V_Suite_Common
Imports System.Management
Imports HyperVCommonUtilities
Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId attribute gives COM clients a fixed name for creating this class once the assembly is
''' registered for COM interop. The name is set explicitly, so it does not change if the class or
''' namespace is renamed.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMNetworkingStatusInfo")> _
Public Class VMNetworkingStatusInfo
    Inherits DataCollectionBase

#Region " Declarations "

    '=========================================================================
    ' Descripiton : Declarations
    '-------------------------------------------------------------------------
    '=========================================================================

    Private Const cm As String = "DataCollection-VMNetworkingStatusInfo"

#End Region

#Region " Private Objects "

    '=========================================================================
    ' Descripiton : Private Variables
    '-------------------------------------------------------------------------
    '=========================================================================

    Private WithEvents objProcessingDlg As HyperVMonitoring.ProgressDialog
    ''' <summary>
    ''' Scan profile name saved by CollectData. Only the two domain collectors read it, and only
    ''' when the scan option is 2, where it filters the profile computer list.
    ''' </summary>
    Private strScanProfileName As String
    Private mobjConnectionMGR As Object
    ''' <summary>
    ''' Backing field for EnumMode. When the scan option is 0, the domain collectors compare it with
    ''' ADGroupsEnumMode.ADGM_DIRECTORY to choose between tblServers, which GetComputersInDomain
    ''' fills first, and the existing tblADServers.
    ''' </summary>
    Dim _EnumMode As Integer
    ''' <summary>
    ''' VM names for a scheduled host scan. It starts as an empty list, so a host scan with no names
    ''' set collects every VM on the host. ScheduleVMCollection can replace it with another list or
    ''' with Nothing, and PrepareReport treats Nothing the same as an empty list.
    ''' </summary>
    Dim schedulevms As New List(Of String)
#End Region

    '=========================================================================
    ' Descripiton : Creating Instance For Enumeration Mode
    '-------------------------------------------------------------------------
    '=========================================================================

    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal value As Integer)
            _EnumMode = value
        End Set
    End Property


#Region " Public Properties Write-Only "

    '=========================================================================
    ' Descripiton : Pass the Vm's details 
    '-------------------------------------------------------------------------
    '=========================================================================

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            ' Stores the caller's list reference, not a copy. Changes the caller makes to that
            ' list before PrepareReport runs therefore change which VMs are scanned.
            schedulevms = value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : Object to check the Hyper-V Connection Manager connection 
    '               status
    '-------------------------------------------------------------------------
    ' Parameters  : Nil
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mobjConnectionMGR = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : Path to store the collections objects and Spreadsheet
    '               reports
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal Value As String)

            mstrAppPath = Value
            ' The path is also written to the shared ApplicationState.gstrAppPath, so code reading
            ' that shared value sees the path last assigned here.
            HyperVMonitoring.ApplicationState.gstrAppPath = Value

        End Set
    End Property

    '=========================================================================
    ' Descripiton : Path to store the Error log file
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : For Collecing Information About the particular Host
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            ' The single-host and single-VM collectors, and the host's status record, use this
            ' name. Domain collectors read host names from the host list table instead.
            mstrHostName = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : Password for collecing information from a specific computer which is authorized by the Current User
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            ' These credentials are attached to a WMI connection only when both user name and
            ' password are non-empty and the target is not the local machine. They are also passed
            ' unchanged to helper calls such as GetWindowsVersion, GetVMState and GetVMIPAddress.
            mstrPassword = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : For Collecing Information About the particular Domain
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            ' The domain name filters the host list in domain scans, is written to the Domain Name
            ' column of every row in host and VM scans, and names the status record in domain
            ' scans.
            mstrDomainName = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : For Collecing Information About the particular Virtual Machine
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 13th July 2009
    '=========================================================================

    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            ' Only the VM collectors read this value. In a scheduled host scan, PrepareReport
            ' overwrites it with each listed name in turn, so after that scan it holds the last
            ' name in the list.
            mstrVMName = Value
        End Set
    End Property

    '=========================================================================
    ' Descripiton : UserName for accessing information from selected computer and it is also used for collecing information from a specific computer which is authorized by the Current User
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

#End Region

    '=========================================================================
    ' Descripiton : Returns the path
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' A backslash is added between folder and file only when the path does not already end in
        ' one. For example, C:\Reports with a.xls gives C:\Reports\a.xls, and C:\Reports\ gives
        ' the same result. An empty AppPath yields \a.xls. The parameter is ByRef but the method
        ' does not change it.
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    '=========================================================================
    ' Descripiton : Collecting data and initiates the objects
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================

    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, _
                           ByVal strTabName As String, ByVal strDatabaseName As String, _
                           ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        ' Any error while storing parameters or showing the dialog goes to ErrHandler. The handler
        ' logs it with WriteToLog under this module's name and returns without raising it to the
        ' caller.
        On Error GoTo ErrHandler

        ' These report parameters go into inherited fields rather than being passed along, because
        ' PrepareReport and every collector read them later.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName

        'Assigning Scan Profile Name 
        Me.strScanProfileName = strScanProfileName
        ' A new dialog is created on each call. Because the field is declared WithEvents, the
        ' cancel handler below follows whichever dialog was assigned last.
        objProcessingDlg = New HyperVMonitoring.ProgressDialog

        Dim prog As New HyperVMonitoring.ProgressDialog2 'Object for Processing Cursor Bar
        objProcessingDlg.ProgressDialog = prog
        ' The dialog is given this collector object. PrepareReport dereferences objProcessingDlg,
        ' so it must not run before CollectData has created the dialog here; otherwise its error
        ' handler catches the failure.
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of zero means there is no client window, and the dialog is put in
        ' schedule mode; any non-zero handle gives interactive mode. For example, lngWndHandle = 0
        ' sets IsScheduleMode to True.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is shown but starts disabled. PrepareReport also calls
        ' EnableCancelButton(False) before it begins collecting.
        objProcessingDlg.CancelButtonEnabled = False
        ' PrepareReport closes this dialog with CloseDialog once collection has finished or been
        ' cancelled.
        objProcessingDlg.ShowDialog()

        Exit Sub

ErrHandler:
        WriteToLog(Err.Number, Err.Description, _
                    cm, "CollectData")

    End Sub

    '=========================================================================
    ' Descripiton : Preparing the  report
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 9/10/09
    '=========================================================================
    Public Sub PrepareReport()

        ' Errors jump to ErrHandler, which logs them and resumes at L0, so the method still sets
        ' the cursor and exits normally. Every step after the failing one, including the status
        ' record, is skipped.
        On Error GoTo ErrHandler
        Dim strReportCollectionDateTime As String = String.Empty

        objProcessingDlg.EnableCancelButton(False)

        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        'Collecting report information

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' The trimmed tab name chooses the data set. Summary selects the networking status
        ' collectors and Advanced Features selects the adapter feature collectors. Any other name
        ' collects nothing, but the dialog is still closed and a status is still recorded below.
        Select Case mstrTabName.Trim

            Case Is = "Summary"
                ' The resource flags are tested in the order domain, host, VM, so the first true
                ' flag decides the scope. Only domain scans receive the scan option that picks the
                ' host list table.
                If IS_RESOURCE_DOMAIN Then
                    Call GetNetworkingStatusReport(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' A host scan with scheduled names collects only those VMs. Each name is
                    ' copied into mstrVMName and the single-VM collector runs once per name, and
                    ' each run pings, reconnects and reopens the database. With no names, or a
                    ' Nothing list, every VM on the host is collected.
                    If Not IsNothing(schedulevms) Then
                        If schedulevms.Count >= 1 Then
                            For Each k In schedulevms
                                mstrVMName = k
                                Call GetNetworkingStatusReportforVM(mstrReportDBName)
                            Next
                        Else
                            Call GetNetworkingStatusReportForHost(mstrReportDBName)

                        End If
                    Else
                        Call GetNetworkingStatusReportForHost(mstrReportDBName)

                    End If

                ElseIf IS_RESOURCE_VM Then
                    Call GetNetworkingStatusReportforVM(mstrReportDBName)

                End If

            Case Is = "Advanced Features"
                If IS_RESOURCE_DOMAIN Then
                    Call GetNetworkAdapterAdvancedFeature(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' Same scheduling rule as for Summary: listed VMs are collected one at a time
                    ' through the single-VM collector; otherwise the whole host is collected.
                    If Not IsNothing(schedulevms) Then
                        If schedulevms.Count >= 1 Then
                            For Each k In schedulevms
                                mstrVMName = k
                                Call GetNetworkAdapterAdvancedFeatureforVM(mstrReportDBName)
                            Next
                        Else
                            Call GetNetworkAdapterAdvancedFeatureForHost(mstrReportDBName)
                        End If
                    Else
                        Call GetNetworkAdapterAdvancedFeatureForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    Call GetNetworkAdapterAdvancedFeatureforVM(mstrReportDBName)
                End If

        End Select

        ' The dialog is closed before the status is worked out, whether the collection finished or
        ' was cancelled.
        objProcessingDlg.CloseDialog()

        ' Completion is marked only while the cancel flag is still clear. That flag is raised by
        ' the dialog's cancel event handler below.
        If Not mblnReportCollectionCanceled Then

            mblnReportCollectionComplete = True

        End If

        ' Status code D is recorded when the collection is complete, and C otherwise, for example
        ' after a cancel.
        Dim strReportCollectionStatus As String = "D"

        If Not mblnReportCollectionComplete Then

            strReportCollectionStatus = "C"

        End If

        ' The completion time is formatted as a two-digit day, abbreviated month name and
        ' four-digit year, followed by 12-hour time with an AM or PM designator.
        strReportCollectionDateTime = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status record is keyed by the domain, host or VM name that matches the resource
        ' type. It uses the same flag order as the dispatch above and is filed under the
        ' Networking category with the current TimeStamp.
        If IS_RESOURCE_DOMAIN Then

            HyperVMonitoring.HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, _
                                        mstrTabName, mstrReportDBName, _
                                        strReportCollectionStatus, _
                                        "Networking", _
                                        TimeStamp, strReportCollectionDateTime)

        ElseIf IS_RESOURCE_HOST Then

            HyperVMonitoring.HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, _
                                        mstrTabName, mstrReportDBName, _
                                        strReportCollectionStatus, _
                                        "Networking", _
                                        TimeStamp, strReportCollectionDateTime)

        ElseIf IS_RESOURCE_VM Then
            HyperVMonitoring.HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, _
                                      mstrTabName, mstrReportDBName, _
                                  strReportCollectionStatus, _
                                  "Networking", _
                                  TimeStamp, strReportCollectionDateTime)

        End If


L0:
        ' The normal path and the error path both end here, leaving the wait cursor as the current
        ' cursor when the method exits.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Exit Sub

ErrHandler:
        WriteToLog(Err.Number, Err.Description, _
                     cm, "PrepareReport")
        ' Resume L0 clears the error state and continues at L0, so PrepareReport returns normally
        ' instead of raising the error.
        Resume L0

    End Sub

    '=========================================================================
    ' Descripiton : Cancels report generation
    '-------------------------------------------------------------------------
    ' Parameters  : Nil
    ' Date        : 9/10/09
    '=========================================================================

    Private Sub objprogressdlg_onReportCollectionCanceled() _
                               Handles objProcessingDlg.onReportCollectionCanceled

        ' Only the flag is set here. Collectors test it before each host or VM, so the item in
        ' progress finishes and later items are skipped.
        mblnReportCollectionCanceled = True
    End Sub

#Region " Collect Information About Summary For Domain "

    '=========================================================================
    ' Descripiton : Get information for Summary of Networking status
    '-------------------------------------------------------------------------
    ' Parameters  : Domain Name
    ' Date        : 9/10/09
    '=========================================================================

    Private Sub GetNetworkingStatusReport(ByVal iScanOption As Short, _
                                                           ByVal strDatabaseName As String)

        ' For scan options 0, 1 and 2 this is set to strDatabaseName, so the host list is read
        ' from, and the output rows are written to, the same database.
        Dim strSourceDatabase As String
        Dim oConn As Object = Nothing
        ' rsSysInfo is the insert recordset for output rows, and rsHostList is the read-only list
        ' of hosts. Each has its own connection and open flag, and those flags decide what is
        ' closed at the end.
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostListCondition As String
        Dim strSQL_Query As String
        Dim strHostName As String
        Dim strDomain As String
        Dim strVirtualMachine As String = ""
        Dim strHostListTable As String = ""
        Dim conHostList As Object = Nothing
        Dim rsHostList As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        ' Set for each host from its Windows version. False selects the root\virtualization
        ' namespace and the ForV helpers; True selects root\virtualization\v2 and the v2 helpers.
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope
        Dim path As ManagementPath
        Dim kvp As System.Collections.Generic.KeyValuePair(Of String, String)
        Dim strAdapter As String = String.Empty
        Dim strVirtualSwitch As String = String.Empty
        Dim strIPAddress As String = String.Empty
        Dim strVersionEx As String = String.Empty
        Dim strConnectionStatus As String = String.Empty
        Dim strConnectionType As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        ' Maps each VM name to its state string, as returned by GetVMState. It is replaced for
        ' every host that connects.
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)

        ' Exceptions that escape the per-host handling are recorded against the domain through
        ' SetErrorInfo and end this method. PrepareReport then carries on and records the
        ' collection status.
        Try

            ' Every host list query is limited to hosts of the target domain. Scan option 2 adds a
            ' profile filter further down.
            strHostListCondition = "[Domain Name] = " & Quotes(mstrDomainName)

            ' Scan option 0 reads the domain's servers: in directory enumeration mode,
            ' GetComputersInDomain first fills tblServers; otherwise the existing tblADServers is
            ' read. Option 1 reads tblDomainSummaryHostsList and option 2 reads
            ' tblProfileComputerList. Every table name gets the Networking prefix for the current
            ' TimeStamp.
            If iScanOption = 0 Then

                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then

                    HyperVMonitoring.HyperVFunctions.GetComputersInDomain(mstrDomainName, _
                                                    strDatabaseName, "Networking", TimeStamp)

                    strSourceDatabase = strDatabaseName

                    strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblServers"

                Else

                    strSourceDatabase = strDatabaseName

                    strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblADServers"

                End If

            ElseIf iScanOption = 1 Then

                strSourceDatabase = strDatabaseName

                strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblDomainSummaryHostsList"

            ElseIf iScanOption = 2 Then

                strSourceDatabase = strDatabaseName

                strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblProfileComputerList"

                ' With option 2 the condition becomes [Domain Name] = quoted domain AND [Profile
                ' Name] = quoted profile, with both values passed through Quotes.
                strHostListCondition = strHostListCondition & " AND [Profile Name] = " & Quotes(strScanProfileName)

            End If

            ' The WHERE clause reuses strHostListCondition, so this query and the record count
            ' below select the same host rows.
            strSQL_Query = "SELECT * from " & strHostListTable & " WHERE " _
                                & strHostListCondition

            ' The count sets the progress bar maximum. The loop advances progress once per host
            ' row, so the bar reaches its maximum when the list is exhausted.
            iRecordCount = HyperVMonitoring.HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "Networking", strHostListCondition)
            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)
            ' The back end decides which helper family opens and closes connections and
            ' recordsets. The same test is repeated at every close, so each object is released by
            ' the helper that matches how it was opened.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnInsertConnOpen = OpenConnection(oConn, strSourceDatabase)
                ' The predicate where 1=2 is never true, so the recordset opens with the
                ' tblVMNetworkingStatus columns but no rows. It is used only to append rows with
                ' AddNew and Update.
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' Get Host name 
                If blnInsertConnOpen And blnInsertRsOpen Then
                    ' The host list is opened on a second connection only when the insert side
                    ' opened. If the output table cannot be opened, no host is scanned.
                    blnHostListConnOpen = OpenConnection(conHostList, strSourceDatabase)
                    ' The host list is read forward-only with a read-only lock, which is all the
                    ' loop needs because it only moves forward with MoveNext.
                    blnHostListRsOpen = OpenRecordSet(rsHostList, strSQL_Query, conHostList, _
                                                 mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If


            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strSourceDatabase)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")

                ' Get Host name

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenDBConnectionEx(conHostList, strSourceDatabase)
                    blnHostListRsOpen = OpenRecordsetEx(conHostList, rsHostList, strSQL_Query)
                End If

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then
                    If blnHostListConnOpen = True Then
                        If blnHostListRsOpen = True Then
                            ' The loop ends at the end of the host list, or when the cancel flag
                            ' is found set before a host. A host already in progress is always
                            ' finished.
                            Do While (Not mblnReportCollectionCanceled) And (Not rsHostList.EOF)

                                ' Each host has its own Try, so a failure on one host is logged
                                ' against that host and the loop moves on to the next.
                                Try

                                    ' When input is waiting, DoEvents processes pending window
                                    ' messages. This lets the dialog's cancel button raise its
                                    ' event while the loop runs.
                                    If HyperVMonitoring.ApplicationState.GetInputState() Then

                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' Clearing scope for each host means a host that fails before
                                    ' a new scope is created cannot reuse the previous host's
                                    ' connection.
                                    scope = Nothing
                                    path = Nothing
                                    strHostName = rsHostList("Host Name").Value
                                    strDomain = rsHostList("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                                    ' Reset before each ping, so the status logged for an
                                    ' unreachable host comes from this host's ping and not the
                                    ' previous one.
                                    lngPingStatus = 0

                                    ' An unreachable host is logged with the ping status as the
                                    ' error number and the text Unable to Bind to computer. A
                                    ' reachable host that IsHostingComputerSystem rejects is
                                    ' skipped with no log entry and no row.
                                    If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                                        If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then

                                            strVersionEx = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' Version strings starting with 6.0 or 6.1 use the
                                            ' root\virtualization namespace. Any other version,
                                            ' for example one starting with 6.2 or 10.0, uses
                                            ' root\virtualization\v2. The flag then chooses which
                                            ' VMSummaryInformation helpers read the switch data.
                                            If strVersionEx.StartsWith("6.0") Or strVersionEx.StartsWith("6.1") Then
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                isv2ManagementAPI = False
                                            Else
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                isv2ManagementAPI = True
                                            End If

                                            ' Credentials are attached only when both are
                                            ' non-empty and the host is not this machine, compared
                                            ' case-insensitively with Environment.MachineName,
                                            ' because WMI rejects explicit credentials on local
                                            ' connections. Otherwise the connection uses the
                                            ' current user's identity.
                                            If Not String.IsNullOrEmpty(mstrUserName) _
                                                And Not String.IsNullOrEmpty(mstrPassword) _
                                                And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                                scope.Options.Username = mstrUserName
                                                scope.Options.Password = mstrPassword

                                            End If

                                            ' Connect throws when it fails, and the per-host Catch
                                            ' logs that failure. IsConnected is still checked
                                            ' before any VM is read.
                                            scope.Connect()

                                            If scope.IsConnected Then

                                                ' The VM list comes from GetVMState, which takes the
                                                ' version string and credentials. The scope opened
                                                ' here is used only by the VMSummaryInformation
                                                ' calls.
                                                virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersionEx, "", Nothing)

                                                If Not virtualMachines Is Nothing Then
                                                    If virtualMachines.Count > 0 Then
                                                        For Each kvp In virtualMachines
                                                            strVirtualMachine = kvp.Key
                                                            ' An entry whose name equals the host name, compared
                                                            ' case-sensitively, gets no row. Every other VM gets
                                                            ' exactly one row, whether it is running or not.
                                                            If Not String.Equals(strVirtualMachine, strHostName) Then
                                                                rsSysInfo.AddNew()
                                                                rsSysInfo("Domain Name") = strDomain
                                                                ' The output values are cleared for each VM. A VM
                                                                ' that is not running, or whose lookup fails early,
                                                                ' is therefore written with empty strings instead of
                                                                ' the previous VM's data.
                                                                strAdapter = ""
                                                                strVirtualSwitch = ""
                                                                strIPAddress = ""
                                                                strConnectionStatus = ""
                                                                strConnectionType = ""
                                                                ' Only VMs whose state is exactly Running are
                                                                ' queried for adapter, switch and IP address. Other
                                                                ' VMs keep the empty values and still have their
                                                                ' state stored.
                                                                If kvp.Value = "Running" Then
                                                                    Try

                                                                        ' The v2 helper GetVirtualSwitch also returns a
                                                                        ' connection type, but GetVirtualSwitchForV does
                                                                        ' not, so on older hosts strConnectionType stays
                                                                        ' empty. Both paths take the IP address from
                                                                        ' GetVMIPAddress, using the host name and
                                                                        ' credentials.
                                                                        If isv2ManagementAPI Then
                                                                            Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                                                            Call VMSummaryInformation.GetVirtualSwitch(strVirtualMachine, scope, strVirtualSwitch, strConnectionType, strConnectionStatus)
                                                                            strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                                                        Else
                                                                            Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                                                            Call VMSummaryInformation.GetVirtualSwitchForV(strVirtualMachine, scope, strVirtualSwitch, strConnectionStatus)
                                                                            strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                                                        End If

                                                                    Catch ex As Exception
                                                                        ' A failure while reading a running VM is logged
                                                                        ' against the VM name. The row is still written
                                                                        ' below, with whatever values were filled before the
                                                                        ' failure.
                                                                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strVirtualMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                                            cm, "GetNetworkingStatusReport", "Networking", TimeStamp)

                                                                    End Try
                                                                End If


                                                                rsSysInfo("Host Name") = strHostName
                                                                rsSysInfo("VM Name") = strVirtualMachine
                                                                rsSysInfo("State") = kvp.Value
                                                                rsSysInfo("Adapter") = strAdapter
                                                                rsSysInfo("Connection") = strVirtualSwitch
                                                                ' Connection Type is written only when a switch name
                                                                ' was found. For a VM with no switch, the column
                                                                ' keeps the new row's default.
                                                                If Not String.IsNullOrWhiteSpace(strVirtualSwitch) Then
                                                                    rsSysInfo("Connection Type") = strConnectionType
                                                                End If
                                                                rsSysInfo("IP Addresses") = strIPAddress
                                                                rsSysInfo("Status") = strConnectionStatus
                                                                ' Each row is stamped with the local time at which
                                                                ' it is written, so rows from one scan carry
                                                                ' slightly different times.
                                                                rsSysInfo("Status Recorded as on") = System.DateTime.Now
                                                                rsSysInfo.Update()
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                   mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                                                   cm, "GetNetworkingStatusReport", "Networking", TimeStamp)

                                    End If

                                Catch ex As Exception
                                    ' The number and description come from Err, which Visual Basic
                                    ' fills when this Catch runs. The host is recorded as the
                                    ' failing item and the loop continues.
                                    HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                cm, "GetNetworkingStatusReport", "Networking", TimeStamp)

                                End Try

                                ' Progress advances for every host row, whether that host
                                ' succeeded, failed or was skipped.
                                i = i + 1

                                objProcessingDlg.SetProgress(i, iRecordCount)
                                rsHostList.MoveNext()
                            Loop

                            ' Recordsets are closed before their connections: host list recordset,
                            ' host list connection, insert recordset, then insert connection. The
                            ' host list connection is closed whenever it opened, even if its
                            ' recordset did not.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                                CloseRecordset(rsHostList, True)
                            Else

                                CloseRecordsetEx(rsHostList)
                            End If
                        End If

                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                            CloseConnection(conHostList)
                        Else

                            CloseDBConnectionEx(conHostList)
                        End If

                    End If

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If
            End If

        Catch ex As Exception
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetNetworkingStatusReport", "Networking", TimeStamp)
        End Try

    End Sub

#End Region

#Region " Collect Information About Summary For Windows Hosts "

    '=========================================================================
    ' Descripiton : Get information for Summary of Networking status
    '-------------------------------------------------------------------------
    ' Parameters  : Host Name
    ' Date        : 9/10/09
    '=========================================================================

    Private Sub GetNetworkingStatusReportForHost(ByVal strDatabaseName As String)

        Dim oConn As Object = Nothing
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostName As String
        Dim strDomain As String
        Dim strVirtualMachine As String
        Dim strVersion As String
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope = Nothing
        Dim kvp As System.Collections.Generic.KeyValuePair(Of String, String)
        Dim strAdapter As String = String.Empty
        Dim strVirtualSwitch As String = String.Empty
        Dim strIPAddress As String = String.Empty
        Dim strConnectionStatus As String = String.Empty
        Dim strConnectionType As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            ' The single target host and its domain come from the HostName and DomainName
            ' properties, and that domain is written into every row.
            strHostName = mstrHostName
            strDomain = mstrDomainName
            lngPingStatus = 0

            ' An unreachable host is logged with its ping status, and the method leaves before
            ' opening the database.
            If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                ' If IsHostingComputerSystem rejects the host, or the scope does not report
                ' connected, no VM list is read. virtualMachines then stays the empty dictionary
                ' created above and iRecordCount stays zero, so the table is opened and closed
                ' with no row written.
                If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then

                    strVersion = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    ' Same version rule as the domain scan: the 6.0 and 6.1 prefixes use
                    ' root\virtualization and the older helpers, and all other versions use the v2
                    ' namespace.
                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        isv2ManagementAPI = False
                    Else
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        isv2ManagementAPI = True
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) _
                        And Not String.IsNullOrEmpty(mstrPassword) _
                        And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword

                    End If

                    scope.Connect()

                    If scope.IsConnected Then

                        virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersion, "", Nothing)

                        ' The progress maximum is the number of VMs. A host with no VMs, or a
                        ' Nothing list, ends the method silently, with no error logged and no
                        ' database access.
                        If Not virtualMachines Is Nothing AndAlso virtualMachines.Count > 0 Then

                            iRecordCount = virtualMachines.Count
                        Else

                            Exit Sub
                        End If
                    End If
                End If
            Else
                HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                           mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                           cm, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                ' As in the domain scan, where 1=2 opens an empty tblVMNetworkingStatus recordset
                ' that is used only for appending rows.
                blnInsertConnOpen = OpenConnection(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then

                    ' One Try covers the whole VM loop. An error outside the per-VM lookup, for
                    ' example from AddNew or Update, is logged against the host and ends the loop,
                    ' and the recordset and connection are still closed afterwards.
                    Try

                        If HyperVMonitoring.ApplicationState.GetInputState() Then

                            System.Windows.Forms.Application.DoEvents()
                        End If

                        For Each kvp In virtualMachines

                            ' Cancel is checked once per VM. Once the flag is set, the remaining
                            ' VMs get no rows, but the counter still advances. For example, if the
                            ' flag is found set before the fourth of five VMs, three rows are
                            ' written and progress still reaches 5.
                            If Not mblnReportCollectionCanceled Then

                                strVirtualMachine = kvp.Key
                                ' No row is written for an entry named like the host, compared
                                ' case-sensitively. Every other VM gets one row with its state,
                                ' and only Running VMs are queried for adapter, switch and IP
                                ' values.
                                If Not String.Equals(strVirtualMachine, strHostName) Then
                                    rsSysInfo.AddNew()
                                    rsSysInfo("Domain Name") = strDomain
                                    strAdapter = ""
                                    strVirtualSwitch = ""
                                    strConnectionType = ""
                                    strIPAddress = ""
                                    strConnectionStatus = ""
                                    If kvp.Value = "Running" Then
                                        Try

                                            If isv2ManagementAPI Then
                                                Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                                Call VMSummaryInformation.GetVirtualSwitch(strVirtualMachine, scope, strVirtualSwitch, strConnectionType, strConnectionStatus)
                                                strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                            Else
                                                Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                                Call VMSummaryInformation.GetVirtualSwitchForV(strVirtualMachine, scope, strVirtualSwitch, strConnectionStatus)
                                                strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                            End If

                                        Catch ex As Exception
                                            ' A failed lookup is logged against the VM, and the
                                            ' row below is still written with the values gathered
                                            ' so far.
                                            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strVirtualMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                cm, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)


                                        End Try
                                    End If

                                    rsSysInfo("Host Name") = strHostName
                                    rsSysInfo("VM Name") = strVirtualMachine
                                    rsSysInfo("State") = kvp.Value
                                    rsSysInfo("Adapter") = strAdapter
                                    rsSysInfo("Connection") = strVirtualSwitch
                                    ' Connection Type is set only when a switch name exists. On
                                    ' hosts using the older namespace it is always empty, because
                                    ' GetVirtualSwitchForV never fills it.
                                    If Not String.IsNullOrWhiteSpace(strVirtualSwitch) Then
                                        rsSysInfo("Connection Type") = strConnectionType
                                    End If
                                    rsSysInfo("IP Addresses") = strIPAddress
                                    rsSysInfo("Status") = strConnectionStatus
                                    rsSysInfo("Status Recorded as on") = System.DateTime.Now
                                    rsSysInfo.Update()
                                End If

                            End If

                            ' Progress advances for each dictionary entry, including the
                            ' host-named entry and the entries skipped after a cancel.
                            i = i + 1

                            objProcessingDlg.SetProgress(i, iRecordCount)

                        Next
                    Catch ex As Exception
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                                        mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                        cm, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
                    End Try

                    ' The insert recordset is closed first, then its connection, each with the
                    ' helper that matches the back end, and only for objects that opened.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If

            End If

        Catch ex As Exception
            ' Errors before the VM loop, such as from the ping, the version lookup or Connect, are
            ' logged against the host name and end the method.
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)
        End Try

    End Sub

#End Region

#Region " Collect Information About Summary For Virtual Machine "

    '=========================================================================
    ' Descripiton : Get Summary Information for Virtual Machine
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 13th July, 2009
    '=========================================================================

    Private Sub GetNetworkingStatusReportforVM(ByVal strDatabaseName As String)

        Dim oConn As Object = Nothing
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostName As String
        Dim strDomain As String
        Dim strVirtualMachine As String
        Dim strVersion As String
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope = Nothing
        Dim strAdapter As String = String.Empty
        Dim strVirtualSwitch As String = String.Empty
        Dim strIPAddress As String = String.Empty
        Dim strConnectionStatus As String = String.Empty
        Dim strConnectionType As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)


        Try
            ' The target VM comes from mstrVMName, which is set by the VMName property or by
            ' PrepareReport's scheduled loop. Its host and domain come from the host and domain
            ' properties.
            strHostName = mstrHostName
            strDomain = mstrDomainName
            strVirtualMachine = mstrVMName
            lngPingStatus = 0


            If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then

                    strVersion = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        isv2ManagementAPI = False
                    Else
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        isv2ManagementAPI = True
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) _
                        And Not String.IsNullOrEmpty(mstrPassword) _
                        And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword

                    End If

                    scope.Connect()

                    If scope.IsConnected Then

                        virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersion, "", Nothing)

                        ' The host's VM list is used to check that it is non-empty and to look up
                        ' the target's state. The progress maximum is 1 because at most one row is
                        ' written. A host with no VMs ends the method without logging.
                        If Not virtualMachines Is Nothing AndAlso virtualMachines.Count > 0 Then

                            iRecordCount = 1
                        Else

                            Exit Sub
                        End If
                    Else
                        ' Unlike the host collector, a scope that does not report connected is
                        ' logged against the host, with the current Err values, before leaving.
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                  mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                  cm, "GetSummaryReportforVM", "Networking", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                       mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                                       cm, "GetSummaryReportforVM", "Networking", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnInsertConnOpen = OpenConnection(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblVMNetworkingStatus where 1=2")

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then

                    Try

                        If HyperVMonitoring.ApplicationState.GetInputState() Then

                            System.Windows.Forms.Application.DoEvents()
                        End If

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))

                        ' No row is written when the VM name equals the host name, compared
                        ' case-sensitively, or when collection was cancelled. Progress then stays
                        ' at 0 of 1.
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            rsSysInfo.AddNew()
                            rsSysInfo("Domain Name") = strDomain
                            strAdapter = ""
                            strVirtualSwitch = ""
                            strConnectionType = ""
                            strIPAddress = ""
                            strConnectionStatus = ""
                            ' Item throws KeyNotFoundException when the host has no VM of that
                            ' name. The outer Catch below then logs it against the host, after
                            ' AddNew has run, and Update is not reached.
                            If virtualMachines.Item(mstrVMName).ToString = "Running" Then
                                Try

                                    If isv2ManagementAPI Then
                                        ' The same helpers as in the host scan fill the adapter,
                                        ' switch and IP values, keyed by the VM name taken from
                                        ' mstrVMName.
                                        Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                        Call VMSummaryInformation.GetVirtualSwitch(strVirtualMachine, scope, strVirtualSwitch, strConnectionType, strConnectionStatus)
                                        strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                    Else
                                        Call VMSummaryInformation.GetAdapterInformation(strVirtualMachine, scope, strAdapter)
                                        Call VMSummaryInformation.GetVirtualSwitchForV(strVirtualMachine, scope, strVirtualSwitch, strConnectionStatus)
                                        strIPAddress = HyperVMonitoring.HyperVFunctions.GetVMIPAddress(strVirtualMachine, strHostName, mstrUserName, mstrPassword)
                                    End If

                                Catch ex As Exception
                                    ' A lookup failure is logged against the VM, and the row is
                                    ' still written with the values filled so far.
                                    HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strVirtualMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                        cm, "GetNetworkingStatusReportForHost", "Networking", TimeStamp)


                                End Try
                            End If

                            rsSysInfo("Host Name") = strHostName
                            rsSysInfo("VM Name") = strVirtualMachine
                            ' The state is read from the dictionary again for the row, so the
                            ' stored state matches the value tested above.
                            rsSysInfo("State") = virtualMachines.Item(mstrVMName).ToString
                            rsSysInfo("Adapter") = strAdapter
                            rsSysInfo("Connection") = strVirtualSwitch
                            If Not String.IsNullOrWhiteSpace(strVirtualSwitch) Then
                                rsSysInfo("Connection Type") = strConnectionType
                            End If
                            rsSysInfo("IP Addresses") = strIPAddress
                            rsSysInfo("Status") = strConnectionStatus
                            rsSysInfo("Status Recorded as on") = System.DateTime.Now
                            rsSysInfo.Update()
                            ' Progress reaches 1 of 1 only when the row has been written.
                            i = i + 1
                            objProcessingDlg.SetProgress(i, iRecordCount)
                        End If

                    Catch ex As Exception
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                                     mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                     cm, "GetSummaryReportforVM", "Networking", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If
            End If
        Catch ex As Exception
            ' Errors outside the row handling, such as from the ping, the version lookup or
            ' Connect, are logged against the host name and end the method.
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetSummaryReportforVM", "Networking", TimeStamp)
        End Try
    End Sub

#End Region

#Region " Networking - Advanced "

    '=========================================================================
    ' Descripiton : Get information for Networking - Advanced of the specified Domain
    '-------------------------------------------------------------------------
    ' Parameters  : Domain Name
    ' Date        : 9/10/09
    '=========================================================================

    Private Sub GetNetworkAdapterAdvancedFeature(ByVal iScanOption As Short, _
                                      ByVal strDatabaseName As String)

        Dim strSourceDatabase As String
        Dim oConn As Object = Nothing
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostListCondition As String
        Dim strSQL_Query As String
        Dim strHostName As String
        Dim strDomain As String
        Dim strVirtualMachine As String = ""
        Dim strHostListTable As String = ""
        Dim conHostList As Object = Nothing
        Dim rsHostList As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope
        Dim path As ManagementPath
        Dim kvp As System.Collections.Generic.KeyValuePair(Of String, String)
        ' These five strings receive one VM's adapter feature settings and are written to the
        ' matching tblAdvancedFeatures columns.
        Dim strMACAddressSpoofing As String = String.Empty
        Dim strDHCPGuard As String = String.Empty
        Dim strRouterGuard As String = String.Empty
        Dim strMirroringMode As String = String.Empty
        Dim strNICTeaming As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim strVersionEx As String = String.Empty
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            ' Host list selection follows the same scan-option rules as the Summary domain scan,
            ' with the same Networking table prefix and TimeStamp.
            strHostListCondition = "[Domain Name] = " & Quotes(mstrDomainName)

            If iScanOption = 0 Then

                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then

                    HyperVMonitoring.HyperVFunctions.GetComputersInDomain(mstrDomainName, _
                                                    strDatabaseName, "Networking", TimeStamp)

                    strSourceDatabase = strDatabaseName

                    strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblServers"

                Else

                    strSourceDatabase = strDatabaseName

                    strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblADServers"

                End If

            ElseIf iScanOption = 1 Then

                strSourceDatabase = strDatabaseName

                strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblDomainSummaryHostsList"

            ElseIf iScanOption = 2 Then

                strSourceDatabase = strDatabaseName

                strHostListTable = GetSQLTablesPrefixName("Networking", TimeStamp) & "tblProfileComputerList"

                ' Scan option 2 narrows the list to hosts of the saved profile, using the name
                ' stored by CollectData.
                strHostListCondition = strHostListCondition & " AND [Profile Name] = " & Quotes(strScanProfileName)

            End If

            strSQL_Query = "SELECT * from " & strHostListTable & " WHERE " _
                                & strHostListCondition

            ' The count uses the same table and condition as the query, so the progress maximum
            ' equals the number of host rows visited.
            iRecordCount = HyperVMonitoring.HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "Networking", strHostListCondition)
            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnInsertConnOpen = OpenConnection(oConn, strSourceDatabase)
                ' The predicate where 1=2 opens an empty tblAdvancedFeatures recordset, which is
                ' used only to append rows.
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' Get Host name 
                If blnInsertConnOpen And blnInsertRsOpen Then
                    ' The host list is opened only when the output side opened, so no host is
                    ' scanned if the output table is unavailable.
                    blnHostListConnOpen = OpenConnection(conHostList, strSourceDatabase)
                    blnHostListRsOpen = OpenRecordSet(rsHostList, strSQL_Query, conHostList, _
                                                 mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If


            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strSourceDatabase)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")

                ' Get Host name

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenDBConnectionEx(conHostList, strSourceDatabase)
                    blnHostListRsOpen = OpenRecordsetEx(conHostList, rsHostList, strSQL_Query)
                End If

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then
                    If blnHostListConnOpen = True Then
                        If blnHostListRsOpen = True Then
                            ' The loop ends at the end of the host list, or when the cancel flag
                            ' is found set before a host.
                            Do While (Not mblnReportCollectionCanceled) And (Not rsHostList.EOF)

                                Try

                                    ' Processing pending messages here lets the dialog's cancel
                                    ' event run between hosts.
                                    If HyperVMonitoring.ApplicationState.GetInputState() Then

                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    scope = Nothing
                                    path = Nothing
                                    strHostName = rsHostList("Host Name").Value
                                    strDomain = rsHostList("Domain Name").Value

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                                    lngPingStatus = 0

                                    ' Unreachable hosts are logged with their ping status. Hosts
                                    ' that IsHostingComputerSystem rejects, or whose scope does
                                    ' not report connected, are skipped without a row.
                                    If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                                        If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then

                                            strVersionEx = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' The 6.0 and 6.1 prefixes select root\virtualization
                                            ' and GetAdapterFeatureSettingsForV. Other versions
                                            ' select the v2 namespace and
                                            ' GetAdapterFeatureSettings.
                                            If strVersionEx.StartsWith("6.0") Or strVersionEx.StartsWith("6.1") Then
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                isv2ManagementAPI = False
                                            Else
                                                scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                isv2ManagementAPI = True
                                            End If

                                            ' Explicit credentials are used only for remote hosts
                                            ' with both user name and password set, because WMI
                                            ' refuses them on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) _
                                                And Not String.IsNullOrEmpty(mstrPassword) _
                                                And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                                scope.Options.Username = mstrUserName
                                                scope.Options.Password = mstrPassword

                                            End If
                                            scope.Connect()
                                            If scope.IsConnected Then

                                                virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersionEx, "", Nothing)

                                                If Not virtualMachines Is Nothing Then
                                                    If virtualMachines.Count > 0 Then

                                                        ' Unlike the Summary scan, every VM is queried
                                                        ' whatever its state. Only an entry named like the
                                                        ' host is skipped.
                                                        For Each kvp In virtualMachines
                                                            strVirtualMachine = kvp.Key
                                                            If Not String.Equals(strVirtualMachine, strHostName) Then
                                                                rsSysInfo.AddNew()
                                                                rsSysInfo("Domain Name") = strDomain
                                                                ' Both helpers fill the same five output strings
                                                                ' from the VM name and the scope. A failure is
                                                                ' logged against the VM, and the row is still
                                                                ' written with the current strings.
                                                                Try
                                                                    If isv2ManagementAPI Then
                                                                        Call VMSummaryInformation.GetAdapterFeatureSettings(strVirtualMachine, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                                                    Else
                                                                        Call VMSummaryInformation.GetAdapterFeatureSettingsForV(strVirtualMachine, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                                                    End If

                                                                Catch ex As Exception
                                                                    HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strVirtualMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                                                      cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)

                                                                End Try

                                                                rsSysInfo("Host Name") = strHostName
                                                                rsSysInfo("VM Name") = strVirtualMachine
                                                                rsSysInfo("MAC address spoofing") = strMACAddressSpoofing
                                                                rsSysInfo("DHCP guard") = strDHCPGuard
                                                                rsSysInfo("Router guard") = strRouterGuard
                                                                rsSysInfo("Mirroring Mode") = strMirroringMode
                                                                rsSysInfo("NIC Teaming") = strNICTeaming
                                                                ' Each row is stamped with the local time at which
                                                                ' it is written.
                                                                rsSysInfo("Status Recorded as on") = System.DateTime.Now
                                                                rsSysInfo.Update()

                                                            End If
                                                        Next

                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                     mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                                                     cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)

                                    End If

                                Catch ex As Exception
                                    HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                   mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                   cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)

                                End Try

                                ' Progress advances once per host row, whatever the outcome for
                                ' that host.
                                i = i + 1

                                objProcessingDlg.SetProgress(i, iRecordCount)

                                rsHostList.MoveNext()

                            Loop

                            ' The close order mirrors the opens: host list recordset, its
                            ' connection, insert recordset, then insert connection, each with the
                            ' helper for the back end.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                                CloseRecordset(rsHostList, True)
                            Else

                                CloseRecordsetEx(rsHostList)
                            End If


                        End If

                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                            CloseConnection(conHostList)
                        Else

                            CloseDBConnectionEx(conHostList)
                        End If

                    End If

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If
            End If

        Catch ex As Exception
            ' Errors outside the per-host handling, such as from GetRecordCount or from opening
            ' the tables, are logged against the domain and end the scan. PrepareReport then still
            ' records the status.
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
        End Try

    End Sub

    '=========================================================================
    ' Descripiton : Get information for Networking - Advanced For Particular
    '               Windows Hosts
    '-------------------------------------------------------------------------
    ' Parameters  : Windows Hosts
    ' Date        : 9/10/09
    '=========================================================================

    Private Sub GetNetworkAdapterAdvancedFeatureForHost(ByVal strDatabaseName As String)

        Dim oConn As Object = Nothing
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostName As String
        Dim strDomain As String
        Dim strVirtualMachine As String
        Dim strVersion As String
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope = Nothing
        Dim kvp As System.Collections.Generic.KeyValuePair(Of String, String)
        Dim strMACAddressSpoofing As String = String.Empty
        Dim strDHCPGuard As String = String.Empty
        Dim strRouterGuard As String = String.Empty
        Dim strMirroringMode As String = String.Empty
        Dim strNICTeaming As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            ' The target host and domain come from the properties, and the domain is written into
            ' each row.
            strHostName = mstrHostName
            strDomain = mstrDomainName
            lngPingStatus = 0


            If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                ' If the host is rejected, or the scope does not report connected, the dictionary
                ' stays empty and iRecordCount stays zero, so the table is opened and closed with
                ' no row written.
                If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then

                    strVersion = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        isv2ManagementAPI = False
                    Else
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        isv2ManagementAPI = True
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) _
                        And Not String.IsNullOrEmpty(mstrPassword) _
                        And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword

                    End If

                    scope.Connect()

                    If scope.IsConnected Then

                        virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersion, "", Nothing)

                        ' The progress maximum is the VM count. No VMs ends the method silently,
                        ' before any database work.
                        If Not virtualMachines Is Nothing AndAlso virtualMachines.Count > 0 Then

                            iRecordCount = virtualMachines.Count
                        Else

                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' An unreachable host is logged with its ping status, and the method leaves before
                ' opening the database.
                HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                           mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                           cm, "GetManagementReportForHost", "Networking", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnInsertConnOpen = OpenConnection(oConn, strDatabaseName)
                ' The predicate where 1=2 gives an empty tblAdvancedFeatures recordset that is
                ' used only for appending rows.
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then

                    ' One Try surrounds the loop. An error outside the per-VM feature lookup, such
                    ' as from AddNew or Update, ends the loop and is logged against the host, and
                    ' closing still follows.
                    Try

                        If HyperVMonitoring.ApplicationState.GetInputState() Then

                            System.Windows.Forms.Application.DoEvents()
                        End If

                        For Each kvp In virtualMachines

                            ' Cancel skips the remaining VMs without rows, but the counter still
                            ' advances up to the VM count.
                            If Not mblnReportCollectionCanceled Then

                                strVirtualMachine = kvp.Key

                                If Not String.Equals(strVirtualMachine, strHostName) Then

                                    rsSysInfo.AddNew()
                                    rsSysInfo("Domain Name") = strDomain
                                    ' Every VM except a host-named entry is queried, regardless of
                                    ' state. A failure is logged against the VM, and the row is
                                    ' written with the current strings.
                                    Try
                                        If isv2ManagementAPI Then
                                            Call VMSummaryInformation.GetAdapterFeatureSettings(strVirtualMachine, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                        Else
                                            Call VMSummaryInformation.GetAdapterFeatureSettingsForV(strVirtualMachine, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                        End If

                                    Catch ex As Exception
                                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strVirtualMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                             cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)

                                    End Try

                                    rsSysInfo("Host Name") = strHostName
                                    rsSysInfo("VM Name") = strVirtualMachine
                                    rsSysInfo("MAC address spoofing") = strMACAddressSpoofing
                                    rsSysInfo("DHCP guard") = strDHCPGuard
                                    rsSysInfo("Router guard") = strRouterGuard
                                    rsSysInfo("Mirroring Mode") = strMirroringMode
                                    rsSysInfo("NIC Teaming") = strNICTeaming
                                    rsSysInfo("Status Recorded as on") = System.DateTime.Now
                                    rsSysInfo.Update()

                                End If

                            End If

                            i = i + 1

                            objProcessingDlg.SetProgress(i, iRecordCount)

                        Next
                    Catch ex As Exception
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                                        mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                                        cm, "GetSummaryReportForHost", "Networking", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If

            End If

        Catch ex As Exception
            ' Errors before the loop, such as from the ping, the version lookup or Connect, are
            ' logged against the host name and end the method.
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetSummaryReportForHost", "Networking", TimeStamp)
        End Try

    End Sub

    '=========================================================================
    ' Descripiton : Get Networking - Advanced Information for Virtual Machine
    '-------------------------------------------------------------------------
    ' Parameters  : Nil 
    ' Date        : 13th July, 2009
    '=========================================================================

    Private Sub GetNetworkAdapterAdvancedFeatureforVM(ByVal strDatabaseName As String)

        Dim oConn As Object = Nothing
        Dim rsSysInfo As Object = Nothing
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim iRecordCount As Integer
        Dim i As Integer
        Dim strHostName As String
        Dim strDomain As String
        Dim strVersion As String
        Dim isv2ManagementAPI As Boolean
        Dim lngPingStatus As Long
        Dim scope As ManagementScope = Nothing
        Dim strMACAddressSpoofing As String = String.Empty
        Dim strDHCPGuard As String = String.Empty
        Dim strRouterGuard As String = String.Empty
        Dim strMirroringMode As String = String.Empty
        Dim strNICTeaming As String = String.Empty
        Dim connectionManagerStatus As HyperVMonitoring.ApplicationState.ConnectionStatus = HyperVMonitoring.ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim virtualMachines As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            ' Host and domain come from the properties. The target VM is mstrVMName, which is used
            ' directly in the calls below.
            strHostName = mstrHostName
            strDomain = mstrDomainName
            lngPingStatus = 0


            If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then

                If HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomain) Then


                    strVersion = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strVersion.StartsWith("6.0") Or strVersion.StartsWith("6.1") Then
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        isv2ManagementAPI = False
                    Else
                        scope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        isv2ManagementAPI = True
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) _
                        And Not String.IsNullOrEmpty(mstrPassword) _
                        And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                        scope.Options.Username = mstrUserName
                        scope.Options.Password = mstrPassword

                    End If

                    scope.Connect()

                    If scope.IsConnected Then

                        virtualMachines = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strVersion, "", Nothing)

                        ' The VM list only confirms that the host has at least one VM; the target
                        ' name is not looked up in it, so a name absent from the host still
                        ' reaches the feature helpers. The progress maximum is 1.
                        If Not virtualMachines Is Nothing AndAlso virtualMachines.Count > 0 Then

                            iRecordCount = 1
                        Else

                            Exit Sub
                        End If
                    Else
                        ' A scope that does not report connected is logged against the host before
                        ' leaving.
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                     mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                     cm, "GetManagementReportforVM", "Networking", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                       mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", _
                                       cm, "GetManagementReportforVM", "Networking", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(i, iRecordCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnInsertConnOpen = OpenConnection(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordSet(rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2", oConn, _
                                            mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else ' SQL DBMS

                blnInsertConnOpen = OpenDBConnectionEx(oConn, strDatabaseName)
                blnInsertRsOpen = OpenRecordsetEx(oConn, rsSysInfo, "select * from " & GetSQLTablesPrefixName("Networking", TimeStamp) & "tblAdvancedFeatures where 1=2")

            End If

            If blnInsertConnOpen = True Then

                If blnInsertRsOpen = True Then

                    Try

                        If HyperVMonitoring.ApplicationState.GetInputState() Then

                            System.Windows.Forms.Application.DoEvents()
                        End If
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbCrLf, mstrVMName))

                        ' No row is written when the VM name equals the host name, compared
                        ' case-sensitively, or when collection was cancelled. Progress then stays
                        ' at 0 of 1.
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then

                            rsSysInfo.AddNew()
                            rsSysInfo("Domain Name") = strDomain
                            ' The feature helper is chosen by namespace version. A failure is
                            ' logged against the VM name, and the row is still written with the
                            ' strings as they stand, which start empty.
                            Try
                                If isv2ManagementAPI Then
                                    Call VMSummaryInformation.GetAdapterFeatureSettings(mstrVMName, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                Else
                                    Call VMSummaryInformation.GetAdapterFeatureSettingsForV(mstrVMName, scope, strMACAddressSpoofing, strDHCPGuard, strRouterGuard, strMirroringMode, strNICTeaming)
                                End If

                            Catch ex As Exception
                                HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, _
                              cm, "GetNetworkAdapterAdvancedFeature", "Networking", TimeStamp)
                            End Try

                            rsSysInfo("Host Name") = strHostName
                            rsSysInfo("VM Name") = mstrVMName
                            rsSysInfo("MAC address spoofing") = strMACAddressSpoofing
                            rsSysInfo("DHCP guard") = strDHCPGuard
                            rsSysInfo("Router guard") = strRouterGuard
                            rsSysInfo("Mirroring Mode") = strMirroringMode
                            rsSysInfo("NIC Teaming") = strNICTeaming
                            rsSysInfo("Status Recorded as on") = System.DateTime.Now
                            rsSysInfo.Update()

                            ' Progress reaches 1 of 1 only after the row has been written.
                            i = i + 1

                            objProcessingDlg.SetProgress(i, iRecordCount)
                        End If
                    Catch ex As Exception
                        ' Errors from AddNew, the column writes or Update are logged against the
                        ' host, and the recordset and connection are closed afterwards.
                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, _
                                    mstrTabName, mstrTabName, Err.Number, Err.Description, _
                                    cm, "GetManagementReportforVM", "Networking", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        CloseRecordset(rsSysInfo, True)
                    Else

                        CloseRecordsetEx(rsSysInfo)
                    End If

                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    CloseConnection(oConn)
                Else

                    CloseDBConnectionEx(oConn)
                End If
            End If

        Catch ex As Exception
            ' Errors before the row handling, such as from the ping, the version lookup or
            ' Connect, are logged against the host name and end the method.
            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, cm, "GetManagementReportforVM", "Networking", TimeStamp)
        End Try
    End Sub


#End Region

End Class
End Namespace
