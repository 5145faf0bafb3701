' Builds the Hyper-V snapshot replication report for one domain and writes it to the
' tblSnapshotReplicationInfo table. The method reads host names from a source table picked by
' nSourceType. It pings each host, checks that it hosts virtual machines, and connects to the
' Hyper-V WMI namespace that matches the host's Windows version. For each VM it writes one row per
' snapshot, or one row with an empty snapshot name when the snapshot lookup returns Nothing, along
' with the VM's replication details. Two database connections are used, one for the host list and
' one for inserts. Progress and cancellation are handled per host through the shared processing
' dialog and the mblnReportCollectionCanceled flag.
Imports System.Management
Imports System.Windows.Forms

Namespace Hyper_V_Suite_Reporter_DataCom
    Partial Public Class VMSnapshotsInfo
        Inherits Hyper_V_Suite_Common.DataCollectionBase

        ''' <summary>
        ''' Collects replication details for every VM on every listed host in mstrDomainName.
        ''' nSourceType chooses the host list: 0 for Active Directory servers, 1 for the domain
        ''' summary host list, 2 for a profile's computer list. The method returns nothing, and
        ''' every failure is logged rather than thrown.
        ''' </summary>
        Private Sub CollectSnapshotsReplicationReport(ByVal nSourceType As Short, ByVal strDatabasePath As String)

            ' The four flags record which connections and recordsets actually opened, so the
            ' cleanup at the end closes only those objects.
            Dim blnInsertConnOpened As Boolean = False
            Dim blnInsertRsOpened As Boolean = False
            Dim blnReadConnOpened As Boolean = False
            Dim blnReadRsOpened As Boolean = False
            ' Starts at 0 and counts hosts handled, including skipped and failed ones, to drive
            ' the progress bar.
            Dim nProcessed As Integer
            Dim nRecordCount As Integer
            Dim objInsertConn As Object = Nothing
            Dim objReadConn As Object = Nothing
            Dim objInsertRs As Object = Nothing
            Dim objReadRs As Object = Nothing
            Dim strTableName As String = ""
            Dim strFilter As String
            Dim strQuery As String
            Dim strHostName As String
            Dim strHostDomain As String
            Dim strVMName As String
            ' The replication strings are passed to GetReplicationInfo and GetReplicationSettings,
            ' and their current values are written into each row.
            Dim strWindowsVersion As String = String.Empty
            Dim strReplicationHealth As String = String.Empty
            Dim strReplicationState As String = String.Empty
            Dim strReplicationType As String = String.Empty
            Dim strLastSynchronized As String = String.Empty
            Dim strPrimaryServer As String = String.Empty
            Dim strReplicaServer As String = String.Empty
            ' Passed to IsHostPinging and then recorded through SetErrorInfo when the host does
            ' not answer.
            Dim pingStatus As Long
            Dim scope As ManagementScope
            Dim vmEntry As KeyValuePair(Of String, String)
            ' Replaced for each host by the dictionary that GetVMState returns; its keys are used
            ' as VM names.
            Dim vmStates As Dictionary(Of String, String) = New Dictionary(Of String, String)

            Try
                strVMName = String.Empty
                ' Every source table is filtered to the current domain. Source type 2 also adds a
                ' profile-name condition below.
                strFilter = "[Domain Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName)
                If nSourceType = 0 Then
                    If Me.EnumMode = Hyper_V_Suite_Common.mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                        ' In directory mode, tblServers is filled from the domain before it is
                        ' read, so the query below sees a fresh host list.
                        HyperVMonitoring.HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabasePath, "Snapshots", TimeStamp)
                        strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                    Else
                        strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                    End If
                ElseIf nSourceType = 1 Then
                    strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
                ElseIf nSourceType = 2 Then
                    strTableName = Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                    strFilter = strFilter & " AND [Profile Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(_profileName)
                End If

                ' The query and the count use the same table and filter, so the progress maximum
                ' matches the rows the loop reads. For example, 5 matching hosts set the maximum
                ' to 5, and progress starts at 0 of 5.
                strQuery = "SELECT * from " & strTableName & " WHERE " & strFilter
                nRecordCount = HyperVMonitoring.HyperVFunctions.GetRecordCount(strTableName, strDatabasePath, "Snapshots", strFilter)
                objProcessingDlg.SetMaxProgressBarValue(nRecordCount)
                objProcessingDlg.SetReportDescription("Collecting " & Me.mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
                objProcessingDlg.SetProgress(nProcessed, nRecordCount)

                ' The back end decides which helper family is used: the MDB path uses
                ' OpenConnection and OpenRecordSet with ADO cursor settings, and the other path
                ' uses the Ex helpers. The same test is repeated during cleanup so each object is
                ' closed by the matching helper.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    blnInsertConnOpened = Hyper_V_Suite_Common.mGlob.OpenConnection(objInsertConn, strDatabasePath)
                    ' The condition 1=2 matches no rows. The recordset opens empty with the
                    ' table's columns and is used only to add rows through AddNew and Update.
                    blnInsertRsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objInsertRs, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2", objInsertConn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

                    ' The host list is opened only when the insert side is ready, so hosts are
                    ' never processed without a place to store results.
                    If blnInsertConnOpened And blnInsertRsOpened Then
                        blnReadConnOpened = Hyper_V_Suite_Common.mGlob.OpenConnection(objReadConn, strDatabasePath)
                        ' Opens a forward-only, read-only cursor on a separate connection, which
                        ' the loop steps through once while inserts go through the other
                        ' connection.
                        blnReadRsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(objReadRs, strQuery, objReadConn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                    End If
                Else
                    blnInsertConnOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objInsertConn, strDatabasePath)
                    blnInsertRsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objInsertConn, objInsertRs, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotReplicationInfo where 1=2")

                    If blnInsertConnOpened And blnInsertRsOpened Then
                        blnReadConnOpened = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(objReadConn, strDatabasePath)
                        blnReadRsOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(objReadConn, objReadRs, strQuery)
                    End If
                End If

                ' The nesting follows the order of opening. Each level closes its own object after
                ' the inner levels finish, so the order is read recordset, read connection, insert
                ' recordset, then insert connection.
                If blnInsertConnOpened = True Then
                    If blnInsertRsOpened = True Then
                        If blnReadConnOpened = True Then
                            If blnReadRsOpened = True Then
                                ' Cancellation is checked once per host, so a cancel request takes
                                ' effect only after the current host is finished.
                                Do While Not mblnReportCollectionCanceled And Not objReadRs.EOF
                                    ' This Try isolates each host. An exception is recorded
                                    ' against that host, and the counter and MoveNext below still
                                    ' run, so the loop moves to the next row.
                                    Try
                                        ' Pumps window messages only when input is pending. This
                                        ' keeps the dialog responsive and lets the cancel request
                                        ' reach the flag.
                                        If HyperVMonitoring.ApplicationState.GetInputState Then Application.DoEvents()
                                        scope = Nothing
                                        strHostName = objReadRs("Host Name").Value
                                        strHostDomain = objReadRs("Domain Name").Value
                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))
                                        ' Reset so that a ping result from the previous host
                                        ' cannot be reported for this one.
                                        pingStatus = 0
                                        If HyperVMonitoring.HyperVFunctions.IsHostPinging(strHostName, pingStatus) = True Then
                                            ' A host that answers the ping but fails this check is
                                            ' skipped without a row or an error entry.
                                            If (HyperVMonitoring.HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strHostDomain) = True) Then
                                                strWindowsVersion = HyperVMonitoring.HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                                ' Version strings beginning with 6.0 or 6.1 use the
                                                ' root\virtualization namespace, and all others use
                                                ' root\virtualization\v2. For example, "6.1.7601"
                                                ' selects root\virtualization and "6.3.9600" selects
                                                ' the v2 namespace.
                                                If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                    scope = New ManagementScope("\\" + strHostName + "\root\virtualization")
                                                Else
                                                    scope = New ManagementScope("\\" + strHostName + "\root\virtualization\v2")
                                                End If

                                                ' Explicit credentials are set only when both a user
                                                ' name and a password are given and the target is
                                                ' not this machine, because WMI does not accept user
                                                ' credentials on local connections. The name
                                                ' comparison ignores case.
                                                If (String.IsNullOrEmpty(mstrUserName) = False And String.IsNullOrEmpty(mstrPassword) = False And strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False) Then
                                                    scope.Options.Username = mstrUserName
                                                    scope.Options.Password = mstrPassword
                                                End If
                                                ' Connect throws on failure. The per-host Catch then
                                                ' records the error for this host.
                                                scope.Connect()

                                                If scope.IsConnected = True Then
                                                    ' The VM list comes from GetVMState using the host
                                                    ' name, the credentials and the detected version.
                                                    ' The WMI scope opened above is used only for the
                                                    ' snapshot query.
                                                    vmStates = HyperVMonitoring.HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                    ' A missing or empty dictionary produces no rows for
                                                    ' this host.
                                                    If (Not (vmStates Is Nothing)) Then
                                                        If vmStates.Count > 0 Then
                                                            For Each vmEntry In vmStates
                                                                strVMName = vmEntry.Key
                                                                ' An entry whose key matches the host name exactly
                                                                ' (case-sensitive) is skipped, so only VM names are
                                                                ' reported.
                                                                If Not String.Equals(strVMName, strHostName) Then
                                                                    ' Declared inside the loop so each VM starts at
                                                                    ' Nothing. If the snapshot query throws, the VM
                                                                    ' falls to the Else branch and gets a single row
                                                                    ' with an empty snapshot name.
                                                                    Dim snapshots As ManagementBaseObject() = Nothing
                                                                    Try
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strVMName, scope, snapshots)
                                                                    Catch f As Exception
                                                                        ' A snapshot query failure is only written to the
                                                                        ' log. The VM is still reported through the
                                                                        ' placeholder row.
                                                                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, f.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                    End Try

                                                                    ' Cleared for each VM so a VM whose replication
                                                                    ' lookup fails does not show another VM's values.
                                                                    strReplicationHealth = String.Empty
                                                                    strReplicationState = String.Empty
                                                                    strLastSynchronized = String.Empty
                                                                    strReplicationType = String.Empty
                                                                    strPrimaryServer = String.Empty
                                                                    strReplicaServer = String.Empty

                                                                    ' A returned array gives one row per element, so an
                                                                    ' empty array writes no row for the VM. Nothing
                                                                    ' writes one placeholder row instead.
                                                                    If (Not (IsNothing(snapshots))) Then

                                                                        For Each snapshot As ManagementBaseObject In snapshots
                                                                            ' Each snapshot row is built field by field between
                                                                            ' AddNew and Update on the insert recordset.
                                                                            objInsertRs.AddNew()
                                                                            objInsertRs("Domain Name") = strHostDomain
                                                                            objInsertRs("Host Name") = strHostName
                                                                            objInsertRs("VM Name") = strVMName
                                                                            objInsertRs("Snapshot Name") = snapshot("ElementName")
                                                                            Try
                                                                                ' The replication lookup is repeated for every
                                                                                ' snapshot of the same VM. If a later lookup fails,
                                                                                ' the row keeps the values left by the previous
                                                                                ' successful lookup for that VM, because the strings
                                                                                ' are cleared only once per VM.
                                                                                HyperVMonitoring.HyperVFunctions.GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strReplicationState, strReplicationHealth, strReplicationType, strLastSynchronized)
                                                                                HyperVMonitoring.HyperVFunctions.GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strPrimaryServer, strReplicaServer)
                                                                            Catch ex As Exception
                                                                                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                            End Try

                                                                            objInsertRs("Replication Type") = strReplicationType
                                                                            objInsertRs("Replication State") = strReplicationState
                                                                            objInsertRs("Replication Health") = strReplicationHealth
                                                                            objInsertRs("Current Primary Server") = strPrimaryServer
                                                                            objInsertRs("Current Replica Server") = strReplicaServer
                                                                            ' Only an exact match with this string is written as
                                                                            ' an empty value. The same date in any other text
                                                                            ' form is copied as is.
                                                                            If strLastSynchronized = "1/1/1601" Then
                                                                                objInsertRs("Last synchronized at") = ""
                                                                            Else
                                                                                objInsertRs("Last synchronized at") = strLastSynchronized
                                                                            End If
                                                                            ' Each row is stamped with the local time at which
                                                                            ' that row was written.
                                                                            objInsertRs("Status Recorded as on") = DateTime.Now
                                                                            objInsertRs.Update()
                                                                        Next

                                                                    Else
                                                                        ' A VM with no snapshot array still gets its
                                                                        ' replication details looked up, so it appears in
                                                                        ' the report once.
                                                                        Try
                                                                            HyperVMonitoring.HyperVFunctions.GetReplicationInfo(strHostName, strVMName, mstrUserName, mstrPassword, strReplicationState, strReplicationHealth, strReplicationType, strLastSynchronized)
                                                                            HyperVMonitoring.HyperVFunctions.GetReplicationSettings(strHostName, strVMName, mstrUserName, mstrPassword, strPrimaryServer, strReplicaServer)
                                                                        Catch ex As Exception
                                                                            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message + " Collecting data for " + strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
                                                                        End Try
                                                                        objInsertRs.AddNew()
                                                                        objInsertRs("Domain Name") = strHostDomain
                                                                        objInsertRs("Host Name") = strHostName
                                                                        objInsertRs("VM Name") = strVMName
                                                                        ' An empty snapshot name marks a row that carries
                                                                        ' only replication data.
                                                                        objInsertRs("Snapshot Name") = ""
                                                                        objInsertRs("Replication Type") = strReplicationType
                                                                        objInsertRs("Replication State") = strReplicationState
                                                                        objInsertRs("Replication Health") = strReplicationHealth
                                                                        objInsertRs("Current Primary Server") = strPrimaryServer
                                                                        objInsertRs("Current Replica Server") = strReplicaServer
                                                                        If strLastSynchronized = "1/1/1601" Then
                                                                            objInsertRs("Last synchronized at") = ""
                                                                        Else
                                                                            objInsertRs("Last synchronized at") = strLastSynchronized
                                                                        End If
                                                                        objInsertRs("Status Recorded as on") = DateTime.Now
                                                                        objInsertRs.Update()

                                                                    End If

                                                                End If
                                                            Next
                                                        End If
                                                    End If

                                                End If

                                            End If
                                        Else
                                            ' An unreachable host gets an error entry with the
                                            ' ping status as its code. No rows are written for it.
                                            HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabasePath, strHostName, Me.mstrTabName, Me.mstrTabName, pingStatus, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)
                                        End If
                                    Catch ex As Exception
                                        ' Any failure inside the host's processing, including a
                                        ' failed WMI Connect, is recorded against that host using
                                        ' the Err number and description.
                                        HyperVMonitoring.HyperVFunctions.SetErrorInfo(strDatabasePath, strHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport", "Snapshots", TimeStamp)
                                    End Try

                                    ' Counted whether the host succeeded, was skipped or failed,
                                    ' so the bar reaches the record count when the loop ends
                                    ' normally.
                                    nProcessed = nProcessed + 1
                                    objProcessingDlg.SetProgress(nProcessed, nRecordCount)
                                    ' Advances only after the progress update. With a forward-only
                                    ' cursor, each host row is visited once.
                                    objReadRs.MoveNext()
                                Loop

                                ' The host-list recordset is closed before its connection, using
                                ' the helper that matches the back end that opened it.
                                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                    Hyper_V_Suite_Common.mGlob.CloseRecordset(objReadRs, True)
                                Else
                                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objReadRs)
                                End If
                            End If
                            ' Closed whenever the read connection opened, even if its recordset
                            ' did not.
                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                Hyper_V_Suite_Common.mGlob.CloseConnection(objReadConn)
                            Else
                                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objReadConn)
                            End If
                        End If
                        ' The insert recordset is closed after all rows have been written through
                        ' Update.
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                            Hyper_V_Suite_Common.mGlob.CloseRecordset(objInsertRs, True)
                        Else
                            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objInsertRs)
                        End If
                    End If
                    ' The insert connection is closed last because it was opened first and the
                    ' insert recordset depends on it.
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        Hyper_V_Suite_Common.mGlob.CloseConnection(objInsertConn)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(objInsertConn)
                    End If
                End If
            Catch ex As Exception
                ' Catches failures outside the per-host handler, such as building the host list,
                ' counting records or opening connections. It logs them and returns normally, so
                ' the caller gets no failure signal.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReplicationReport")
            End Try
        End Sub

    End Class
End Namespace
