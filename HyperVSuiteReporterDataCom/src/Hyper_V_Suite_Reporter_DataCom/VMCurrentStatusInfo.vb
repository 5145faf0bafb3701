' Collects current Hyper-V machine status for a report run and stores it as rows in a
' timestamp-prefixed tblCurrentStatus table. CollectData saves the run parameters into shared
' fields and shows a progress dialog that holds this object. PrepareReport then picks the domain,
' host or single-machine collector from the tab name and the mVariables resource flags, closes the
' dialog, and records whether the run finished or was canceled. Each collector pings a host, runs
' the hosting check, picks the WMI virtualization namespace from the host's Windows version, reads
' the machine-to-state map and appends rows through an empty recordset. Every open and close
' branches on ADConnectionManager.BackEndDatabase. objProcessingDlg and the cancel flag are shared
' by the dialog's cancel event and the collectors, so CollectData must run before PrepareReport,
' and the connection properties must be set before either.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' Collects the live state of every virtual machine on one or more hosts and appends one row per
''' machine, or one per logged-on user of a running machine, to the CurrentStatus table. The scope
''' is a domain, a single host or a single machine, as chosen by mVariables. The ProgId registers
''' the class for COM clients under that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.ComputerStatusInfo")> _
Public Class VMCurrentStatusInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Passed as the module name to every WriteToLog and SetErrorInfo call in this class, so log
    ''' and error entries from these collectors can be traced back here.
    ''' </summary>
    Private Const mstrModuleName As String = "DataCollection-VMCurrentStatusInfo"

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on objProcessingDlg_onReportCollectionCanceled
    ''' follows whichever dialog is assigned. CollectData replaces it on every call, and
    ''' PrepareReport and the collectors report progress through it, so they need CollectData to
    ''' have run first.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Set by CollectData from its optional strScanProfileName; only read when the domain collector
    ''' runs with scan option 2, where it filters the profile computer list.
    ''' </summary>
    Private mstrProfileName As String
    Private mobjConnectionMgr As Object
    Private lngScanSource As Integer
    ''' <summary>
    ''' Read only by GetCurrentStatusReport under scan option 0: ADGM_DIRECTORY makes it gather the
    ''' domain's computers and read tblServers, and any other value reads tblADServers as it stands.
    ''' </summary>
    Public Property EnumMode As Integer

    ''' <summary>
    ''' Starts as an empty list, so PrepareReport falls back to whole-host collection unless a
    ''' caller supplies names. The setter stores the caller's list reference, so later changes the
    ''' caller makes to that list are seen here; assigning Nothing also falls back to the host path.
    ''' </summary>
    Private mstrScheduleVMCollection As List(Of String) = New List(Of String)
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mstrScheduleVMCollection = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobjConnectionMgr = value
        End Set
    End Property

    ''' <summary>
    ''' Besides the field, the setter copies the path into ApplicationState.gstrAppPath, so code
    ''' that reads the shared application state sees the same folder.
    ''' </summary>
    Public Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal value As String)
            mstrAppPath = value

            ApplicationState.gstrAppPath = value
        End Set
    End Property


    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal value As String)
            mstrErrorLogFile = value
        End Set
    End Property
    ''' <summary>
    ''' The host that the host-level and single-machine collectors connect to; the domain collector
    ''' takes host names from its table instead.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property
    ''' <summary>
    ''' Machine collected in single-machine mode; PrepareReport overwrites it with each scheduled
    ''' name before calling GetCurrentStatusReportforVM.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property
    ''' <summary>
    ''' Pairs with ConnectAsUser: WMI credentials are applied to a scope only when both are
    ''' non-empty and the target host is not this computer.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property
    ''' <summary>
    ''' Filters the domain collector's host list, is written as the Domain Name of host and machine
    ''' rows, and keys the completion status in domain mode.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal value As String)
            mstrDomainName = value
        End Set
    End Property

    ''' <summary>
    ''' Also passed to the hosting check, Windows version, VM state, replication health and
    ''' current-user lookups, even when the WMI scope itself runs under the current identity.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Adds a backslash between mstrAppPath and the file name only when the path lacks a trailing
    ''' one: C:\App with report.log gives C:\App\report.log, and C:\App\ gives the same result. An
    ''' empty app path yields \report.log. strFileName is ByRef but never changed.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        CurrentPath = mstrAppPath & IIf(Right$(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function
    ''' <summary>
    ''' Stores the run parameters in the fields the collectors read, then builds and shows the
    ''' progress dialog with this object attached as its data collector. A window handle of zero
    ''' marks the run as scheduled, with no client window. No data is collected in this method
    ''' itself.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Int16, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        ' Any failure while setting up or showing the dialog is written to the log with the method
        ' name and swallowed, so the caller gets no error back.
        On Error GoTo ErrHandler

        mstrReportID = strReportID
        mClientWndHandle = lngWndHandle
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrProfileName = strScanProfileName

        ' A new dialog per run; because the field is WithEvents, the cancel handler moves to this
        ' instance and stops listening to any earlier one.
        objProcessingDlg = New ProgressDialog
        Dim frmProgress As New ProgressDialog2

        ' The ProgressDialog2 form is wrapped by ProgressDialog, which is the object the rest of
        ' this class talks to.
        objProcessingDlg.ProgressDialog = frmProgress

        objProcessingDlg.DataCollectorObject = Me

        ' A zero handle, as in a scheduled run, gives True; any other handle gives False.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        ' The cancel button is shown but starts disabled; PrepareReport disables it again before
        ' collecting, and any press that gets through raises onReportCollectionCanceled.
        objProcessingDlg.ShowCancelButton(True)
        objProcessingDlg.CancelButtonEnabled = False

        objProcessingDlg.ShowDialog()
        Exit Sub
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")
    End Sub

    ''' <summary>
    ''' Runs collection for the Summary tab only, choosing the collector from the resource flags in
    ''' mVariables, then closes the dialog and writes the run's completion status. Any other tab
    ''' name collects nothing but still records a status. It relies on objProcessingDlg from
    ''' CollectData; without it the first dialog call fails into the error handler.
    ''' </summary>
    Public Sub PrepareReport()

        ' Errors are logged and control resumes at ExitProc, so the cursor step runs in both
        ' outcomes; an error before CloseDialog leaves the dialog open and skips the status write.
        On Error GoTo ErrHandler

        Dim strReportCollectionStatus As String

        Dim strCollectionDateAndTime As String = String.Empty
        objProcessingDlg.EnableCancelButton(False)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        Cursor.Current = Cursors.Default


        ' Trim lets a tab name with surrounding spaces still match Summary.
        Select Case mstrTabName.Trim
            Case "Summary"
                ' The flags are tested in the order domain, host, machine, so if more than one is
                ' set only the first applies; the status write below uses the same order.
                If mVariables.IS_RESOURCE_DOMAIN Then
                    ' miScanOption, stored by CollectData, becomes the enumeration mode that picks
                    ' the host-list table.
                    GetCurrentStatusReport(miScanOption, mstrReportDBName)
                ElseIf mVariables.IS_RESOURCE_HOST Then
                    ' A scheduled host run with names collects just those machines; a Nothing or
                    ' empty list collects every machine on the host. For example, a list of A and
                    ' B runs the single-machine collector twice, first with mstrVMName set to A,
                    ' then to B.
                    If Not IsNothing(mstrScheduleVMCollection) Then
                        If mstrScheduleVMCollection.Count >= 1 Then
                            For Each VMName As String In mstrScheduleVMCollection
                                ' The single-machine collector reads mstrVMName rather than a
                                ' parameter, so the field must be set before each call; it is left
                                ' holding the last name.
                                mstrVMName = VMName
                                GetCurrentStatusReportforVM(mstrReportDBName)
                            Next
                        Else
                            GetCurrentStatusReportForHost(mstrReportDBName)
                        End If
                    Else
                        GetCurrentStatusReportForHost(mstrReportDBName)

                    End If
                ElseIf mVariables.IS_RESOURCE_VM Then
                    GetCurrentStatusReportforVM(mstrReportDBName)
                End If
        End Select

        ' The dialog is closed once all collection has finished, before the completion status is
        ' worked out.
        objProcessingDlg.CloseDialog()

        ' Completion is only ever set to True here, and only when the cancel flag stayed False.
        If Not mblnReportCollectionCanceled Then
            mblnReportCollectionComplete = True
        End If

        ' D records a finished run; C replaces it when mblnReportCollectionComplete is False,
        ' which after the step above means the run was canceled and the flag was not already True.
        strReportCollectionStatus = "D"

        If Not mblnReportCollectionComplete Then
            strReportCollectionStatus = "C"
        End If

        ' Built from the current local time as a two-digit day, abbreviated month name, four-digit
        ' year and a 12-hour clock with an AM or PM marker; hh keeps the hour to two digits.
        strCollectionDateAndTime = Format(DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status is keyed by the domain, host or machine name matching the resource type; with
        ' no flag set, no status is written at all.
        If mVariables.IS_RESOURCE_DOMAIN Then
            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "CurrentStatus", TimeStamp, strCollectionDateAndTime)
        ElseIf mVariables.IS_RESOURCE_HOST Then
            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "CurrentStatus", TimeStamp, strCollectionDateAndTime)
        ElseIf mVariables.IS_RESOURCE_VM Then
            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "CurrentStatus", TimeStamp, strCollectionDateAndTime)
        End If
ExitProc:
        ' Reached after both a normal finish and a logged error, so the wait cursor is set either
        ' way.
        Cursor.Current = Cursors.WaitCursor
        Exit Sub
ErrHandler:
        mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")
        ' Resume clears the error and continues at ExitProc.
        Resume ExitProc
    End Sub

    ''' <summary>
    ''' Raised by the dialog when cancel is pressed. The collectors read the flag only between hosts
    ''' or machines, so the one in progress completes its rows before the loop stops; PrepareReport
    ''' then treats the run as not complete.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        mblnReportCollectionCanceled = True
    End Sub
    ''' <summary>
    ''' Domain-wide collection: reads the host list from a table chosen by iEnumMode, then for each
    ''' reachable host writes one row per virtual machine (one per logged-on user of a running
    ''' machine). A failure on one host is logged and the loop moves on to the next host.
    ''' </summary>
    Private Sub GetCurrentStatusReport(ByVal iEnumMode As Short, ByVal strDatabaseName As String)

        ' Counts hosts handled, whether they produced rows, were skipped or failed, so the
        ' progress bar reaches the record count at the end of a full pass.
        Dim intLoopIndex As Integer = 0
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim strTableName As String = ""
        Dim rsVM As Object = Nothing
        Dim objInsertConnection As Object = Nothing
        Dim objDeviceRecordSet As Object = Nothing
        Dim iObjConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim objHostListConnection As Object = Nothing
        Dim objHostListRecordSet As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim strTVRetrieveData As String = ""
        Dim objMngPath As ManagementPath = Nothing
        Dim lngPingStatus As Long

        Dim objManagementScope As System.Management.ManagementScope
        Dim arrVirtualConnectionDetails() As String = Nothing
        Dim listVirtualMachine As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim kvpVM As KeyValuePair(Of String, String)
        Dim dictcurrentusers As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)
        Dim strCondition As String = String.Empty
        Dim intrecordcount As Integer = 0
        Dim strMachine As String
        Dim strDomain As String
        Dim strVMName As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim strHostListQuery As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strWindowsVersion As String
        Dim strMemoryAvailable As String = ""
        Dim strNotes As String = ""
        Dim strReplicationHealth As String = ""
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtProcessorLoad As UInt16 = 0
        Dim shtNumberOfProcessors As UInt16 = 0
        Try
            ' Every host-list source is filtered to mstrDomainName; mode 2 narrows it further by
            ' profile.
            strCondition = "[Domain Name] = " & Quotes(mstrDomainName)
            ' iEnumMode is the scan option from CollectData: 0 reads a domain server table, 1 the
            ' domain summary hosts list, 2 the profile computer list for mstrProfileName.
            Select Case iEnumMode
                Case Is = 0
                    If (EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY) Then
                        ' In directory mode the domain's computers are gathered first, before the
                        ' tblServers query below is built and run against the same database.
                        Call HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, "CurrentStatus", TimeStamp)
                        strTVRetrieveData = strDatabaseName
                        ' Every table name carries the prefix that GetSQLTablesPrefixName derives
                        ' from the CurrentStatus report type and TimeStamp, the same prefix used
                        ' for tblCurrentStatus below.
                        strTableName = GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblServers"
                    Else
                        strTVRetrieveData = strDatabaseName
                        strTableName = GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblADServers"
                    End If
                Case Is = 1
                    strTVRetrieveData = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblDomainSummaryHostsList"

                Case Is = 2
                    strTVRetrieveData = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblProfileComputerList"
                    ' With a profile, the WHERE clause becomes the domain test AND [Profile Name]
                    ' equal to the quoted profile name, so hosts of other profiles in the same
                    ' domain are left out.
                    strCondition &= " AND [Profile Name] = " & Quotes(mstrProfileName)

            End Select
            strHostListQuery = "SELECT * from " + strTableName + " WHERE " + strCondition

            ' The same table and condition feed both this count and the host-list query, so the
            ' progress maximum matches the number of rows the loop will visit.
            intrecordcount = HyperVFunctions.GetRecordCount(strTableName, strDatabaseName, "CurrentStatus", strCondition)
            objProcessingDlg.SetMaxProgressBarValue(intrecordcount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intLoopIndex, intrecordcount)

            ' The MDB branch opens with explicit options: forward-only and client-side, optimistic
            ' locking for inserts and read-only for the host list. The other branch uses the Ex
            ' helpers. Each branch must be matched by the same branch when closing below.
            If (ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB) Then
                blnInsertConnOpen = OpenConnection(objInsertConnection, strDatabaseName)

                ' The condition 1=2 is never true, so the recordset opens empty; it only supplies
                ' tblCurrentStatus's columns so AddNew and Update can append rows.
                blnInsertRsOpen = OpenRecordSet(rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2", objInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                ' The host list is opened only after the insert side is ready, so no host is read
                ' without a place to write its rows.
                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenConnection(objHostListConnection, strDatabaseName)

                    blnHostListRsOpen = OpenRecordSet(objHostListRecordSet, strHostListQuery, objHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            Else
                blnInsertConnOpen = OpenDBConnectionEx(objInsertConnection, strDatabaseName)

                blnInsertRsOpen = OpenRecordsetEx(objInsertConnection, rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2")

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenDBConnectionEx(objHostListConnection, strDatabaseName)

                    blnHostListRsOpen = OpenRecordsetEx(objHostListConnection, objHostListRecordSet, strHostListQuery)
                End If
            End If

            ' The nested checks mirror the opens: each close below runs only for a resource that
            ' opened, and they run innermost first, host list before insert.
            If blnInsertConnOpen = True Then
                If blnInsertRsOpen Then
                    If blnHostListConnOpen = True Then
                        If blnHostListRsOpen Then


                            ' Cancel is checked before each host; the flag set by the dialog's
                            ' event ends the loop at the next host boundary.
                            Do While Not mblnReportCollectionCanceled And Not objHostListRecordSet.EOF
                                ' A per-host Try: a failure is logged under that host's name, and
                                ' the loop still advances progress and moves to the next record.
                                Try
                                    ' GetInputState reports pending input, and only then is
                                    ' DoEvents called, letting the dialog handle a cancel click
                                    ' once per host.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        Application.DoEvents()
                                    End If
                                    ' Cleared per host so a scope, path or user list from the
                                    ' previous host is never reused.
                                    objManagementScope = Nothing
                                    objMngPath = Nothing
                                    dictcurrentusers = Nothing
                                    ' Host Name and Domain Name are read from every host-list
                                    ' table; the row's own domain, not mstrDomainName, goes to the
                                    ' hosting check and into the written rows.
                                    strMachine = objHostListRecordSet("Host Name").Value()
                                    strDomain = objHostListRecordSet("Domain Name").Value()

                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strMachine))
                                    ' lngPingStatus goes to SetErrorInfo as the error code when the ping
                                    ' check fails.
                                    lngPingStatus = 0
                                    If HyperVFunctions.IsHostPinging(strMachine, lngPingStatus) = True Then

                                        ' A host that answers ping but fails the hosting check is
                                        ' skipped without any error entry.
                                        If HyperVFunctions.IsHostingComputerSystem(strMachine, mstrUserName, mstrPassword, strDomain) = True Then
                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strMachine, mstrUserName, mstrPassword)
                                            ' Version strings starting 6.0 or 6.1 use the
                                            ' root\virtualization namespace, and anything else
                                            ' uses root\virtualization\v2. For example, 6.1.7601
                                            ' picks the first and 6.3.9600 the second. A Nothing
                                            ' version throws here, which the per-host Catch logs.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization")
                                            Else
                                                objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both user name and
                                            ' password are non-empty and the host is not this
                                            ' computer, compared ignoring case. WMI refuses
                                            ' explicit credentials on local connections, so the
                                            ' local host runs under the current identity.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strMachine.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objManagementScope.Options.Username = mstrUserName
                                                objManagementScope.Options.Password = mstrPassword
                                            End If
                                            ' A failed Connect throws, sending this host to the
                                            ' per-host Catch with no rows written.
                                            objManagementScope.Connect()

                                            If objManagementScope.IsConnected Then
                                                ' The result maps each name to its state text; its
                                                ' count is not used for progress, which counts hosts
                                                ' in this method.
                                                listVirtualMachine = HyperVFunctions.GetVMState(strMachine, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                If (Not listVirtualMachine Is Nothing) Then
                                                    If (listVirtualMachine.Count > 0) Then
                                                        For Each kvpVM In listVirtualMachine
                                                            strVMName = kvpVM.Key
                                                            ' An entry whose name equals the host name, compared
                                                            ' case-sensitively, is treated as the host itself
                                                            ' and gets no row.
                                                            If String.Equals(strVMName, strMachine) = False Then
                                                                ' The row is opened before any details are read;
                                                                ' both branches below fill it and call Update.
                                                                rsVM.AddNew()
                                                                rsVM("Domain Name") = strDomain
                                                                arrVirtualConnectionDetails = Nothing
                                                                ' GetSummaryInformation takes the machine's name in
                                                                ' a one-element array.
                                                                arrVirtualConnectionDetails = New String() {strVMName}


                                                                ' Every figure is reset per machine, so a stopped
                                                                ' machine, which skips the summary call, gets blanks
                                                                ' and zeros instead of the previous machine's
                                                                ' values.
                                                                strUpTime = ""
                                                                strHeartbeat = ""
                                                                strMemoryUsage = ""
                                                                strMemoryAvailable = ""
                                                                strGuestOperatingSystem = ""

                                                                intAvailableMemoryBuffer = 0
                                                                shtNumberOfProcessors = 0
                                                                shtProcessorLoad = 0
                                                                strNotes = ""
                                                                strReplicationHealth = ""
                                                                ' A fresh empty user map sends a non-running machine
                                                                ' to the single no-user row below.
                                                                dictcurrentusers = New Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)

                                                                ' Replication health is fetched for every machine,
                                                                ' running or not.
                                                                Call HyperVFunctions.GetReplicationHealth(strMachine, strVMName, mstrUserName, mstrPassword, strReplicationHealth)

                                                                ' Only the exact state text Running triggers the
                                                                ' summary and user lookups; any other state keeps
                                                                ' the reset values, so its row shows CPU 0, an empty
                                                                ' up time and no user.
                                                                If kvpVM.Value = "Running" Then
                                                                    Call HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(arrVirtualConnectionDetails, objManagementScope, strUpTime, "", strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, shtNumberOfProcessors, shtProcessorLoad, strNotes)
                                                                    dictcurrentusers = HyperVFunctions.GetCurrentUsers(strVMName, mstrUserName, mstrPassword)
                                                                End If

                                                                If Not IsNothing(dictcurrentusers) And dictcurrentusers.Count > 0 Then
                                                                    ' With logged-on users, the row opened above holds
                                                                    ' the first user, and each later user's row repeats
                                                                    ' the same machine figures: three users give three
                                                                    ' rows, and none gives one no-user row.
                                                                    Dim blnFirstUser As Boolean = True
                                                                    For Each loggedonuserkvp In dictcurrentusers
                                                                        ' Each further user gets a row of its own.
                                                                        If Not blnFirstUser Then
                                                                            rsVM.AddNew()
                                                                            rsVM("Domain Name") = strDomain
                                                                        End If
                                                                        blnFirstUser = False
                                                                        rsVM("Host Name") = strMachine
                                                                        rsVM("VM Name") = strVMName
                                                                        rsVM("State") = kvpVM.Value
                                                                        ' The CPU column is filled from the processor load.
                                                                        rsVM("CPU Usage (%)") = shtProcessorLoad

                                                                        ' Memory is written only when the summary gave
                                                                        ' non-blank text. TryParse uses the current culture
                                                                        ' and leaves 0 when the text does not parse, so 2048
                                                                        ' becomes 2048 and text like n/a becomes 0.
                                                                        If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                                                            Dim dblMemoryUsage As Double
                                                                            Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                                                            rsVM("Memory Usage (MB)") = dblMemoryUsage
                                                                        End If
                                                                        rsVM("Up Time") = strUpTime
                                                                        rsVM("Replication Health") = strReplicationHealth
                                                                        rsVM("Currently Logged on User") = loggedonuserkvp.Value.userName
                                                                        rsVM("User Logged on Since") = loggedonuserkvp.Value.sessionStartTime
                                                                        ' Taken per row, so the rows for one machine's users
                                                                        ' can carry slightly different times.
                                                                        rsVM("Status Recorded as on") = DateTime.Now

                                                                        ' Each row is committed on its own; rows already
                                                                        ' updated stay written even if a later machine or
                                                                        ' host fails.
                                                                        rsVM.Update()
                                                                    Next
                                                                Else
                                                                    rsVM("Host Name") = strMachine
                                                                    rsVM("VM Name") = strVMName
                                                                    rsVM("State") = kvpVM.Value
                                                                    rsVM("CPU Usage (%)") = shtProcessorLoad

                                                                    If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                                                        Dim dblMemoryUsage As Double
                                                                        Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                                                        rsVM("Memory Usage (MB)") = dblMemoryUsage
                                                                    End If
                                                                    rsVM("Up Time") = strUpTime
                                                                    rsVM("Replication Health") = strReplicationHealth
                                                                    ' Written for every machine without users, including
                                                                    ' every non-running machine.
                                                                    rsVM("Currently Logged on User") = "No user has logged in"
                                                                    rsVM("Status Recorded as on") = DateTime.Now
                                                                    rsVM.Update()
                                                                End If

                                                            End If

                                                        Next
                                                    End If
                                                End If

                                            End If
                                        End If
                                    Else
                                        ' A host that does not answer ping gets an error entry
                                        ' carrying the ping status code.
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReport", "CurrentStatus", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Inside a Catch, Visual Basic fills Err from the caught
                                    ' exception, so Err.Number and Err.Description describe ex.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "CurrentStatus", TimeStamp)
                                End Try
                                ' Advanced for every host, including skipped and failed ones,
                                ' because it runs after the per-host Try.
                                intLoopIndex = intLoopIndex + 1
                                objProcessingDlg.SetProgress(intLoopIndex, intrecordcount)
                                objHostListRecordSet.MoveNext()


                            Loop

                            ' The host list closes before its connection, and both close before
                            ' the insert recordset and its connection.
                            If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(objHostListRecordSet, True)
                            Else
                                CloseRecordsetEx(objHostListRecordSet)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                            CloseConnection(objHostListConnection)
                        Else
                            CloseDBConnectionEx(objHostListConnection)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(rsVM, True)
                    Else
                        CloseRecordsetEx(rsVM)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objInsertConnection)
                Else
                    CloseDBConnectionEx(objInsertConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-host Try, such as while counting or opening the tables, are
            ' logged against the domain name.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "CurrentStatus", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Host-level collection: writes one row per virtual machine on mstrHostName (one per
    ''' logged-on user of a running machine). If the host has no machines, the method returns
    ''' without a row or an error entry.
    ''' </summary>
    Private Sub GetCurrentStatusReportForHost(ByVal strDatabaseName As String)

        Dim intLoopIndex As Integer = 0
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim rsVM As Object = Nothing
        Dim objInsertConnection As Object = Nothing
        Dim iObjConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim objHostListConnection As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim objMngPath As ManagementPath = Nothing
        Dim lngPingStatus As Long

        Dim objManagementScope As System.Management.ManagementScope
        Dim arrVirtualConnectionDetails() As String = Nothing
        Dim listVirtualMachine As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim kvpVM As KeyValuePair(Of String, String)
        Dim dictcurrentusers As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails) = Nothing
        Dim strVMName As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strWindowsVersion As String
        Dim strMemoryAvailable As String = ""
        Dim strNotes As String = ""
        Dim strReplicationHealth As String = ""
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtProcessorLoad As UInt16 = 0
        Dim shtNumberOfProcessors As UInt16 = 0
        Try
            objManagementScope = Nothing
            objMngPath = Nothing

            ' Takes the host and domain from the fields set through HostName and DomainName.
            Dim strMachine As String = mstrHostName
            Dim strDomain As String = mstrDomainName

            lngPingStatus = 0
            Dim intVMCount As Integer = 0


            ' A host that answers ping but fails the hosting or connection checks leaves
            ' intVMCount at 0 and listVirtualMachine empty, so no rows are written.
            If HyperVFunctions.IsHostPinging(strMachine, lngPingStatus) = True Then

                If HyperVFunctions.IsHostingComputerSystem(strMachine, mstrUserName, mstrPassword, strDomain) = True Then
                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strMachine, mstrUserName, mstrPassword)
                    ' Same namespace rule as the domain collector: versions starting 6.0 or 6.1
                    ' use root\virtualization, and others use v2.
                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization")
                    Else
                        objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization\v2")
                    End If
                    ' Same credential rule: they are set only when both values are non-empty and
                    ' the host is remote.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strMachine.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    ' A failed Connect throws into the outer Catch, which logs the error and ends
                    ' the method with nothing written.
                    objManagementScope.Connect()

                    If objManagementScope.IsConnected Then
                        ' The state map is fetched once and reused by the insert loop below.
                        listVirtualMachine = HyperVFunctions.GetVMState(strMachine, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        ' AndAlso stops at a Nothing map before Count is read.
                        If (Not listVirtualMachine Is Nothing) AndAlso (listVirtualMachine.Count > 0) Then
                            intVMCount = listVirtualMachine.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If



            Else
                ' A host that fails ping gets an error entry with the ping status code, and the
                ' method returns before opening the database.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReportForHost", "CurrentStatus", TimeStamp)

                Exit Sub
            End If

            ' intVMCount includes the host's own entry, which never advances progress. For
            ' example, a host plus three machines gives a maximum of 4 and a final value of 3.
            objProcessingDlg.SetMaxProgressBarValue(intVMCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intLoopIndex, intVMCount)

            ' Only the insert side is opened here; host mode has no host-list table.
            If (ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB) Then
                blnInsertConnOpen = OpenConnection(objInsertConnection, strDatabaseName)

                ' The where 1=2 condition opens an empty recordset used only to append rows.
                blnInsertRsOpen = OpenRecordSet(rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2", objInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                blnInsertConnOpen = OpenDBConnectionEx(objInsertConnection, strDatabaseName)

                blnInsertRsOpen = OpenRecordsetEx(objInsertConnection, rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2")

            End If

            If blnInsertConnOpen = True Then
                If blnInsertRsOpen Then

                    ' One Try covers the whole machine loop, so an exception on one machine ends
                    ' the loop for the rest. Rows already updated stay in the table, and the error
                    ' is logged under the host name.
                    Try
                        ' Pending input is checked once, before the loop, not per machine.
                        If ApplicationState.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        For Each kvpVM In listVirtualMachine
                            ' Once canceled, the remaining iterations do nothing.
                            If mblnReportCollectionCanceled = False Then
                                strVMName = kvpVM.Key
                                ' The host's own entry, compared case-sensitively, writes no row
                                ' and does not advance progress.
                                If String.Equals(strVMName, strMachine) = False Then
                                    rsVM.AddNew()
                                    rsVM("Domain Name") = strDomain
                                    arrVirtualConnectionDetails = Nothing
                                    arrVirtualConnectionDetails = New String() {strVMName}


                                    strUpTime = ""
                                    strHeartbeat = ""
                                    strMemoryUsage = ""
                                    strMemoryAvailable = ""
                                    strGuestOperatingSystem = ""

                                    intAvailableMemoryBuffer = 0
                                    shtNumberOfProcessors = 0
                                    shtProcessorLoad = 0
                                    strNotes = ""
                                    strReplicationHealth = ""
                                    ' The fresh empty map routes non-running machines to the
                                    ' single no-user row.
                                    dictcurrentusers = New Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)

                                    Call HyperVFunctions.GetReplicationHealth(strMachine, strVMName, mstrUserName, mstrPassword, strReplicationHealth)

                                    ' Only Running machines get summary figures and user lookups;
                                    ' others keep the zeros and blanks reset above.
                                    If kvpVM.Value = "Running" Then
                                        Call HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(arrVirtualConnectionDetails, objManagementScope, strUpTime, "", strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, shtNumberOfProcessors, shtProcessorLoad, strNotes)
                                        dictcurrentusers = HyperVFunctions.GetCurrentUsers(strVMName, mstrUserName, mstrPassword)
                                    End If

                                    If Not IsNothing(dictcurrentusers) And dictcurrentusers.Count > 0 Then
                                        ' For example, two users give two rows with the same
                                        ' machine figures and their own user names and session
                                        ' start times.
                                        Dim blnFirstUser As Boolean = True
                                        For Each loggedonuserkvp In dictcurrentusers
                                            ' Each further user gets a row of its own.
                                            If Not blnFirstUser Then
                                                rsVM.AddNew()
                                                rsVM("Domain Name") = strDomain
                                            End If
                                            blnFirstUser = False
                                            rsVM("Host Name") = strMachine
                                            rsVM("VM Name") = strVMName
                                            rsVM("State") = kvpVM.Value
                                            rsVM("CPU Usage (%)") = shtProcessorLoad

                                            ' Blank memory text leaves the column unset;
                                            ' unparsable text writes 0.
                                            If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                                Dim dblMemoryUsage As Double
                                                Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                                rsVM("Memory Usage (MB)") = dblMemoryUsage
                                            End If

                                            rsVM("Up Time") = strUpTime
                                            rsVM("Replication Health") = strReplicationHealth
                                            rsVM("Currently Logged on User") = loggedonuserkvp.Value.userName
                                            rsVM("User Logged on Since") = loggedonuserkvp.Value.sessionStartTime
                                            rsVM("Status Recorded as on") = DateTime.Now

                                            rsVM.Update()
                                        Next
                                    Else
                                        rsVM("Host Name") = strMachine
                                        rsVM("VM Name") = strVMName
                                        rsVM("State") = kvpVM.Value
                                        rsVM("CPU Usage (%)") = shtProcessorLoad

                                        If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                            Dim dblMemoryUsage As Double
                                            Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                            rsVM("Memory Usage (MB)") = dblMemoryUsage
                                        End If

                                        rsVM("Up Time") = strUpTime
                                        rsVM("Replication Health") = strReplicationHealth
                                        rsVM("Currently Logged on User") = "No user has logged in"
                                        rsVM("Status Recorded as on") = DateTime.Now
                                        rsVM.Update()
                                    End If
                                    ' Progress advances once per machine, however many user rows
                                    ' it produced.
                                    intLoopIndex = intLoopIndex + 1
                                    objProcessingDlg.SetProgress(intLoopIndex, intVMCount)

                                End If
                            End If

                        Next

                    Catch ex As Exception
                        ' Logged under the host name; the recordset and connection are still
                        ' closed below because this Catch sits inside the open checks.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReportForHost", "CurrentStatus", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(rsVM, True)
                    Else
                        CloseRecordsetEx(rsVM)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objInsertConnection)
                Else
                    CloseDBConnectionEx(objInsertConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors before the insert Try, such as a failed Connect or a failed version lookup,
            ' are logged under mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReportForHost", "CurrentStatus", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Single-machine collection: writes the row for mstrVMName on mstrHostName (one per logged-on
    ''' user of a running machine). The host's whole machine list is still fetched, to look up
    ''' this machine's state.
    ''' </summary>
    Private Sub GetCurrentStatusReportforVM(ByVal strDatabaseName As String)

        Dim intLoopIndex As Integer = 0
        Dim blnInsertConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim rsVM As Object = Nothing
        Dim objInsertConnection As Object = Nothing
        Dim iObjConnStatus As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
        Dim objHostListConnection As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim objMngPath As ManagementPath = Nothing
        Dim lngPingStatus As Long

        Dim objManagementScope As System.Management.ManagementScope
        Dim arrVirtualConnectionDetails() As String = Nothing
        Dim listVirtualMachine As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim dictcurrentusers As Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails) = Nothing
        Dim intrecordcount As Integer = 0
        Dim strGuestOperatingSystem As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strWindowsVersion As String
        Dim strMemoryAvailable As String = ""
        Dim strNotes As String = ""
        Dim strReplicationHealth As String = ""
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim shtProcessorLoad As UInt16 = 0
        Dim shtNumberOfProcessors As UInt16 = 0
        Try
            objManagementScope = Nothing
            objMngPath = Nothing

            Dim strMachine As String = mstrHostName
            Dim strDomain As String = mstrDomainName
            ' mstrVMName comes from VMName or, in a scheduled host run, from PrepareReport's loop.
            Dim strVMName As String = mstrVMName


            lngPingStatus = 0



            If HyperVFunctions.IsHostPinging(strMachine, lngPingStatus) = True Then

                ' If the hosting check fails, the map stays empty and intrecordcount stays 0; the
                ' map lookup for the machine below then throws, and the inner Catch logs it.
                If HyperVFunctions.IsHostingComputerSystem(strMachine, mstrUserName, mstrPassword, strDomain) = True Then
                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strMachine, mstrUserName, mstrPassword)

                    If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                        objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization")
                    Else
                        objManagementScope = New ManagementScope("\\" & strMachine & "\root\virtualization\v2")
                    End If
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strMachine.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    objManagementScope.Connect()

                    If objManagementScope.IsConnected Then
                        ' The whole map for the host is fetched; only the entry for strVMName is
                        ' read.
                        listVirtualMachine = HyperVFunctions.GetVMState(strMachine, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        If (Not listVirtualMachine Is Nothing) AndAlso (listVirtualMachine.Count > 0) Then
                            ' Progress in this method has a single step: the one machine.
                            intrecordcount = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' A scope that connects without reporting IsConnected gets an error entry
                        ' for the host, and the method returns.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReportforVM", "CurrentStatus", TimeStamp)
                        Exit Sub
                    End If

                End If
            Else
                ' A host that fails ping gets an error entry with the ping status code, and
                ' nothing is written.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReportforVM", "CurrentStatus", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(intrecordcount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(intLoopIndex, intrecordcount)

            If (ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB) Then
                blnInsertConnOpen = OpenConnection(objInsertConnection, strDatabaseName)

                blnInsertRsOpen = OpenRecordSet(rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2", objInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            Else
                blnInsertConnOpen = OpenDBConnectionEx(objInsertConnection, strDatabaseName)

                blnInsertRsOpen = OpenRecordsetEx(objInsertConnection, rsVM, "select * from " & GetSQLTablesPrefixName("CurrentStatus", TimeStamp) & "tblCurrentStatus where 1=2")

            End If

            If blnInsertConnOpen = True Then
                If blnInsertRsOpen Then

                    Try
                        If ApplicationState.GetInputState() <> 0 Then
                            Application.DoEvents()
                        End If

                        ' The host is named on the description line and the machine on the
                        ' Processing line.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))


                        ' A machine name equal to the host name, or a canceled run, writes
                        ' nothing.
                        If String.Equals(mstrVMName, strMachine) = False And Not mblnReportCollectionCanceled Then

                            rsVM.AddNew()
                            rsVM("Domain Name") = strDomain
                            arrVirtualConnectionDetails = Nothing
                            arrVirtualConnectionDetails = New String() {strVMName}


                            strUpTime = ""
                            strHeartbeat = ""
                            strMemoryUsage = ""
                            strMemoryAvailable = ""
                            strGuestOperatingSystem = ""

                            intAvailableMemoryBuffer = 0
                            shtNumberOfProcessors = 0
                            shtProcessorLoad = 0
                            strNotes = ""
                            strReplicationHealth = ""
                            dictcurrentusers = New Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)

                            Call HyperVFunctions.GetReplicationHealth(strMachine, strVMName, mstrUserName, mstrPassword, strReplicationHealth)

                            ' The state comes from the map by name; a name missing from the map
                            ' throws KeyNotFoundException, which the Catch below logs under the
                            ' host.
                            If listVirtualMachine(strVMName).ToString = "Running" Then
                                Call HyperVCommonUtilities.VMSummaryInformation.GetSummaryInformation(arrVirtualConnectionDetails, objManagementScope, strUpTime, "", strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, shtNumberOfProcessors, shtProcessorLoad, strNotes)
                                dictcurrentusers = HyperVFunctions.GetCurrentUsers(strVMName, mstrUserName, mstrPassword)
                            End If

                            If Not IsNothing(dictcurrentusers) And dictcurrentusers.Count > 0 Then
                                Dim blnFirstUser As Boolean = True
                                ' Same per-user rule as the other collectors: the first user
                                ' reuses the row opened above, and each further user opens a new
                                ' one.
                                For Each loggedonuserkvp In dictcurrentusers
                                    ' Each further user gets a row of its own.
                                    If Not blnFirstUser Then
                                        rsVM.AddNew()
                                        rsVM("Domain Name") = strDomain
                                    End If
                                    blnFirstUser = False
                                    rsVM("Host Name") = strMachine
                                    rsVM("VM Name") = strVMName
                                    ' State is read from the map again for each row, giving the
                                    ' same text as the check above.
                                    rsVM("State") = listVirtualMachine(strVMName).ToString
                                    rsVM("CPU Usage (%)") = shtProcessorLoad

                                    If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                        Dim dblMemoryUsage As Double
                                        Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                        rsVM("Memory Usage (MB)") = dblMemoryUsage
                                    End If
                                    rsVM("Up Time") = strUpTime
                                    rsVM("Replication Health") = strReplicationHealth
                                    rsVM("Currently Logged on User") = loggedonuserkvp.Value.userName
                                    rsVM("User Logged on Since") = loggedonuserkvp.Value.sessionStartTime
                                    rsVM("Status Recorded as on") = DateTime.Now
                                    rsVM.Update()
                                Next
                            Else
                                rsVM("Host Name") = strMachine
                                rsVM("VM Name") = strVMName
                                rsVM("State") = listVirtualMachine(strVMName).ToString
                                rsVM("CPU Usage (%)") = shtProcessorLoad

                                If String.IsNullOrWhiteSpace(strMemoryUsage) = False Then
                                    Dim dblMemoryUsage As Double
                                    Double.TryParse(strMemoryUsage, dblMemoryUsage)
                                    rsVM("Memory Usage (MB)") = dblMemoryUsage
                                End If

                                rsVM("Up Time") = strUpTime
                                rsVM("Replication Health") = strReplicationHealth
                                rsVM("Currently Logged on User") = "No user has logged in"
                                rsVM("Status Recorded as on") = DateTime.Now
                                rsVM.Update()
                                ' Progress reaches 1 of 1 in this branch, for a machine written
                                ' without users.
                                intLoopIndex = intLoopIndex + 1
                                objProcessingDlg.SetProgress(intLoopIndex, intrecordcount)
                            End If

                        End If


                    Catch ex As Exception
                        ' Logged under the host; the close steps below still run.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strMachine, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReportforVM", "CurrentStatus", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(rsVM, True)
                    Else
                        CloseRecordsetEx(rsVM)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase() = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objInsertConnection)
                Else
                    CloseDBConnectionEx(objInsertConnection)
                End If
            End If

        Catch ex As Exception
            ' Errors outside the insert Try, including a failed Connect or version lookup, are
            ' logged under mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReportforVM", "CurrentStatus", TimeStamp)
        End Try
    End Sub

End Class


End Namespace
