' Collects memory settings and usage for Hyper-V virtual machines and writes one row per VM into a
' timestamp-prefixed memory status table, for a domain, a whole host or a single VM. CollectData
' stores the caller's arguments in shared fields and shows a progress dialog, and PrepareReport
' uses that dialog, so CollectData must run first. PrepareReport picks one of three collectors
' from the resource flags and then records a collection status. For each VM, the collectors
' connect to the host's WMI virtualization namespace and query memory settings and, for running
' VMs, live summary figures. Each collector logs failures through SetErrorInfo.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports commonutilities = HyperVCommonUtilities
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom

''' <summary>
''' The ProgId attribute gives COM clients a fixed name for creating this class late-bound.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMMemoryStatusInfo")> _
Public Class VMMemoryStatusInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Passed as the module argument to every WriteToLog and SetErrorInfo call below, so log
    ''' entries from this class can be told apart.
    ''' </summary>
    Private Const C_MODULENAME = "DataCollection-VMMemoryStatusInfo"
    ''' <summary>
    ''' Declared WithEvents so the cancel event raised by the dialog reaches
    ''' objProcessingDlg_onReportCollectionCanceled. A new dialog is created on each CollectData
    ''' call.
    ''' </summary>
    WithEvents objProcessingDlg As HyperVMonitoring.ProgressDialog
    'variable for Scan Profile name if scheduler
    Private strScanProfileName As String
    Private objConnection As Object
    Private chkQueryConnectionMGR As Integer
    Private _EnumMode As Integer
    ''' <summary>
    ''' Starts as an empty list, so PrepareReport falls back to a whole-host scan unless
    ''' ScheduleVMCollection supplies entries. The setter may also store Nothing, and PrepareReport
    ''' treats that the same as empty.
    ''' </summary>
    Private domainHostList As New List(Of String)
#Region "Properties"
    ''' <summary>
    ''' Read only by the domain collector when the scan mode is 0. Matching ADGM_DIRECTORY makes it
    ''' refresh and read one server table; any other value makes it read another.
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
    ''' Stores the caller's list reference itself, not a copy. In host mode each entry is then used
    ''' as a VM name on that host.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            domainHostList = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objConnection = value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes the path to two places: the field read by CurrentPath and
    ''' ApplicationState.gstrAppPath. Both must be set through this property so they stay the same.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            ApplicationState.gstrAppPath = Value
        End Set
    End Property

    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property

    ''' <summary>
    ''' These write-only setters store credentials and targets in fields not declared in this class.
    ''' The collectors read them, so they must be set before CollectData.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' Host mode scans this host. VM mode also uses it as the host that owns the VM named by
    ''' VMName.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property

    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds a backslash only when the app path lacks a trailing one. For example, "Reports" and
    ''' "Reports\" both give "Reports\x.log" for "x.log".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\") & strFileName
    End Function

    ''' <summary>
    ''' Entry point for a collection run. It copies its arguments into shared fields, wires a
    ''' progress dialog to this object and shows it modally. The actual collection happens in
    ''' PrepareReport, which relies on the dialog created here.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, _
                            ByVal strResourceName As String, _
                            ByVal strTabName As String, _
                            ByVal strDatabaseName As String, _
                            ByVal iScanOption As Short, _
                            ByVal blnRefreshData As Boolean, _
                            ByVal lngWndHandle As Integer, _
                            Optional ByVal strScanProfileName As String = "")

        ' Any runtime error in this method is written to the log and the method returns normally,
        ' so the caller gets no exception.
        On Error GoTo ErrHandler

        ' These shared fields are read later by PrepareReport and the collectors. A second call
        ' overwrites the values of the first.
        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        'assign profile name 
        Me.strScanProfileName = strScanProfileName
        objProcessingDlg = New HyperVMonitoring.ProgressDialog
        ' The second dialog object is attached as a callback to the first before the dialog is
        ' shown.
        Dim objCallBack As New HyperVMonitoring.ProgressDialog2
        objProcessingDlg.ProgressDialog = objCallBack
        ' Gives the dialog a reference back to this collector.
        objProcessingDlg.DataCollectorObject = Me
        ' A zero window handle means there is no client window, and that is what selects schedule
        ' mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        objProcessingDlg.ShowCancelButton(True)
        ' The cancel button is visible but starts disabled, and PrepareReport disables it again,
        ' so the cancel event can only come from code paths not shown here.
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog is modal and returns when the dialog closes. PrepareReport calls CloseDialog
        ' once collection ends.
        objProcessingDlg.ShowDialog()
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, C_MODULENAME, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs the collector that matches the resource flags and the tab name, closes the progress
    ''' dialog, and then stores a status row for the run. It uses objProcessingDlg without a null
    ''' check, so it depends on CollectData having created the dialog. Any error goes to the log and
    ''' still restores the cursor.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo ErrHandler

        Dim strRptCollectionStatus As String
        Dim strRptCollectionStatusMessage As String = String.Empty

        'Disable the Cancel button
        objProcessingDlg.EnableCancelButton(False)

        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The default cursor is shown during collection, and the exit path switches to the wait
        ' cursor before returning.
        Cursor.Current = Cursors.Default

        ' Only the tab name "Summary", after trimming, triggers collection. Any other name skips
        ' straight to closing the dialog and writing a status.
        Select Case mstrTabName.Trim
            Case "Summary"
                If IS_RESOURCE_DOMAIN Then
                    Me.GetMemoryInfoOfADomainComputers(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' In host mode, a non-empty schedule list turns the run into a series of
                    ' single-VM collections on mstrHostName. A null or empty list collects every
                    ' VM on the host instead.
                    If Not IsNothing(domainHostList) Then
                        If domainHostList.Count >= 1 Then
                            For Each strItem As String In domainHostList
                                ' The shared VM name is overwritten for each entry because
                                ' GetMemoryInfoOfAVM reads the field, not a parameter. After the
                                ' loop it holds the last entry. Each call re-pings the host and
                                ' opens its own database connection.
                                mstrVMName = strItem
                                GetMemoryInfoOfAVM(mstrReportDBName)
                            Next
                        Else
                            GetMemoryInfoOfHost(mstrReportDBName)
                        End If
                    Else
                        GetMemoryInfoOfHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    GetMemoryInfoOfAVM(mstrReportDBName)
                End If
        End Select

        ' The dialog is closed before the status is written, so the status call runs after the
        ' modal dialog has closed.
        objProcessingDlg.CloseDialog()

        ' If no cancel was raised, the complete flag is set to True. After a cancel, the flag
        ' keeps whatever value it already had.
        If mblnReportCollectionCanceled = False Then mblnReportCollectionComplete = True

        ' The status is "D" by default and becomes "C" only while the complete flag is False. For
        ' example, a run with no cancel always records "D".
        strRptCollectionStatus = "D"
        If mblnReportCollectionComplete = False Then strRptCollectionStatus = "C"

        ' The status message is the local time as a two-digit day, abbreviated month name,
        ' four-digit year and 12-hour time with an AM/PM designator.
        strRptCollectionStatusMessage = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status row is keyed by the domain, host or VM name, whichever matches the resource
        ' flag, under the "Summary" label.
        If IS_RESOURCE_DOMAIN Then
            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strRptCollectionStatus, "Summary", TimeStamp, strRptCollectionStatusMessage)
        ElseIf IS_RESOURCE_HOST Then
            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strRptCollectionStatus, "Summary", TimeStamp, strRptCollectionStatusMessage)
        ElseIf IS_RESOURCE_VM Then
            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strRptCollectionStatus, "Summary", TimeStamp, strRptCollectionStatusMessage)
        End If
