' Builds a per-snapshot network report for the Hyper-V hosts of one domain and writes it into the
' report database. The method reads host rows from a list table picked by Mode, then for each
' host: pings it, checks it hosts VMs, connects a WMI scope in the v1 or v2 virtualization
' namespace, lists its VMs, and reads each VM's snapshots. For running VMs it also reads each
' snapshot's adapter, advanced features and switch connection. Two database connections are opened
' in a fixed order, the insert pair first and then the host list, and are closed in reverse order.
' A failure on one host is recorded through SetErrorInfo and the loop moves on to the next host.
Imports System.Management
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVCommonUtilities
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Walks the host list for the domain, selected by Mode: 0 uses the server list, 1 the domain
    ''' summary list, 2 the profile list. For each host, one row per VM snapshot is written to
    ''' tblSnapshotNetworkInfo. strDBName identifies the report database that every connection
    ''' opens.
    ''' </summary>
    Private Sub CollectSnapshotsNetworkReport(ByVal Mode As Short, ByVal strDBName As String)
        ' Each Open flag records whether its connection or recordset was actually acquired. The
        ' close blocks at the end test these flags, so they only release what was opened.
        Dim blnInsertConnOpen As Boolean = False
        Dim conInsert As Object = Nothing
        Dim blnInsertRsOpen As Boolean = False
        Dim rsInsert As Object = Nothing
        Dim blnHostListConnOpen As Boolean = False
        Dim conHostList As Object = Nothing
        Dim blnHostListRsOpen As Boolean = False
        Dim rsHostList As Object = Nothing
        ' Declared outside the loop, but it is reassigned for every snapshot before any network
        ' reader looks at it.
        Dim blnV2Scope As Boolean = False
        Dim strTable As String = "", strHostListTable As String = ""
        Try
            Dim RecCount As Integer = 0, CurRecCount As Integer = 0

            Dim strHostName As String = ""

            Dim strDomainName As String = ""
            Dim strDomainQuery As String
            ' This one filter feeds both the record count and the host list SELECT. Mode 2 appends
            ' a profile-name condition to it.
            strDomainQuery = "[Domain Name] = " & Quotes(mstrDomainName)

            ' In Mode 0 with directory enumeration, GetComputersInDomain runs first with the same
            ' "Snapshots" prefix and TimeStamp, and the host rows are then read from tblServers.
            ' Any other enumeration mode reads tblADServers instead.
            If Mode = 0 Then
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDBName, "Snapshots", TimeStamp)
                    strTable = strDBName
                    strHostListTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strTable = strDBName
                    strHostListTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf Mode = 1 Then
                strTable = strDBName
                strHostListTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf Mode = 2 Then
                strTable = strDBName
                strHostListTable = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strDomainQuery = strDomainQuery & " AND [Profile Name] = " & Quotes(_profileName)
            End If

            ' All columns are selected, but the loop only reads "Host Name" and "Domain Name" from
            ' each row.
            Dim strHostListQuery As String = "SELECT * from " & strHostListTable & " WHERE " & strDomainQuery

            ' The count uses the same table and filter as strHostListQuery, so the progress maximum
            ' matches the number of rows the loop walks.
            RecCount = HyperVFunctions.GetRecordCount(strHostListTable, strDBName, "Snapshots", strDomainQuery)
            ' Progress starts at 0 of RecCount and advances once per host row.
            objProcessingDlg.SetMaxProgressBarValue(RecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")

            objProcessingDlg.SetProgress(CurRecCount, RecCount)

            ' The same BackEndDatabase test later picks the matching close calls. The MDB path
            ' pairs with CloseRecordset and CloseConnection; the other path pairs with the Ex
            ' variants.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnInsertConnOpen = mGlob.OpenConnection(conInsert, strDBName)
                ' The "where 1=2" condition returns no rows, so this recordset only supplies the
                ' table's columns for AddNew and Update. The optimistic lock lets it write.
                blnInsertRsOpen = mGlob.OpenRecordSet(rsInsert, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2", conInsert, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ' A second connection holds the read-only host list, while conInsert carries the
                ' inserts into tblSnapshotNetworkInfo.
                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = mGlob.OpenConnection(conHostList, strDBName)
                    blnHostListRsOpen = mGlob.OpenRecordSet(rsHostList, strHostListQuery, conHostList, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnInsertConnOpen = mGlob.OpenDBConnectionEx(conInsert, strDBName)
                blnInsertRsOpen = mGlob.OpenRecordsetEx(conInsert, rsInsert, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotNetworkInfo where 1=2")

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = mGlob.OpenDBConnectionEx(conHostList, strDBName)
                    blnHostListRsOpen = mGlob.OpenRecordsetEx(conHostList, rsHostList, strHostListQuery)
                End If
            End If

            ' These nested checks set the cleanup order. The host list recordset is closed only if
            ' it opened, and conHostList only if it opened. rsInsert and conInsert are then closed
            ' in the same way. Example: if conInsert opens but rsInsert fails, the host list is
            ' never opened and only conInsert is closed.
            If blnInsertConnOpen = True Then
                If blnInsertRsOpen = True Then
                    If blnHostListConnOpen = True Then
                        If blnHostListRsOpen = True Then
                            ' Cancellation is checked once per host row, so a cancel that arrives
                            ' mid-host still lets that host's rows finish.
                            While Not mblnReportCollectionCanceled And Not rsHostList.EOF
                                Try
                                    ' The message queue is pumped only when input is pending,
                                    ' which keeps the processing dialog responsive without calling
                                    ' DoEvents on every host.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        Application.DoEvents()
                                    End If

                                    Dim msc As ManagementScope = Nothing
                                    Dim msc1 As ManagementScope = Nothing
                                    Dim strVirtualMachineName As String = ""

                                    ' The domain written into the rows comes from the host row,
                                    ' not from mstrDomainName. That same row value is passed to
                                    ' IsHostingComputerSystem.
                                    strHostName = rsHostList("Host Name").Value
                                    strDomainName = rsHostList("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))

                                    Dim intErrNum As Long = 0
                                    ' A host that does not answer the ping gets an error entry
                                    ' carrying intErrNum. A host that answers but fails
                                    ' IsHostingComputerSystem is skipped with no row and no error.
                                    If HyperVFunctions.IsHostPinging(strHostName, intErrNum) Then
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            Dim strWindowsVersion As String = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            '**************************'
                                            '*** Host Status Check ***'
                                            '**************************'
                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            ' Windows versions beginning with 6.0 or 6.1 use the
                                            ' v1 namespace root\virtualization. Any other version,
                                            ' for example "6.3.9600", uses root\virtualization\v2.
                                            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                                                msc = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                msc = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If

                                            ' Explicit credentials are set only when both user
                                            ' name and password are present and the target is not
                                            ' the local machine. WMI rejects user credentials on
                                            ' local connections.
                                            If (String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False) Then
                                                msc.Options.Username = mstrUserName
                                                msc.Options.Password = mstrPassword
                                            End If
                                            ' If Connect fails it throws. The per-host Catch then
                                            ' records the error, and the loop continues with the
                                            ' next host.
                                            msc.Connect()

                                            If msc.IsConnected Then
                                                Dim vmStateColl As Dictionary(Of String, String) = New Dictionary(Of String, String)

                                                ' The result maps each VM name to a state string,
                                                ' and the code later compares that string with
                                                ' "Running". A Nothing or empty result produces no
                                                ' rows for this host.
                                                vmStateColl = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                If Not vmStateColl Is Nothing AndAlso vmStateColl.Count > 0 Then
                                                    For Each kvpVMState As KeyValuePair(Of String, String) In vmStateColl
                                                        strVirtualMachineName = kvpVMState.Key
                                                        ' An entry whose key exactly equals the host name
                                                        ' (case-sensitive) is not treated as a VM and
                                                        ' produces no row.
                                                        If Not String.Equals(strVirtualMachineName, strHostName) Then
                                                            Dim objSnapshots() As ManagementBaseObject = Nothing
                                                            ' If the snapshot lookup throws, the error is only
                                                            ' logged and objSnapshots stays Nothing. The VM then
                                                            ' takes the placeholder-row branch below.
                                                            Try
                                                                HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVirtualMachineName, msc, objSnapshots)
                                                            Catch ex As Exception
                                                                mGlob.WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVirtualMachineName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                            End Try

                                                            ' Example: a VM with three snapshots yields three
                                                            ' rows. A VM whose lookup failed or returned Nothing
                                                            ' yields one placeholder row. An empty array yields
                                                            ' no rows at all.
                                                            If IsNothing(objSnapshots) = False Then
                                                                For Each objSnapshot As ManagementBaseObject In objSnapshots
                                                                    Dim strSnapshotName As String = ""

                                                                    ' Each row is begun here with AddNew and committed
                                                                    ' by the Update at the end of this iteration.
                                                                    rsInsert.AddNew()
                                                                    rsInsert("Domain Name") = strDomainName
                                                                    rsInsert("Host Name") = strHostName
                                                                    rsInsert("VM Name") = strVirtualMachineName
                                                                    rsInsert("Snapshot Name") = objSnapshot("ElementName")
                                                                    ' ElementName is the key that the snapshot network
                                                                    ' lookups below receive.
                                                                    strSnapshotName = objSnapshot("ElementName")
                                                                    ' A fresh scope is built and connected for every
                                                                    ' snapshot. blnV2Scope records which namespace it
                                                                    ' targets so the matching v1 or v2 readers are used.
                                                                    If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                                                                        msc1 = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                                                        blnV2Scope = False
                                                                    Else
                                                                        msc1 = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                                                        blnV2Scope = True
                                                                    End If

                                                                    If (String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False) Then
                                                                        msc1.Options.Username = mstrUserName
                                                                        msc1.Options.Password = mstrPassword
                                                                        ' Privileges and impersonation are enabled only on
                                                                        ' this credentialed remote path; the host-level
                                                                        ' scope msc does not set them.
                                                                        msc1.Options.EnablePrivileges = True

                                                                        msc1.Options.Impersonation = ImpersonationLevel.Impersonate
                                                                    End If
                                                                    msc1.Connect()

                                                                    Dim AdapterName As String = ""
                                                                    Dim ConnectionName As String = ""
                                                                    Dim ConnectionType As String = ""
                                                                    Dim SwitchName As String = ""

                                                                    Dim strMacAddressSpoofing As String = ""
                                                                    Dim strDhcpGuard As String = ""
                                                                    Dim strPortMirrorindMode As String = ""
                                                                    Dim strNicTeaming As String = ""
                                                                    Dim strRouterGuard As String = ""

                                                                    ' Network details are read only for running VMs. For
                                                                    ' any other state, every network column is written
                                                                    ' as an empty string. Example: a VM in state "Off"
                                                                    ' gets Adapter "" and Connection "".
                                                                    If kvpVMState.Value = "Running" Then
                                                                        Try
                                                                            If blnV2Scope = True Then
                                                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, msc1, AdapterName)
                                                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeatures(strSnapshotName, msc1, strMacAddressSpoofing, strDhcpGuard, strRouterGuard, strPortMirrorindMode, strNicTeaming)
                                                                                ' The v2 switch lookup receives both scopes and
                                                                                ' fills ConnectionType. The v1 lookup fills
                                                                                ' SwitchName instead, so ConnectionType stays empty
                                                                                ' on v1 hosts. If any reader throws, the error is
                                                                                ' recorded and the row is still written below.
                                                                                VMSummaryInformation.GetSnapVirtualSwitch(strSnapshotName, msc, msc1, ConnectionName, ConnectionType)
                                                                            Else
                                                                                VMSummaryInformation.GetSnapshotNetworkAdapter(strSnapshotName, msc1, AdapterName)
                                                                                VMSummaryInformation.GetSnapShotNetworkAdvancedFeaturesV(strSnapshotName, msc1, strMacAddressSpoofing, strDhcpGuard, strRouterGuard, strPortMirrorindMode, strNicTeaming)
                                                                                VMSummaryInformation.GetVirtualSwitchForV(strSnapshotName, msc1, ConnectionName, SwitchName)
                                                                            End If
                                                                        Catch ex As Exception
                                                                            HyperVFunctions.SetErrorInfo(strDBName, strVirtualMachineName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetNetworkingStatusReport", "Networking", TimeStamp)
                                                                        End Try
                                                                    End If

                                                                    rsInsert("Adapter") = AdapterName
                                                                    rsInsert("Connection") = ConnectionName
                                                                    ' Connection Type is assigned only when a connection
                                                                    ' name was found. Otherwise the column is left
                                                                    ' unassigned in the new row.
                                                                    If String.IsNullOrWhiteSpace(ConnectionName) = False Then
                                                                        rsInsert("Connection Type") = ConnectionType
                                                                    End If
                                                                    rsInsert("MAC Address Spoofing") = strMacAddressSpoofing
                                                                    rsInsert("DHCP Guard") = strDhcpGuard
                                                                    rsInsert("Router Guard") = strRouterGuard
                                                                    rsInsert("Port Mirroring Mode") = strPortMirrorindMode
                                                                    rsInsert("NIC Teaming") = strNicTeaming
                                                                    ' The timestamp is taken as each row is written, so
                                                                    ' the rows of one run carry slightly different
                                                                    ' times.
                                                                    rsInsert("Status Recorded as on") = Date.Now

                                                                    rsInsert.Update()
                                                                Next
                                                            Else
                                                                ' This placeholder row keeps a VM with no snapshot
                                                                ' data visible in the report. Every text column is
                                                                ' set to an empty string.
                                                                rsInsert.AddNew()
                                                                rsInsert("Domain Name") = strDomainName
                                                                rsInsert("Host Name") = strHostName
                                                                rsInsert("VM Name") = strVirtualMachineName
                                                                rsInsert("Snapshot Name") = ""
                                                                rsInsert("Adapter") = ""
                                                                rsInsert("Connection") = ""
                                                                rsInsert("Connection Type") = ""
                                                                rsInsert("MAC Address Spoofing") = ""
                                                                rsInsert("DHCP Guard") = ""
                                                                rsInsert("Router Guard") = ""
                                                                rsInsert("Port Mirroring Mode") = ""
                                                                rsInsert("NIC Teaming") = ""
                                                                rsInsert("Status Recorded as on") = Date.Now
                                                                rsInsert.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' The ping error code is converted with CInt before it is
                                        ' stored.
                                        HyperVFunctions.SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, CInt(intErrNum), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception while processing a host, including a failed
                                    ' WMI Connect or a failed recordset write, is recorded against
                                    ' that host, and the loop still advances.
                                    HyperVFunctions.SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter and MoveNext sit outside the Try, so every host row
                                ' is counted and skipped past exactly once, whether it succeeded
                                ' or failed.
                                CurRecCount = CurRecCount + 1
                                objProcessingDlg.SetProgress(CurRecCount, RecCount)

                                rsHostList.MoveNext()
                            End While
                            ' The host list recordset is released before its connection. The close
                            ' call matches the backend that opened it.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(rsHostList, True)
                            Else
                                mGlob.CloseRecordsetEx(rsHostList)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(conHostList)
                        Else
                            mGlob.CloseDBConnectionEx(conHostList)
                        End If
                    End If

                    ' rsInsert is closed only after the loop finishes, because every row for every
                    ' host goes through this one recordset.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(rsInsert, True)
                    Else
                        mGlob.CloseRecordsetEx(rsInsert)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(conInsert)
                Else
                    mGlob.CloseDBConnectionEx(conInsert)
                End If

            End If

        Catch ex As Exception
            ' Failures outside the per-host loop are recorded against the domain name rather than
            ' a host, for example an error in the record count or in opening the recordsets.
            HyperVFunctions.SetErrorInfo(strDBName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsNetworkReport", "Snapshots", TimeStamp)
        End Try
    End Sub

End Class
End Namespace
