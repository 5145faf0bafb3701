Imports Hyper_V_Suite_Common
Imports HyperVMonitoring
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId lets COM clients create this class by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMHardDiskInfo")>
Public Class VMHardDiskInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Local Variables"
    ''' <summary>
    ''' Source name for every WriteToLog and SetErrorInfo entry from this class.
    ''' </summary>
    Private Const MODULE_NAME As String = "DataCollection-VMHardDiskInfo"
    ''' <summary>
    ''' WithEvents is required for the Handles clause on
    ''' objProcessingDlg_onReportCollectionCanceled. Each CollectData call assigns a new dialog.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Profile whose computers are scanned when iScanOption is 2; it filters tblProfileComputerList
    ''' on [Profile Name]. CollectData sets it from its optional last argument, and no other scan
    ''' option reads it.
    ''' </summary>
    Private mstrScanProfileName As String
    Private objConnectionmanager As Object
    Private miConfigNumber As Integer
    ''' <summary>
    ''' Backing field for EnumMode. It keeps the Integer default until the setter runs. Both
    ''' domain-wide methods compare it with ADGroupsEnumMode.ADGM_DIRECTORY when iScanOption is 0 to
    ''' decide whether GetComputersInDomain refreshes the host list first.
    ''' </summary>
    Private _EnumMode As Integer
    ''' <summary>
    ''' Starts as an empty list. The setter may replace it with Nothing, which PrepareReport treats
    ''' like an empty list.
    ''' </summary>
    Private mcolScheduleVMCollection As New List(Of String)
#End Region

