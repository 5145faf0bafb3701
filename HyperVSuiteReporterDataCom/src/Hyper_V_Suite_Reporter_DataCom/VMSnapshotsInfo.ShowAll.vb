' Collects the checkpoint settings of every virtual machine on each host in a stored host list for
' the current domain, and writes them to the prefixed tblSnapshotAllInfo table. The collection
' type picks which host-list table is read, and the same table and condition drive both the record
' count for the progress bar and the host query. Two connection and recordset pairs are opened: an
' empty one used only to append rows, and a read-only one that walks the host list. For each host
' that answers a ping and passes the hosting check, a WMI scope is connected and each VM's
' checkpoints are read. Each checkpoint's values go into a small scratch DataTable, one detail per
' row, and every row then becomes one database record. Per-host failures are recorded through
' SetErrorInfo and the loop moves on, while the cancel flag ends it early.
Imports Hyper_V_Suite_Common
Imports System.Management
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

    'This function collects the dynamic vmstate for Snapshots
    Private Sub CollectSnapshotsShowAllReport(ByVal iCollectionType As Short, ByVal strDBName As String)

        Dim strUpTime As String
        Dim strComputerName As String
        Dim strDomainName As String
        Dim strVMState As String
        Dim strConditionString As String
        Dim sConditionValue As String
        Dim strSQLQuery As String
        Dim lngRecCount As Integer
        ' Counts processed host rows; it is passed with the total to SetProgress after each host,
        ' whether or not that host succeeded.
        Dim iCount As Integer = 0
        ' The four open flags decide, after the loop, which recordsets and connections get closed,
        ' so each close runs only for an object whose open call reported success.
        Dim blnInsertConnOpen As Boolean = False
        Dim objInsertConnection As Object = Nothing
        Dim objInsertRecordset As Object = Nothing
        Dim blnInsertRsOpen As Boolean = False
        Dim objHostListConnection As Object = Nothing
        Dim objHostListRecordset As Object = Nothing
        Dim blnHostListRsOpen As Boolean = False
        Dim blnHostListConnOpen As Boolean = False
        Dim ConnectionState As ApplicationState.ConnectionStatus

        Dim strMemoryAvailable As String
        Dim strGuestOperatingSystem As String
        Dim strNotes As String
        Dim strCreationTime As String
        Dim strSummaryHeartbeat As String
        Dim strMemoryUsage As String

        Dim strVMName As String
        Dim sName As String
        ' Scratch table holding one checkpoint's block of rows; it lives across all hosts, so its
        ' columns are created once and only its rows are cleared per checkpoint.
        Dim dtRowCollection As New DataTable()
        Dim strOSVersion As String

        ' Maps each VM name to its state text for the current host; it is replaced by the result
        ' of GetVMState on every connected host.
        Dim dictVMStates As New Dictionary(Of String, String)
        Dim dictLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim objWMIScope As ManagementScope
        Dim objWMIPath As ManagementPath
        Dim objWMIScopeLocal As ManagementScope
        Dim lngPingStatus As Long

        ' Filled by GetSnapshotsInformation; when it stays Nothing, the VM gets a single record
        ' with an empty snapshot name instead of per-checkpoint records.
        Dim objCheckpoints As ManagementBaseObject()
        Dim strSnapshotNames As String()

        Dim intAvailableMemoryBuffer As Integer
        Dim shtProcessorcount As UShort
        Dim shtProcessorLoad As UShort

        Dim dCurrentLimit As ULong
        Dim dCurrentReservation As ULong
        Dim dStartupMemory As ULong
        Dim IsDynamicMemoryEnabled As Boolean
        Dim shtMemoryWeight As UInteger
        Dim intMemoryBuffer As UInteger
        Dim strAllocationUnits As String

        Dim strDataExchange As String
        Dim strBackup As String
        Dim strHeartBeat As String
        Dim strOSshutdown As String
        Dim strTimeSynchronization As String

        Dim strAutmaticStartAction As String
        Dim sAutomaticStartDelay As TimeSpan
        Dim strAutmaticStopAction As String
        Dim strSnapshotDataRoot As String
        Dim strSmartPagingFileLocation As String
        Dim strSystemType As String

        'Intializations 
        Dim iRow As Integer = 0
        ' These are starting values only; the memory and management-action values are reset again
        ' before each checkpoint, so one checkpoint's values are not carried into the next when a
        ' getter leaves one untouched.
        strVMName = String.Empty
        strVMState = String.Empty
        strOSVersion = String.Empty
        sName = String.Empty
        strAutmaticStartAction = String.Empty
        strAutmaticStopAction = String.Empty
        strSmartPagingFileLocation = String.Empty
        strSnapshotDataRoot = String.Empty
        strSystemType = String.Empty
        dCurrentLimit = 0
        dCurrentReservation = 0
        dStartupMemory = 0
        shtMemoryWeight = 0
        intMemoryBuffer = 0
        strAllocationUnits = String.Empty
        strNotes = String.Empty
        strSnapshotNames = Nothing
        strUpTime = String.Empty
        strSummaryHeartbeat = String.Empty
        strMemoryUsage = String.Empty
        strMemoryAvailable = String.Empty
        strGuestOperatingSystem = String.Empty
        intAvailableMemoryBuffer = 0
        shtProcessorcount = 0
        shtProcessorLoad = 0
        strCreationTime = String.Empty
        strOSshutdown = String.Empty
        strTimeSynchronization = String.Empty
        strDataExchange = String.Empty
        strHeartBeat = String.Empty
        strBackup = String.Empty
        iRow = 0

        Try
            ConnectionState = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every host query is limited to rows of the current domain; collection type 2 further
            ' narrows it to the active profile.
            strConditionString = "[Domain Name] = " & Quotes(mstrDomainName)
            Dim strCountTableName As String = ""

            ' Collection type 0 reads the server tables, 1 the domain summary host list and 2 the
            ' profile computer list, each under the same Snapshots prefix built from TimeStamp.
            If iCollectionType = 0 Then
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    ' In directory mode the domain's computers are gathered first, so the
                    ' tblServers count and query that follow see the list that call stores.
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDBName, "Snapshots", TimeStamp)
                    sConditionValue = strDBName
                    strCountTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"

                Else
                    sConditionValue = strDBName
                    strCountTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf iCollectionType = 1 Then
                sConditionValue = strDBName
                strCountTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf iCollectionType = 2 Then
                sConditionValue = strDBName
                strCountTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strConditionString = strConditionString & " AND [Profile Name] = " & Quotes(_profileName)
            End If

            strSQLQuery = "SELECT * from " & strCountTableName & _
                                    " WHERE " & strConditionString

            ' The count uses the same table and condition as the host query, so the progress bar's
            ' maximum matches the number of rows the loop will walk, unless the run is cancelled.
            lngRecCount = HyperVFunctions.GetRecordCount(strCountTableName, strDBName, "Snapshots", strConditionString)
            objProcessingDlg.SetMaxProgressBarValue(lngRecCount)

            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(iCount, lngRecCount)

            'Open a Connection
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnInsertConnOpen = OpenConnection(objInsertConnection, strDBName)
                ' The 1=2 condition returns no rows, so this recordset only carries the table's
                ' columns and serves as the target for AddNew and Update; it uses an optimistic
                ' lock so it can be written, unlike the read-only host-list recordset.
                blnInsertRsOpen = OpenRecordSet(objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2", objInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

                ' The host list is opened only once the insert side is ready, so a host is never
                ' read without somewhere to write its results.
                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenConnection(objHostListConnection, strDBName)
                    blnHostListRsOpen = OpenRecordSet(objHostListRecordset, strSQLQuery, objHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            Else
                ' The non-MDB back end uses the Ex helpers for the same pair of opens; the
                ' matching Ex close calls are used at the end, chosen by the same back-end test.
                blnInsertConnOpen = OpenDBConnectionEx(objInsertConnection, strDBName)
                blnInsertRsOpen = OpenRecordsetEx(objInsertConnection, objInsertRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotAllInfo where 1=2")

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenDBConnectionEx(objHostListConnection, strDBName)
                    blnHostListRsOpen = OpenRecordsetEx(objHostListConnection, objHostListRecordset, strSQLQuery)
                End If
            End If

            ' The nested checks mirror the open order; whatever did open is closed after the loop,
            ' innermost first: host recordset, host connection, insert recordset, insert
            ' connection.
            If blnInsertConnOpen Then
                If blnInsertRsOpen Then
                    If blnHostListConnOpen Then
                        If blnHostListRsOpen Then
                            ' The cancel flag is tested once per host, so a cancel takes effect
                            ' after the current host's VMs and checkpoints are fully written.
                            Do While Not mblnReportCollectionCanceled And Not objHostListRecordset.EOF

                                Try
                                    'Check if the user has cancelled the Data Collection
                                    If ApplicationState.GetInputState() <> 0 Then
                                        ' Pumping pending window messages here is what lets a
                                        ' cancel request from the dialog be handled and set the
                                        ' flag while this loop runs on the same thread.
                                        System.Windows.Forms.Application.DoEvents()
                                    End If

                                    ' The column order here fixes the indexes read when inserting:
                                    ' 0 Domain Name, 1 Host Name, 2 VM Name, 3 Snapshot Name, 4
                                    ' Memory, 5 Processor, 6 Integration Services, 7 Management
                                    ' Actions; adding or reordering a column shifts those indexes.
                                    If dtRowCollection.Columns.Contains("Domain Name") = False Then
                                        dtRowCollection.Columns.Add("Domain Name", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("Host Name") = False Then
                                        dtRowCollection.Columns.Add("Host Name", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("VM Name") = False Then
                                        dtRowCollection.Columns.Add("VM Name", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("Snapshot Name") = False Then
                                        dtRowCollection.Columns.Add("Snapshot Name", GetType(System.String))
                                    End If

                                    If dtRowCollection.Columns.Contains("Memory") = False Then
                                        dtRowCollection.Columns.Add("Memory", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("Processor") = False Then
                                        dtRowCollection.Columns.Add("Processor", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("Integration Services") = False Then
                                        dtRowCollection.Columns.Add("Integration Services", GetType(System.String))
                                    End If
                                    If dtRowCollection.Columns.Contains("Management Actions") = False Then
                                        dtRowCollection.Columns.Add("Management Actions", GetType(System.String))
                                    End If

                                    ' Per-host WMI objects are cleared so a host that fails early
                                    ' does not reuse the previous host's scope.
                                    objWMIScope = Nothing
                                    objWMIPath = Nothing
                                    objWMIScopeLocal = Nothing
                                    dictLoggedOnUsers = Nothing

                                    ' Host and domain names come from the current host-list row;
                                    ' they are used for connecting, for every inserted record and
                                    ' in error entries.
                                    strComputerName = CStr(objHostListRecordset("Host Name").Value)
                                    strDomainName = CStr(objHostListRecordset("Domain Name").Value)
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strComputerName))

                                    ' The ping call fills this status, which becomes the error
                                    ' code recorded when the host does not answer.
                                    lngPingStatus = 0
                                    If HyperVFunctions.IsHostPinging(strComputerName, lngPingStatus) Then

                                        ' A host that answers a ping but fails this check gets
                                        ' neither records nor an error entry; the loop simply
                                        ' advances to the next host.
                                        If HyperVFunctions.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strDomainName) Then

                                            strOSVersion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)

                                            'Set the management scope for the specified machine
                                            'If the connection attempt is on a remote machine then populate the Username, Password properties for the WMIScope object
                                            strOSVersion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                                            ' Version strings starting with 6.0 or 6.1 select the
                                            ' original virtualization namespace; every other
                                            ' version, including any newer one, selects the v2
                                            ' namespace.
                                            If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                                                objWMIScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                                            Else
                                                'Connect to the v2 namespace directly
                                                objWMIScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are attached only when both user name
                                            ' and password are set and the target is not the local
                                            ' machine, because WMI refuses explicit user
                                            ' credentials on a local connection; locally the
                                            ' current identity is used.
                                            If String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strComputerName.Equals(System.Environment.MachineName, System.StringComparison.CurrentCultureIgnoreCase) = False Then
                                                objWMIScope.Options.Username = mstrUserName
                                                objWMIScope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws when the host cannot be reached or
                                            ' the credentials are rejected; the per-host Catch
                                            ' then records the error and the loop continues with
                                            ' the next host.
                                            objWMIScope.Connect()

                                            If objWMIScope.IsConnected Then
                                                ' The returned dictionary's key is the VM name and
                                                ' its value is the state text; that text is stored
                                                ' as State and decides whether running-only details
                                                ' are collected.
                                                dictVMStates = HyperVFunctions.GetVMState(strComputerName, mstrUserName, mstrPassword, strOSVersion, "", Nothing)

                                                If dictVMStates IsNot Nothing Then
                                                    If dictVMStates.Count > 0 Then


                                                        For Each kvpVMState As KeyValuePair(Of String, String) In dictVMStates


                                                            strVMName = kvpVMState.Key
                                                            ' An entry whose name equals the host's own name is
                                                            ' skipped, so only entries for other machines are
                                                            ' processed.
                                                            If String.Equals(strVMName, strComputerName) = False Then


                                                                objCheckpoints = Nothing

                                                                strVMState = "" 'Machine State


                                                                ' A failure to read this VM's checkpoints is only
                                                                ' logged, and objCheckpoints stays Nothing, so the
                                                                ' VM still gets its single blank-snapshot record and
                                                                ' the remaining VMs are processed.
                                                                Try
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, objWMIScope, objCheckpoints)
                                                                Catch ex As Exception
                                                                    WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try

                                                                If Not IsNothing(objCheckpoints) Then

                                                                    ' Each checkpoint yields its own block of records;
                                                                    ' memory and management-action values are reset
                                                                    ' first so the getters below start from zero or
                                                                    ' empty.
                                                                    For Each objChkPtSetting As ManagementBaseObject In objCheckpoints

                                                                        strAutmaticStartAction = ""
                                                                        strAutmaticStopAction = ""
                                                                        sAutomaticStartDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                        strSmartPagingFileLocation = ""
                                                                        strSystemType = ""
                                                                        dCurrentLimit = 0
                                                                        dCurrentReservation = 0
                                                                        dStartupMemory = 0
                                                                        IsDynamicMemoryEnabled = False
                                                                        shtMemoryWeight = 0
                                                                        intMemoryBuffer = 0
                                                                        strAllocationUnits = ""
                                                                        iRow = 0

                                                                        ' The checkpoint's ElementName is the key every
                                                                        ' detail getter below uses to find the same
                                                                        ' checkpoint in the connected scope.
                                                                        sName = CStr(objChkPtSetting("ElementName"))

                                                                        ' This first row of the checkpoint's block holds the
                                                                        ' identity values, and later rows are added blank by
                                                                        ' the detail steps. Rows left by a checkpoint whose
                                                                        ' block failed part-way are dropped first.
                                                                        dtRowCollection.Rows.Clear()
                                                                        dtRowCollection.Rows.Add(New Object() {strDomainName, strComputerName, strVMName, sName})

                                                                        ' Both getters fill their output arguments by name;
                                                                        ' the block below turns each value into one "label
                                                                        ' =value" text row.
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotMemoryInformation(sName, objWMIScope, dCurrentLimit, dCurrentReservation, dStartupMemory, IsDynamicMemoryEnabled, intMemoryBuffer, shtMemoryWeight, strAllocationUnits)
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotManagementActionsForV(sName, objWMIScope, strAutmaticStartAction, sAutomaticStartDelay, strAutmaticStopAction, strSnapshotDataRoot, strSmartPagingFileLocation, strSystemType)

                                                                        If dStartupMemory.ToString IsNot Nothing Then
                                                                            ' Each detail write uses the same step: if a row
                                                                            ' already exists at iRow it is filled, otherwise a
                                                                            ' blank row is added and then filled. For example,
                                                                            ' the identity row makes Count 1, so startup memory
                                                                            ' fills row 0, and the next five memory values each
                                                                            ' add a row, leaving Count at 6.
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Memory") = "Startup Memory (MB) =" & dStartupMemory.ToString
                                                                                iRow = iRow + 1
                                                                            End If
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Dynamic Memory Enabled =" & CStr(IsDynamicMemoryEnabled)
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Dynamic Memory Enabled =" & CStr(IsDynamicMemoryEnabled)
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Minimum Memory(MB) =" & dCurrentReservation.ToString
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Minimum Memory(MB) =" & dCurrentReservation.ToString
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Maximum Memory(MB) =" & dCurrentLimit.ToString
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Maximum Memory(MB) =" & dCurrentLimit.ToString
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Memory Buffer =" & intMemoryBuffer.ToString
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Memory Buffer =" & intMemoryBuffer.ToString
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Memory Weight =" & shtMemoryWeight.ToString
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Memory") = "Memory Weight =" & shtMemoryWeight.ToString
                                                                            iRow = iRow + 1
                                                                        End If

                                                                        ' Only VMs whose state text is exactly Running get
                                                                        ' processor and integration-services details; for
                                                                        ' other states those two columns stay empty in every
                                                                        ' row and are written as empty strings.
                                                                        If kvpVMState.Value = "Running" Then
                                                                            shtProcessorcount = 0
                                                                            strSnapshotNames = New String() {sName}
                                                                            ' The single-name array asks for this one
                                                                            ' checkpoint; the processor count is zeroed first,
                                                                            ' so 0 is written if the call does not set it. Of
                                                                            ' its outputs, only the processor count is stored.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapshotProcessInfo(strSnapshotNames, objWMIScope, strUpTime, strCreationTime, strSummaryHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, shtProcessorcount, shtProcessorLoad, strNotes)

                                                                            'Collect integration services information
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetSnapShotIntegration(sName, objWMIScope, strOSshutdown, strTimeSynchronization, strDataExchange, strHeartBeat, strBackup)

                                                                            ' Each column restarts at row 0, so the five
                                                                            ' integration values sit beside the memory values in
                                                                            ' rows 0 to 4; with Count already 6 from the memory
                                                                            ' block, no rows are added here.
                                                                            iRow = 0
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Operating system shutdown =" & strOSshutdown
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Operating system shutdown =" & strOSshutdown
                                                                                iRow = iRow + 1
                                                                            End If
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Time synchronization =" & strTimeSynchronization
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Time synchronization =" & strTimeSynchronization
                                                                                iRow = iRow + 1
                                                                            End If
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Data Exchange =" & strDataExchange
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Data Exchange =" & strDataExchange
                                                                                iRow = iRow + 1
                                                                            End If
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Heartbeat =" & strHeartBeat
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Heartbeat =" & strHeartBeat
                                                                                iRow = iRow + 1
                                                                            End If
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Backup (Volume snapshot) =" & strBackup
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Integration Services") = "Backup (Volume snapshot) =" & strBackup
                                                                                iRow = iRow + 1
                                                                            End If

                                                                            ' The processor count goes into row 0 only, so rows
                                                                            ' 1 to 5 keep an empty Processor column.
                                                                            iRow = 0
                                                                            If iRow < dtRowCollection.Rows.Count Then
                                                                                dtRowCollection.Rows(iRow)("Processor") = "Number of Processors =" & shtProcessorcount.ToString
                                                                                iRow = iRow + 1
                                                                            Else
                                                                                dtRowCollection.Rows.Add()
                                                                                dtRowCollection.Rows(iRow)("Processor") = "Number of Processors =" & shtProcessorcount.ToString
                                                                                iRow = iRow + 1
                                                                            End If
                                                                        End If

                                                                        ' Management actions fill rows 0 to 3 the same way,
                                                                        ' starting again from the top of the block; these
                                                                        ' are collected for every checkpoint whatever the VM
                                                                        ' state.
                                                                        iRow = 0
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Start Action =" & strAutmaticStartAction
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Start Action =" & strAutmaticStartAction
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            ' The delay is shown in whole seconds; CLng rounds
                                                                            ' to the nearest whole number, so a delay of two
                                                                            ' minutes is written as "Automatic Start Delay =120
                                                                            ' Seconds".
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Start Delay =" & CLng(sAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Start Delay =" & CLng(sAutomaticStartDelay.TotalSeconds).ToString & " Seconds"
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Stop Action =" & strAutmaticStopAction
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Automatic Stop Action =" & strAutmaticStopAction
                                                                            iRow = iRow + 1
                                                                        End If
                                                                        If iRow < dtRowCollection.Rows.Count Then
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            iRow = iRow + 1
                                                                        Else
                                                                            dtRowCollection.Rows.Add()
                                                                            dtRowCollection.Rows(iRow)("Management Actions") = "Smart Paging File Location =" & strSmartPagingFileLocation
                                                                            iRow = iRow + 1
                                                                        End If


                                                                        ' One record is appended per block row. For a
                                                                        ' running VM the block has 6 rows, so each
                                                                        ' checkpoint writes 6 records; the identity columns
                                                                        ' come from the loop variables rather than the row,
                                                                        ' so every record repeats domain, host, VM, state
                                                                        ' and snapshot name. Empty cells in the block read
                                                                        ' as DBNull, and ToString turns them into empty
                                                                        ' strings.
                                                                        For Each row As DataRow In dtRowCollection.Rows
                                                                            objInsertRecordset.AddNew()
                                                                            objInsertRecordset("Domain Name") = strDomainName
                                                                            objInsertRecordset("Host Name") = strComputerName
                                                                            objInsertRecordset("VM Name") = strVMName
                                                                            objInsertRecordset("State") = kvpVMState.Value
                                                                            objInsertRecordset("Snapshot Name") = objChkPtSetting("ElementName")
                                                                            ' These positional indexes depend on the column
                                                                            ' order created at the start of the loop; a
                                                                            ' Processor value appears only on the first record
                                                                            ' of the block.
                                                                            objInsertRecordset("Memory") = row(4).ToString
                                                                            objInsertRecordset("Processor") = row(5).ToString
                                                                            objInsertRecordset("Integration Services") = row(6).ToString
                                                                            objInsertRecordset("Management Actions") = row(7).ToString
                                                                            ' The timestamp is taken per record, so the records
                                                                            ' of one checkpoint can differ by the time spent
                                                                            ' writing them.
                                                                            objInsertRecordset("Status Recorded as on") = DateTime.Now
                                                                            objInsertRecordset.Update()
                                                                        Next
                                                                        ' Clearing here empties the block once its records
                                                                        ' are written, so the next checkpoint again starts
                                                                        ' from its identity row alone.
                                                                        dtRowCollection.Rows.Clear()

                                                                    Next

                                                                Else
                                                                    ' A VM with no checkpoints, or whose checkpoint read
                                                                    ' failed, is still listed by one record carrying its
                                                                    ' state with every detail column empty.
                                                                    objInsertRecordset.AddNew()
                                                                    objInsertRecordset("Domain Name") = strDomainName
                                                                    objInsertRecordset("Host Name") = strComputerName
                                                                    objInsertRecordset("VM Name") = strVMName
                                                                    objInsertRecordset("State") = kvpVMState.Value
                                                                    objInsertRecordset("Snapshot Name") = ""
                                                                    objInsertRecordset("Memory") = ""
                                                                    objInsertRecordset("Processor") = ""
                                                                    objInsertRecordset("Integration Services") = ""
                                                                    objInsertRecordset("Management Actions") = ""
                                                                    objInsertRecordset("Status Recorded as on") = DateTime.Now
                                                                    objInsertRecordset.Update()
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else

                                        'Machine is not pinging so we record the ping status as the error code
                                        HyperVFunctions.SetErrorInfo(strDBName, strComputerName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If

                                Catch ex As Exception
                                    ' Any failure while handling one host is recorded against that
                                    ' host, and control then falls through to the counter and
                                    ' MoveNext below, so the remaining hosts are still processed.
                                    HyperVFunctions.SetErrorInfo(strDBName, strComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter and MoveNext sit outside the per-host Try, so a
                                ' failure on one host still advances the progress bar and the
                                ' recordset instead of retrying the same row.
                                iCount += 1
                                objProcessingDlg.SetProgress(iCount, lngRecCount)
                                objHostListRecordset.MoveNext()

                            Loop

                            ' The host-list recordset is closed with the helper that matches the
                            ' back end used to open it.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(objHostListRecordset, True)
                            Else
                                CloseRecordsetEx(objHostListRecordset)
                            End If

                        End If
                        ' The host connection is closed whenever it opened, even if its recordset
                        ' failed to open.
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(objHostListConnection)
                        Else
                            CloseDBConnectionEx(objHostListConnection)
                        End If
                    End If

                    ' The insert recordset is closed only when it had opened, which is also the
                    ' condition under which the host list was opened at all.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objInsertRecordset, True)
                    Else
                        CloseRecordsetEx(objInsertRecordset)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objInsertConnection)
                Else
                    CloseDBConnectionEx(objInsertConnection)
                End If
            End If

        Catch ex As Exception
            ' Failures outside the host loop, such as building the query or opening connections,
            ' are recorded against the domain name rather than a host; in that case the close
            ' calls above are skipped.
            HyperVFunctions.SetErrorInfo(strDBName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
        End Try

    End Sub
End Class
End Namespace
