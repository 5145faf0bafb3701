' Builds a snapshot integration-services report by walking a host list stored in the back-end
' database and querying each reachable Hyper-V host over WMI. For each VM on a host, it reads the
' VM's snapshots and appends one row per snapshot to the snapshot integration table. A VM with no
' snapshot array gets a single blank placeholder row. Two recordsets are used: an empty, writable
' one used only to add rows, and a forward-only host list that drives the loop. Failures for one
' host are logged and the loop moves on, and resources are closed in reverse order of opening,
' using the close routine that matches the back-end type.
Imports Hyper_V_Suite_Common
Imports System.Management
Imports HyperVMonitoring
Imports HyperVCommonUtilities


Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits DataCollectionBase

#Region "Private variables"

#End Region

    ''' <summary>
    ''' intCollectionMode picks the host list table: 0 uses the server tables, 1 the domain summary
    ''' list, and 2 the profile computer list. strTargetBackEndDatabase is both the connection
    ''' target and the database argument passed to the helper functions. No value is returned;
    ''' results go into the snapshot integration table, and errors go through SetErrorInfo or
    ''' WriteToLog.
    ''' </summary>
    Private Sub CollectSnapshotsIntegrationReport(ByVal intCollectionMode As Short, ByVal strTargetBackEndDatabase As String)
        Dim strTableName As String = ""
        Dim strCriteria As String
        Dim intHostCount As Integer
        Dim intCounter As Integer = 0
        Dim strComputerList As String
        Dim objHostListRS As Object = Nothing
        Dim objHostListConnection As Object = Nothing
        Dim strHostName As String
        Dim objSnapshotIntegrationRS As Object = Nothing
        Dim objSnapshotIntegrationConnection As Object = Nothing
        Dim strError As String
        Dim blnSnapshotIntegrationConnectionIsOpen As Boolean = False
        Dim blnSnapshotIntegrationRSIsOpen As Boolean = False
        Dim blnHostListConnectionIsOpen As Boolean = False
        Dim blnHostListRSIsOpen As Boolean = False
        Dim objSnapshots As ManagementBaseObject()
        Dim strDomainName As String
        Dim strWindowsVersion As String = ""
        Dim strServerList As String = ""
        Dim objManagementScope As ManagementScope
        Dim objVMMSSettingData As ManagementPath
        ' Replaced for each host by GetVMState. The loop below treats each key as a computer
        ' system name, compared with the host name, and each value as a state string, compared
        ' with "Running".
        Dim objVMStateProperties As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim objLoggedOnUserInfoProperty As Dictionary(Of String, LoggedOnUsersDetails)
        Dim strVMName As String
        Dim intRevertToParent As UShort
        Dim strSnapshotName As String = String.Empty
        Dim strSnapshotTime As String
        Dim strComputerSystemName As String = String.Empty
        ' These five integration-service strings are written to every row. They are reset to empty
        ' before each row so that a VM that is not running records empty values instead of the
        ' previous snapshot's.
        Dim strOperatingSystemShutdown As String = ""
        Dim strTimeSynchronization As String = ""
        Dim strDataExchange As String = ""
        Dim strHeartbeat As String = ""
        Dim strBackupSnapShot As String = ""
        Try
            Dim eStatusConnection As ApplicationState.ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            ' Every host-list query and count is limited to the domain being collected, using the
            ' quoted domain name.
            strCriteria = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)
            ' In mode 0 with directory enumeration, GetComputersInDomain runs first and the list
            ' is then read from tblServers; otherwise mode 0 reads the existing tblADServers list.
            If intCollectionMode = 0 Then
                If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strTargetBackEndDatabase, "Snapshots", TimeStamp)
                    strComputerList = strTargetBackEndDatabase
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strComputerList = strTargetBackEndDatabase
                    strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf intCollectionMode = 1 Then
                strComputerList = strTargetBackEndDatabase
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf intCollectionMode = 2 Then
                strComputerList = strTargetBackEndDatabase
                strTableName = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strCriteria = strCriteria & " AND [Profile Name] = " & mGlob.Quotes(_profileName)
            End If
            ' The query uses the same table and criteria as the count on the next line, so the
            ' progress maximum matches the number of rows the loop will read.
            Dim strHostListQuery As String = "SELECT * from " & strTableName & " WHERE " & strCriteria
            intHostCount = HyperVFunctions.GetRecordCount(strTableName, strTargetBackEndDatabase, "Snapshots", strCriteria)
            objProcessingDlg.SetMaxProgressBarValue(intHostCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(intCounter, intHostCount)
            ' MDB back ends use the older open routines with explicit cursor and lock settings;
            ' every other back end uses the Ex variants. The same test is repeated at every close
            ' so each object is closed by the matching routine.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnSnapshotIntegrationConnectionIsOpen = mGlob.OpenConnection(objSnapshotIntegrationConnection, strTargetBackEndDatabase)
                ' The "where 1=2" filter returns no rows, so this recordset carries only the
                ' table's columns and serves purely as a target for AddNew and Update.
                blnSnapshotIntegrationRSIsOpen = mGlob.OpenRecordSet(objSnapshotIntegrationRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2", objSnapshotIntegrationConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                ' The host list is opened only when the write side opened; otherwise its flags
                ' stay False and the nested checks below skip the whole loop.
                If blnSnapshotIntegrationConnectionIsOpen And blnSnapshotIntegrationRSIsOpen Then
                    blnHostListConnectionIsOpen = mGlob.OpenConnection(objHostListConnection, strTargetBackEndDatabase)
                    blnHostListRSIsOpen = mGlob.OpenRecordSet(objHostListRS, strHostListQuery, objHostListConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnSnapshotIntegrationConnectionIsOpen = mGlob.OpenDBConnectionEx(objSnapshotIntegrationConnection, strTargetBackEndDatabase)
                blnSnapshotIntegrationRSIsOpen = mGlob.OpenRecordsetEx(objSnapshotIntegrationConnection, objSnapshotIntegrationRS, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotIntegrationInfo where 1=2")
                If blnSnapshotIntegrationConnectionIsOpen And blnSnapshotIntegrationRSIsOpen Then
                    blnHostListConnectionIsOpen = mGlob.OpenDBConnectionEx(objHostListConnection, strTargetBackEndDatabase)
                    blnHostListRSIsOpen = mGlob.OpenRecordsetEx(objHostListConnection, objHostListRS, strHostListQuery)
                End If
            End If
            ' The nested flag checks release only what was actually opened, innermost first: host
            ' list recordset, host list connection, integration recordset, then integration
            ' connection.
            If blnSnapshotIntegrationConnectionIsOpen Then
                If blnSnapshotIntegrationRSIsOpen Then
                    If blnHostListConnectionIsOpen Then
                        If blnHostListRSIsOpen Then
                            ' Cancellation is checked once per host, so a cancel request lets the
                            ' current host finish before the loop exits.
                            While Not mblnReportCollectionCanceled And Not objHostListRS.EOF
                                Try
                                    ' Pumping messages only when input is pending keeps the
                                    ' progress dialog responsive and gives the cancel action a
                                    ' chance to set the flag.
                                    If ApplicationState.GetInputState Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' Clearing the per-host objects stops a failure early in this
                                    ' pass from leaving the previous host's WMI scope in use.
                                    objManagementScope = Nothing
                                    objVMMSSettingData = Nothing
                                    objLoggedOnUserInfoProperty = Nothing
                                    strHostName = objHostListRS("Host Name").Value
                                    strDomainName = objHostListRS("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strHostName))
                                    Dim lngPingStatus As Long = 0
                                    ' Hosts that do not answer the ping are logged as errors and
                                    ' get no rows. Hosts that answer but fail the next check are
                                    ' skipped with no row and no error.
                                    If HyperVFunctions.IsHostPinging(strHostName, lngPingStatus) = True Then
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then
                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                            ' Version strings beginning 6.0 or 6.1, for example
                                            ' "6.1.7601", use the root\virtualization namespace;
                                            ' anything else, for example "6.3.9600", uses
                                            ' root\virtualization\v2.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                objManagementScope = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both a user name and a
                                            ' password are supplied and the host is not the local
                                            ' machine, because WMI does not accept explicit
                                            ' credentials on local connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False Then
                                                objManagementScope.Options.Username = mstrUserName
                                                objManagementScope.Options.Password = mstrPassword
                                            End If
                                            ' A failed Connect throws, and the per-host Catch
                                            ' below turns that into an error record for this host.
                                            objManagementScope.Connect()
                                            If objManagementScope.IsConnected Then
                                                objVMStateProperties = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                                                If Not objVMStateProperties Is Nothing AndAlso objVMStateProperties.Count > 0 Then
                                                    For Each objVMState As KeyValuePair(Of String, String) In objVMStateProperties
                                                        strComputerSystemName = objVMState.Key
                                                        ' This is an ordinal, case-sensitive comparison, so
                                                        ' only an entry whose key exactly matches the host
                                                        ' name string is excluded from VM processing.
                                                        If Not String.Equals(strComputerSystemName, strHostName) Then
                                                            ' Reset before each VM because
                                                            ' GetSnapshotsInformation fills objSnapshots; if its
                                                            ' query throws, the VM falls to the placeholder row
                                                            ' instead of reusing the previous VM's snapshots.
                                                            objSnapshots = Nothing
                                                            strServerList = ""
                                                            ' The inner Try confines a snapshot query failure to
                                                            ' this VM: it is written to the log, not to
                                                            ' SetErrorInfo, and the host's remaining VMs are
                                                            ' still processed.
                                                            Try
                                                                VMSummaryInformation.GetSnapshotsInformation(strComputerSystemName, objManagementScope, objSnapshots)
                                                            Catch exp As Exception
                                                                mGlob.WriteToLog(Err.Number, exp.Message & " Collecting data for " & strComputerSystemName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport")
                                                            End Try
                                                            strVMName = ""
                                                            intRevertToParent = 0
                                                            strSnapshotTime = ""
                                                            ' A non-null array produces one row per snapshot, so
                                                            ' an empty but non-null array adds no rows for the
                                                            ' VM, not even the placeholder.
                                                            If IsNothing(objSnapshots) = False Then
                                                                For Each objSnapshot As ManagementBaseObject In objSnapshots
                                                                    objSnapshotIntegrationRS.AddNew()
                                                                    objSnapshotIntegrationRS("Domain Name") = strDomainName
                                                                    objSnapshotIntegrationRS("Host Name") = strHostName
                                                                    objSnapshotIntegrationRS("VM Name") = strComputerSystemName
                                                                    ' ElementName is both stored as the snapshot name
                                                                    ' and passed as the lookup key for that snapshot's
                                                                    ' integration settings.
                                                                    objSnapshotIntegrationRS("Snapshot Name") = objSnapshot("ElementName")
                                                                    strSnapshotName = objSnapshot("ElementName")
                                                                    strOperatingSystemShutdown = ""
                                                                    strTimeSynchronization = ""
                                                                    strDataExchange = ""
                                                                    strHeartbeat = ""
                                                                    strBackupSnapShot = ""
                                                                    ' The integration settings are looked up only when
                                                                    ' the VM's state string is exactly "Running"; any
                                                                    ' other state leaves all five columns empty for its
                                                                    ' snapshots.
                                                                    If objVMState.Value = "Running" Then
                                                                        VMSummaryInformation.GetSnapShotIntegration(strSnapshotName, objManagementScope, strOperatingSystemShutdown, strTimeSynchronization, strDataExchange, strHeartbeat, strBackupSnapShot)
                                                                    End If
                                                                    objSnapshotIntegrationRS("Operating system shutdown") = strOperatingSystemShutdown
                                                                    objSnapshotIntegrationRS("Time synchronization") = strTimeSynchronization
                                                                    objSnapshotIntegrationRS("Data Exchange") = strDataExchange
                                                                    objSnapshotIntegrationRS("Heartbeat") = strHeartbeat
                                                                    objSnapshotIntegrationRS("Backup (Volume snapshot)") = strBackupSnapShot
                                                                    ' Each row gets its own local timestamp at the
                                                                    ' moment it is written, not one shared time for the
                                                                    ' whole run.
                                                                    objSnapshotIntegrationRS("Status Recorded as on") = Date.Now
                                                                    ' Update commits each row immediately, so rows
                                                                    ' already written survive if a later VM or host
                                                                    ' fails.
                                                                    objSnapshotIntegrationRS.Update()
                                                                    strError = ""
                                                                Next
                                                            Else
                                                                ' This is the placeholder path for a VM whose
                                                                ' snapshot array stayed Nothing, including when the
                                                                ' query above threw. It writes one row with a blank
                                                                ' snapshot name and blank integration columns.
                                                                strOperatingSystemShutdown = ""
                                                                strTimeSynchronization = ""
                                                                strDataExchange = ""
                                                                strHeartbeat = ""
                                                                strBackupSnapShot = ""
                                                                objSnapshotIntegrationRS.AddNew()
                                                                objSnapshotIntegrationRS("Domain Name") = strDomainName
                                                                objSnapshotIntegrationRS("Host Name") = strHostName
                                                                objSnapshotIntegrationRS("VM Name") = strComputerSystemName
                                                                objSnapshotIntegrationRS("Snapshot Name") = ""
                                                                objSnapshotIntegrationRS("Operating system shutdown") = strOperatingSystemShutdown
                                                                objSnapshotIntegrationRS("Time synchronization") = strTimeSynchronization
                                                                objSnapshotIntegrationRS("Data Exchange") = strDataExchange
                                                                objSnapshotIntegrationRS("Heartbeat") = strHeartbeat
                                                                objSnapshotIntegrationRS("Backup (Volume snapshot)") = strBackupSnapShot
                                                                objSnapshotIntegrationRS("Status Recorded as on") = Date.Now
                                                                objSnapshotIntegrationRS.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' The ping reply status is passed where an error number would
                                        ' otherwise go.
                                        HyperVFunctions.SetErrorInfo(strTargetBackEndDatabase, strHostName, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                    End If
                                Catch exp As Exception
                                    ' Any error while processing a host, such as a failed connect
                                    ' or a recordset write, is recorded against that host name,
                                    ' and the loop carries on with the next row.
                                    HyperVFunctions.SetErrorInfo(strTargetBackEndDatabase, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
                                End Try
                                ' Progress advances for every host, including unreachable or
                                ' failed ones, so the bar ends at intHostCount. For
                                ' example, 40 listed hosts give 40 steps.
                                intCounter = intCounter + 1
                                objProcessingDlg.SetProgress(intCounter, intHostCount)
                                ' MoveNext sits outside the per-host Try, so the loop advances
                                ' even after a host failed.
                                objHostListRS.MoveNext()
                            End While
                            ' The host list recordset is closed only after the loop ends, whether
                            ' it ended by reaching EOF or by cancellation.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(objHostListRS, True)
                            Else
                                mGlob.CloseRecordsetEx(objHostListRS)
                            End If
                        End If
                        ' The host list connection is closed before the integration recordset,
                        ' keeping the reverse order of opening.
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(objHostListConnection)
                        Else
                            mGlob.CloseDBConnectionEx(objHostListConnection)
                        End If
                    End If
                    ' The integration recordset is closed before its connection; rows were already
                    ' committed row by row through Update.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(objSnapshotIntegrationRS, True)
                    Else
                        mGlob.CloseRecordsetEx(objSnapshotIntegrationRS)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(objSnapshotIntegrationConnection)
                Else
                    mGlob.CloseDBConnectionEx(objSnapshotIntegrationConnection)
                End If
            End If
        Catch exp As Exception
            ' Failures outside the per-host handler, such as building the query or opening the
            ' recordsets, are recorded against the domain name rather than a host.
            HyperVFunctions.SetErrorInfo(strTargetBackEndDatabase, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsIntegrationReport", "Snapshots", TimeStamp)
        End Try
    End Sub
End Class
End Namespace