ExitHere:
        Cursor.Current = Cursors.WaitCursor
        Exit Sub
ErrHandler:
        WriteToLog(Err.Number, Err.Description, C_MODULENAME, "PrepareReport")
        ' Resuming at ExitHere makes the cursor change run on both the normal path and the error
        ' path.
        Resume ExitHere
    End Sub

    ''' <summary>
    ''' Sets the shared cancel flag. The collectors check it between hosts or VMs, so a cancel takes
    ''' effect only after the current item finishes.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub

#End Region

#Region "Informational Functions"
    ''' <summary>
    ''' Collection of information related to memory statistics from a set of hosts that are part of 
    ''' a domain.  Information is always collected anew and existing data is not used if such data exists.
    ''' </summary>
    Private Sub GetMemoryInfoOfADomainComputers(ByVal iScanMode As Short, ByVal strDatabaseName As String)
        ' Rows are only inserted; nothing here removes earlier rows. Errors for a single host are
        ' logged through SetErrorInfo and collection continues. An exception outside the per-host
        ' Try is logged the same way against the domain and ends the method.
        Dim strRecordSource As String = ""
        ' lngLoopMax comes from a row count using the same filter as the host query, so the
        ' progress bar ends at 100% when every listed host has been visited.
        Dim lngLoopMax As Integer
        Dim lngLoopCount As Integer
        Dim blnOpenConnectionSucceeded As Boolean
        Dim blnOpenRecordsetSucceeded As Boolean
        Dim blnOpenHostListConnectionSucceeded As Boolean
        Dim blnOpenHostListRecordsetSucceeded As Boolean
        Dim blnCloseRecordset As Boolean
        Dim conConnection As Object = Nothing, conHostList As Object = Nothing
        Dim rsData As Object = Nothing, rsHostList As Object = Nothing
        Dim strSQL As String
        Dim strComputerFilter As String
        Dim strDomainName As String

        ' This dictionary is replaced for each host by GetVMState's result. It maps VM name to
        ' state text, such as "Running".
        Dim VMCollectionList As New Dictionary(Of String, String)
        Dim strElementName As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strAssignedMemory As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtNumberOfProcessors As UShort = 0
        Dim shtProcessorLoad As UShort = 0
        Dim lngMaximumMemorySize As ULong = 0
        Dim lngMinimumMemorySize As ULong = 0
        Dim lngStartupMemory As ULong = 0
        Dim lngMemoryWeight As UInt32 = 0
        Dim usMemoryBuffer As UInt32 = 0
        Dim blnDynamicMemoryEnabled As Boolean
        Dim strAllocationUnits As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strVMStatus As String = String.Empty
        Dim lngMemoryDemand As ULong = 0
        Dim lngPingStatus As Long
        Dim strHostName As String

        Dim sHostFilter As String
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim processTargetScope As ManagementScope = Nothing

        Try
            ' Every scan mode filters on the domain being reported. Scan mode 2 adds a profile
            ' condition to this filter further down.
            sHostFilter = "[Domain Name] = " & Quotes(mstrDomainName)

            Select Case iScanMode
                ' Scan mode 0 reads computers discovered from the domain.
                Case 0
                    ' In directory mode, GetComputersInDomain fills the servers table first and
                    ' that table is then read. Otherwise the separate AD servers table is read as
                    ' it stands.
                    If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                        Call HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, "Memory", TimeStamp)
                        strComputerFilter = strDatabaseName
                        strRecordSource = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblServers"
                    Else
                        strComputerFilter = strDatabaseName
                        strRecordSource = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblADServers"
                    End If
                ' Scan mode 1 reads the stored summary host list.
                Case 1
                    strComputerFilter = strDatabaseName
                    strRecordSource = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblDomainSummaryHostsList"
                ' Scan mode 2 reads a profile's computer list. It is the only mode whose filter
                ' uses the scan profile name.
                Case 2
                    strComputerFilter = strDatabaseName
                    strRecordSource = GetSQLTablesPrefixName("Memory", TimeStamp) & "tblProfileComputerList"
                    sHostFilter = sHostFilter & " AND [Profile Name] = " & Quotes(strScanProfileName)
                Case Else
            End Select

            ' The host list query and the record count below share the same table and filter, so
            ' the count matches the rows the loop will visit.
            strSQL = "SELECT * from " & strRecordSource & " WHERE " & sHostFilter

            'get the number of records for the progress bar
            lngLoopCount = 0
            lngLoopMax = HyperVFunctions.GetRecordCount(strRecordSource, strDatabaseName, "Memory", sHostFilter)

            ' The bar is sized before any host is contacted and starts at zero.
            objProcessingDlg.SetMaxProgressBarValue(lngLoopMax)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)
            'Open the recordsets
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenConnection(conConnection, strDatabaseName)
                ' The condition 1=2 matches no rows. The recordset opens empty but carries the
                ' memory status table's columns, so it is used only to add new rows.
                blnOpenRecordsetSucceeded = OpenRecordSet(rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", conConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                'Open the recordset summary
                If blnOpenConnectionSucceeded And blnOpenRecordsetSucceeded Then
                    ' The host list gets its own connection and a read-only recordset, kept apart
                    ' from the writable recordset. It is opened only if the write connection and
                    ' recordset both opened.
                    blnOpenHostListConnectionSucceeded = OpenConnection(conHostList, strDatabaseName)
                    blnOpenHostListRecordsetSucceeded = OpenRecordSet(rsHostList, strSQL, conHostList, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            Else
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenDBConnectionEx(conConnection, strDatabaseName)
                blnOpenRecordsetSucceeded = OpenRecordsetEx(conConnection, rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")
                'Open the recordset summary
                If blnOpenConnectionSucceeded And blnOpenRecordsetSucceeded Then
                    blnOpenHostListConnectionSucceeded = OpenDBConnectionEx(conHostList, strDatabaseName)
                    blnOpenHostListRecordsetSucceeded = OpenRecordsetEx(conHostList, rsHostList, strSQL)
                End If
            End If

            ' Each close below runs only if the matching open succeeded, and resources close in
            ' reverse order of opening. A failed open makes the method end silently, with no rows
            ' and no error entry.
            If blnOpenConnectionSucceeded = True Then
                If blnOpenRecordsetSucceeded = True Then
                    If blnOpenHostListConnectionSucceeded = True Then
                        If blnOpenHostListRecordsetSucceeded = True Then
                            ' The loop ends at end of file or once the cancel flag is set. The
                            ' flag is tested before each host, never in the middle of one.
                            Do While Not mblnReportCollectionCanceled And Not rsHostList.EOF
                                Try
                                    'Check for key press
                                    If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                                    ' The scope is cleared for each host so a connection from the
                                    ' previous host is never reused.
                                    processTargetScope = Nothing
                                    objManagementPath = Nothing

                                    ' Host and domain names come from the current list row. The
                                    ' domain name written to each row is the list's value, not
                                    ' mstrDomainName.
                                    strHostName = rsHostList("Host Name").Value
                                    strDomainName = rsHostList("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strHostName))
                                    lngPingStatus = 0
                                    ' A ping failure is logged with the ping status as the error
                                    ' code. A host that answers ping but fails the hosting check
                                    ' is skipped with no row and no error.
                                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            Dim strWindowsVersion As String

                                            ' The version string decides the WMI namespace.
                                            ' Strings starting with "6.0" or "6.1" use
                                            ' root\virtualization; any other string uses
                                            ' root\virtualization\v2.
                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                                            Else
                                                processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                                            End If

                                            ' Credentials are applied only when both user and
                                            ' password are non-empty and the target is not this
                                            ' machine, because WMI rejects explicit credentials on
                                            ' local connections. The host name match ignores case.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                                                processTargetScope.Options.Username = mstrUserName
                                                processTargetScope.Options.Password = mstrPassword
                                            End If

                                            ' Connect throws on failure, which lands in the
                                            ' per-host Catch. If it returns but IsConnected is
                                            ' False, the host is skipped with nothing written.
                                            processTargetScope.Connect()
                                            If processTargetScope.IsConnected Then

                                                ' GetVMState supplies the VM names and the state
                                                ' text written to the State column. It also receives
                                                ' the Windows version so it can query the matching
                                                ' namespace.
                                                VMCollectionList = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                If VMCollectionList IsNot Nothing AndAlso VMCollectionList.Count > 0 Then

                                                    For Each item As KeyValuePair(Of String, String) In VMCollectionList
                                                        strElementName = item.Key
                                                        ' An entry whose name equals the host name is
                                                        ' skipped, so the host's own entry never becomes a
                                                        ' VM row. The comparison is case-sensitive.
                                                        If String.Equals(strElementName, strHostName) Then Continue For
                                                        rsData.AddNew()
                                                        rsData("Domain Name") = strDomainName

                                                        Dim vmNameArray As String() = Nothing
                                                        ' The memory and summary helpers take a name array,
                                                        ' so each VM is wrapped in a one-element array.
                                                        Dim vmNameElement As String() = New String(0) {strElementName}
                                                        vmNameArray = vmNameElement
                                                        'Memory attributes
                                                        strUpTime = ""
                                                        strHeartbeat = ""
                                                        strAssignedMemory = ""
                                                        strMemoryAvailable = ""
                                                        strGuestOperatingSystem = ""
                                                        intAvailableMemoryBuffer = 0
                                                        shtNumberOfProcessors = 0
                                                        shtProcessorLoad = 0
                                                        lngMaximumMemorySize = 0
                                                        lngMinimumMemorySize = 0
                                                        lngStartupMemory = 0
                                                        blnDynamicMemoryEnabled = False
                                                        lngMemoryWeight = 0
                                                        usMemoryBuffer = 0
                                                        strAllocationUnits = ""
                                                        strNotes = ""
                                                        strVMStatus = ""
                                                        lngMemoryDemand = 0

                                                        ' The status text this call leaves in strVMStatus is
                                                        ' what the Status column receives.
                                                        HyperVFunctions.GetVMMemoryStatus(strHostName, strElementName, mstrUserName, mstrPassword, strVMStatus)

                                                        ' Memory settings are queried for every VM whatever
                                                        ' its state. That is why startup, minimum, maximum,
                                                        ' buffer and weight are written even for stopped
                                                        ' VMs.
                                                        commonutilities.VMSummaryInformation.GetMemoryInformation(vmNameArray, processTargetScope, lngMaximumMemorySize, lngMinimumMemorySize, lngStartupMemory, blnDynamicMemoryEnabled, usMemoryBuffer, lngMemoryWeight, strAllocationUnits)
                                                        ' The summary outputs, including assigned memory and
                                                        ' memory available, are queried only for running VMs.
                                                        If item.Value = "Running" Then
                                                            commonutilities.VMSummaryInformation.GetSummaryInformation(vmNameArray,
                                                                                                                       processTargetScope,
                                                                                                                       strUpTime,
                                                                                                                       "",
                                                                                                                       strHeartbeat,
                                                                                                                       strAssignedMemory,
                                                                                                                       strMemoryAvailable,
                                                                                                                       strGuestOperatingSystem,
                                                                                                                       intAvailableMemoryBuffer,
                                                                                                                       shtNumberOfProcessors,
                                                                                                                       shtProcessorLoad,
                                                                                                                       strNotes)
                                                        End If
                                                        Try
                                                            ' Demand is assigned memory scaled by (100 - memory
                                                            ' available) percent. For example, 2048 assigned with
                                                            ' 25 available gives 2048 * 75 / 100 = 1536.
                                                            ' For a VM that is not running both strings are
                                                            ' still empty, so the conversion throws and demand
                                                            ' stays at the 0 set above.
                                                            lngMemoryDemand = CType(strAssignedMemory * (100 - CType(strMemoryAvailable, Double)) / 100, ULong)
                                                        Catch ex As Exception
                                                        End Try
                                                        'Memory Header attributes
                                                        rsData("Host Name") = strHostName
                                                        ' The State column stores the dictionary's state
                                                        ' text for this VM as returned by GetVMState.
                                                        rsData("VM Name") = strElementName
                                                        rsData("State") = item.Value
                                                        rsData("Startup Memory (MB)") = lngStartupMemory
                                                        rsData("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                                        rsData("Minimum Memory (MB)") = lngMinimumMemorySize
                                                        rsData("Maximum Memory (MB)") = lngMaximumMemorySize
                                                        ' Assigned memory is written only when the summary
                                                        ' query filled it. For a VM that is not running, the
                                                        ' column keeps whatever the new row defaults to.
                                                        If Not String.IsNullOrEmpty(strAssignedMemory.ToString) Then
                                                            rsData("Assigned Memory (MB)") = strAssignedMemory
                                                        End If
                                                        rsData("Memory Buffer (%)") = usMemoryBuffer
                                                        rsData("Memory Weight") = lngMemoryWeight
                                                        rsData("Memory Demand (MB)") = lngMemoryDemand
                                                        rsData("Status") = strVMStatus
                                                        ' Each row is stamped with the local time at which
                                                        ' it was written, not the time the run started.
                                                        rsData("Status Recorded as on") = System.DateTime.Now
                                                        ' Each VM row is committed on its own, so rows
                                                        ' already written stay even if a later VM or host
                                                        ' fails.
                                                        rsData.Update()
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' The ping status is the error number here, with a fixed
                                        ' message, so unreachable hosts can be told apart from
                                        ' exceptions in the error table.
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception for this host is logged against the host name.
                                    ' The loop then carries on with the next row.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                                End Try
                                ' Progress advances once per host row, whether the host succeeded,
                                ' failed or was skipped.
                                lngLoopCount = lngLoopCount + 1
                                objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)
                                rsHostList.MoveNext()
                            Loop
                            'Close the recordset and connection object
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                ' The flag is passed along with the recordset to CloseRecordset.
                                blnCloseRecordset = True
                                CloseRecordset(rsHostList, blnCloseRecordset)
                            Else
                                CloseRecordsetEx(rsHostList)
                            End If
                        End If
                        ' The host list connection is closed whether or not its recordset opened.
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(conHostList)
                        Else
                            CloseDBConnectionEx(conHostList)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        blnCloseRecordset = True
                        CloseRecordset(rsData, blnCloseRecordset)
                    Else
                        CloseRecordsetEx(rsData)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(conConnection)
                Else
                    CloseDBConnectionEx(conConnection)
                End If
            End If
        Catch ex As Exception
            ' An exception outside the per-host block is logged against the domain rather than a
            ' host. Resources still open at that moment are left to the outer scope.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collection of Information related to Memory Statistics of a host. Infomation is always collected 
    ''' and existing data is not used if such data exists.
    ''' </summary>
    Private Sub GetMemoryInfoOfHost(ByVal strDatabaseName As String)
        ' Unlike the domain collector, the progress maximum here is the number of VMs reported by
        ' GetVMState, set only after the host has been reached.
        Dim lngLoopMax As Integer
        Dim lngLoopCount As Integer
        Dim blnOpenConnectionSucceeded As Boolean = False
        Dim blnOpenRecordsetSucceeded As Boolean = False
        Dim conConnection As Object = Nothing
        Dim rsData As Object = Nothing
        Dim blnCloseRecordset As Boolean
        Dim strDomainName As String
        Dim strHostName As String
        Dim VMCollectionList As New Dictionary(Of String, String)
        Dim strElementName As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strAssignedMemory As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtNumberOfProcessors As UShort = 0
        Dim shtProcessorLoad As UShort = 0
        Dim lngMaximumMemorySize As ULong = 0
        Dim lngMinimumMemorySize As ULong = 0
        Dim lngStartupMemory As ULong = 0
        Dim lngMemoryWeight As UInt32 = 0
        Dim usMemoryBuffer As UInt32 = 0
        Dim blnDynamicMemoryEnabled As Boolean
        Dim strAllocationUnits As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strVMStatus As String = String.Empty
        Dim lngMemoryDemand As ULong = 0
        Dim lngPingStatus As Long

        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim processTargetScope As ManagementScope = Nothing

        Try
            ' Host mode reads the host and domain from shared fields set through the HostName and
            ' DomainName properties.
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            'Get the number of records for the progress bar
            lngLoopMax = 0

            lngPingStatus = 0
            ' If the host answers ping but the hosting check fails, or the scope does not connect,
            ' execution continues with a zero progress maximum and an empty VM list. The database
            ' is then opened and closed with no rows written.
            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    Dim strWindowsVersion As String

                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                    Else
                        processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        processTargetScope.Options.Username = mstrUserName
                        processTargetScope.Options.Password = mstrPassword
                    End If

                    processTargetScope.Connect()
                    If processTargetScope.IsConnected Then

                        VMCollectionList = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        If VMCollectionList IsNot Nothing AndAlso VMCollectionList.Count > 0 Then
                            ' The count includes the host's own entry, if GetVMState returns one.
                            ' That entry is skipped below but still advances progress, so the bar
                            ' still reaches its maximum.
                            lngLoopMax = VMCollectionList.Count
                        Else
                            ' With no VM entries the method returns before opening the database,
                            ' so nothing is written or logged.
                            Exit Sub
                        End If

                    End If
                End If
            Else
                ' Only an unreachable host is logged. It returns before the progress dialog is
                ' updated.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(lngLoopMax)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)

            'Open the recordset
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenConnection(conConnection, strDatabaseName)
                ' Same empty, writable recordset as in the domain collector, used only to append
                ' rows.
                blnOpenRecordsetSucceeded = OpenRecordSet(rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", conConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenDBConnectionEx(conConnection, strDatabaseName)
                blnOpenRecordsetSucceeded = OpenRecordsetEx(conConnection, rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")
            End If

            If blnOpenConnectionSucceeded = True Then
                If blnOpenRecordsetSucceeded = True Then
                    ' The whole VM loop sits in one Try, so an exception on one VM stops the rest
                    ' of this host's VMs and is logged once. The domain collector, by contrast,
                    ' continues with the next host.
                    Try
                        'Check for key press
                        If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                        'Get the Memory Information of A VM
                        For Each item As KeyValuePair(Of String, String) In VMCollectionList
                            ' After a cancel the remaining entries are still enumerated but do
                            ' nothing, and progress stops advancing.
                            If Not mblnReportCollectionCanceled Then
                                strElementName = item.Key
                                objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, strElementName))

                                ' The case-sensitive name check keeps the host's own entry out of
                                ' the table while still counting it toward progress.
                                If Not String.Equals(strElementName, strHostName) Then
                                    rsData.AddNew()
                                    rsData("Domain Name") = strDomainName

                                    Dim vmNameArray As String() = Nothing
                                    Dim vmNameElement As String() = New String(0) {strElementName}
                                    vmNameArray = vmNameElement
                                    'Memory attributes
                                    strUpTime = ""
                                    strHeartbeat = ""
                                    strAssignedMemory = ""
                                    strMemoryAvailable = ""
                                    strGuestOperatingSystem = ""
                                    intAvailableMemoryBuffer = 0
                                    shtNumberOfProcessors = 0
                                    shtProcessorLoad = 0
                                    lngMaximumMemorySize = 0
                                    lngMinimumMemorySize = 0
                                    lngStartupMemory = 0
                                    blnDynamicMemoryEnabled = False
                                    lngMemoryWeight = 0
                                    usMemoryBuffer = 0
                                    strAllocationUnits = ""
                                    strNotes = ""
                                    strVMStatus = ""
                                    lngMemoryDemand = 0

                                    HyperVFunctions.GetVMMemoryStatus(strHostName, strElementName, mstrUserName, mstrPassword, strVMStatus)

                                    commonutilities.VMSummaryInformation.GetMemoryInformation(vmNameArray, processTargetScope, lngMaximumMemorySize, lngMinimumMemorySize, lngStartupMemory, blnDynamicMemoryEnabled, usMemoryBuffer, lngMemoryWeight, strAllocationUnits)
                                    If item.Value = "Running" Then
                                        commonutilities.VMSummaryInformation.GetSummaryInformation(vmNameArray,
                                                                                                   processTargetScope,
                                                                                                   strUpTime,
                                                                                                   "",
                                                                                                   strHeartbeat,
                                                                                                   strAssignedMemory,
                                                                                                   strMemoryAvailable,
                                                                                                   strGuestOperatingSystem,
                                                                                                   intAvailableMemoryBuffer,
                                                                                                   shtNumberOfProcessors,
                                                                                                   shtProcessorLoad,
                                                                                                   strNotes)
                                    End If
                                    Try
                                        ' Same derivation as in the domain loop: an empty assigned
                                        ' memory or memory available leaves demand at 0.
                                        lngMemoryDemand = CType(strAssignedMemory * (100 - CType(strMemoryAvailable, Double)) / 100, ULong)
                                    Catch ex As Exception
                                    End Try
                                    'Memory Header attributes
                                    rsData("Host Name") = strHostName
                                    rsData("VM Name") = strElementName
                                    rsData("State") = item.Value
                                    rsData("Startup Memory (MB)") = lngStartupMemory
                                    rsData("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                                    rsData("Minimum Memory (MB)") = lngMinimumMemorySize
                                    rsData("Maximum Memory (MB)") = lngMaximumMemorySize
                                    If Not String.IsNullOrEmpty(strAssignedMemory.ToString) Then
                                        rsData("Assigned Memory (MB)") = strAssignedMemory
                                    End If
                                    rsData("Memory Buffer (%)") = usMemoryBuffer
                                    rsData("Memory Weight") = lngMemoryWeight
                                    rsData("Memory Demand (MB)") = lngMemoryDemand
                                    rsData("Status") = strVMStatus
                                    rsData("Status Recorded as on") = System.DateTime.Now
                                    rsData.Update()
                                End If
                                ' Progress is counted outside the name check, so skipped host
                                ' entries also advance the bar.
                                lngLoopCount = lngLoopCount + 1
                                objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)
                            End If
                        Next
                    Catch ex As Exception
                        ' The error is logged against the host, and execution falls through to
                        ' close the recordset and connection.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                    End Try
                    'Close the recordset and connection object
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        blnCloseRecordset = True
                        CloseRecordset(rsData, blnCloseRecordset)
                    Else
                        CloseRecordsetEx(rsData)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(conConnection)
                Else
                    CloseDBConnectionEx(conConnection)
                End If
            End If
        Catch ex As Exception
            ' The outer Catch logs against mstrHostName. Any connection open at that point is not
            ' closed here.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
        End Try
    End Sub

    ''' <summary>
    ''' Collection of Information related to Memory Statistics of a specific VM in Hyper-V
    ''' </summary>
    'to get a  requested single VM memory information
    Private Sub GetMemoryInfoOfAVM(ByVal strDatabaseName As String)
        ' Collects one VM named by mstrVMName on mstrHostName, so both fields must be set before
        ' the call. In host mode, PrepareReport calls this repeatedly with different VM names.
        Dim lngLoopMax As Integer
        Dim lngLoopCount As Integer
        Dim blnOpenConnectionSucceeded As Boolean = False
        Dim blnOpenRecordsetSucceeded As Boolean = False
        Dim conConnection As Object = Nothing
        Dim rsData As Object = Nothing
        Dim blnCloseRecordset As Boolean
        Dim strDomainName As String
        Dim strHostName As String
        Dim VMCollectionList As New Dictionary(Of String, String)
        Dim strElementName As String
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strAssignedMemory As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtNumberOfProcessors As UShort = 0
        Dim shtProcessorLoad As UShort = 0
        Dim lngMaximumMemorySize As ULong = 0
        Dim lngMinimumMemorySize As ULong = 0
        Dim lngStartupMemory As ULong = 0
        Dim lngMemoryWeight As UInt32 = 0
        Dim usMemoryBuffer As UInt32 = 0
        Dim blnDynamicMemoryEnabled As Boolean
        Dim strAllocationUnits As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strVMStatus As String = String.Empty
        Dim lngMemoryDemand As ULong = 0
        Dim lngPingStatus As Long
        Dim objManagementPath As System.Management.ManagementPath = Nothing
        Dim processTargetScope As ManagementScope = Nothing
        Try
            ' The host, domain and VM all come from shared fields. Nothing is passed in except the
            ' database name.
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' strElementName is set but not used further. The code below reads mstrVMName
            ' directly.
            strElementName = mstrVMName
            'Get the number of records for the progress bar
            lngLoopMax = 0
            lngPingStatus = 0

            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    Dim strWindowsVersion As String

                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                    Else
                        processTargetScope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                    End If

                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase)) Then
                        processTargetScope.Options.Username = mstrUserName
                        processTargetScope.Options.Password = mstrPassword
                    End If

                    processTargetScope.Connect()
                    If processTargetScope.IsConnected Then

                        VMCollectionList = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        If VMCollectionList IsNot Nothing AndAlso VMCollectionList.Count > 0 Then
                            ' The maximum is 1 whatever the dictionary size, since only one VM is
                            ' written.
                            lngLoopMax = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' Unlike host mode, a scope that does not connect is logged here and ends
                        ' the method before the database is opened.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                Exit Sub
            End If

            ' The description names the requested VM, and the bar holds at most one step.
            objProcessingDlg.SetMaxProgressBarValue(lngLoopMax)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)
            'Open the recordset
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenConnection(conConnection, strDatabaseName)
                blnOpenRecordsetSucceeded = OpenRecordSet(rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2", conConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            Else
                'Open the connection to the database
                blnOpenConnectionSucceeded = OpenDBConnectionEx(conConnection, strDatabaseName)
                blnOpenRecordsetSucceeded = OpenRecordsetEx(conConnection, rsData, "select * from " & GetSQLTablesPrefixName("Memory", TimeStamp) & "tblMemoryStatus where 1=2")
            End If

            If blnOpenConnectionSucceeded = True Then
                If blnOpenRecordsetSucceeded = True Then
                    Try
                        'Check for key press
                        If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))

                        ' Nothing is written, and progress stays at zero, when the requested name
                        ' equals the host name or a cancel has been raised. The name comparison is
                        ' case-sensitive.
                        If Not String.Equals(mstrVMName, strHostName) And mblnReportCollectionCanceled = False Then
                            rsData.AddNew()
                            rsData("Domain Name") = strDomainName

                            Dim vmNameArray As String() = Nothing
                            Dim vmNameElement As String() = New String(0) {mstrVMName}
                            vmNameArray = vmNameElement
                            'Memory attributes
                            strUpTime = ""
                            strHeartbeat = ""
                            strAssignedMemory = ""
                            strMemoryAvailable = ""
                            strGuestOperatingSystem = ""
                            intAvailableMemoryBuffer = 0
                            shtNumberOfProcessors = 0
                            shtProcessorLoad = 0
                            lngMaximumMemorySize = 0
                            lngMinimumMemorySize = 0
                            lngStartupMemory = 0
                            blnDynamicMemoryEnabled = False
                            lngMemoryWeight = 0
                            usMemoryBuffer = 0
                            strAllocationUnits = ""
                            strNotes = ""
                            strVMStatus = ""
                            lngMemoryDemand = 0

                            ' Same per-VM sequence as the other collectors: status text first,
                            ' then memory settings, then live summary only if running.
                            HyperVFunctions.GetVMMemoryStatus(strHostName, mstrVMName, mstrUserName, mstrPassword, strVMStatus)

                            commonutilities.VMSummaryInformation.GetMemoryInformation(vmNameArray, processTargetScope, lngMaximumMemorySize, lngMinimumMemorySize, lngStartupMemory, blnDynamicMemoryEnabled, usMemoryBuffer, lngMemoryWeight, strAllocationUnits)
                            ' The state comes from the dictionary indexed by VM name. A name
                            ' GetVMState did not return throws KeyNotFoundException, which the
                            ' Catch below logs against the host, and Update is not reached for
                            ' that row.
                            If VMCollectionList(mstrVMName).ToString = "Running" Then
                                commonutilities.VMSummaryInformation.GetSummaryInformation(vmNameArray,
                                                                                           processTargetScope,
                                                                                           strUpTime,
                                                                                           "",
                                                                                           strHeartbeat,
                                                                                           strAssignedMemory,
                                                                                           strMemoryAvailable,
                                                                                           strGuestOperatingSystem,
                                                                                           intAvailableMemoryBuffer,
                                                                                           shtNumberOfProcessors,
                                                                                           shtProcessorLoad,
                                                                                           strNotes)
                            End If
                            Try
                                ' An empty assigned memory or memory available makes this throw,
                                ' leaving demand at 0. For example, 4096 assigned with 50
                                ' available gives 2048.
                                lngMemoryDemand = CType(strAssignedMemory * (100 - CType(strMemoryAvailable, Double)) / 100, ULong)
                            Catch ex As Exception
                            End Try
                            'Memory Header attributes
                            rsData("Host Name") = strHostName
                            rsData("VM Name") = mstrVMName
                            rsData("State") = VMCollectionList(mstrVMName).ToString
                            rsData("Startup Memory (MB)") = lngStartupMemory
                            rsData("Dynamic Memory Enabled") = blnDynamicMemoryEnabled.ToString
                            rsData("Minimum Memory (MB)") = lngMinimumMemorySize
                            rsData("Maximum Memory (MB)") = lngMaximumMemorySize
                            ' Assigned memory is written only for a running VM whose summary query
                            ' returned a value.
                            If Not String.IsNullOrEmpty(strAssignedMemory.ToString) Then
                                rsData("Assigned Memory (MB)") = strAssignedMemory
                            End If
                            rsData("Memory Buffer (%)") = usMemoryBuffer
                            rsData("Memory Weight") = lngMemoryWeight
                            rsData("Memory Demand (MB)") = lngMemoryDemand
                            rsData("Status") = strVMStatus
                            rsData("Status Recorded as on") = System.DateTime.Now
                            rsData.Update()
                            ' Progress reaches 1 of 1 only after the row is committed. Any earlier
                            ' failure leaves the bar at zero.
                            lngLoopCount = lngLoopCount + 1
                            objProcessingDlg.SetProgress(lngLoopCount, lngLoopMax)
                        End If
                    Catch ex As Exception
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
                    End Try
                    'Close the recordset and connection object
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        blnCloseRecordset = True
                        CloseRecordset(rsData, blnCloseRecordset)
                    Else
                        CloseRecordsetEx(rsData)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(conConnection)
                Else
                    CloseDBConnectionEx(conConnection)
                End If
            End If
        Catch ex As Exception
            ' Failures outside the inner block, such as a ping check exception or a Connect
            ' failure, are logged against mstrHostName rather than the VM.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, C_MODULENAME, "GetCurrentStatusReport", "Memory", TimeStamp)
        End Try
    End Sub
#End Region

End Class

End Namespace
