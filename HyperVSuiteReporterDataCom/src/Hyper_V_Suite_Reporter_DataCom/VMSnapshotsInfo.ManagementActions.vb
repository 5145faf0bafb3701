' Gathers snapshot start and stop settings for every virtual machine on a list of hosts and writes
' one row per snapshot into the tblSnapshotManagementInfo table. A filter picks which host-list
' table is read, then two database links are opened: an empty insert recordset for output and a
' read-only recordset of hosts. For each host that answers a ping and is a Hyper-V host, a WMI
' scope is opened to list its VMs and their snapshots. Each VM with no snapshot list still gets
' one placeholder row. Failures on one host are logged and the loop goes on, so a single bad host
' does not stop the report.
Imports System.Management
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase

    ''' <summary>
    ''' ByFilter chooses the source of hosts: 0 for the whole domain, 1 for the domain summary list,
    ''' 2 for the current profile's computer list; strDBName names the database that is both read
    ''' and written.
    ''' </summary>
    Private Sub CollectSnapshotsManagementReport(ByVal ByFilter As Short, ByVal strDBName As String)

        ' lngCtr starts at the Integer default of zero and counts hosts processed, whether each
        ' one succeeded or failed.
        Dim lngCtr As Integer
        Dim iRecCount As Integer
        Dim rsUpdate As Object = Nothing
        Dim cnUpdate As Object = Nothing
        Dim rsData As Object = Nothing
        Dim cnData As Object = Nothing
        Dim strSource As String

        ' These four flags record which connection and recordset actually opened, so later steps
        ' use and close only those objects.
        Dim blnInsertConnOpen As Boolean = False
        Dim blnHostListConnOpen As Boolean = False
        Dim blnInsertRsOpen As Boolean = False
        Dim blnHostListRsOpen As Boolean = False
        Dim connectionState As ConnectionStatus
        Dim strTableName As String = ""
        Dim strCondition As String
        Dim strWindowsVersion As String = String.Empty

        Dim strHostName As String
        Dim strDomainName As String
        Dim strHostListQuery As String
        Dim lngerr As Long

        Dim strSnapshotName As String = String.Empty
        Dim startDelay As TimeSpan
        Dim strSystemType As String = String.Empty
        Dim strSnapshotDataRoot As String = String.Empty

        Dim VMStateDetailsList As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMName As String = String.Empty
        Dim snapshots As ManagementBaseObject()
        Dim objSnapshot As ManagementBaseObject

        Dim startAction As String = String.Empty
        Dim stopAction As String = String.Empty
        Dim smartPagingFileLocation As String = String.Empty
        Dim allLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)

        Dim scopEx As ManagementScope
        Dim myPath As ManagementPath

        Dim snapshotID As String = String.Empty

        Dim vmkvp As KeyValuePair(Of String, String)
        Dim scopEx2 As ManagementScope

        Try

            ' The connection state starts as not connected and is not changed further in this
            ' method.
            connectionState = ConnectionStatus.ConMGRConnectionStatusNotConnected

            'Collection process starts here
            strCondition = "[Domain Name] = " & Quotes(mstrDomainName)

            ' Every branch reads the same table name prefix for "Snapshots" and TimeStamp, so the
            ' host list comes from this run's tables; only the table suffix and filter differ.
            Select Case ByFilter
                Case 0
                    ' In directory mode, GetComputersInDomain fills tblServers with the domain's
                    ' computers before they are read; otherwise the hosts already held in
                    ' tblADServers are used.
                    If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                        HyperVFunctions.GetComputersInDomain(mstrDomainName, strDBName, "Snapshots", TimeStamp)
                        strSource = strDBName

                        strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                    Else
                        strSource = strDBName

                        strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                    End If

                Case 1
                    strSource = strDBName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2
                    strSource = strDBName
                    strTableName = GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                    ' The profile filter is added to the domain filter with AND, so a row must
                    ' match both the domain and the profile name.
                    strCondition = strCondition & " AND [Profile Name] = " & Quotes(_profileName)
            End Select
            strHostListQuery = "SELECT * from " & strTableName & " WHERE " & strCondition
            ' The count uses the same table and filter as strHostListQuery, so the progress maximum
            ' matches the number of rows the loop reads.
            iRecCount = HyperVFunctions.GetRecordCount(strTableName, strDBName, "Snapshots", strCondition)

            ' The maximum is set before the loop, and the first SetProgress call shows the counter
            ' at zero.
            objProcessingDlg.SetMaxProgressBarValue(iRecCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngCtr, iRecCount)


            ' The two back ends use different helper pairs to open and close. The same
            ' BackEndDatabase test is repeated at each close so every object is closed by the
            ' helper matching the one that opened it.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnInsertConnOpen = OpenConnection(cnUpdate, strDBName)
                ' The condition "where 1=2" matches no row, so this recordset carries only the
                ' table's columns and is used just to append new rows with AddNew.
                blnInsertRsOpen = OpenRecordSet(rsUpdate, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2", cnUpdate, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' The host list is opened only when the insert side is ready, so no hosts are read
                ' that could not be written.
                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenConnection(cnData, strDBName)
                    blnHostListRsOpen = OpenRecordSet(rsData, strHostListQuery, cnData, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnInsertConnOpen = OpenDBConnectionEx(cnUpdate, strDBName)
                'Call the open recordset function
                blnInsertRsOpen = OpenRecordsetEx(cnUpdate, rsUpdate, "select * from " & GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotManagementInfo where 1=2")

                If blnInsertConnOpen And blnInsertRsOpen Then
                    blnHostListConnOpen = OpenDBConnectionEx(cnData, strDBName)
                    blnHostListRsOpen = OpenRecordsetEx(cnData, rsData, strHostListQuery)
                End If
            End If
            ' The nested checks mirror the opening order, so each close below runs only if its
            ' object opened.
            If blnInsertConnOpen Then

                If blnInsertRsOpen Then

                    If blnHostListConnOpen Then

                        If blnHostListRsOpen Then
                            ' Cancellation is checked before each host, so a cancel takes effect
                            ' after the current host finishes, not partway through it.
                            Do While Not mblnReportCollectionCanceled And Not rsData.EOF

                                Try
                                    '~~~~~~~~~~~~~~~~~
                                    If ApplicationState.GetInputState() <> 0 Then
                                        ' Pending window messages are pumped only when input is
                                        ' waiting, which keeps the dialog responsive and lets the
                                        ' cancel flag be set during a long collection.
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    '~~~~~~~~~~~~~~~~~

                                    scopEx = Nothing
                                    ' Per-host WMI objects are cleared so a failure on this host
                                    ' cannot leave the previous host's scope in use.
                                    myPath = Nothing
                                    scopEx2 = Nothing
                                    allLoggedOnUsers = Nothing


                                    strHostName = rsData("Host Name").Value
                                    strDomainName = rsData("Domain Name").Value
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbCrLf, strHostName))


                                    ' lngerr is reset so that the error code saved for an
                                    ' unreachable host comes only from this ping.
                                    lngerr = 0
                                    If HyperVFunctions.IsHostPinging(strHostName, lngerr) Then

                                        ' A host that answers the ping but fails this check is
                                        ' skipped silently, with no row and no error record.
                                        If HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) Then

                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' A version string beginning with 6.0 or 6.1 selects
                                            ' the root\virtualization namespace; any other value,
                                            ' including an empty string, selects
                                            ' root\virtualization\v2.
                                            If strWindowsVersion.StartsWith("6.0") Or strWindowsVersion.StartsWith("6.1") Then
                                                scopEx = New ManagementScope("\\" & strHostName & "\root\virtualization")
                                            Else
                                                scopEx = New ManagementScope("\\" & strHostName & "\root\virtualization\v2")
                                            End If
                                            ' Credentials are set only when both user name and
                                            ' password are given and the host is not this machine,
                                            ' because WMI refuses explicit credentials on local
                                            ' connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                scopEx.Options.Username = mstrUserName
                                                scopEx.Options.Password = mstrPassword
                                            End If
                                            ' Connect throws if the host refuses the scope; the
                                            ' per-host Catch then records the error and the loop
                                            ' moves to the next host.
                                            scopEx.Connect()

                                            If scopEx.IsConnected Then
                                                ' GetVMState returns VM names as keys; a Nothing or
                                                ' empty result produces no rows for this host.
                                                VMStateDetailsList = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                                                If VMStateDetailsList IsNot Nothing AndAlso VMStateDetailsList.Count > 0 Then
                                                    For Each vmkvp In VMStateDetailsList
                                                        strVMName = vmkvp.Key
                                                        ' String.Equals here is an exact, case-sensitive
                                                        ' comparison, so only a key identical to the host
                                                        ' name string is skipped.
                                                        If Not String.Equals(strVMName, strHostName) Then

                                                            ' These are cleared before each VM so that a failed
                                                            ' lookup leaves snapshots as Nothing and the VM is
                                                            ' still recorded through the placeholder branch, with
                                                            ' no values of an earlier VM's snapshot.
                                                            snapshots = Nothing
                                                            snapshotID = ""
                                                            startAction = ""
                                                            stopAction = ""
                                                            ' The delay is reset together with the other outputs
                                                            ' so a VM in the placeholder branch reports this
                                                            ' reset value rather than one left over from an
                                                            ' earlier VM.
                                                            startDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                            smartPagingFileLocation = ""
                                                            Try

                                                                ' A failure here is only logged; snapshots stays
                                                                ' Nothing and the VM falls through to the
                                                                ' placeholder row below.
                                                                VMSummaryInformation.GetSnapshotsInformation(strVMName, scopEx, snapshots)
                                                            Catch ex As Exception
                                                                WriteToLog(Err.Number, ex.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")

                                                            End Try

                                                            ' A returned array with no elements is not Nothing,
                                                            ' so such a VM gets no rows at all; only Nothing
                                                            ' leads to the placeholder row.
                                                            If Not IsNothing(snapshots) Then
                                                                For Each objSnapshot In snapshots
                                                                    startAction = ""
                                                                    stopAction = ""
                                                                    startDelay = TimeSpan.Parse("00000000000000:000000:000")
                                                                    smartPagingFileLocation = ""
                                                                    strSystemType = ""


                                                                    ' Each snapshot becomes its own row, written and
                                                                    ' saved with Update before the next snapshot is
                                                                    ' read.
                                                                    rsUpdate.AddNew()
                                                                    rsUpdate("Domain Name") = strDomainName
                                                                    rsUpdate("Host Name") = strHostName
                                                                    rsUpdate("VM Name") = strVMName
                                                                    rsUpdate("Snapshot Name") = objSnapshot("ElementName")
                                                                    strSnapshotName = objSnapshot("ElementName")

                                                                    ' The snapshot's ElementName is used to look up its
                                                                    ' management settings in the same scope. The reset
                                                                    ' values above stay in place if the call does not
                                                                    ' set them.
                                                                    VMSummaryInformation.GetSnapshotManagementActionsForV(strSnapshotName, scopEx, startAction, startDelay, stopAction, strSnapshotDataRoot, smartPagingFileLocation, strSystemType)

                                                                    rsUpdate("Automatic Start Action") = startAction

                                                                    ' The delay is saved as whole seconds with a unit.
                                                                    ' For example, a TimeSpan of 1 minute 30 seconds
                                                                    ' gives TotalSeconds 90 and the text "90 Seconds".
                                                                    ' CLng rounds any fraction, so 90.6 would become "91
                                                                    ' Seconds".
                                                                    rsUpdate("Automatic Start Delay") = CLng(startDelay.TotalSeconds).ToString() & " Seconds"

                                                                    rsUpdate("Automatic Stop Action") = stopAction
                                                                    rsUpdate("Smart Paging File Location") = smartPagingFileLocation

                                                                    ' The timestamp is taken per row, so rows from one
                                                                    ' run can differ slightly in time.
                                                                    rsUpdate("Status Recorded as on") = Date.Now()

                                                                    rsUpdate.Update()


                                                                Next
                                                            Else
                                                                ' The placeholder row keeps the VM visible in the
                                                                ' report with an empty snapshot name and the values
                                                                ' reset before the lookup.
                                                                rsUpdate.AddNew()
                                                                rsUpdate("Domain Name") = strDomainName
                                                                rsUpdate("Host Name") = strHostName
                                                                rsUpdate("VM Name") = strVMName
                                                                rsUpdate("Snapshot Name") = ""
                                                                rsUpdate("Automatic Start Action") = startAction
                                                                rsUpdate("Automatic Start Delay") = CLng(startDelay.TotalSeconds).ToString() & " Seconds"
                                                                rsUpdate("Automatic Stop Action") = stopAction
                                                                rsUpdate("Smart Paging File Location") = smartPagingFileLocation
                                                                rsUpdate("Status Recorded as on") = Date.Now()
                                                                rsUpdate.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A host that does not answer the ping is recorded in the
                                        ' error table with the code set by IsHostPinging.
                                        HyperVFunctions.SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, CInt(lngerr), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End If

                                Catch exp As Exception

                                    ' Any failure within one host, including WMI connection errors
                                    ' or a failed row update, is recorded against that host and
                                    ' the loop continues with the next host.
                                    HyperVFunctions.SetErrorInfo(strDBName, strHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                End Try

                                ' The counter advances and the cursor moves on even after an
                                ' error, so the bar still reaches iRecCount and a bad host is not
                                ' retried forever.
                                lngCtr = lngCtr + 1
                                objProcessingDlg.SetProgress(lngCtr, iRecCount)

                                rsData.MoveNext()

                            Loop

                            ' The host list is closed before its connection, and the True argument
                            ' is passed only to the MDB helper.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                CloseRecordset(rsData, True)
                            Else
                                CloseRecordsetEx(rsData)
                            End If
                        End If
                        ' The host-list connection is closed even when its recordset failed to
                        ' open, as long as the connection itself opened.
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            CloseConnection(cnData)
                        Else
                            CloseDBConnectionEx(cnData)
                        End If
                    End If

                    ' The insert recordset is closed before its connection, following the same
                    ' order as the host list.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(rsUpdate, True)
                    Else
                        CloseRecordsetEx(rsUpdate)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    CloseConnection(cnUpdate)
                Else
                    CloseDBConnectionEx(cnUpdate)
                End If

            End If

        Catch exp As Exception
            ' Errors outside the per-host handler, such as while opening tables or reading the
            ' count, end the collection and are only logged.
            WriteToLog(Err.Number, exp.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsManagementReport")
        End Try

    End Sub


End Class
End Namespace
