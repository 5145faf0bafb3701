' Collects the processor settings of each virtual machine snapshot on Hyper-V hosts and stores one
' row per snapshot in the Snapshots processor table. CollectSnapshotsProcessorReport reads a host
' list chosen by report scope and connects to each reachable Hyper-V host over WMI. It asks each
' host for its virtual machines and their snapshots, then appends rows through an insert recordset
' opened on the same database. The two helper subs close a recordset or connection only while its
' open flag is set, then clear that flag. Because of this, the main routine's explicit closes and
' its Finally block can both run without closing anything twice. Progress and cancellation go
' through the class's processing dialog and cancel flag.
Imports System.Management
Imports HyperVCommonUtilities
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Declaration"
#End Region

#Region "Properties"
#End Region

#Region "Methods"

    ''' <summary>
    ''' lType selects the host list: 0 reads a single domain, 1 reads the all-domains summary and 2
    ''' reads a profile's computer list. strDataBaseName is used both for reading hosts and for
    ''' writing rows. Errors for one host are recorded through SetErrorInfo and the loop moves on to
    ''' the next host. Errors outside the loop are logged and not rethrown, so the caller gets no
    ''' failure signal.
    ''' </summary>
    Private Sub CollectSnapshotsProcessorReport(ByVal lType As Short, ByVal strDataBaseName As String)
        Dim strSQL, strComputerName, strServerName, strDomainName, strCriteria As String
        Dim strTableName As String = ""
        Dim lngRecordCount As Integer
        Dim lngPacketCount As Integer
        Dim objConnection As Object
        Dim objInsertConnection, objInsertRecordSet As Object
        Dim objHostListConnection, objHostListRecordSet As Object
        Dim blnInsertConnOpen, blnHostListConnOpen, blnInsertRsOpen, blnHostListRsOpen As Boolean
        Dim faObjectType As ApplicationState.ConnectionStatus
        Dim lngNoOfProc, lngNoOfSentPkts, shtProcessorLoad, lngTotalNoOfProc As UInt16
        Dim intAvailableMemoryBuffer As Integer
        Dim lngPercentageLimit, lngPercentageReserve As UInt64
        Dim strCreationTime, strNotes, strProcessName, strState As String
        Dim strResourceName, strResourcePoolName, strResourceType, strMACName As String
        Dim strVMName, strVMstate, strSnapshotName As String
        Dim strUpTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem As String
        Dim strOSVersion As String
        Dim arrSnapshotNames() As String
        Dim objSnapshots() As ManagementBaseObject
        ' Each connected host replaces this dictionary with the result of GetVMState, so this
        ' first instance is only a starting value.
        Dim objVMState As New Dictionary(Of String, String)

        objConnection = Nothing
        blnInsertRsOpen = False
        blnHostListRsOpen = False
        blnInsertConnOpen = False
        blnHostListConnOpen = False
        Dim objLoogedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim objPath As ManagementPath
        Dim lngPingStatus As Long
        Dim objVMScope As ManagementScope
        Dim objstatekvp As KeyValuePair(Of String, String)
        strVMName = String.Empty
        strVMstate = String.Empty
        arrSnapshotNames = Nothing
        strSnapshotName = String.Empty
        strUpTime = String.Empty
        strHeartbeat = String.Empty
        strMemoryUsage = String.Empty
        strMemoryAvailable = String.Empty
        strGuestOperatingSystem = String.Empty
        intAvailableMemoryBuffer = 0
        lngNoOfProc = 0
        lngNoOfSentPkts = 0
        shtProcessorLoad = 0
        strCreationTime = String.Empty
        strNotes = String.Empty
        strProcessName = String.Empty
        strState = String.Empty
        strResourceName = String.Empty
        strResourcePoolName = String.Empty
        strMACName = String.Empty
        lngPercentageLimit = 0
        lngPercentageReserve = 0
        Dim lngRelativeWeight As UInt32 = 0
        strOSVersion = String.Empty
        Try

            faObjectType = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Every scope filters by domain name. For profiles the profile name is ANDed on, so
            ' only that profile's hosts in this domain are read.
            strCriteria = "[Domain Name] = " & Quotes(mstrDomainName)

            'Check whether the report is generated for all domains, single domain, or for particular profile
            If (lType = 0) Then 'single domain
                ' In directory enumeration mode the host list is first rebuilt into tblServers for
                ' this run. In the other mode the existing tblADServers list is read as it stands.
                If (EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY) Then
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDataBaseName, "Snapshots", TimeStamp)
                    strServerName = strDataBaseName
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strServerName = strDataBaseName
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf (lType = 1) Then 'All Domain
                strServerName = strDataBaseName
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf (lType = 2) Then 'Profiles 
                strServerName = strDataBaseName
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strCriteria = strCriteria & " AND [Profile Name] = " & Quotes(_profileName)
            End If
            ' The table prefix comes from "Snapshots" and TimeStamp, so the query reads the host
            ' table belonging to this collection run.
            strSQL = "SELECT * from " & strTableName & " WHERE " & strCriteria
            ' The count only sets the progress bar maximum. The loop below is driven by EOF, not
            ' by this number.
            lngRecordCount = HyperVFunctions.GetRecordCount(strTableName, strDataBaseName, "Snapshots", strCriteria)
            'Initialize Max value for the progress bar.
            objProcessingDlg.SetMaxProgressBarValue(lngRecordCount)
            'Display the ReportName and DomainName for which the report is being generated.
            objProcessingDlg.SetReportDescription("Collecting " & Me.mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            'Initialize ProgressBar           
            objProcessingDlg.SetProgress(lngPacketCount, lngRecordCount)
            ' The backend chosen here must match the close calls. The same MDB test is therefore
            ' repeated at every close below and in the helper subs.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnInsertConnOpen = OpenConnection(objInsertConnection, strDataBaseName)
                ' The condition 1=2 never matches, so the recordset opens empty but carries the
                ' table's columns. It is used only to add rows with AddNew and Update, which is
                ' why it takes an optimistic lock.
                blnInsertRsOpen = OpenRecordSet(objInsertRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2", objInsertConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                blnHostListConnOpen = OpenConnection(objHostListConnection, strDataBaseName)
                ' The host list is opened read-only and forward-only because it is read once, top
                ' to bottom, with MoveNext.
                blnHostListRsOpen = OpenRecordSet(objHostListRecordSet, strSQL, objHostListConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                blnInsertConnOpen = OpenDBConnectionEx(objInsertConnection, strDataBaseName)
                blnInsertRsOpen = OpenRecordsetEx(objInsertConnection, objInsertRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotProcessorInfo where 1=2")
                blnHostListConnOpen = OpenDBConnectionEx(objHostListConnection, strDataBaseName)
                blnHostListRsOpen = OpenRecordsetEx(objHostListConnection, objHostListRecordSet, strSQL)
            End If
            ' The loop runs only when all four objects opened. Each level closes its own object
            ' after the inner level finishes, in the reverse order of opening, and clears its flag
            ' so the Finally block skips it.
            If blnInsertConnOpen = True Then
                If blnInsertRsOpen = True Then
                    If blnHostListConnOpen = True Then
                        If blnHostListRsOpen = True Then
                            ' The cancel flag is checked once per host, so a host already being
                            ' processed finishes writing its rows before the loop stops.
                            Do While (mblnReportCollectionCanceled = False And Not objHostListRecordSet.EOF)
                                Try
                                    ' Pending window messages are handled between hosts only when
                                    ' input is waiting, which keeps the dialog responsive during
                                    ' long WMI calls.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' These are reset per host so that an early failure cannot
                                    ' reuse a scope or path from the previous host.
                                    objVMScope = Nothing
                                    objPath = Nothing
                                    objLoogedOnUsers = Nothing
                                    strComputerName = objHostListRecordSet("Host Name").Value()
                                    strDomainName = objHostListRecordSet("Domain Name").Value()
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, strComputerName))
                                    lngPingStatus = 0
                                    ' A host that does not answer the ping gets an error entry
                                    ' with the ping status. A host that pings but is not a Hyper-V
                                    ' host, or whose scope does not report connected, produces
                                    ' neither rows nor an error entry.
                                    If HyperVFunctions.IsHostPinging(strComputerName, lngPingStatus) Then
                                        If HyperVFunctions.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strDomainName) Then
                                            ' The version prefix picks the WMI namespace. For
                                            ' example, "6.1.7601" starts with "6.1" and gets
                                            ' root\virtualization, while "6.3.9600" falls through
                                            ' to root\virtualization\v2.
                                            strOSVersion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                                            'Initialize VM Scope
                                            If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                                                'create a scope to V1 (Windows Server 2008 ,Hyper-V).
                                                objVMScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                                            Else
                                                'create a scope to V2 (Windows Server 2012 onwards)
                                                objVMScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are set only when both user name and
                                            ' password are non-empty and the target is not this
                                            ' machine, compared case-insensitively. WMI refuses
                                            ' explicit credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                objVMScope.Options.Username = mstrUserName
                                                objVMScope.Options.Password = mstrPassword
                                            End If
                                            ' A failed Connect throws. The per-host Catch then
                                            ' records the error and the loop continues with the
                                            ' next host.
                                            objVMScope.Connect()
                                            If objVMScope.IsConnected Then
                                                'Code to get the Virtual Machine names, state from the Host machine
                                                objVMState = HyperVFunctions.GetVMState(strComputerName, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                                                ' Keys are VM names and values are their state
                                                ' strings. A Nothing or empty result writes no rows
                                                ' for this host.
                                                If (Not objVMState Is Nothing) AndAlso (objVMState.Count > 0) Then
                                                    For Each objstatekvp In objVMState
                                                        strVMName = objstatekvp.Key
                                                        ' An entry named exactly like the host is skipped.
                                                        ' String.Equals here is case-sensitive, so a name
                                                        ' that differs only in case is not skipped.
                                                        If Not [String].Equals(strVMName, strComputerName) Then
                                                            objSnapshots = Nothing
                                                            strVMstate = ""
                                                            ' A failed snapshot lookup is only logged and leaves
                                                            ' objSnapshots as Nothing. The VM then gets the
                                                            ' placeholder row below instead of aborting the
                                                            ' whole host.
                                                            Try
                                                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objVMScope, objSnapshots)
                                                            Catch ex As Exception
                                                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
                                                            End Try

                                                            strResourceType = ""
                                                            lngTotalNoOfProc = 0
                                                            If Not IsNothing(objSnapshots) Then
                                                                Dim objSnapshot As ManagementBaseObject
                                                                ' One row is written per snapshot. A non-Nothing but
                                                                ' empty array writes no row for this VM at all.
                                                                For Each objSnapshot In objSnapshots
                                                                    objInsertRecordSet.AddNew()
                                                                    objInsertRecordSet("Domain Name") = strDomainName
                                                                    objInsertRecordSet("Host Name") = strComputerName
                                                                    objInsertRecordSet("VM Name") = strVMName
                                                                    objInsertRecordSet("Snapshot Name") = objSnapshot("ElementName")
                                                                    ' The name is wrapped in a one-element array because
                                                                    ' GetSnapshotProcessInfo takes an array. The
                                                                    ' processor call takes element 0 of that array.
                                                                    strSnapshotName = objSnapshot("ElementName")
                                                                    arrSnapshotNames = New String() {strSnapshotName}
                                                                    ' All output variables are reset per snapshot so a
                                                                    ' value from the previous snapshot cannot carry into
                                                                    ' this row.
                                                                    strUpTime = ""
                                                                    strHeartbeat = ""
                                                                    strMemoryUsage = ""
                                                                    strMemoryAvailable = ""
                                                                    strGuestOperatingSystem = ""
                                                                    intAvailableMemoryBuffer = 0
                                                                    lngNoOfProc = 0
                                                                    shtProcessorLoad = 0
                                                                    strCreationTime = ""
                                                                    strNotes = ""
                                                                    lngNoOfSentPkts = 0
                                                                    lngPercentageLimit = 0
                                                                    lngPercentageReserve = 0
                                                                    lngRelativeWeight = 0
                                                                    ' Processor columns are filled only when the state
                                                                    ' string is exactly "Running". For any other state
                                                                    ' these four columns keep the new row's defaults,
                                                                    ' whereas the placeholder row sets them to empty
                                                                    ' strings.
                                                                    If objstatekvp.Value = "Running" Then
                                                                        VMSummaryInformation.GetSnapshotProcessInfo(arrSnapshotNames, objVMScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, lngNoOfProc, shtProcessorLoad, strNotes)
                                                                        ' Limit, reserve and weight are numbers converted to
                                                                        ' text. A value of 0 is stored when the call reports
                                                                        ' 0 or leaves the reset value untouched.
                                                                        VMSummaryInformation.GetSnapShotProcessorInformation(arrSnapshotNames(0), objVMScope, lngPercentageLimit, lngPercentageReserve, lngRelativeWeight)
                                                                        objInsertRecordSet("Number of Processors") = lngNoOfProc.ToString()
                                                                        objInsertRecordSet("Virtual machine limit (Percentage)") = lngPercentageLimit.ToString()
                                                                        objInsertRecordSet("Virtual machine reserve (Percentage)") = lngPercentageReserve.ToString()
                                                                        objInsertRecordSet("Relative weight") = lngRelativeWeight.ToString()
                                                                    End If
                                                                    ' The time is taken per row, so rows from one run
                                                                    ' can carry slightly different times.
                                                                    objInsertRecordSet("Status Recorded as on") = Date.Now
                                                                    ' Update commits this row before the next AddNew
                                                                    ' starts another.
                                                                    objInsertRecordSet.Update()
                                                                Next 'snapshot
                                                            Else
                                                                ' The VM is still listed, with empty snapshot and
                                                                ' processor columns, so VMs without snapshot data
                                                                ' still appear in the report.
                                                                objInsertRecordSet.AddNew()
                                                                objInsertRecordSet("Domain Name") = strDomainName
                                                                objInsertRecordSet("Host Name") = strComputerName
                                                                objInsertRecordSet("VM Name") = strVMName
                                                                objInsertRecordSet("Snapshot Name") = ""
                                                                objInsertRecordSet("Number of Processors") = ""
                                                                objInsertRecordSet("Virtual machine limit (Percentage)") = ""
                                                                objInsertRecordSet("Virtual machine reserve (Percentage)") = ""
                                                                objInsertRecordSet("Relative weight") = ""
                                                                objInsertRecordSet("Status Recorded as on") = Date.Now
                                                                objInsertRecordSet.Update()
                                                            End If 'Not IsNothing(objSnapshots)
                                                        End If
                                                    Next
                                                End If 'objVMState has entries
                                            End If 'objVMScope.IsConnected 
                                        End If 'CheckIfThisIsHyperVHost
                                    Else
                                        ' The error entry carries the ping status and the host's
                                        ' name, and the loop moves on to the next host.
                                        HyperVFunctions.SetErrorInfo(strDataBaseName, strComputerName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                    End If 'ping
                                Catch ex As Exception
                                    ' This catches failures anywhere in one host's processing,
                                    ' such as WMI connect errors or recordset writes. The failure
                                    ' is stored through the error table rather than stopping the
                                    ' loop.
                                    HyperVFunctions.SetErrorInfo(strDataBaseName, strComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport", "Snapshots", TimeStamp)
                                End Try
                                'Increment the progress bar.
                                lngPacketCount = lngPacketCount + 1
                                'set the current value of the progress bar.
                                objProcessingDlg.SetProgress(lngPacketCount, lngRecordCount)
                                'move to next record.
                                objHostListRecordSet.MoveNext()
                            Loop

                            ' The host list recordset is closed here and its flag cleared, so the
                            ' Finally block does not close it again.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(objHostListRecordSet, True)
                            Else
                                CloseRecordsetEx(objHostListRecordSet)
                            End If
                            blnHostListRsOpen = False

                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(objHostListConnection)
                        Else
                            CloseDBConnectionEx(objHostListConnection)
                        End If
                        blnHostListConnOpen = False
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objInsertRecordSet, True)
                    Else
                        CloseRecordsetEx(objInsertRecordSet)
                    End If
                    blnInsertRsOpen = False

                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(objInsertConnection)
                Else
                    CloseDBConnectionEx(objInsertConnection)
                End If
                blnInsertConnOpen = False

            End If

        Catch ex As Exception
            ' Failures in building the query, opening objects or closing them land here and are
            ' only logged.
            mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsProcessorReport")
        Finally
            ' Anything still flagged open is closed here, host list first and then insert. This
            ' covers exceptions raised between opening and the explicit closes, and partial opens
            ' where an inner open failed. An object whose open failed has a False flag and is left
            ' alone.
            CloseOpenRecordset(objHostListRecordSet, blnHostListRsOpen)
            CloseOpenConnection(objHostListConnection, blnHostListConnOpen)
            CloseOpenRecordset(objInsertRecordSet, blnInsertRsOpen)
            CloseOpenConnection(objInsertConnection, blnInsertConnOpen)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is passed ByRef and cleared after closing, so a second call with the same flag does
    ''' nothing.
    ''' </summary>
    Private Sub CloseOpenRecordset(ByRef objRS As Object, ByRef bOpen As Boolean)
        If bOpen Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseRecordset(objRS, True)
            Else
                CloseRecordsetEx(objRS)
            End If
            bOpen = False
        End If
    End Sub

    ''' <summary>
    ''' This mirrors CloseOpenRecordset for connections and uses the same backend test, so it pairs
    ''' with OpenConnection or OpenDBConnectionEx.
    ''' </summary>
    Private Sub CloseOpenConnection(ByRef objConn As Object, ByRef bOpen As Boolean)
        If bOpen Then
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
            bOpen = False
        End If
    End Sub
#End Region

End Class
End Namespace