#Region "Property"

    ''' <summary>
    ''' 0 makes domain scans with iScanOption 0 enumerate the domain's computers before reading
    ''' them.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            Return _EnumMode
        End Get
        Set(ByVal Value As Integer)
            _EnumMode = Value
        End Set
    End Property
    ''' <summary>
    ''' The list reference itself is stored, so PrepareReport iterates whatever the caller's list
    ''' holds when the run starts. Its entries are read as VM names and written one at a time into
    ''' mstrVMName.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mcolScheduleVMCollection = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            objConnectionmanager = value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the base field mstrAppPath. The setter also copies the value into the
    ''' shared ApplicationState.gstrAppPath, so setting the property keeps both in step. CurrentPath
    ''' joins file names onto the same mstrAppPath.
    ''' </summary>
    Public Overloads Property AppPath() As String
        Get
            Return mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            ApplicationState.gstrAppPath = Value     'Global var for PS purpose
        End Set
    End Property
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Target host for host and VM runs. Those methods ping it, check it, build the WMI scope from
    ''' it and write it into every row. Domain runs take each host from the host-list table instead,
    ''' and host runs key their collection status on this name.
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            mstrHostName = Value
        End Set
    End Property
    ''' <summary>
    ''' Paired with ConnectAsUser. The WMI scope receives explicit credentials only when both are
    ''' non-empty and the target is not this machine. The hosting check, the version lookup,
    ''' GetVMState and the share sessions in the permission methods receive both values as well.
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            mstrPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' Used as the domain filter in domain runs and as the key of the domain's status row. Host and
    ''' VM runs write it unchanged into Domain Name and pass it to the hosting check, while domain
    ''' runs write each host row's own domain.
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            mstrDomainName = Value
        End Set
    End Property
    ''' <summary>
    ''' Target VM for VM runs. In host runs with a schedule list, PrepareReport overwrites it with
    ''' each entry. It also keys the status row in VM runs, and it must match a key returned by
    ''' GetVMState for rows to be written.
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            mstrVMName = Value
        End Set
    End Property
    ''' <summary>
    ''' Account used with ConnectAsPassword. When it is empty, the scope options are not set and the
    ''' scope connects as the current process identity.
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            mstrUserName = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' A backslash is added only when mstrAppPath lacks one: "C:\App" and "C:\App\" both give
    ''' "C:\App\x.log" for "x.log". An empty mstrAppPath gives "\x.log".
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' IIf evaluates both branches and returns Object, which the & operator turns back into
        ' text. Right of an empty string is empty, so an empty path also gets a separator.
        ' strFileName is declared ByRef but is only read.
        Return mstrAppPath & IIf(Not Right(mstrAppPath, 1) = "\", "\", "") & strFileName
    End Function
    ''' <summary>
    ''' Copies the run parameters into the base fields, then shows the progress dialog modally.
    ''' PrepareReport does the collection and closes the dialog through CloseDialog.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
        ' Errors raised anywhere in this method, including any that escape the ShowDialog call,
        ' jump to the label at the end. PrepareReport has its own On Error handler, so failures
        ' during the collection itself are normally logged there and not here.
        On Error GoTo ErrGetDllMachineList
        ' The inner dialog is created fresh on each call and handed to objProcessingDlg through
        ' its ProgressDialog property. This method makes no other use of it after that assignment.
        Dim objProgressDialog As ProgressDialog2
        ' The run parameters go into base fields because PrepareReport takes no arguments.
        ' PrepareReport and the collectors read mstrReportID, miScanOption, mstrReportDBName,
        ' mstrTabName and mstrScanProfileName from these fields. They are all assigned before
        ' ShowDialog, which blocks for as long as the dialog stays open.
        mstrReportID = strReportID
        ' The handle is stored exactly as given. Only its comparison with 0 matters in this class,
        ' and that comparison picks schedule mode a few lines below.
        mClientWndHandle = lngWndHandle
        ' The scan option arrives as a Short. Only the values 0, 1 and 2 pick a host list, and
        ' only the two domain-wide methods read it. Host and VM runs ignore it.
        miScanOption = iScanOption
        mstrReportDBName = strDatabaseName
        mstrResourceName = strResourceName
        mstrTabName = strTabName
        mstrScanProfileName = strScanProfileName
        ' objProcessingDlg is declared WithEvents, so assigning a new instance moves the Handles
        ' subscription to that instance. The cancel handler then listens only to the dialog of the
        ' current run, not to a dialog from an earlier call.
        objProcessingDlg = New ProgressDialog
        objProgressDialog = New ProgressDialog2
        ' ProgressDialog wraps the ProgressDialog2 instance. DataCollectorObject, set on the next
        ' line, gives the dialog a reference back to this collector object.
        objProcessingDlg.ProgressDialog = objProgressDialog
        objProcessingDlg.DataCollectorObject = Me
        ' A window handle of 0 means there is no client window, which is treated as schedule mode.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
        ' ShowCancelButton makes the button visible. CancelButtonEnabled and EnableCancelButton
        ' separately control whether it can be clicked.
        objProcessingDlg.ShowCancelButton(True)
        ' Cancel is shown but starts disabled. PrepareReport disables it again when it starts.
        objProcessingDlg.CancelButtonEnabled = False
        ' ShowDialog blocks until the dialog is closed.
        objProcessingDlg.ShowDialog()
        ' Exit Sub keeps the normal path from running on into the error label below.
        Exit Sub
' Any error here is only logged; the caller gets no error back.
ErrGetDllMachineList:
        ' Err.Number and Err.Description still hold the error that caused the jump. The method
        ' name is passed as a literal here rather than through a constant.
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectData")
    End Sub
    ''' <summary>
    ''' Runs collection for the current tab and resource type, then closes the progress dialog and
    ''' records whether the run finished.
    ''' </summary>
    Public Sub PrepareReport()
        ' Passed to WriteToLog as the source method by the error handler at the end of this
        ' method.
        Const METHOD_NAME As String = "PrepareReport"
        ' Each collector wraps its whole body in Try/Catch, so this handler mostly sees errors
        ' from the dialog calls, from mstrTabName.Trim when the tab name is Nothing, from the
        ' Format call and from writing the collection status.
        On Error GoTo ErrorLabel
        ' Filled only after collection has finished, just before the status is written, so it
        ' records when the run ended rather than when it began.
        Dim strTimeStamp As String = String.Empty
        objProcessingDlg.EnableCancelButton(False)
        objProcessingDlg.SetReportDescription("Preparing to collect report...")
        ' The default cursor is shown while collection runs. Cleanup sets the wait cursor again on
        ' the way out.
        System.Windows.Forms.Cursor.Current = Cursors.Default
        ' Tab names are compared after Trim and are case-sensitive. Any other tab collects nothing
        ' but still closes the dialog and records a status.
        Select Case mstrTabName.Trim
            ' Summary rows go to tblHardDiskInfo. The Permissions case below writes tblHardDiskACL
            ' instead.
            Case "Summary"
                ' The resource flags are tested in the order domain, host, VM, and only the first
                ' true one is acted on. When none is true, nothing is collected. The status block
                ' below uses the same three tests in the same order, so no status row is written
                ' either.
                If IS_RESOURCE_DOMAIN Then
                    GetHardDiskInfo(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' A schedule list with entries collects each listed VM in turn through
                    ' mstrVMName, which keeps the last name afterwards. A Nothing or empty list
                    ' collects the whole host.
                    If Not IsNothing(mcolScheduleVMCollection) Then
                        ' Count >= 1 together with the IsNothing test above means that both
                        ' Nothing and an empty list take the whole-host path.
                        If mcolScheduleVMCollection.Count >= 1 Then
                            ' Each scheduled VM runs the VM-level method in full. The host is
                            ' pinged, checked and connected again for every entry, the write
                            ' connection is opened and closed once per VM, and the progress bar is
                            ' reset to 0 of 1 each time. Cancel is not tested in this loop; each
                            ' call tests the flag itself before writing rows.
                            For Each vmName As String In mcolScheduleVMCollection
                                mstrVMName = vmName
                                GetHardDiskInfoforVM(mstrReportDBName)
                            Next
                        Else
                            ' A host run without schedule entries collects every VM that
                            ' GetVMState returns for mstrHostName.
                            GetHardDiskInfoforHost(mstrReportDBName)
                        End If
                    Else
                        GetHardDiskInfoforHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    ' A VM run uses mstrVMName as it was set through the VMName property.
                    GetHardDiskInfoforVM(mstrReportDBName)
                End If
            ' Permissions use the same resource branches and the same schedule handling as
            ' Summary, but call the ACL methods, which write one row per access rule.
            Case "Permissions"
                If IS_RESOURCE_DOMAIN Then
                    ' The domain-wide permissions scan picks its host list with the same
                    ' iScanOption rules as the domain-wide summary.
                    GetHardDiskACL(miScanOption, mstrReportDBName)
                ElseIf IS_RESOURCE_HOST Then
                    ' With a schedule list, permissions are gathered VM by VM through the VM-level
                    ' method using mstrVMName. Without one, they are gathered for every VM on the
                    ' host.
                    If Not IsNothing(mcolScheduleVMCollection) Then
                        If mcolScheduleVMCollection.Count >= 1 Then
                            For Each vmName As String In mcolScheduleVMCollection
                                mstrVMName = vmName
                                ' Each call opens and closes its own write connection and
                                ' reconnects to the host, as in the Summary branch.
                                GetHardDiskACLforVM(mstrReportDBName)
                            Next
                        Else
                            GetHardDiskACLForHost(mstrReportDBName)
                        End If
                    Else
                        GetHardDiskACLForHost(mstrReportDBName)
                    End If
                ElseIf IS_RESOURCE_VM Then
                    GetHardDiskACLforVM(mstrReportDBName)
                End If
        End Select

        ' The dialog is closed before the status is written. This is the only CloseDialog call in
        ' the class.
        objProcessingDlg.CloseDialog()
        ' A run without cancel is marked complete and recorded as "D". Otherwise the state is "C"
        ' unless mblnReportCollectionComplete was already True.
        If Not mblnReportCollectionCanceled Then mblnReportCollectionComplete = True
        Dim strReportCollectionState As String = "D"
        If Not mblnReportCollectionComplete Then strReportCollectionState = "C"
        ' Format uses the current culture's month abbreviation and AM/PM designator on a 12-hour
        ' clock: two-digit day, month, comma, four-digit year, comma, hh:mm:ss and the designator.
        strTimeStamp = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

        ' The status is keyed by the domain, host or VM name matching the resource type, under the
        ' "HardDisk" report group.
        If IS_RESOURCE_DOMAIN Then
            ' Both the base TimeStamp and the formatted strTimeStamp are passed. A domain run keys
            ' on mstrDomainName, so a run across many hosts records one status row for the whole
            ' domain, not one per host.
            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionState, "HardDisk", TimeStamp, strTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            ' A host run with a schedule list still records a single status under mstrHostName,
            ' not one per scheduled VM.
            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionState, "HardDisk", TimeStamp, strTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            ' In a VM run, mstrVMName still holds the value set through the VMName property,
            ' because only the host branch above overwrites it.
            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionState, "HardDisk", TimeStamp, strTimeStamp)
        End If

' Reached both by falling through after the status is written and through Resume Cleanup from the
' error handler.
Cleanup:
        ' Cleanup runs on every exit, including after an error, and leaves the wait cursor set.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' Stops the normal path from running into ErrorLabel.
        Exit Sub

ErrorLabel:
        ' The error is only logged under MODULE_NAME and METHOD_NAME. SetErrorInfo is not called
        ' here, unlike in the collectors.
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, METHOD_NAME)
        ' After an error, control jumps to Cleanup. If the error came before CloseDialog, this
        ' method neither closes the dialog nor records a status.
        Resume Cleanup
    End Sub

    ''' <summary>
    ''' Raised by the progress dialog. It only sets the flag, which the collection loops read
    ''' between hosts or VMs.
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
        ' This class only ever sets the flag to True. The domain-wide loops test it once per host
        ' row, the host loops once per VM, and the VM-level methods once before writing.
        mblnReportCollectionCanceled = True
    End Sub

    ''' <summary>
    ''' Domain-wide summary. Reads the host list from the report database and, for each reachable
    ''' host that passes IsHostingComputerSystem, writes one tblHardDiskInfo row per disk of each
    ''' VM. Errors per host become SetErrorInfo rows; errors per VM go to the log. Any other
    ''' exception becomes a SetErrorInfo row for the domain.
    ''' </summary>
    Private Sub GetHardDiskInfo(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' The four open flags record which connection and which recordset actually opened. The
        ' nested Ifs after the open calls test them in the same order, so each close runs only for
        ' an object whose open succeeded.
        Dim blnWriteConnOpen As Boolean = False
        Dim blnReadConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        ' Counts host rows visited, failed rows included. It is passed with lngMaxCount to
        ' SetProgress after every row.
        Dim lngProgress As Integer = 0
        ' Set once from GetRecordCount before the host-list recordset is opened. It is the
        ' progress bar's maximum for the whole run.
        Dim lngMaxCount As Integer
        ' The connection and recordset variables are typed Object, so the same variables serve
        ' both backends. Members such as AddNew, Update, EOF and MoveNext are resolved at run
        ' time.
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim objReadConnection As Object = Nothing
        Dim objReadRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim blnReadRsOpen As Boolean = False
        Dim strWhere As String
        Dim strSourceDatabase As String
        Dim strTableName As String = ""
        Dim strSQLQuery As String
        ' Holds the name from the current host row. It is declared outside the loop, so the
        ' per-host Catch can still name the host in SetErrorInfo.
        Dim strComputerName As String = Nothing
        Dim strTempDomainName As String
        Dim strVMName As String = String.Empty
        Dim strHardDiskName As String = String.Empty
        Dim strPermission As String = String.Empty
        Dim strAccessType As String = String.Empty
        Dim strLocation As String = String.Empty
        Dim strVirtualHardDiskPath As String = String.Empty
        Dim strbuiltversion As String = String.Empty
        ' Byte counts written by the disk helpers. Both are reset to 0 for each VM, and a 0 leaves
        ' the matching GB column unset.
        Dim lngHardDiskSize As Long = 0
        Dim lngCurrentSize As Long = 0
        ' True selects the v2 namespace and the GetvirtualHardDiskPath /
        ' GetVirtualHardDiskSettings helpers. False selects the older namespace and the two ForV
        ' helpers. It is set for each host before any VM of that host is read.
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim lngPingStatus As Long
        Dim arrVMName() As String = Nothing
        Dim lstHardDisks As List(Of String) = Nothing
        ' Starts as an empty dictionary and is replaced for each host by the GetVMState result.
        ' That result is keyed by VM name and holds the state text as the value.
        Dim collVMCollectionState As New Dictionary(Of String, String)
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim objLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)

        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every scan option starts from this filter on mstrDomainName. Only option 2 extends
            ' it.
            strWhere = "[Domain Name] = " & Quotes(mstrDomainName)

            ' iScanOption selects the host list. 0 reads the domain's computers, 1 the domain
            ' summary host list, 2 the computers of mstrScanProfileName. Any other value leaves
            ' strTableName empty, so the query and the count name no table.
            If iScanOption = 0 Then
                ' With EnumMode 0 the domain's computers are first written to tblServers by
                ' GetComputersInDomain and then read. Any other EnumMode reads tblADServers as it
                ' stands.
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    ' The refresh runs before the count and the query, so both of them see the
                    ' refreshed list.
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, "HardDisk", TimeStamp)
                    strSourceDatabase = strDatabaseName
                    ' Every table name in this class is GetSQLTablesPrefixName("HardDisk",
                    ' TimeStamp) followed by a base name. The input host lists and the output
                    ' tables of one run therefore share the same prefix.
                    strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblServers"
                Else
                    strSourceDatabase = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strSourceDatabase = strDatabaseName
                ' Option 1 reads the domain summary host list as it stands, with no refresh step
                ' before it.
                strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strSourceDatabase = strDatabaseName
                strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblProfileComputerList"
                ' The profile filter is added to the domain filter, so only rows matching both the
                ' domain and the profile are read.
                strWhere = strWhere & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            ' Example: option 2 for domain CORP and profile Weekly gives SELECT * from, then the
            ' prefixed tblProfileComputerList, then WHERE [Domain Name] = Quotes(CORP) AND
            ' [Profile Name] = Quotes(Weekly). Both values are concatenated into the text exactly
            ' as Quotes returns them.
            strSQLQuery = "SELECT * from " & strTableName & " WHERE " & strWhere

            ' The count uses the same table and filter as strSQLQuery, so the bar's maximum
            ' matches the rows the loop visits.
            lngMaxCount = HyperVFunctions.GetRecordCount(strTableName, strDatabaseName, "HardDisk", strWhere)
            ' The maximum is set before any connection opens. The dialog therefore shows the full
            ' scale even when the opens below fail and the loop never runs.
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            ' Progress starts at 0 of lngMaxCount, and each host row adds one.
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            ' Both backends get a writer and a reader, each on its own connection. The open and
            ' close helpers must come from the same pair for the chosen backend.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                ' OpenConnection returns a Boolean. That flag guards every later use and every
                ' close of this connection.
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                ' "where 1=2" opens the output table with no rows. This recordset only serves
                ' AddNew/Update, so it is opened with optimistic locking, while the host list
                ' below is read-only.
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' The reader is opened only when the writer and its recordset opened.
                If blnWriteConnOpen And blnWriteRsOpen Then
                    ' The reader gets a second connection. The writer's AddNew/Update calls and
                    ' the forward-only read of the host list do not share one connection while
                    ' both are open.
                    blnReadConnOpen = OpenConnection(objReadConnection, strDatabaseName)
                    ' Read-only, forward-only and client-side. The loop only moves forward with
                    ' MoveNext and reads just Host Name and Domain Name.
                    blnReadRsOpen = OpenRecordSet(objReadRecordset, strSQLQuery, objReadConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                ' The non-MDB backend uses the Ex helpers. OpenRecordsetEx takes the connection
                ' first and the recordset second, the reverse of OpenRecordSet, and takes no
                ' cursor or lock arguments.
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")

                ' The reader is opened only when the writer and its recordset opened.
                If blnWriteConnOpen And blnWriteRsOpen Then
                    blnReadConnOpen = OpenDBConnectionEx(objReadConnection, strDatabaseName)
                    blnReadRsOpen = OpenRecordsetEx(objReadConnection, objReadRecordset, strSQLQuery)
                End If
            End If

            ' The four nested levels follow the open order. When an inner open failed, its close
            ' is skipped, but every outer object that did open is still closed below.
            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    If blnReadConnOpen Then
                        If blnReadRsOpen Then
                            ' The cancel flag is checked once per host row. A host already in
                            ' progress finishes all its VMs and disks first.
                            While Not mblnReportCollectionCanceled And Not objReadRecordset.EOF
                                ' This Try covers one host row. Progress and MoveNext sit after
                                ' it, so they run for a failed host as well.
                                Try
                                    ' Messages are pumped only when GetInputState reports pending
                                    ' input. That is what allows a Cancel click to reach
                                    ' objProcessingDlg_onReportCollectionCanceled while this loop
                                    ' runs.
                                    If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                                    'Reset objects holding referrence of WMI Scope and path
                                    objManagementScope = Nothing
                                    objManagementPath = Nothing
                                    objLoggedOnUsers = Nothing
                                    ' The host list tables must provide "Host Name" and "Domain
                                    ' Name". The row's domain, not mstrDomainName, is written to
                                    ' the output and used for the hosting check.
                                    strComputerName = CStr(objReadRecordset("Host Name").Value)
                                    ' CStr converts the field value. A database null in either
                                    ' column throws, and the per-host Catch handles it.
                                    strTempDomainName = CStr(objReadRecordset("Domain Name").Value)
                                    ' The description shows the domain and, on a second line, the
                                    ' host that is now being processed.
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strComputerName))
                                    ' Reset for each host, so a value left by the previous host
                                    ' cannot be recorded against this one.
                                    lngPingStatus = 0
                                    ' IsHostPinging fills lngPingStatus. That value is what
                                    ' SetErrorInfo records as the error number when the host does
                                    ' not respond.
                                    If HyperVFunctions.IsHostPinging(strComputerName, lngPingStatus) Then
                                        ' A host that responds but fails this check, or whose
                                        ' scope does not connect, writes no rows and no error
                                        ' entry, yet still advances the progress bar.
                                        If HyperVFunctions.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strTempDomainName) Then
                                            'Create Scope
                                            strbuiltversion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                                            ' Only version strings starting with "6.0" or "6.1"
                                            ' use the older root\virtualization namespace. Every
                                            ' other value, including an empty string, goes to
                                            ' root\virtualization\v2. blnIsHostingWindows2012 then
                                            ' selects which helper pair reads the disks, so the
                                            ' namespace and the flag must always change together.
                                            If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                                                ' Example: host HV1 reporting a version that begins
                                                ' with 6.1 gives \\HV1\root\virtualization, while
                                                ' one that begins with 6.3 gives
                                                ' \\HV1\root\virtualization\v2. A Nothing version
                                                ' string throws at StartsWith, and the per-host
                                                ' Catch records it.
                                                objManagementScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                                                blnIsHostingWindows2012 = False
                                            Else
                                                objManagementScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                                blnIsHostingWindows2012 = True
                                            End If
                                            ' Credentials are applied only when both user and
                                            ' password are non-empty and the target is not this
                                            ' machine. WMI rejects explicit credentials on a local
                                            ' connection. The match is against
                                            ' Environment.MachineName, ignoring case, so a host
                                            ' listed by a longer name or an address is treated as
                                            ' remote.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                ' The options are set before Connect because Connect
                                                ' uses them when it opens the WMI connection.
                                                objManagementScope.Options.Username = mstrUserName
                                                objManagementScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws on failure. The per-host Try catches
                                            ' it and records it with SetErrorInfo, and the loop
                                            ' continues with the next host row.
                                            objManagementScope.Connect()
                                            'Create Scope ---- End
                                            If objManagementScope.IsConnected Then
                                                ' GetVMState returns VM name to state text. The key
                                                ' drives the disk lookup and the value fills the
                                                ' "State" column.
                                                collVMCollectionState = HyperVFunctions.GetVMState(strComputerName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)

                                                ' A Nothing or empty result writes no rows and no
                                                ' error entry for this host, but the host still
                                                ' counts toward progress.
                                                If Not collVMCollectionState Is Nothing Then
                                                    If collVMCollectionState.Count > 0 Then
                                                        ' Each entry is one VM on this host. Its value is
                                                        ' the state text written to every disk row of that
                                                        ' VM.
                                                        For Each item As KeyValuePair(Of String, String) In collVMCollectionState
                                                            Try
                                                                strVMName = item.Key
                                                                ' An entry whose key equals the host name is
                                                                ' skipped. String.Equals here is ordinal and
                                                                ' case-sensitive, so "HV1" and "hv1" do not match.
                                                                If Not String.Equals(strVMName, strComputerName) Then
                                                                    arrVMName = Nothing
                                                                    arrVMName = New String() {strVMName}
                                                                    ' The disk list and all outputs are reset per VM, so
                                                                    ' a helper that leaves an output unassigned cannot
                                                                    ' carry the previous VM's values into this VM's
                                                                    ' rows. They are not reset between disks of the same
                                                                    ' VM.
                                                                    lstHardDisks = Nothing
                                                                    strHardDiskName = String.Empty
                                                                    strAccessType = String.Empty
                                                                    strPermission = String.Empty
                                                                    strLocation = String.Empty
                                                                    lngHardDiskSize = 0
                                                                    strVirtualHardDiskPath = String.Empty
                                                                    lngCurrentSize = 0
                                                                    If blnIsHostingWindows2012 Then
                                                                        ' On v2 hosts the path helper lists the VM's disk
                                                                        ' paths. Each path is then passed to
                                                                        ' GetVirtualHardDiskSettings.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstHardDisks)
                                                                        ' If the helper leaves lstHardDisks as Nothing, For
                                                                        ' Each throws. The Try around this VM logs it and
                                                                        ' the next VM is processed.
                                                                        For Each hDrive As String In lstHardDisks
                                                                            ' The outputs, in order, are the disk name, the
                                                                            ' value written to Format, the value written to
                                                                            ' Type, the location, the maximum size in bytes, the
                                                                            ' value written to Parent Path and the current size
                                                                            ' in bytes.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, hDrive, strHardDiskName, strPermission, strAccessType, strLocation, lngHardDiskSize, strVirtualHardDiskPath, lngCurrentSize)
                                                                            'Insert the data into table
                                                                            objWriteRecordset.AddNew()
                                                                            ' The host row's domain and name, followed by the VM
                                                                            ' name, are repeated on every disk row, so each row
                                                                            ' stands on its own in the table.
                                                                            objWriteRecordset("Domain Name") = strTempDomainName
                                                                            objWriteRecordset("Host Name") = strComputerName
                                                                            objWriteRecordset("VM Name") = strVMName
                                                                            ' item.Value comes from this host's GetVMState
                                                                            ' result, so every disk of one VM carries the same
                                                                            ' state text.
                                                                            objWriteRecordset("State") = item.Value
                                                                            objWriteRecordset("Hard Disk Name") = strHardDiskName
                                                                            ' strPermission fills the Format column and
                                                                            ' strAccessType fills the Type column. The
                                                                            ' permission methods use variables with the same
                                                                            ' names for the Permission and Access Type columns.
                                                                            objWriteRecordset("Format") = strPermission
                                                                            objWriteRecordset("Type") = strAccessType
                                                                            objWriteRecordset("Location") = strLocation
                                                                            ' Sizes arrive in bytes and are stored in GB. "/"
                                                                            ' yields a Double, so fractions survive: 42949672960
                                                                            ' / 1073741824 = 40, and 1610612736 gives 1.5.
                                                                            ' 1024*1024*1024 = 1073741824 still fits an Integer;
                                                                            ' one more factor of 1024 would overflow. A size of
                                                                            ' zero leaves the column unset rather than writing
                                                                            ' 0.
                                                                            If lngHardDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = lngHardDiskSize / (1024 * 1024 * 1024)
                                                                            ' Written even when empty, because unlike the two
                                                                            ' size columns this column has no zero test.
                                                                            objWriteRecordset("Parent Path") = strVirtualHardDiskPath
                                                                            ' Current size follows the same rule: bytes /
                                                                            ' 1073741824, and zero leaves the column unset.
                                                                            If lngCurrentSize <> 0 Then objWriteRecordset("Current File Size (GB)") = lngCurrentSize / (1024 * 1024 * 1024)
                                                                            ' Now is taken per row, so rows written for one host
                                                                            ' can carry different times.
                                                                            objWriteRecordset("Status Recorded as on") = Now
                                                                            ' Each Update saves the row just added. Rows written
                                                                            ' before a later failure on the same host stay in
                                                                            ' the table.
                                                                            objWriteRecordset.Update()
                                                                        Next
                                                                    Else
                                                                        ' Hosts whose version begins with 6.0 or 6.1 use the
                                                                        ' ForV pair against the older namespace. The row
                                                                        ' layout below is the same as in the v2 branch.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstHardDisks)
                                                                        For Each hDrive As String In lstHardDisks
                                                                            ' Takes the same argument order as
                                                                            ' GetVirtualHardDiskSettings, so the same variables
                                                                            ' land in the same columns.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, hDrive, strHardDiskName, strPermission, strAccessType, strLocation, lngHardDiskSize, strVirtualHardDiskPath, lngCurrentSize)
                                                                            'Insert the data into table
                                                                            objWriteRecordset.AddNew()
                                                                            objWriteRecordset("Domain Name") = strTempDomainName
                                                                            objWriteRecordset("Host Name") = strComputerName
                                                                            objWriteRecordset("VM Name") = strVMName
                                                                            objWriteRecordset("State") = item.Value
                                                                            objWriteRecordset("Hard Disk Name") = strHardDiskName
                                                                            objWriteRecordset("Format") = strPermission
                                                                            objWriteRecordset("Type") = strAccessType
                                                                            objWriteRecordset("Location") = strLocation
                                                                            ' The same conversion as in the v2 branch:
                                                                            ' 2147483648 bytes gives 2 GB, and 0 leaves the
                                                                            ' column unset.
                                                                            If lngHardDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = lngHardDiskSize / (1024 * 1024 * 1024)
                                                                            objWriteRecordset("Parent Path") = strVirtualHardDiskPath
                                                                            If lngCurrentSize <> 0 Then objWriteRecordset("Current file Size (GB)") = lngCurrentSize / (1024 * 1024 * 1024)
                                                                            objWriteRecordset("Status Recorded as on") = Now
                                                                            objWriteRecordset.Update()
                                                                        Next
                                                                    End If
                                                                End If
                                                            Catch ex As Exception
                                                                ' Per-VM failures go to WriteToLog only, not to
                                                                ' SetErrorInfo, and are logged under the name
                                                                ' "GetHardDiskReport".
                                                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReport")
                                                            End Try
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host is recorded with the ping status as
                                        ' its error number and a fixed message. The tab name fills
                                        ' two arguments, and GetHardDiskReport is given as the
                                        ' method name.
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strComputerName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskReport", "HardDisk", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Inside a Catch, VB fills Err from the caught exception, so
                                    ' Err.Number and Err.Description describe ex. The entry names
                                    ' strComputerName, the host currently being processed.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReport", "HardDisk", TimeStamp)
                                End Try

                                ' Progress counts every host row, failed or not, so it reaches
                                ' lngMaxCount when the loop runs to EOF. On cancel it stops short.
                                lngProgress += 1
                                objProcessingDlg.SetProgress(lngProgress, lngMaxCount)
                                ' MoveNext sits outside the per-host Try, so a failed host still
                                ' advances the recordset. Without it, the While loop would keep
                                ' revisiting the same row until Cancel was pressed.
                                objReadRecordset.MoveNext()
                            End While

                            ' Closing order is reader recordset, reader connection, writer
                            ' recordset, writer connection. Each close sits inside the check that
                            ' its open succeeded.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(objReadRecordset, True)
                            Else
                                CloseRecordsetEx(objReadRecordset)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(objReadConnection)
                        Else
                            CloseDBConnectionEx(objReadConnection)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-host Try are recorded against the domain, not against a host.
            ' These include errors from GetComputersInDomain, GetRecordCount and the open calls.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReport", "HardDisk", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Summary for mstrHostName alone. Progress is per VM rather than per host, and only one
    ''' database connection is used.
    ''' </summary>
    Private Sub GetHardDiskInfoforHost(ByVal strDatabaseName As String)
        ' Only a writer is needed here, because the VMs come from GetVMState rather than from a
        ' host-list table.
        Dim blnWriteConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        Dim lngProgress As Integer = 0
        ' Stays 0 unless GetVMState returns entries. It then becomes the VM count, which is the
        ' progress maximum.
        Dim lngMaxCount As Integer = 0
        Dim strHostName As String = Nothing
        Dim strDomainName As String
        Dim strVMName As String = String.Empty
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim strbuiltversion As String = String.Empty
        Dim strPermission As String = String.Empty
        Dim strAccessType As String = String.Empty
        Dim strLocation As String = String.Empty
        Dim strHostDiskName As String = String.Empty
        Dim strVirtualHDPath As String = String.Empty
        ' Byte counts from the disk helpers. Each is reset to 0 for every VM, and a 0 leaves its
        ' GB column unset.
        Dim arrHostDiskSize As Long = 0
        Dim arrCurrentSize As Long = 0
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim lngPingStatus As Long
        ' The empty dictionary from this declaration is what the VM loop sees when the host fails
        ' the hosting check or the scope is not connected.
        Dim rsVMCollection As New Dictionary(Of String, String)
        Dim mlstrHardDisk As List(Of String) = Nothing
        Dim arrVMName() As String = Nothing
        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objManagementScope = Nothing
            objManagementPath = Nothing
            ' The base fields are copied into locals once, so the whole run uses the host and
            ' domain values as they were when it started.
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            lngPingStatus = 0
            ' Unlike the domain-wide method, an unreachable host ends this method right after its
            ' error entry, before any dialog update.
            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    'Create Scope
                    strbuiltversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Same namespace rule as in GetHardDiskInfo: only "6.0" and "6.1" prefixes use
                    ' root\virtualization, everything else uses v2.
                    If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                        ' Example: mstrHostName HV2 reporting a version that begins with 6.0 gives
                        ' \\HV2\root\virtualization and the ForV helpers.
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsHostingWindows2012 = False
                    Else
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsHostingWindows2012 = True
                    End If
                    ' The same credential rule as in the domain-wide method: all three conditions
                    ' must hold before Username and Password are set.
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    ' A Connect failure here is caught by the outer Try of this method, which
                    ' records it against the host through SetErrorInfo.
                    objManagementScope.Connect()
                    'Create Scope ---- End
                    If objManagementScope.IsConnected Then
                        ' The VM list comes from GetVMState, called with an empty string and
                        ' Nothing as its last two arguments, as in every collector in this class.
                        rsVMCollection = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)
                        ' An empty or Nothing VM collection leaves before the database is opened,
                        ' so no rows and no error entry are written.
                        If Not rsVMCollection Is Nothing AndAlso rsVMCollection.Count > 0 Then
                            ' Example: three VMs give a maximum of 3, and the bar reaches 3 after
                            ' the third entry, whether or not an entry was skipped.
                            lngMaxCount = rsVMCollection.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' The ping status is recorded as the error number, with GetHardDiskReportForHost
                ' given as the method name.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskReportForHost", "HardDisk", TimeStamp)
                Exit Sub
            End If

            ' When the host fails the hosting check or the scope does not connect, execution
            ' reaches here with lngMaxCount 0 and the empty dictionary from the declaration. The
            ' recordsets are then opened and closed with no rows written.
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            ' The description names mstrDomainName, even though a single host is being collected.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            ' The writer uses the same backend pair and the same empty-result query on
            ' tblHardDiskInfo as the domain-wide method.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")
            End If

            ' The close calls below follow this nesting: the recordset closes only if it opened,
            ' and the connection only if it opened.
            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    ' One Try covers the whole VM loop. An exception on any VM, including a
                    ' Nothing disk list, ends the loop for the remaining VMs and is recorded once
                    ' through SetErrorInfo.
                    Try
                        ' Pending input is checked once, before the VM loop starts, not per VM.
                        If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                        ' Entries are visited in the dictionary's enumeration order for the
                        ' GetVMState result.
                        For Each item As KeyValuePair(Of String, String) In rsVMCollection
                            ' After a cancel, the remaining entries are still iterated but do no
                            ' work and do not advance progress.
                            If Not mblnReportCollectionCanceled Then
                                strVMName = item.Key
                                ' The same case-sensitive host-name test as in the domain-wide
                                ' method skips that entry.
                                If Not String.Equals(strVMName, strHostName) Then
                                    arrVMName = Nothing
                                    arrVMName = New String() {strVMName}
                                    mlstrHardDisk = Nothing
                                    strHostDiskName = String.Empty
                                    strAccessType = String.Empty
                                    strPermission = String.Empty
                                    strLocation = String.Empty
                                    arrHostDiskSize = 0
                                    strVirtualHDPath = String.Empty
                                    arrCurrentSize = 0
                                    If blnIsHostingWindows2012 Then
                                        HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, mlstrHardDisk)
                                        For Each hDrive As String In mlstrHardDisk
                                            ' The outputs come in the same order as in the
                                            ' domain-wide method and fill the same columns below.
                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, hDrive, strHostDiskName, strPermission, strAccessType, strLocation, arrHostDiskSize, strVirtualHDPath, arrCurrentSize)
                                            'Insert the data into table
                                            objWriteRecordset.AddNew()
                                            ' Domain Name is the mstrDomainName copy for every
                                            ' row, whereas the domain-wide method writes each host
                                            ' row's own domain.
                                            objWriteRecordset("Domain Name") = strDomainName
                                            objWriteRecordset("Host Name") = strHostName
                                            objWriteRecordset("VM Name") = strVMName
                                            ' The state text is the GetVMState value for this VM.
                                            objWriteRecordset("State") = item.Value
                                            objWriteRecordset("Hard Disk Name") = strHostDiskName
                                            objWriteRecordset("Format") = strPermission
                                            objWriteRecordset("Type") = strAccessType
                                            objWriteRecordset("Location") = strLocation
                                            ' Example: 64424509440 bytes gives 60 GB, and
                                            ' 536870912 bytes gives 0.5, since the division keeps
                                            ' fractions.
                                            If arrHostDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = arrHostDiskSize / (1024 * 1024 * 1024)
                                            objWriteRecordset("Parent Path") = strVirtualHDPath
                                            If arrCurrentSize <> 0 Then objWriteRecordset("Current File Size (GB)") = arrCurrentSize / (1024 * 1024 * 1024)
                                            objWriteRecordset("Status Recorded as on") = Now
                                            ' Update saves this row before the next disk starts,
                                            ' so disks already written stay in the table if a
                                            ' later disk fails.
                                            objWriteRecordset.Update()
                                        Next
                                    Else
                                        HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, mlstrHardDisk)
                                        ' A Nothing list throws here as well. Because a single Try
                                        ' surrounds the loop, no later VM of this host is
                                        ' collected after that.
                                        For Each hDrive As String In mlstrHardDisk
                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, hDrive, strHostDiskName, strPermission, strAccessType, strLocation, arrHostDiskSize, strVirtualHDPath, arrCurrentSize)
                                            'Insert the data into table
                                            objWriteRecordset.AddNew()
                                            objWriteRecordset("Domain Name") = strDomainName
                                            objWriteRecordset("Host Name") = strHostName
                                            objWriteRecordset("VM Name") = strVMName
                                            objWriteRecordset("State") = item.Value
                                            objWriteRecordset("Hard Disk Name") = strHostDiskName
                                            objWriteRecordset("Format") = strPermission
                                            objWriteRecordset("Type") = strAccessType
                                            objWriteRecordset("Location") = strLocation
                                            If arrHostDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = arrHostDiskSize / (1024 * 1024 * 1024)
                                            objWriteRecordset("Parent Path") = strVirtualHDPath
                                            If arrCurrentSize <> 0 Then objWriteRecordset("Current file Size (GB)") = arrCurrentSize / (1024 * 1024 * 1024)
                                            objWriteRecordset("Status Recorded as on") = Now
                                            objWriteRecordset.Update()
                                        Next
                                    End If
                                End If
                                ' Every VM entry counts, including one skipped because its key
                                ' matches the host name, so the bar reaches rsVMCollection.Count.
                                lngProgress += 1
                                objProcessingDlg.SetProgress(lngProgress, lngMaxCount)
                            End If
                        Next
                    Catch ex As Exception
                        ' Recorded against strHostName with Err filled from the caught exception.
                        ' The recordset and connection are still closed below, because this Catch
                        ' sits inside the open checks.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReportForHost", "HardDisk", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            ' Exceptions from Connect, GetVMState or the open calls are recorded here against
            ' mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReportForHost", "HardDisk", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Summary for mstrVMName on mstrHostName. The host must still list that VM in GetVMState's
    ''' result.
    ''' </summary>
    Private Sub GetHardDiskInfoforVM(ByVal strDatabaseName As String)
        ' Same structure as GetHardDiskInfoforHost, but only mstrVMName is collected, and its
        ' state is looked up by name in the host's VM collection.
        Dim blnWriteConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        Dim lngProgress As Integer = 0
        Dim lngMaxCount As Integer = 0
        Dim strHostName As String = Nothing
        Dim strDomainName As String
        Dim strVMName As String
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim strbuiltversion As String = String.Empty
        Dim strPermission As String = String.Empty
        Dim strAccessType As String = String.Empty
        Dim strLocation As String = String.Empty
        Dim strHostDiskName As String = String.Empty
        Dim strVirtualHDPath As String = String.Empty
        Dim arrHostDiskSize As Long = 0
        Dim arrCurrentSize As Long = 0
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim lngPingStatus As Long
        Dim rsVMCollection As New Dictionary(Of String, String)
        Dim mlstrHardDisk As List(Of String) = Nothing
        Dim arrVMName() As String = Nothing
        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objManagementScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' mstrVMName must be a key in the host's VM collection, because the State lookup below
            ' uses it directly.
            strVMName = mstrVMName
            lngPingStatus = 0
            ' An unreachable host is recorded under GetHardDiskReportforVM, and the method ends.
            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    'Create Scope
                    strbuiltversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    ' Same namespace rule: "6.0"/"6.1" select root\virtualization and the older
                    ' helpers, anything else selects v2.
                    If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsHostingWindows2012 = False
                    Else
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsHostingWindows2012 = True
                    End If
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    objManagementScope.Connect()
                    'Create Scope ---- End
                    If objManagementScope.IsConnected Then
                        ' The host's full VM collection is fetched even though only one VM is
                        ' collected. It is used for the emptiness check and for the State lookup.
                        rsVMCollection = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)
                        If Not rsVMCollection Is Nothing AndAlso rsVMCollection.Count > 0 Then
                            ' Only one VM is collected, so the bar runs from 0 to 1.
                            lngMaxCount = 1
                        Else
                            ' An empty or Nothing collection returns without an error entry,
                            ' before the database is opened.
                            Exit Sub
                        End If
                    Else
                        ' Not being connected is recorded with whatever Err holds at this point,
                        ' then the method returns before opening the database.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                Exit Sub
            End If

            ' When the hosting check fails, execution reaches this point with lngMaxCount 0, the
            ' empty dictionary and a Nothing scope, and the disk helpers then receive that scope.
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            ' This first description names only the VM. The description set inside the Try below
            ' adds the host.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskInfo where 1=2")
            End If

            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    Try
                        ' Pending input is pumped once before the single VM is collected. There is
                        ' no later pump in this method.
                        If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                        ' The second line of this description names the VM being processed, under
                        ' the quoted host name.
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))
                        'need to check with VM name
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            ' Reached only when the VM name differs from the host name and no
                            ' cancel has been requested. Otherwise nothing is written and progress
                            ' stays at 0 of 1.
                            arrVMName = Nothing
                            arrVMName = New String() {mstrVMName}
                            mlstrHardDisk = Nothing
                            strHostDiskName = String.Empty
                            strAccessType = String.Empty
                            strPermission = String.Empty
                            strLocation = String.Empty
                            arrHostDiskSize = 0
                            strVirtualHDPath = String.Empty
                            arrCurrentSize = 0
                            If blnIsHostingWindows2012 Then
                                ' mstrVMName is passed directly; strVMName holds the same value,
                                ' copied at the start.
                                HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(mstrVMName, objManagementScope, mlstrHardDisk)
                                ' A Nothing disk list throws here, and the Catch below records it
                                ' against the host.
                                For Each hDrive As String In mlstrHardDisk
                                    HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(mstrVMName, objManagementScope, hDrive, strHostDiskName, strPermission, strAccessType, strLocation, arrHostDiskSize, strVirtualHDPath, arrCurrentSize)
                                    'Insert the data into table
                                    objWriteRecordset.AddNew()
                                    objWriteRecordset("Domain Name") = strDomainName
                                    objWriteRecordset("Host Name") = strHostName
                                    objWriteRecordset("VM Name") = mstrVMName
                                    ' The indexer throws KeyNotFoundException when mstrVMName is
                                    ' not a key of the host's collection. That ends the disk loop,
                                    ' and the Catch below records it.
                                    objWriteRecordset("State") = rsVMCollection(mstrVMName).ToString
                                    objWriteRecordset("Hard Disk Name") = strHostDiskName
                                    objWriteRecordset("Format") = strPermission
                                    objWriteRecordset("Type") = strAccessType
                                    objWriteRecordset("Location") = strLocation
                                    ' Example: 21474836480 bytes gives 20 in Maximum Disk Size
                                    ' (GB).
                                    If arrHostDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = arrHostDiskSize / (1024 * 1024 * 1024)
                                    objWriteRecordset("Parent Path") = strVirtualHDPath
                                    If arrCurrentSize <> 0 Then objWriteRecordset("Current File Size (GB)") = arrCurrentSize / (1024 * 1024 * 1024)
                                    objWriteRecordset("Status Recorded as on") = Now
                                    objWriteRecordset.Update()
                                Next
                            Else
                                HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(mstrVMName, objManagementScope, mlstrHardDisk)
                                For Each hDrive As String In mlstrHardDisk
                                    HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(mstrVMName, objManagementScope, hDrive, strHostDiskName, strPermission, strAccessType, strLocation, arrHostDiskSize, strVirtualHDPath, arrCurrentSize)
                                    'Insert the data into table
                                    objWriteRecordset.AddNew()
                                    objWriteRecordset("Domain Name") = strDomainName
                                    objWriteRecordset("Host Name") = strHostName
                                    objWriteRecordset("VM Name") = mstrVMName
                                    ' The same State lookup as in the v2 branch, so a missing key
                                    ' throws at the first disk.
                                    objWriteRecordset("State") = rsVMCollection(mstrVMName).ToString
                                    objWriteRecordset("Hard Disk Name") = strHostDiskName
                                    objWriteRecordset("Format") = strPermission
                                    objWriteRecordset("Type") = strAccessType
                                    objWriteRecordset("Location") = strLocation
                                    If arrHostDiskSize <> 0 Then objWriteRecordset("Maximum Disk Size (GB)") = arrHostDiskSize / (1024 * 1024 * 1024)
                                    objWriteRecordset("Parent Path") = strVirtualHDPath
                                    If arrCurrentSize <> 0 Then objWriteRecordset("Current file Size (GB)") = arrCurrentSize / (1024 * 1024 * 1024)
                                    objWriteRecordset("Status Recorded as on") = Now
                                    objWriteRecordset.Update()
                                Next
                            End If
                            ' Progress reaches 1 only after every disk row has been written
                            ' without an exception.
                            lngProgress += 1
                            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)
                        End If
                    Catch ex As Exception
                        ' Recorded against strHostName, not the VM, with GetHardDiskReportforVM
                        ' given as the method name.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskReportforVM", "HardDisk", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Domain-wide permissions. Same host list and connection handling as GetHardDiskInfo, but
    ''' writes one tblHardDiskACL row per access rule on each disk of each VM.
    ''' </summary>
    Private Sub GetHardDiskACL(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' The same two-connection layout and host-list handling as GetHardDiskInfo, with
        ' tblHardDiskACL as the output table.
        Dim blnWriteConnOpen As Boolean = False
        Dim blnReadConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        Dim lngProgress As Integer = 0
        Dim lngMaxCount As Integer
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim objReadConnection As Object = Nothing
        Dim objReadRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim blnReadRsOpen As Boolean = False
        Dim strWhere As String
        Dim strSourceDatabase As String
        Dim strTableName As String = ""
        Dim strSQLQuery As String
        Dim strComputerName As String = Nothing
        Dim strtempDomainName As String
        Dim strVMName As String = String.Empty
        Dim strHardDiskName As String = String.Empty
        Dim strLocation As String = String.Empty
        ' The four permission outputs are reset for each VM and then filled for each access rule
        ' by GetPathPermissions.
        Dim strPermission As String
        Dim strAccessType As String
        Dim strUserName As String
        Dim strIsInherited As String
        Dim strbuiltversion As String = String.Empty
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim lngPingStatus As Long
        Dim arrVMName() As String = Nothing
        Dim lstHardDisks As List(Of String) = Nothing
        ' Replaced for each host by the GetVMState result, keyed by VM name with the state text as
        ' the value.
        Dim rsVMCollection As New Dictionary(Of String, String)
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim objLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)

        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' The same domain filter as in GetHardDiskInfo. Both the count and the query reuse it.
            strWhere = "[Domain Name] = " & Quotes(mstrDomainName)

            ' Same host-list selection as in GetHardDiskInfo: 0 is the domain list (refreshed
            ' first when EnumMode is 0), 1 the summary host list, 2 the profile list.
            If iScanOption = 0 Then
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    ' The refresh happens before the count, so both the count and the query see
                    ' its result.
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, "HardDisk", TimeStamp)
                    strSourceDatabase = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblServers"
                Else
                    strSourceDatabase = strDatabaseName
                    strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblADServers"
                End If
            ElseIf iScanOption = 1 Then
                strSourceDatabase = strDatabaseName
                strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iScanOption = 2 Then
                strSourceDatabase = strDatabaseName
                strTableName = GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblProfileComputerList"
                ' The profile filter uses mstrScanProfileName as CollectData set it.
                strWhere = strWhere & " AND [Profile Name] = " & Quotes(mstrScanProfileName)
            End If

            strSQLQuery = "SELECT * from " & strTableName & " WHERE " & strWhere

            ' The count is taken before the connections open. When the run is canceled, the loop
            ' visits fewer rows than this count.
            lngMaxCount = HyperVFunctions.GetRecordCount(strTableName, strDatabaseName, "HardDisk", strWhere)
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                ' The empty-result query opens the ACL output table for AddNew only.
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' The reader is opened only when the writer and its recordset opened.
                If blnWriteConnOpen And blnWriteRsOpen Then
                    blnReadConnOpen = OpenConnection(objReadConnection, strDatabaseName)
                    blnReadRsOpen = OpenRecordSet(objReadRecordset, strSQLQuery, objReadConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")

                ' The reader is opened only when the writer and its recordset opened.
                If blnWriteConnOpen And blnWriteRsOpen Then
                    blnReadConnOpen = OpenDBConnectionEx(objReadConnection, strDatabaseName)
                    blnReadRsOpen = OpenRecordsetEx(objReadConnection, objReadRecordset, strSQLQuery)
                End If
            End If

            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    If blnReadConnOpen Then
                        If blnReadRsOpen Then
                            ' Cancel is checked once per host row, so the current host's disks and
                            ' rules are all written before the loop stops.
                            While Not mblnReportCollectionCanceled And Not objReadRecordset.EOF
                                ' Each host gets its own Try, so a failure is recorded against
                                ' that host and the next row is still processed.
                                Try
                                    If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                                    objManagementScope = Nothing
                                    objManagementPath = Nothing
                                    objLoggedOnUsers = Nothing
                                    ' Host Name and Domain Name must exist in whichever host-list
                                    ' table the scan option chose. A missing column or a null
                                    ' value throws into the per-host Catch.
                                    strComputerName = CStr(objReadRecordset("Host Name").Value)
                                    strtempDomainName = CStr(objReadRecordset("Domain Name").Value)
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strComputerName))
                                    lngPingStatus = 0
                                    If HyperVFunctions.IsHostPinging(strComputerName, lngPingStatus) Then
                                        ' The row's own domain goes to the hosting check and into
                                        ' every output row for this host.
                                        If HyperVFunctions.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strtempDomainName) Then
                                            'Create Scope
                                            strbuiltversion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                                            ' Same namespace rule as in GetHardDiskInfo. The flag
                                            ' also decides whether the disk path is converted to a
                                            ' share path below.
                                            If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                                                objManagementScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                                                blnIsHostingWindows2012 = False
                                            Else
                                                objManagementScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                                blnIsHostingWindows2012 = True
                                            End If
                                            ' Explicit credentials are set only for a remote host
                                            ' when both values are present.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objManagementScope.Options.Username = mstrUserName
                                                objManagementScope.Options.Password = mstrPassword
                                            End If
                                            ' A Connect failure goes to the per-host Catch and is
                                            ' recorded for strComputerName.
                                            objManagementScope.Connect()
                                            'Create Scope ---- End
                                            If objManagementScope.IsConnected Then
                                                rsVMCollection = HyperVFunctions.GetVMState(strComputerName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)

                                                If Not rsVMCollection Is Nothing Then
                                                    If rsVMCollection.Count > 0 Then
                                                        ' Each VM has its own Try, so a failure on one VM is
                                                        ' only logged and the next VM still runs.
                                                        For Each item As KeyValuePair(Of String, String) In rsVMCollection
                                                            Try
                                                                strVMName = item.Key
                                                                ' The host-name test is case-sensitive, so only an
                                                                ' exact match is skipped.
                                                                If Not String.Equals(strVMName, strComputerName) Then
                                                                    arrVMName = Nothing
                                                                    arrVMName = New String() {strVMName}
                                                                    ' The disk list and the six text outputs are reset
                                                                    ' for each VM.
                                                                    lstHardDisks = Nothing
                                                                    strHardDiskName = String.Empty
                                                                    strLocation = String.Empty
                                                                    strPermission = String.Empty
                                                                    strAccessType = String.Empty
                                                                    strUserName = String.Empty
                                                                    strIsInherited = String.Empty
                                                                    If blnIsHostingWindows2012 Then
                                                                        ' On v2 hosts the disk paths are local to the host
                                                                        ' and are turned into share paths further down.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, lstHardDisks)
                                                                        ' A Nothing disk list throws here. The per-VM Catch
                                                                        ' logs it, and the next VM runs.
                                                                        For Each hDrive As String In lstHardDisks
                                                                            ' The literal arguments stand in for the format,
                                                                            ' type, size, parent and current-size outputs. VB
                                                                            ' passes them ByRef through temporaries, so their
                                                                            ' results are discarded. Only the disk name and
                                                                            ' location are kept for the permission rows.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, hDrive, strHardDiskName, "", "", strLocation, 0, "", 0)
                                                                            ' EstablishSession runs once per disk, before the
                                                                            ' share path is opened. It uses the same user and
                                                                            ' password as the WMI scope.
                                                                            Utilities.EstablishSession(strComputerName, mstrUserName, mstrPassword, 0, 0)
                                                                            'Lets get the ACL of each disk using the File System object
                                                                            Dim strDrivePath As String = hDrive
                                                                            ' The disk path comes back as a path local to the
                                                                            ' host, so it is turned into an administrative share
                                                                            ' path before its ACL is read. For example,
                                                                            ' C:\VMs\a.vhdx on host HV1 becomes
                                                                            ' \\HV1\C$\VMs\a.vhdx. Replace changes every colon
                                                                            ' in the path, not only the drive colon.
                                                                            strDrivePath = "\\" & strComputerName & "\" & strDrivePath.Replace(":", "$")

                                                                            ' Reading the access control of an unreachable or
                                                                            ' denied share path throws. The per-VM Catch logs
                                                                            ' it, and the remaining disks of this VM are
                                                                            ' skipped.
                                                                            Dim objSecurity As New DirectoryInfo(strDrivePath)
                                                                            Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                                                            ' Both explicit and inherited rules are returned,
                                                                            ' and identities come back as SecurityIdentifier
                                                                            ' values, not account names. GetPathPermissions gets
                                                                            ' the raw rule plus the host name. One row is
                                                                            ' written per rule, so a disk whose ACL holds no
                                                                            ' rules adds no row.
                                                                            Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                                                            ' Each rule is cast to FileSystemAccessRule as it is
                                                                            ' assigned to the loop variable.
                                                                            For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                                                ' GetPathPermissions receives the host name and the
                                                                                ' rule, and fills the permission, access type, user
                                                                                ' name and inherited flag for this rule.
                                                                                HyperVFunctions.GetPathPermissions(strComputerName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                                                'Insert the data into table
                                                                                objWriteRecordset.AddNew()
                                                                                ' The disk name and location come from the disk
                                                                                ' helper call for this disk. The four permission
                                                                                ' values come from the current rule.
                                                                                objWriteRecordset("Domain Name") = strtempDomainName
                                                                                objWriteRecordset("Host Name") = strComputerName
                                                                                objWriteRecordset("VM Name") = strVMName
                                                                                objWriteRecordset("State") = item.Value
                                                                                objWriteRecordset("Hard Disk Name") = strHardDiskName
                                                                                objWriteRecordset("Location") = strLocation
                                                                                objWriteRecordset("Permission") = strPermission
                                                                                objWriteRecordset("Access Type") = strAccessType
                                                                                objWriteRecordset("User Name") = strUserName
                                                                                objWriteRecordset("Is Inherited") = strIsInherited
                                                                                objWriteRecordset("Status Recorded as on") = Now
                                                                                ' Update saves each rule row at once, so rows for
                                                                                ' earlier rules and disks stay in the table if a
                                                                                ' later one throws.
                                                                                objWriteRecordset.Update()
                                                                            Next
                                                                        Next
                                                                    Else
                                                                        ' Hosts whose version begins with 6.0 or 6.1 use the
                                                                        ' ForV helpers, and their paths are read without
                                                                        ' share conversion.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, lstHardDisks)
                                                                        For Each hDrive As String In lstHardDisks
                                                                            ' As at the other branch, literal arguments are
                                                                            ' passed through temporaries. Only strHardDiskName
                                                                            ' and strLocation are kept.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, hDrive, strHardDiskName, "", "", strLocation, "", "", "")
                                                                            'Lets get the ACL of each disk using the File System object
                                                                            Dim objSecurity As New DirectoryInfo(hDrive)
                                                                            ' hDrive is used exactly as the helper returned it,
                                                                            ' with no share conversion and no EstablishSession
                                                                            ' call, so the path is resolved on the machine
                                                                            ' running this code.
                                                                            Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                                                            Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                                                            For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                                                HyperVFunctions.GetPathPermissions(strComputerName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                                                'Insert the data into table
                                                                                objWriteRecordset.AddNew()
                                                                                objWriteRecordset("Domain Name") = strtempDomainName
                                                                                objWriteRecordset("Host Name") = strComputerName
                                                                                objWriteRecordset("VM Name") = strVMName
                                                                                objWriteRecordset("State") = item.Value
                                                                                objWriteRecordset("Hard Disk Name") = strHardDiskName
                                                                                objWriteRecordset("Location") = strLocation
                                                                                objWriteRecordset("Permission") = strPermission
                                                                                objWriteRecordset("Access Type") = strAccessType
                                                                                objWriteRecordset("User Name") = strUserName
                                                                                objWriteRecordset("Is Inherited") = strIsInherited
                                                                                objWriteRecordset("Status Recorded as on") = Now
                                                                                objWriteRecordset.Update()
                                                                            Next
                                                                        Next
                                                                    End If
                                                                End If
                                                            Catch ex As Exception
                                                                ' Per-VM failures are only logged, under the name
                                                                ' GetHardDiskACL.
                                                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACL")
                                                            End Try
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host gets an error entry carrying its
                                        ' ping status, and the loop then moves to the next row.
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strComputerName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskACL", "HardDisk", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Recorded against the host being processed, and the next host
                                    ' row still runs.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACL", "HardDisk", TimeStamp)
                                End Try
                                ' Progress and MoveNext run after the per-host Try, so every row
                                ' advances both the bar and the recordset.
                                lngProgress += 1
                                objProcessingDlg.SetProgress(lngProgress, lngMaxCount)
                                objReadRecordset.MoveNext()
                            End While

                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(objReadRecordset, True)
                            Else
                                CloseRecordsetEx(objReadRecordset)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(objReadConnection)
                        Else
                            CloseDBConnectionEx(objReadConnection)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-host Try are recorded against mstrDomainName, with
            ' GetHardDiskACL given as the method name.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACL", "HardDisk", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Permissions for every VM on mstrHostName. One tblHardDiskACL row per access rule per disk.
    ''' </summary>
    Private Sub GetHardDiskACLForHost(ByVal strDatabaseName As String)
        ' The same single-writer layout as GetHardDiskInfoforHost, writing tblHardDiskACL rows for
        ' every VM of mstrHostName.
        Dim blnWriteConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        Dim lngProgress As Integer = 0
        Dim lngMaxCount As Integer = 0
        Dim strHostName As String = Nothing
        Dim strDomainName As String
        Dim strVMName As String = String.Empty
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim strbuiltversion As String = String.Empty
        Dim strHostDiskName As String = String.Empty
        Dim strLocation As String = String.Empty
        Dim strPermission As String
        Dim strAccessType As String
        Dim strUserName As String
        Dim strIsInherited As String
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim lngPingStatus As Long
        Dim rsVMCollection As New Dictionary(Of String, String)
        Dim mlstrHardDisk As List(Of String) = Nothing
        Dim arrVMName() As String = Nothing
        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objManagementScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            lngPingStatus = 0
            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    'Create Scope
                    strbuiltversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsHostingWindows2012 = False
                    Else
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsHostingWindows2012 = True
                    End If
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    objManagementScope.Connect()
                    'Create Scope ---- End
                    If objManagementScope.IsConnected Then
                        rsVMCollection = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)
                        ' An empty or Nothing collection ends the method before any database work.
                        ' When the scope is not connected, execution falls through with
                        ' lngMaxCount 0 and writes nothing.
                        If Not rsVMCollection Is Nothing AndAlso rsVMCollection.Count > 0 Then
                            ' Example: four VMs set the maximum to 4. Each entry adds one,
                            ' including a VM that was skipped or failed.
                            lngMaxCount = rsVMCollection.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' An unreachable host ends the method after its error entry, recorded under
                ' GetHardDiskACLForHost.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskACLForHost", "HardDisk", TimeStamp)
                Exit Sub
            End If

            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            ' As in the summary host method, the description names the domain, not the host.
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")
            End If

            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    ' The outer Try catches errors raised outside the per-VM Try, such as from the
                    ' pending-input check or the dictionary enumeration.
                    Try
                        If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                        For Each item As KeyValuePair(Of String, String) In rsVMCollection
                            ' After a cancel, the remaining entries are passed over without work
                            ' and without progress.
                            If Not mblnReportCollectionCanceled Then
                                ' Unlike GetHardDiskInfoforHost, each VM has its own Try here. A
                                ' failing VM is logged, the loop moves to the next VM, and
                                ' progress still advances.
                                Try
                                    strVMName = item.Key
                                    If Not String.Equals(strVMName, strHostName) Then
                                        arrVMName = Nothing
                                        arrVMName = New String() {strVMName}
                                        mlstrHardDisk = Nothing
                                        strHostDiskName = String.Empty
                                        strLocation = String.Empty
                                        strPermission = String.Empty
                                        strAccessType = String.Empty
                                        strUserName = String.Empty
                                        strIsInherited = String.Empty
                                        If blnIsHostingWindows2012 Then
                                            HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, mlstrHardDisk)
                                            For Each hDrive As String In mlstrHardDisk
                                                HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, hDrive, strHostDiskName, "", "", strLocation, 0, "", 0)
                                                ' EstablishSession is called once per disk, with the
                                                ' host and the run's credentials, before the share
                                                ' path is opened.
                                                Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0)
                                                'Lets get the ACL of each disk using the File System object
                                                Dim strDrivePath As String = hDrive
                                                ' Same share conversion as in GetHardDiskACL:
                                                ' "C:\x.vhdx" on strHostName becomes
                                                ' "\\strHostName\C$\x.vhdx".
                                                strDrivePath = "\\" & strHostName & "\" & strDrivePath.Replace(":", "$")
                                                ' A share path that cannot be reached throws. The
                                                ' per-VM Catch logs it, and the VM's remaining disks
                                                ' are skipped.
                                                Dim objSecurity As New DirectoryInfo(strDrivePath)
                                                Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                                Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                                For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                    ' GetPathPermissions receives strHostName and the
                                                    ' rule, and fills the four permission outputs.
                                                    HyperVFunctions.GetPathPermissions(strHostName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                    'Insert the data into table
                                                    objWriteRecordset.AddNew()
                                                    ' Domain Name is mstrDomainName for every row of
                                                    ' this host run.
                                                    objWriteRecordset("Domain Name") = strDomainName
                                                    objWriteRecordset("Host Name") = strHostName
                                                    objWriteRecordset("VM Name") = strVMName
                                                    objWriteRecordset("State") = item.Value
                                                    objWriteRecordset("Hard Disk Name") = strHostDiskName
                                                    objWriteRecordset("Location") = strLocation
                                                    objWriteRecordset("Permission") = strPermission
                                                    objWriteRecordset("Access Type") = strAccessType
                                                    objWriteRecordset("User Name") = strUserName
                                                    objWriteRecordset("Is Inherited") = strIsInherited
                                                    objWriteRecordset("Status Recorded as on") = Now
                                                    objWriteRecordset.Update()
                                                Next
                                            Next
                                        Else
                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, mlstrHardDisk)
                                            For Each hDrive As String In mlstrHardDisk
                                                HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, hDrive, strHostDiskName, "", "", strLocation, "", "", "")
                                                'Lets get the ACL of each disk using the File System object
                                                Dim objSecurity As New DirectoryInfo(hDrive)
                                                ' As in GetHardDiskACL, the older branch reads
                                                ' hDrive as returned, without share conversion and
                                                ' without EstablishSession.
                                                Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                                Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                                For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                    HyperVFunctions.GetPathPermissions(strHostName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                    'Insert the data into table
                                                    objWriteRecordset.AddNew()
                                                    objWriteRecordset("Domain Name") = strDomainName
                                                    objWriteRecordset("Host Name") = strHostName
                                                    objWriteRecordset("VM Name") = strVMName
                                                    objWriteRecordset("State") = item.Value
                                                    objWriteRecordset("Hard Disk Name") = strHostDiskName
                                                    objWriteRecordset("Location") = strLocation
                                                    objWriteRecordset("Permission") = strPermission
                                                    objWriteRecordset("Access Type") = strAccessType
                                                    objWriteRecordset("User Name") = strUserName
                                                    objWriteRecordset("Is Inherited") = strIsInherited
                                                    objWriteRecordset("Status Recorded as on") = Now
                                                    objWriteRecordset.Update()
                                                Next
                                            Next
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' The log entry uses GetHardDiskACL as its method name, the
                                    ' same name the domain-wide method uses.
                                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACL")
                                End Try
                                ' Progress advances after the per-VM Try, so a failed VM still
                                ' counts.
                                lngProgress += 1
                                objProcessingDlg.SetProgress(lngProgress, lngMaxCount)
                            End If
                        Next
                    Catch ex As Exception
                        ' Recorded against strHostName under GetHardDiskACLForHost.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACLForHost", "HardDisk", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors before the writer opens, including those from Connect and GetVMState, are
            ' recorded here against mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACLForHost", "HardDisk", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Permissions for mstrVMName on mstrHostName. This is also used once per VM when a host run
    ''' has a schedule list.
    ''' </summary>
    Private Sub GetHardDiskACLforVM(ByVal strDatabaseName As String)
        ' The same shape as GetHardDiskInfoforVM, but writing ACL rows. The VM's state is looked
        ' up by name in the host's collection.
        Dim blnWriteConnOpen As Boolean = False
        Dim enumConState As ApplicationState.ConnectionStatus
        Dim lngProgress As Integer = 0
        Dim lngMaxCount As Integer = 0
        Dim strHostName As String = Nothing
        Dim strDomainName As String
        Dim strVMName As String
        Dim objWriteConnection As Object = Nothing
        Dim objWriteRecordset As Object = Nothing
        Dim blnWriteRsOpen As Boolean = False
        Dim strbuiltversion As String = String.Empty
        Dim strHostDiskName As String = String.Empty
        Dim strLocation As String = String.Empty
        Dim strPermission As String
        Dim strAccessType As String
        Dim strUserName As String
        Dim strIsInherited As String
        Dim blnIsHostingWindows2012 As Boolean = False
        Dim objManagementScope As ManagementScope
        Dim objManagementPath As ManagementPath
        Dim lngPingStatus As Long
        Dim rsVMCollection As New Dictionary(Of String, String)
        Dim mlstrHardDisk As List(Of String) = Nothing
        Dim arrVMName() As String = Nothing
        Try
            enumConState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objManagementScope = Nothing
            objManagementPath = Nothing
            strHostName = mstrHostName
            strDomainName = mstrDomainName
            ' strVMName is used for the helpers and the VM Name column. mstrVMName is used for the
            ' descriptions, the host-name test and the State lookup.
            strVMName = mstrVMName
            lngPingStatus = 0
            If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) Then
                If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                    'Create Scope
                    strbuiltversion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                    If (strbuiltversion.StartsWith("6.0") Or strbuiltversion.StartsWith("6.1")) Then
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                        blnIsHostingWindows2012 = False
                    Else
                        objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                        blnIsHostingWindows2012 = True
                    End If
                    If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                        objManagementScope.Options.Username = mstrUserName
                        objManagementScope.Options.Password = mstrPassword
                    End If
                    objManagementScope.Connect()
                    'Create Scope ---- End
                    If objManagementScope.IsConnected Then
                        rsVMCollection = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strbuiltversion, "", Nothing)
                        If Not rsVMCollection Is Nothing AndAlso rsVMCollection.Count > 0 Then
                            ' A single VM, so progress runs from 0 to 1.
                            lngMaxCount = 1
                        Else
                            ' An empty or Nothing collection returns without an error entry.
                            Exit Sub
                        End If
                    Else
                        ' As in GetHardDiskInfoforVM, the unconnected case records the current Err
                        ' values and returns.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
                Exit Sub
            End If

            ' A failed hosting check falls through to this point with lngMaxCount 0, the empty
            ' dictionary and a Nothing scope.
            objProcessingDlg.SetMaxProgressBarValue(lngMaxCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
            objProcessingDlg.SetProgress(lngProgress, lngMaxCount)

            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnWriteConnOpen = OpenConnection(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordSet(objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2", objWriteConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnWriteConnOpen = OpenDBConnectionEx(objWriteConnection, strDatabaseName)
                blnWriteRsOpen = OpenRecordsetEx(objWriteConnection, objWriteRecordset, "select * from " & GetSQLTablesPrefixName("HardDisk", TimeStamp) & "tblHardDiskACL where 1=2")
            End If

            If blnWriteConnOpen Then
                If blnWriteRsOpen Then
                    Try
                        ' Input is pumped once, before the single VM is read.
                        If ApplicationState.GetInputState() <> 0 Then Application.DoEvents()

                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))
                        'need to check with VM name
                        If Not String.Equals(mstrVMName, strHostName) And Not mblnReportCollectionCanceled Then
                            ' Failures inside this Try, including a missing State key, go to
                            ' WriteToLog only. The enclosing Catch then sees nothing.
                            Try
                                ' This repeats the test from the enclosing If, so it always holds
                                ' at this point.
                                If Not String.Equals(mstrVMName, strHostName) Then
                                    arrVMName = Nothing
                                    arrVMName = New String() {strVMName}
                                    mlstrHardDisk = Nothing
                                    strHostDiskName = String.Empty
                                    strLocation = String.Empty
                                    strPermission = String.Empty
                                    strAccessType = String.Empty
                                    strUserName = String.Empty
                                    strIsInherited = String.Empty
                                    If blnIsHostingWindows2012 Then
                                        HyperVCommonUtilities.VMSummaryInformation.GetvirtualHardDiskPath(strVMName, objManagementScope, mlstrHardDisk)
                                        For Each hDrive As String In mlstrHardDisk
                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskSettings(strVMName, objManagementScope, hDrive, strHostDiskName, "", "", strLocation, 0, "", 0)
                                            ' A session to strHostName is set up for each disk, as
                                            ' in the other permission methods, before the share
                                            ' path is read.
                                            Utilities.EstablishSession(strHostName, mstrUserName, mstrPassword, 0, 0)
                                            'Lets get the ACL of each disk using the File System object
                                            Dim strDrivePath As String = hDrive
                                            ' Same share conversion as in GetHardDiskACL, built
                                            ' from strHostName.
                                            strDrivePath = "\\" & strHostName & "\" & strDrivePath.Replace(":", "$")
                                            ' An unreachable share path throws here and ends the
                                            ' disk loop for this VM.
                                            Dim objSecurity As New DirectoryInfo(strDrivePath)
                                            Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                            Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                            For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                HyperVFunctions.GetPathPermissions(strHostName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                'Insert the data into table
                                                objWriteRecordset.AddNew()
                                                objWriteRecordset("Domain Name") = strDomainName
                                                objWriteRecordset("Host Name") = strHostName
                                                objWriteRecordset("VM Name") = strVMName
                                                ' A VM name missing from rsVMCollection throws here
                                                ' and is only logged by the Catch below.
                                                objWriteRecordset("State") = rsVMCollection(mstrVMName).ToString
                                                objWriteRecordset("Hard Disk Name") = strHostDiskName
                                                objWriteRecordset("Location") = strLocation
                                                objWriteRecordset("Permission") = strPermission
                                                objWriteRecordset("Access Type") = strAccessType
                                                objWriteRecordset("User Name") = strUserName
                                                objWriteRecordset("Is Inherited") = strIsInherited
                                                objWriteRecordset("Status Recorded as on") = Now
                                                objWriteRecordset.Update()
                                            Next
                                        Next
                                    Else
                                        HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskPathforV(strVMName, objManagementScope, mlstrHardDisk)

                                        For Each hDrive As String In mlstrHardDisk
                                            HyperVCommonUtilities.VMSummaryInformation.GetVirtualHardDiskInfoForV(strVMName, objManagementScope, hDrive, strHostDiskName, "", "", strLocation, "", "", "")
                                            'Lets get the ACL of each disk using the File System object
                                            Dim objSecurity As New DirectoryInfo(hDrive)
                                            ' The older branch reads the returned path directly,
                                            ' as the other permission methods do.
                                            Dim objAcl As DirectorySecurity = objSecurity.GetAccessControl()
                                            Dim AuthRules As AuthorizationRuleCollection = objAcl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))
                                            For Each objAccessRule As FileSystemAccessRule In AuthRules
                                                HyperVFunctions.GetPathPermissions(strHostName, objAccessRule, strPermission, strAccessType, strUserName, strIsInherited)

                                                'Insert the data into table
                                                objWriteRecordset.AddNew()
                                                objWriteRecordset("Domain Name") = strDomainName
                                                objWriteRecordset("Host Name") = strHostName
                                                objWriteRecordset("VM Name") = strVMName
                                                objWriteRecordset("State") = rsVMCollection(mstrVMName).ToString
                                                objWriteRecordset("Hard Disk Name") = strHostDiskName
                                                objWriteRecordset("Location") = strLocation
                                                objWriteRecordset("Permission") = strPermission
                                                objWriteRecordset("Access Type") = strAccessType
                                                objWriteRecordset("User Name") = strUserName
                                                objWriteRecordset("Is Inherited") = strIsInherited
                                                objWriteRecordset("Status Recorded as on") = Now
                                                objWriteRecordset.Update()
                                            Next
                                        Next
                                    End If
                                End If
                            Catch ex As Exception
                                ' Logged under GetHardDiskACL, the same name the domain-wide and
                                ' host permission methods use.
                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACL")
                            End Try
                        End If
                    Catch ex As Exception
                        ' Reached only for errors outside the inner Try, such as from the
                        ' description or the pending-input calls.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objWriteRecordset, True)
                    Else
                        CloseRecordsetEx(objWriteRecordset)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objWriteConnection)
                Else
                    CloseDBConnectionEx(objWriteConnection)
                End If
            End If
        Catch ex As Exception
            ' Errors from Connect, GetVMState or the open calls are recorded here against
            ' mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetHardDiskACLforVM", "HardDisk", TimeStamp)
        End Try
    End Sub
#End Region

End Class
End Namespace
