' Builds a snapshot folder permissions report. It reads a list of hosts from a database table,
' picked by report level, and works through them one at a time. For each host that answers a ping
' and is a hosting computer system, it connects to the host's Hyper-V WMI namespace, lists the VMs
' and their snapshots, and reads the access rules on the snapshot folder through the host's
' administrative share. Each access rule becomes one row in the snapshot ACL table. A VM whose
' snapshot lookup gives nothing gets one blank row holding its state. The write side is opened
' before the read side, the per-host loop runs, and then the handles are closed in nested order,
' with an extra cleanup block for when the write side failed.
Imports System.Management
Imports System.Security.AccessControl
Imports System.IO
Imports System.Security.Principal
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' Report level 0 reads the domain server list, 1 the domain summary host list and 2 the
    ''' profile computer list. The class fields supply the domain, profile, credentials, tab name,
    ''' timestamp and progress dialog.
    ''' </summary>
    Private Sub CollectSnapshotsPermissionsReport(ByVal reportLevel As Short, ByVal databaseName As String)
        Try
            Dim status As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every level keeps only rows for the current domain. Level 2 adds a profile condition
            ' further down.
            Dim filterString As String = "[Domain Name] = " & Quotes(mstrDomainName)

            ' Starts at zero and goes up once per host row, whether or not that host succeeds, so
            ' the progress bar always reaches the total.
            Dim processedCount As Integer
            Dim writeConnection As Object = Nothing
            Dim readRecordset As Object = Nothing
            Dim writeRecordset As Object = Nothing
            Dim readConnection As Object = Nothing

            ' These four flags record which handles opened, so the close logic at the end only
            ' touches those.
            Dim isWriteConnectionOpen As Boolean = False
            Dim isReadConnectionOpen As Boolean = False
            Dim isWriteRecordsetOpen As Boolean = False

            Dim isReadRecordsetOpen As Boolean = False

            Dim snapshotRoot As String

            Dim tableName As String
            tableName = ""

            Dim sourceDatabase As String

            Dim vmName As String
            ' Maps each VM name to its state text. It is replaced by the result of GetVMState for
            ' each host.
            Dim vmStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
            vmName = String.Empty
            snapshotRoot = String.Empty
            Dim windowsVersion As String
            Dim permission As String
            Dim accessType As String
            permission = String.Empty
            accessType = String.Empty
            Dim accountName As String
            Dim isInherited As String
            accountName = String.Empty
            isInherited = String.Empty
            windowsVersion = String.Empty

            Dim loggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
            Dim managementPath As ManagementPath
            Dim pingStatus As Long
            Dim scope As ManagementScope

            Dim vmEntry As KeyValuePair(Of String, String)

            Dim hostDomainName As String
            Dim hostName As String

            Dim isV2Namespace As Boolean

            If (reportLevel = 0) Then
                ' In directory mode, the server table is first filled for this timestamp before it
                ' is read. Otherwise the existing tblADServers table is read as it stands.
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, databaseName, "Snapshots", Me.TimeStamp)
                    sourceDatabase = databaseName
                    tableName = GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblServers"
                Else
                    sourceDatabase = databaseName
                    tableName = GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblADServers"
                End If
            ElseIf (reportLevel = 1) Then
                sourceDatabase = databaseName
                tableName = GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf (reportLevel = 2) Then
                sourceDatabase = databaseName
                tableName = GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblProfileComputerList"
                ' For example, with a domain and a profile set, the filter becomes "[Domain Name]
                ' = " plus the quoted domain, then " AND [Profile Name] = " plus the quoted
                ' profile.
                filterString = filterString & " AND [Profile Name] = " & Quotes(_profileName)
            End If

            Dim selectQuery As String
            selectQuery = "SELECT * from " & tableName & " WHERE " & filterString
            ' Uses the same table and filter as the select, so the progress maximum matches the
            ' number of rows the loop walks.
            Dim totalCount As Integer = HyperVFunctions.GetRecordCount(tableName, databaseName, "Snapshots", filterString)
            Me.objProcessingDlg.SetMaxProgressBarValue(totalCount)

            objProcessingDlg.SetReportDescription("Collecting " & Me.mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            Me.objProcessingDlg.SetProgress(processedCount, totalCount)

            ' MDB back ends use the OpenConnection/OpenRecordSet helpers with forward-only client
            ' cursors. Every other back end goes through the Ex helpers.
            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then

                isWriteConnectionOpen = OpenConnection(writeConnection, databaseName)


                ' "where 1=2" matches no rows. The recordset holds only the ACL table's schema and
                ' is used just for AddNew inserts.
                isWriteRecordsetOpen = OpenRecordSet(writeRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblSnapshotsACLInfo where 1=2", writeConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ' The host list is read on its own connection, separate from the one the inserts
                ' go through.
                isReadConnectionOpen = OpenConnection(readConnection, databaseName)
                isReadRecordsetOpen = OpenRecordSet(readRecordset, selectQuery, readConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                isWriteConnectionOpen = OpenDBConnectionEx(writeConnection, databaseName)
                isWriteRecordsetOpen = OpenRecordsetEx(writeConnection, writeRecordset, "select * from " & GetSQLTablesPrefixName("Snapshots", Me.TimeStamp) & "tblSnapshotsACLInfo where 1=2")
                isReadConnectionOpen = OpenDBConnectionEx(readConnection, databaseName)

                isReadRecordsetOpen = OpenRecordsetEx(readConnection, readRecordset, selectQuery)
            End If

            'If open connection/recordset is successful then proceed with data collection

            If (isWriteConnectionOpen = True) Then
                If (isWriteRecordsetOpen = True) Then
                    If (isReadConnectionOpen = True) Then
                        If (isReadRecordsetOpen = True) Then
                            ' The cancel flag is checked once per host, so a host that has started
                            ' is finished before the loop stops.
                            Do While (Not mblnReportCollectionCanceled And Not readRecordset.EOF)
                                Try

                                    ' Messages are pumped only when input is waiting, so the
                                    ' dialog stays responsive while this loop runs on the UI
                                    ' thread.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        Application.DoEvents()
                                    End If

                                    ' Cleared for each host, so a failure partway through never
                                    ' reuses the previous host's WMI objects.
                                    scope = Nothing : managementPath = Nothing : loggedOnUsers = Nothing
                                    hostName = readRecordset("Host Name").Value
                                    hostDomainName = readRecordset("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, hostName))
                                    ' Reset before the ping, so the status recorded in the error
                                    ' row at 231 belongs to this host.
                                    pingStatus = 0

                                    If HyperVFunctions.IsHostPinging(hostName, pingStatus) Then
                                        ' Hosts that answer the ping but fail this check are
                                        ' skipped without an error row.
                                        If HyperVFunctions.IsHostingComputerSystem(hostName, mstrUserName, mstrPassword, hostDomainName) = True Then
                                            windowsVersion = HyperVFunctions.GetWindowsVersion(hostName, mstrUserName, mstrPassword)
                                            ' Versions starting "6.0" or "6.1" use the v1
                                            ' namespace. For example, "6.1.7601" maps to
                                            ' root\virtualization, while "6.3.9600" maps to
                                            ' root\virtualization\v2.
                                            If windowsVersion.StartsWith("6.0") Or windowsVersion.StartsWith("6.1") Then
                                                scope = New ManagementScope("\\" & hostName & "\root\virtualization")
                                                isV2Namespace = False
                                            Else
                                                scope = New ManagementScope("\\" & hostName & "\root\virtualization\v2")
                                                isV2Namespace = True
                                            End If

                                            ' Credentials are set only when both user and password
                                            ' are non-empty and the target is not the local
                                            ' machine, because WMI refuses explicit credentials on
                                            ' local connections.
                                            If Not (String.IsNullOrEmpty(mstrUserName)) And Not (String.IsNullOrEmpty(mstrPassword)) And Not hostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                scope.Options.Username = mstrUserName
                                                scope.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host cannot be reached. The
                                            ' per-host catch then writes an error row and the loop
                                            ' moves on.
                                            scope.Connect()
                                            If scope.IsConnected = True Then

                                                ' The key of each entry is used as the VM name, and
                                                ' the value is written as the State column.
                                                vmStates = HyperVFunctions.GetVMState(hostName, mstrUserName, mstrPassword, windowsVersion, "", Nothing)
                                                If vmStates IsNot Nothing Then


                                                    If vmStates.Count > 0 Then
                                                        For Each vmEntry In vmStates
                                                            vmName = vmEntry.Key
                                                            ' The entry whose key exactly matches the host name
                                                            ' is skipped. This is a case-sensitive ordinal
                                                            ' comparison.
                                                            If Not (String.Equals(vmName, hostName)) Then
                                                                ' Each of these is reset for every VM, so no path or
                                                                ' permission from the previous VM leaks into this
                                                                ' VM's rows.
                                                                Dim snapshots() As ManagementBaseObject = Nothing
                                                                snapshotRoot = ""
                                                                permission = String.Empty

                                                                accessType = String.Empty
                                                                accountName = String.Empty
                                                                isInherited = String.Empty
                                                                ' If the snapshot lookup fails, it is only logged.
                                                                ' The array stays Nothing, so the VM still gets the
                                                                ' blank row at 208.
                                                                Try
                                                                    HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(vmName, scope, snapshots)
                                                                Catch snapshotEx As Exception
                                                                    WriteToLog(Err.Number, snapshotEx.Message & " " & "Collecting data for " & vmName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                End Try
                                                                ' An empty array that is not Nothing takes this
                                                                ' branch but loops zero times, so that VM gets no
                                                                ' row at all.
                                                                If Not (IsNothing(snapshots)) Then
                                                                    For Each snapshot As ManagementBaseObject In snapshots
                                                                        If (isV2Namespace = True) Then
                                                                            ' The root is looked up from the VM name and scope
                                                                            ' alone, so every snapshot of a VM resolves to the
                                                                            ' same folder and repeats the same rule rows.
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(vmName, scope, snapshotRoot)
                                                                        Else
                                                                            HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(vmName, scope, snapshotRoot)
                                                                        End If
                                                                        ' A session with the host's credentials is set up
                                                                        ' before the administrative share path is opened
                                                                        ' below.
                                                                        Utilities.EstablishSession(hostName, mstrUserName, mstrPassword, 0, 0)

                                                                        ' A blank root ends the snapshot loop for this VM,
                                                                        ' so none of its snapshots produce rows, and no
                                                                        ' blank row is written either.
                                                                        If (String.IsNullOrWhiteSpace(snapshotRoot)) Then
                                                                            Exit For
                                                                        Else
                                                                            Dim sharePath As String
                                                                            sharePath = snapshotRoot
                                                                            ' Turns the local path into an administrative share
                                                                            ' path. For example, root "D:\Hyper-V\Snapshots" on
                                                                            ' host "HV01" becomes "\\HV01\D$\Hyper-V\Snapshots".
                                                                            sharePath = "\\" & hostName & "\" & sharePath.Replace(":", "$")
                                                                            Dim dir As New DirectoryInfo(sharePath)
                                                                            ' If reading the folder's access control fails, the
                                                                            ' exception goes to the per-host catch. The
                                                                            ' remaining VMs on that host are then skipped.
                                                                            Dim dAcessControl As DirectorySecurity = dir.GetAccessControl()

                                                                            ' Takes both explicit and inherited rules, with
                                                                            ' identities as security identifiers rather than
                                                                            ' account names.
                                                                            Dim fileSystemAccessRules As AuthorizationRuleCollection = dAcessControl.GetAccessRules(True, True, GetType(System.Security.Principal.SecurityIdentifier))


                                                                            ' Writes one row per rule per snapshot. For example,
                                                                            ' 2 snapshots on a folder with 3 rules give 6 rows.
                                                                            For Each acr As FileSystemAccessRule In fileSystemAccessRules
                                                                                ' The four strings passed here are the values the
                                                                                ' row below records for this rule.
                                                                                HyperVFunctions.GetPathPermissions(hostName, acr, permission, accessType, accountName, isInherited)
                                                                                writeRecordset.AddNew
                                                                                writeRecordset("Domain Name") = hostDomainName
                                                                                writeRecordset("Host Name") = hostName
                                                                                writeRecordset("VM Name") = vmName
                                                                                writeRecordset("State") = vmEntry.Value
                                                                                ' The snapshot's display name comes from its WMI
                                                                                ' ElementName property.
                                                                                writeRecordset("Snapshot Name") = snapshot("ElementName")
                                                                                writeRecordset("Snapshot Path") = snapshotRoot
                                                                                writeRecordset("Permission") = permission
                                                                                writeRecordset("Access Type") = accessType
                                                                                writeRecordset("User Name") = accountName
                                                                                writeRecordset("Is Inherited") = isInherited
                                                                                ' Each row takes the local clock at the moment it is
                                                                                ' written, not one time for the whole run.
                                                                                writeRecordset("Status Recorded as on") = System.DateTime.Now
                                                                                ' Each row is committed as soon as it is filled, so
                                                                                ' rows written before a later failure are kept.
                                                                                writeRecordset.Update()
                                                                            Next

                                                                        End If

                                                                    Next

                                                                Else

                                                                    ' Written when the snapshot array is Nothing, so the
                                                                    ' VM still appears with its state and blank snapshot
                                                                    ' columns.
                                                                    writeRecordset.AddNew
                                                                    writeRecordset("Domain Name") = hostDomainName
                                                                    writeRecordset("Host Name") = hostName
                                                                    writeRecordset("VM Name") = vmName
                                                                    writeRecordset("State") = vmEntry.Value
                                                                    writeRecordset("Snapshot Name") = ""
                                                                    writeRecordset("Snapshot Path") = ""
                                                                    writeRecordset("Permission") = ""
                                                                    writeRecordset("Access Type") = ""
                                                                    writeRecordset("User Name") = ""
                                                                    writeRecordset("Is Inherited") = ""
                                                                    writeRecordset("Status Recorded as on") = System.DateTime.Now
                                                                    writeRecordset.Update()

                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If

                                        End If
                                    Else
                                        ' Only a failed ping reaches this branch. It records the
                                        ' ping status against this host.
                                        HyperVFunctions.SetErrorInfo(databaseName, hostName, Me.mstrTabName, Me.mstrTabName, pingStatus, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", Me.TimeStamp)
                                    End If

                                Catch ex As Exception

                                    ' Any error while processing the host is recorded with the
                                    ' current error number and description. The loop then carries
                                    ' on, because progress and MoveNext sit outside this try.
                                    HyperVFunctions.SetErrorInfo(databaseName, hostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", Me.TimeStamp)
                                End Try
                                processedCount = processedCount + 1
                                Me.objProcessingDlg.SetProgress(processedCount, totalCount)
                                ' The row is always advanced here, even after an error, so a
                                ' failing host cannot stall the loop.
                                readRecordset.MoveNext()
                            Loop

                            ' Handles are released innermost first: the read recordset, then the
                            ' read connection, then the write recordset, then the write
                            ' connection. Each is released only inside the branch where its flag
                            ' was true.
                            If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                                CloseRecordset(readRecordset, True)
                            Else
                                CloseRecordsetEx(readRecordset)
                            End If
                        End If
                        ' This block runs only when the write connection, write recordset and read
                        ' connection all opened.
                        If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                            CloseConnection(readConnection)
                        Else
                            CloseDBConnectionEx(readConnection)
                        End If
                    End If
                    ' This block runs only when both write handles opened.
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                        CloseRecordset(writeRecordset, True)
                    Else
                        CloseRecordsetEx(writeRecordset)
                    End If
                End If
                ' This block runs only when the write connection opened.
                If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                    CloseConnection(writeConnection)
                Else
                    CloseDBConnectionEx(writeConnection)
                End If
            End If
            ' When the write side failed to open, the read side is closed here instead.
            If Not (isWriteConnectionOpen And isWriteRecordsetOpen) Then
                ' The nested block above never closes the read side unless both write handles
                ' opened. In every other case, this block is the only place a read handle is
                ' closed.
                If (isReadRecordsetOpen = True) Then
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                        CloseRecordset(readRecordset, True)
                    Else
                        CloseRecordsetEx(readRecordset)
                    End If
                End If
                If (isReadConnectionOpen = True) Then
                    If (Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                        CloseConnection(readConnection)
                    Else
                        CloseDBConnectionEx(readConnection)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors outside the per-host catch, such as a failed record count or a failed open,
            ' are logged here. The method then returns without rethrowing.
            WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
        End Try
    End Sub

End Class
End Namespace
