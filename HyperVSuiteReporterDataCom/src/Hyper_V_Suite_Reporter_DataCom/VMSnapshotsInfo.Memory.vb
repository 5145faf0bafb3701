' Builds the snapshot memory report by walking a list of Hyper-V hosts and writing one row per VM
' snapshot into tblSnapshotMemoryInfo. The host list query is built first and its row count sets
' the progress maximum. Two database connections are then opened, one holding an empty recordset
' that new rows are appended to and one reading the host list. Each reachable host gets a WMI
' scope that is reused for all of its VMs' snapshot and memory lookups. Failures are recorded per
' host through SetErrorInfo, so one bad host does not stop the run, while
' mblnReportCollectionCanceled ends the loop early.
Imports System.Management
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports HyperVMonitoring
Namespace Hyper_V_Suite_Reporter_DataCom
Partial Public Class VMSnapshotsInfo
    Inherits Hyper_V_Suite_Common.DataCollectionBase
#Region "Declarations"
#End Region

#Region "CollectSnapshotsMemoryReport"

    ''' <summary>
    ''' Reads one host list, selected by intMode, and adds one tblSnapshotMemoryInfo row per
    ''' snapshot of each VM found. Mode 0 uses tblServers or tblADServers depending on EnumMode,
    ''' mode 1 uses tblDomainSummaryHostsList, and mode 2 uses tblProfileComputerList filtered by
    ''' profile. strDBName is the report database name, not an open connection.
    ''' </summary>
    Private Sub CollectSnapshotsMemoryReport(ByVal intMode As Short, ByVal strDBName As String)
        Dim strSQL As String
        Dim blnConnOpen As Boolean = False
        Dim blnDomainConnOpen As Boolean = False
        Dim lngHostsProcessed As Integer
        Dim blnRecordSetOpen As Boolean = False
        Dim blnDomainRecordSetOpen As Boolean = False
        Dim objRecordSet As Object = Nothing
        Dim objDomainRecordSet As Object = Nothing
        Dim objConn As Object = Nothing
        Dim objDomainConnection1 As Object = Nothing
        Dim strCondition As String
        Dim strComputerName As String
        ' Keyed by VM name and replaced for each host by GetVMState; only the keys are read here.
        Dim dicVirtualMachinesInfo As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim VMDetails As KeyValuePair(Of String, String)

        Dim strHostDomainName As String
        Dim strDomainName As String
        ' Passed to GetSnapshotMemoryInformation for each snapshot and then written out as text
        ' with the allocation unit appended.
        Dim intStartupMemory As UInt64 = 0
        Dim intMaximumMemory As UInt64 = 0
        Dim intMinimumMemory As UInt64 = 0
        Dim blnDynamicMemoryEnabled As Boolean

        Dim lngHostCount As Integer
        Dim strSnapshotName As String = String.Empty
        Dim objSnapshots As ManagementBaseObject()
        Dim strTable As String = ""
        Dim intbufferMemory As UInt32 = 0
        Dim intMemoryWeight As UInt32 = 0
        Dim strAllocationUnits As String = String.Empty
        Dim strHyperVVersion As String = String.Empty
        Dim objScope As ManagementScope
        Dim VMSnapshotPath As ManagementPath
        Dim lngPingCode As Long
        Dim dictLoggedOnUsers As Dictionary(Of String, LoggedOnUsersDetails)
        Dim strVMName As String = String.Empty

        Try
            ' Every mode filters on the current domain; only mode 2 adds a profile filter to this
            ' condition.
            strCondition = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)
            If (intMode = 0) Then
                If (EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY) Then
                    ' Called before the tblServers table is counted or read, using the same
                    ' "Snapshots" prefix and TimeStamp as the later queries.
                    HyperVFunctions.GetComputersInDomain(mstrDomainName, strDBName, "Snapshots", TimeStamp)
                    strDomainName = strDBName
                    strTable = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers"
                Else
                    strDomainName = strDBName
                    strTable = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers"
                End If
            ElseIf (intMode = 1) Then
                strDomainName = strDBName
                strTable = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList"
            ElseIf (intMode = 2) Then
                strDomainName = strDBName
                strTable = mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList"
                strCondition = strCondition & " AND [Profile Name] = " & mGlob.Quotes(_profileName)
            End If
            ' Built here but run only after both connections open, against the second connection.
            strSQL = "SELECT * from " & strTable & " WHERE " & strCondition
            ' The number of host rows is used only as the progress maximum.
            lngHostCount = HyperVFunctions.GetRecordCount(strTable, strDBName, "Snapshots", strCondition)
            ' lngHostsProcessed is still at its default of zero, so the bar starts at 0 of
            ' lngHostCount.
            objProcessingDlg.SetMaxProgressBarValue(lngHostCount)
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            objProcessingDlg.SetProgress(lngHostsProcessed, lngHostCount)
            ' Each back end has its own open and close helpers, and every close below makes the
            ' same BackEndDatabase test so the matching helper is used.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnOpen = mGlob.OpenConnection(objConn, strDBName)
                ' The "where 1=2" condition matches no rows, so the recordset opens empty with the
                ' table's columns and serves only as the target for AddNew and Update.
                blnRecordSetOpen = mGlob.OpenRecordSet(objRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2", objConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' The host list is read through a second connection, and only once the write side
                ' is ready; for MDB it is opened read-only while the write recordset uses
                ' optimistic locking.
                If blnConnOpen And blnRecordSetOpen Then
                    blnDomainConnOpen = mGlob.OpenConnection(objDomainConnection1, strDBName)
                    blnDomainRecordSetOpen = mGlob.OpenRecordSet(objDomainRecordSet, strSQL, objDomainConnection1, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnConnOpen = mGlob.OpenDBConnectionEx(objConn, strDBName)
                blnRecordSetOpen = mGlob.OpenRecordsetEx(objConn, objRecordSet, "select * from " & mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotMemoryInfo where 1=2")

                If blnConnOpen And blnRecordSetOpen Then
                    blnDomainConnOpen = mGlob.OpenDBConnectionEx(objDomainConnection1, strDBName)
                    blnDomainRecordSetOpen = mGlob.OpenRecordsetEx(objDomainConnection1, objDomainRecordSet, strSQL)
                End If
            End If
            ' The nesting ensures each close runs only for an object that opened, with inner
            ' objects closed before the connections that hold them.
            If blnConnOpen Then
                If blnRecordSetOpen Then
                    If blnDomainConnOpen Then
                        If blnDomainRecordSetOpen Then
                            ' The cancel flag is checked once per host, so a host already in
                            ' progress finishes all of its VMs before the loop stops.
                            Do While Not mblnReportCollectionCanceled And Not objDomainRecordSet.EOF
                                Try
                                    ' Pending input is pumped only when some exists, which keeps
                                    ' the dialog responsive during long WMI calls without pumping
                                    ' on every host.
                                    If ApplicationState.GetInputState() <> 0 Then
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    ' Cleared for each host so a failure on this host never reuses
                                    ' the previous host's scope.
                                    objScope = Nothing
                                    VMSnapshotPath = Nothing
                                    dictLoggedOnUsers = Nothing
                                    strComputerName = objDomainRecordSet("Host Name").Value()
                                    strHostDomainName = objDomainRecordSet("Domain Name").Value()
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(mstrDomainName), vbNewLine, strComputerName))
                                    ' Reset so the code passed to SetErrorInfo on a failed ping
                                    ' belongs to this host.
                                    lngPingCode = 0
                                    If HyperVFunctions.IsHostPinging(strComputerName, lngPingCode) Then
                                        ' A host that answers the ping but fails this check is
                                        ' skipped with no error row written.
                                        If HyperVFunctions.IsHostingComputerSystem(strComputerName, mstrUserName, mstrPassword, strHostDomainName) Then
                                            strHyperVVersion = HyperVFunctions.GetWindowsVersion(strComputerName, mstrUserName, mstrPassword)
                                            ' Versions starting "6.0" or "6.1" use the older
                                            ' root\virtualization namespace; anything else, such
                                            ' as "6.3.9600" or an empty string, goes to
                                            ' root\virtualization\v2.
                                            If (strHyperVVersion.StartsWith("6.0") Or strHyperVVersion.StartsWith("6.1")) Then
                                                objScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")

                                            Else
                                                objScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                                            End If

                                            ' Credentials are set only when both user name and
                                            ' password exist and the host is not this machine,
                                            ' since WMI refuses explicit credentials on local
                                            ' connections.
                                            If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strComputerName.Equals(Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then

                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            ' A failed Connect throws, which the per-host Catch
                                            ' records through SetErrorInfo before moving to the
                                            ' next host.
                                            objScope.Connect()
                                            If (objScope.IsConnected) Then
                                                ' GetVMState receives the credentials and version
                                                ' rather than objScope; the scope is used only for
                                                ' the snapshot lookups below.
                                                dicVirtualMachinesInfo = HyperVFunctions.GetVMState(strComputerName, mstrUserName, mstrPassword, strHyperVVersion, "", Nothing)
                                                If Not dicVirtualMachinesInfo Is Nothing AndAlso dicVirtualMachinesInfo.Count > 0 Then
                                                    For Each VMDetails In dicVirtualMachinesInfo
                                                        strVMName = VMDetails.Key
                                                        ' An entry whose key exactly matches the host name,
                                                        ' compared case-sensitively, is not treated as a VM.
                                                        If Not String.Equals(strVMName, strComputerName) Then
                                                            objSnapshots = Nothing
                                                            strSnapshotName = ""
                                                            ' A failed snapshot lookup is logged for this VM
                                                            ' only. objSnapshots then stays Nothing, so the
                                                            ' VM still gets a placeholder row.
                                                            Try
                                                                VMSummaryInformation.GetSnapshotsInformation(strVMName, objScope, objSnapshots)
                                                            Catch generatedExceptionName As Exception
                                                                Call mGlob.WriteToLog(Err.Number, generatedExceptionName.Message & " Collecting data for " & strVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport")
                                                            End Try
                                                            ' These values are reset once per VM before its
                                                            ' snapshots are walked, not before each snapshot.
                                                            If Not IsNothing(objSnapshots) Then
                                                                intMaximumMemory = 0
                                                                intMinimumMemory = 0
                                                                intStartupMemory = 0
                                                                blnDynamicMemoryEnabled = False
                                                                intMemoryWeight = 0
                                                                intbufferMemory = 0
                                                                strAllocationUnits = ""
                                                                ' An empty array writes no rows for this VM, unlike
                                                                ' Nothing, which writes the placeholder row below.
                                                                For Each Info As ManagementBaseObject In objSnapshots
                                                                    strSnapshotName = ""
                                                                    objRecordSet.AddNew()
                                                                    objRecordSet("Domain Name") = strHostDomainName
                                                                    objRecordSet("Host Name") = strComputerName
                                                                    objRecordSet("VM Name") = strVMName
                                                                    ' ElementName is both the stored snapshot name and
                                                                    ' the key used to fetch that snapshot's memory
                                                                    ' settings from the same scope.
                                                                    objRecordSet("Snapshot Name") = Info("ElementName")
                                                                    strSnapshotName = Info("ElementName")
                                                                    VMSummaryInformation.GetSnapshotMemoryInformation(strSnapshotName, objScope, intMaximumMemory, intMinimumMemory, intStartupMemory, blnDynamicMemoryEnabled, intbufferMemory, intMemoryWeight, strAllocationUnits)

                                                                    ' The WMI unit string "byte * 2^20" means megabytes,
                                                                    ' so a startup value of 2048 is stored as "2048 MB";
                                                                    ' any other unit string is appended unchanged.
                                                                    If String.Equals(strAllocationUnits, "byte * 2^20", StringComparison.InvariantCultureIgnoreCase) Then
                                                                        strAllocationUnits = "MB"
                                                                    End If
                                                                    objRecordSet("Startup Memory") = intStartupMemory.ToString & " " & strAllocationUnits
                                                                    objRecordSet("Dynamic Memory Enabled") = blnDynamicMemoryEnabled
                                                                    objRecordSet("Minimum Memory") = intMinimumMemory.ToString & " " & strAllocationUnits
                                                                    ' Maximum Memory and Memory Weight are stored as
                                                                    ' bare numbers with no unit suffix.
                                                                    objRecordSet("Maximum Memory") = intMaximumMemory.ToString
                                                                    objRecordSet("Memory Buffer") = intbufferMemory.ToString & " " & strAllocationUnits
                                                                    objRecordSet("Memory Weight") = intMemoryWeight.ToString
                                                                    ' Each row is stamped with the local time at which
                                                                    ' it was written, so rows from one run can differ.
                                                                    objRecordSet("Status Recorded as on") = DateTime.Now()
                                                                    objRecordSet.Update()
                                                                Next
                                                            Else
                                                                ' A VM whose snapshot lookup failed still appears in
                                                                ' the report, with every value column set to an
                                                                ' empty string.
                                                                objRecordSet.AddNew()
                                                                objRecordSet("Domain Name") = strHostDomainName
                                                                objRecordSet("Host Name") = strComputerName
                                                                objRecordSet("VM Name") = strVMName
                                                                objRecordSet("Snapshot Name") = ""
                                                                objRecordSet("Startup Memory") = ""
                                                                objRecordSet("Dynamic Memory Enabled") = ""
                                                                objRecordSet("Minimum Memory") = ""
                                                                objRecordSet("Maximum Memory") = ""
                                                                objRecordSet("Memory Buffer") = ""
                                                                objRecordSet("Memory Weight") = ""
                                                                objRecordSet("Status Recorded as on") = DateTime.Now()
                                                                objRecordSet.Update()
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' An unreachable host is recorded with its ping code and
                                        ' the loop carries on with the next host.
                                        Call HyperVFunctions.SetErrorInfo(strDBName, strComputerName, mstrTabName, mstrTabName, lngPingCode, "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                    End If
                                Catch ex As Exception
                                    ' Any exception for this host, from WMI or from the row
                                    ' writes, is recorded against the host and the loop continues.
                                    Call HyperVFunctions.SetErrorInfo(strDBName, strComputerName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
                                End Try
                                ' The count and MoveNext run after the Try block, so failed hosts
                                ' still advance the progress bar and are never retried.
                                lngHostsProcessed = lngHostsProcessed + 1
                                objProcessingDlg.SetProgress(lngHostsProcessed, lngHostCount)
                                objDomainRecordSet.MoveNext()
                            Loop
                            ' The host list recordset is closed before the connection it was
                            ' opened on.
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(objDomainRecordSet, True)
                            Else
                                mGlob.CloseRecordsetEx(objDomainRecordSet)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(objDomainConnection1)
                        Else
                            mGlob.CloseDBConnectionEx(objDomainConnection1)
                        End If
                    End If
                    ' The write recordset is closed only after the host list side has been
                    ' released.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(objRecordSet, True)
                    Else
                        mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(objConn)
                Else
                    mGlob.CloseDBConnectionEx(objConn)
                End If
            End If

        Catch ex As Exception
            ' Errors raised outside the per-host loop, such as during the count or while opening
            ' connections, are recorded against the domain name instead of a host.
            Call HyperVFunctions.SetErrorInfo(strDBName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsMemoryReport", "Snapshots", TimeStamp)
        End Try
    End Sub
#End Region

End Class
End Namespace
