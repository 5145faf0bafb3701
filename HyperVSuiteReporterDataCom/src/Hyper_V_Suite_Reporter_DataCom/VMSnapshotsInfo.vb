Imports System.Runtime.InteropServices
Imports System.Management
Imports HyperVMonitoring
Namespace Hyper_V_Suite_Reporter_DataCom

    <ProgId("ComputerStatusInfo_NET.VMSnapshotsInfo")>
    Partial Public Class VMSnapshotsInfo
        Inherits Hyper_V_Suite_Common.DataCollectionBase

        'This variable stores the name of Report ID Class 
        Const LogSourceName As String = "DataCollection-VMSnapshotsInfo"
        'Decalre Dialog Object for showing Progress Dialog
        Private WithEvents objProcessingDlg As ProgressDialog
        Private _profileName As String
        Private _connectionManagerObject As Object
        Private _loadedCount As Integer
        Private _EnumMode As Integer
        ''' <summary>
        ''' 0 makes scan option 0 enumerate the domain's computers into tblServers first. Any other
        ''' value reads tblADServers as it already stands.
        ''' </summary>
        Public Property EnumMode As Integer
            Get
                Return _EnumMode
            End Get
            Set(value As Integer)
                _EnumMode = value
            End Set
        End Property
        '----------------------------------------------------------------
        'Property Name    : ConnectionMGRObject
        'Description        : This Property Sets the Connection Manager Object in ReportDataCollection Class
        'Revision History:
        '       Date   Description
        '----------------------------------------------------------------
        Public WriteOnly Property ConnectionMGRObject() As Object
            Set(ByVal Value As Object)
                _connectionManagerObject = Value
            End Set
        End Property
        '----------------------------------------------------------------
        'Property Name    : AppPath
        'Description        : This Property Returns the Application path
        'Revision History:
        '       Date   Description
        '----------------------------------------------------------------
        Public Property AppPath() As String
            Get
                AppPath = mstrAppPath
            End Get
            Set(ByVal value As String)
                ' The value is also copied to the shared application state, so code outside this
                ' class reads the same path.
                mstrAppPath = value
                'Set the application path in the shared application state as well so that the programs outside hyperv suite may be allowed
                'to access this property
                ApplicationState.gstrAppPath = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property ErrorLogFileName As String
            Set(ByVal Value As String)
                mstrErrorLogFile = Value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property HostName As String
            Set(ByVal value As String)
                mstrHostName = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property ConnectAsPassword As String
            Set(ByVal value As String)
                mstrPassword = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property DomainName As String
            Set(ByVal value As String)
                mstrDomainName = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property VMName As String
            Set(ByVal value As String)
                mstrVMName = value
            End Set
        End Property
        '------------------------------------------------------------------------------------------------
        Public WriteOnly Property ConnectAsUser As String
            Set(ByVal value As String)
                mstrUserName = value
            End Set
        End Property
        '----------------------------------------------------------------
        'Function Name: CurrentPath
        'Input        : strFileName - Input File Name for which full file name with path has to be formed
        'Output        : None
        'Description: This is Function to Make Current Path from given Application Path & Given FileName
        '             i.e. Merging File Path & File Name together
        'Revision History:
        '      Date     Description
        '----------------------------------------------------------------
        Public Function CurrentPath(ByRef strFileName As String) As String
            ' A backslash is inserted only when the application path lacks one, so "C:\App" and
            ' "C:\App\" with "x.log" both give "C:\App\x.log". strFileName is not changed,
            ' although it is passed ByRef.
            CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) = "\", "", "\") & strFileName
        End Function
        '-------------------------------------------------------------------------------------------------------------------------------------------
        'Subroutine Name    : CollectData
        'Input                : ByVal strReportID As String   - Report ID Name for Which Data Collection  has to be Performed
        '                    : ByVal strResourceName As String    - Resource Name for Which Report Data has to be Collected
        '                    : ByVal strTabName As String        - Tab Name of the Report Name selected
        '                    : lngWndHandle As Long        - Client Application Window handle if any
        '                    : strScanProfileName as String = "" - In case of profile type of report this value, indicates the Profile Name
        'Output            :    None
        'Description        : Procedure for Collecting Report Data for selected Report ID First in View Report and then saving
        '                        the data collected   to Database
        'Revision History:
        '      Date     Description
        '-------------------------------------------------------------------------------------------------------------------------------------------
        Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, _
        ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, _
        ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
            ' Any error while building or showing the dialog is only logged. The caller gets no
            ' exception.
            On Error GoTo CollectDataErr

            'Assign Report ID for Later Usage
            mstrReportID = strReportID
            'Assign Client Window Handle for Later Usage
            mClientWndHandle = lngWndHandle
            'Assign Scan option whether Scan all/Scan Selected
            miScanOption = iScanOption
            'Assign Report Database Name for Later Usage
            mstrReportDBName = strDatabaseName
            'Assign Resource Name for which Report Data has to be Collected
            mstrResourceName = strResourceName
            'Assign the Tab Name for which Report Data has to be Collected
            mstrTabName = strTabName

            'Assigning the scan profile name
            _profileName = strScanProfileName

            'Display Progress Dialog
            objProcessingDlg = New ProgressDialog

            Dim objProgressDlg As New ProgressDialog2
            objProcessingDlg.ProgressDialog = objProgressDlg

            objProcessingDlg.DataCollectorObject = Me

            'Schedule Mode if the client window handle argument is 0
            objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

            objProcessingDlg.ShowCancelButton(True)
            objProcessingDlg.CancelButtonEnabled = True
            ' ShowDialog blocks, so CollectData returns only after the dialog has closed.
            objProcessingDlg.ShowDialog()
            Exit Sub

CollectDataErr:
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "CollectData")
        End Sub
        '---------------------------------------------------------------------------------------------------
        'Subroutine Name: PrepareReport
        'Input        : None
        'Output        : None
        'Description: This is report preparation subroutine that has to be called from the client application
        'Revision History:
        '      Date     Description
        '      27-Nov-2006               Changes made according to ByVal and ByRef- For array variable to be passed to a function should be declared ByVal
        '---------------------------------------------------------------------------------------------------
        Public Sub PrepareReport()
            On Error GoTo PrepareReportErr

            Dim strCollectionStatusMessage As String = String.Empty
            'Set the enablecancelbutton to true for enabling cancel button
            objProcessingDlg.EnableCancelButton(True)
            'Set Initial Report Description Message
            objProcessingDlg.SetReportDescription("Preparing to collect report...")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            ' The tab name is trimmed before matching. A name matching no case collects nothing,
            ' yet the status record below is still written.
            Select Case mstrTabName.Trim()
                Case "Summary"
                    Call CollectSnapshotsReport(miScanOption, mstrReportDBName)
                Case "Memory"
                    Call CollectSnapshotsMemoryReport(miScanOption, mstrReportDBName)
                Case "Network"
                    Call CollectSnapshotsNetworkReport(miScanOption, mstrReportDBName)
                Case "Processor"
                    Call CollectSnapshotsProcessorReport(miScanOption, mstrReportDBName)
                Case "Replication"
                    Call CollectSnapshotsReplicationReport(miScanOption, mstrReportDBName)
                Case "Integration Services"
                    Call CollectSnapshotsIntegrationReport(miScanOption, mstrReportDBName)
                Case "Management Actions"
                    Call CollectSnapshotsManagementReport(miScanOption, mstrReportDBName)
                Case "Show All"
                    Call CollectSnapshotsShowAllReport(miScanOption, mstrReportDBName)
                Case "Permissions"
                    Call CollectSnapshotsPermissionsReport(miScanOption, mstrReportDBName)
            End Select

            'Close The Processing Form after Report Preparation is done
            objProcessingDlg.CloseDialog()
            'Notify Report is Collected or not based on Report Collection is Canceled or not??
            If Not mblnReportCollectionCanceled Then mblnReportCollectionComplete = True

            Dim strStatus As String
            ' Status is "D" when the complete flag is set and "C" otherwise. The flag is set above
            ' only when the run was not canceled.
            strStatus = "D"
            If mblnReportCollectionComplete = False Then strStatus = "C"
            strCollectionStatusMessage = Format(System.DateTime.Now, "dd MMM, yyyy, hh:mm:ss tt")
            ' The status record is keyed by the domain, host or VM name depending on the resource
            ' type. When none of the three flags is set, no status is written.
            If Hyper_V_Suite_Common.mVariables.IS_RESOURCE_DOMAIN Then
                Call HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strCollectionStatusMessage)
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_HOST Then
                Call HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strCollectionStatusMessage)
            ElseIf Hyper_V_Suite_Common.mVariables.IS_RESOURCE_VM Then
                Call HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strStatus, "Summary", TimeStamp, strCollectionStatusMessage)
            End If
PrepareReportExit:
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Exit Sub

PrepareReportErr:
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "PrepareReport")
            ' Resume goes to the common exit, so the cursor is still set and no error reaches the
            ' caller.
            Resume PrepareReportExit
        End Sub
        '----------------------------------------------------------------
        'Function Name    : OnReportCanceled
        'Input            : None
        'Output            : None
        'Description        : Subroutine to Set  blnReportCollectionCanceled Global Variable to True
        'Revision History:
        '       Date   Description
        '----------------------------------------------------------------
        Private Sub OnReportCanceled() Handles objProcessingDlg.onReportCollectionCanceled
            ' Only sets the flag. The collection loop reads it between hosts, and PrepareReport
            ' uses it to choose the "C" status.
            mblnReportCollectionCanceled = True
        End Sub
        ''' <summary>
        ''' Writes one row per snapshot for each VM on every reachable Hyper-V host in the selected
        ''' host list, or one row with blank snapshot fields when a VM's snapshot array is Nothing.
        ''' Unreachable hosts and per-host exceptions are recorded through SetErrorInfo, and any
        ''' exception outside the host loop is logged and ends the method.
        ''' </summary>
        Private Sub CollectSnapshotsReport(ByVal iScanOption As Short, ByVal strDBName As String)
            Dim strHostname As String
            Dim objAllSnapshotsObject() As System.Management.ManagementBaseObject
            Dim objCurrSnapshotObject As System.Management.ManagementBaseObject
            Dim strCondition As String
            Dim lngCount As Integer
            Dim strDomainName As String
            Dim objMGMTScope As System.Management.ManagementScope
            Dim objMGMTPath As System.Management.ManagementPath
            Dim iCount As Integer
            Dim dictLoggedOnUsers As System.Collections.Generic.Dictionary(Of String, Hyper_V_Suite_Common.LoggedOnUsersDetails)
            Dim conInsert As Object = Nothing
            Dim conHostList As Object = Nothing
            Dim rsInsert As Object = Nothing
            Dim rsHostList As Object = Nothing
            Dim blnInsertConnOpen As Boolean = False
            Dim blnHostListConnOpen As Boolean = False
            Dim blnInsertRsOpen As Boolean = False
            Dim blnHostListRsOpen As Boolean = False
            Dim strHostListQuery As String
            Dim strSheetName As String
            Dim strHostListTable As String = ""
            Dim strHostVer As String
            Dim strCurrentVMName As String = String.Empty
            Dim blnWMIV2Scope As Boolean
            Dim ConnectionStatus As ApplicationState.ConnectionStatus
            Dim strVMSnapShotRoot As String = String.Empty

            Try
                'Building SQL Statement To Fetch Record From the host list based on Domain Name
                ConnectionStatus = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
                strCondition = "[Domain Name] = " + Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName)
                ' Scan option 0 reads tblServers, filled first by GetComputersInDomain, when
                ' EnumMode is 0, and reads tblADServers without filling it otherwise. Option 1
                ' reads tblDomainSummaryHostsList, and option 2 reads tblProfileComputerList.
                If iScanOption = 0 Then
                    If EnumMode = Hyper_V_Suite_Common.mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
                        Call HyperVFunctions.GetComputersInDomain(mstrDomainName, strDBName, "Snapshots", TimeStamp)
                        strSheetName = strDBName
                        strHostListTable = (Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblServers")
                    Else
                        strSheetName = strDBName
                        strHostListTable = (Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblADServers")
                    End If
                ElseIf iScanOption = 1 Then
                    strSheetName = strDBName
                    'Assigning Temporary Sheet Name for Collecting Host Name List
                    strHostListTable = (Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblDomainSummaryHostsList")
                ElseIf iScanOption = 2 Then
                    strSheetName = strDBName
                    'Name of the temp sheet that contains the host list(recorded in the scan profiles) w.r.t profile selection
                    strHostListTable = (Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblProfileComputerList")
                    ' Profile mode narrows the domain filter to the selected profile, so the count
                    ' and the SELECT both use the combined condition.
                    strCondition = strCondition & " AND [Profile Name] = " & Hyper_V_Suite_Common.mGlob.Quotes(_profileName)
                End If

                'Building SQL statement to fecth the records based on the host name from the temp table based on scan options
                strHostListQuery = "SELECT * from " & strHostListTable & " WHERE " & strCondition

                'Geeting the total records count for the given host name in the domain to be used in the progress bar for showing the correct progress
                lngCount = HyperVFunctions.GetRecordCount(strHostListTable, strDBName, "Snapshots", strCondition)

                objProcessingDlg.SetMaxProgressBarValue(lngCount)
                objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName) & "...")
                objProcessingDlg.SetProgress(iCount, lngCount)
                'opening connection and Recordset for the snapshots table
                'To facilitate for the backend database ACCESS/SQL select
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    blnInsertConnOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(conInsert, strDBName)
                    ' The condition 1=2 opens an empty recordset that carries only the table
                    ' layout, used just for AddNew and Update.
                    blnInsertRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsInsert, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2", conInsert, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                    blnHostListConnOpen = Hyper_V_Suite_Common.mGlob.OpenConnection(conHostList, strDBName)
                    ' The host list is read forward-only and read-only through a second
                    ' connection, so rows are written on conInsert while conHostList reads.
                    blnHostListRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(rsHostList, strHostListQuery, conHostList, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                Else
                    blnInsertConnOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conInsert, strDBName)
                    blnInsertRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conInsert, rsInsert, "select * from " & Hyper_V_Suite_Common.mGlob.GetSQLTablesPrefixName("Snapshots", TimeStamp) & "tblSnapshotsInfo where 1=2")

                    blnHostListConnOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(conHostList, strDBName)
                    blnHostListRsOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(conHostList, rsHostList, strHostListQuery)
                End If

                ' Each recordset is closed only when it opened, and it is closed before its own
                ' connection. The host loop runs only when all four opens succeed.
                If blnInsertConnOpen Then
                    If blnInsertRsOpen Then
                        If blnHostListConnOpen Then
                            If blnHostListRsOpen Then
                                ' The cancel flag is checked only here, between hosts, so a host
                                ' already in progress finishes all of its VMs before a cancel
                                ' takes effect.
                                Do While Not mblnReportCollectionCanceled And Not rsHostList.EOF
                                    Try
                                        'Event to get the input focus
                                        If ApplicationState.GetInputState() Then
                                            ' Pending window messages, such as a click on the
                                            ' cancel button, are handled only here, and only when
                                            ' GetInputState reports waiting input;
                                            ' OnReportCanceled sets the flag this loop tests.
                                            System.Windows.Forms.Application.DoEvents()
                                        End If
                                        ' Cleared on every pass so nothing from the previous host
                                        ' carries over when this host fails before a new scope is
                                        ' built.
                                        objMGMTScope = Nothing
                                        objMGMTPath = Nothing
                                        dictLoggedOnUsers = Nothing
                                        'collects the host name, domain name from the Temp sheet
                                        strHostname = rsHostList("Host Name").Value
                                        strDomainName = rsHostList("Domain Name").Value

                                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Hyper_V_Suite_Common.mGlob.Quotes(mstrDomainName), vbNewLine, strHostname))
                                        Dim lngPingStatus As Long = 0
                                        If HyperVFunctions.IsHostPinging(strHostname, lngPingStatus) Then
                                            ' A reachable host that is not a Hyper-V host is
                                            ' skipped with no data row and no error record.
                                            If HyperVFunctions.IsHostingComputerSystem(strHostname, mstrUserName, mstrPassword, strDomainName) = True Then
                                                strHostVer = HyperVFunctions.GetWindowsVersion(strHostname, mstrUserName, mstrPassword)
                                                If strHostVer.StartsWith("6.0") Or strHostVer.StartsWith("6.1") Then
                                                    objMGMTScope = New System.Management.ManagementScope("\\" + strHostname + "\root\virtualization")
                                                    blnWMIV2Scope = False
                                                Else
                                                    objMGMTScope = New System.Management.ManagementScope("\\" + strHostname + "\root\virtualization\v2")
                                                    blnWMIV2Scope = True
                                                End If

                                                'Check for the user credentials are available with the Hyper-V Suite
                                                If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not strHostname.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
                                                    objMGMTScope.Options.Username = mstrUserName
                                                    objMGMTScope.Options.Password = mstrPassword
                                                End If

                                                'Try to connect to the host
                                                objMGMTScope.Connect()
                                                'Check the connection is connected or not
                                                If objMGMTScope.IsConnected = True Then
                                                    Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
                                                    ' The result replaces the dictionary created above.
                                                    ' Keys are VM names and values go to the State
                                                    ' column, and a Nothing or empty result writes no
                                                    ' rows for the host.
                                                    dictVMStates = HyperVFunctions.GetVMState(strHostname, mstrUserName, mstrPassword, strHostVer, "", Nothing)

                                                    If (Not dictVMStates Is Nothing) Then
                                                        If dictVMStates.Count > 0 Then
                                                            For Each keyValuePair As KeyValuePair(Of String, String) In dictVMStates
                                                                strCurrentVMName = keyValuePair.Key
                                                                ' An entry whose key equals the host name gets no
                                                                ' rows. String.Equals with two arguments is an
                                                                ' ordinal comparison, so a difference in case does
                                                                ' not match.
                                                                If Not String.Equals(strCurrentVMName, strHostname) Then
                                                                    ' Reset before every VM so a failed lookup cannot
                                                                    ' leave the previous VM's snapshot array or path in
                                                                    ' place.
                                                                    objAllSnapshotsObject = Nothing
                                                                    strVMSnapShotRoot = ""
                                                                    ' A failure for one VM is only logged, and that VM
                                                                    ' falls through to the blank-row branch. The
                                                                    ' remaining VMs on the host are still processed.
                                                                    Try
                                                                        HyperVCommonUtilities.VMSummaryInformation.GetSnapshotsInformation(strCurrentVMName, objMGMTScope, objAllSnapshotsObject)
                                                                    Catch ex As Exception
                                                                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message + " Collecting data for " + strCurrentVMName, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
                                                                    End Try


                                                                    ' Nothing here, whether from no snapshot data or
                                                                    ' from the failed call above, still gives the VM one
                                                                    ' row with empty snapshot fields. A non-Nothing
                                                                    ' array with zero elements writes no row for the VM.
                                                                    If Not IsNothing(objAllSnapshotsObject) Then

                                                                        For Each objCurrSnapshotObject In objAllSnapshotsObject


                                                                            'Opening new record 
                                                                            rsInsert.AddNew()

                                                                            rsInsert("Domain Name") = strDomainName

                                                                            'Fill the Hostname field value by hostname value collected from temp sheet
                                                                            rsInsert("Host Name") = strHostname
                                                                            'Fill the VM Name field value by Virtual machine name value collected from HostName\Virtual machine list sheet
                                                                            rsInsert("VM Name") = strCurrentVMName
                                                                            rsInsert("State") = keyValuePair.Value
                                                                            rsInsert("Snapshot Name") = objCurrSnapshotObject.Item("ElementName")
                                                                            ' A blank CreationTime, or one that converts to 1
                                                                            ' Jan 1601, is stored as an empty string. Or
                                                                            ' evaluates both sides, so WMIDateToString also runs
                                                                            ' on a blank value, and any exception it throws goes
                                                                            ' to the per-host Catch, which skips the rest of
                                                                            ' that host.
                                                                            If String.IsNullOrWhiteSpace(objCurrSnapshotObject.Item("CreationTime")) Or (HyperVFunctions.WMIDateToString(objCurrSnapshotObject.Item("CreationTime")) = CDate("#1/1/1601#")) Then
                                                                                rsInsert("Creation Time") = ""
                                                                            Else
                                                                                rsInsert("Creation Time") = HyperVFunctions.WMIDateToString(objCurrSnapshotObject.Item("CreationTime"))
                                                                            End If

                                                                            ' The path written is the VM's snapshot root, so
                                                                            ' every snapshot of the same VM gets the same path.
                                                                            If blnWMIV2Scope Then
                                                                                HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRootForV2(strCurrentVMName, objMGMTScope, strVMSnapShotRoot)
                                                                            Else
                                                                                HyperVCommonUtilities.VMSummaryInformation.GetVMSnapshotRoot(strCurrentVMName, objMGMTScope, strVMSnapShotRoot)
                                                                            End If
                                                                            rsInsert("Snapshot Path") = strVMSnapShotRoot
                                                                            ' Taken per row, so rows written in one run carry
                                                                            ' slightly different times.
                                                                            rsInsert("Status Recorded as on") = Date.Now
                                                                            rsInsert.Update()
                                                                        Next
                                                                    Else
                                                                        'Opening new record 
                                                                        rsInsert.AddNew()

                                                                        rsInsert("Domain Name") = strDomainName

                                                                        'Fill the Hostname field value by hostname value collected from temp sheet
                                                                        rsInsert("Host Name") = strHostname
                                                                        'Fill the VM Name field value by Virtual machine name value collected from HostName\Virtual machine list sheet
                                                                        rsInsert("VM Name") = strCurrentVMName
                                                                        rsInsert("State") = keyValuePair.Value
                                                                        rsInsert("Snapshot Name") = ""
                                                                        rsInsert("Creation Time") = ""
                                                                        rsInsert("Snapshot Path") = ""
                                                                        rsInsert("Status Recorded as on") = Date.Now
                                                                        rsInsert.Update()
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' A host that does not answer the ping is recorded as
                                            ' an error with the ping result as its code, and
                                            ' collection moves on to the next host.
                                            Call HyperVFunctions.SetErrorInfo(strDBName, strHostname, mstrTabName, mstrTabName, CInt(lngPingStatus), "Unable to Bind to computer", "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                        End If
                                    Catch ex As Exception
                                        ' Err is filled from the caught exception, so the number
                                        ' and description recorded belong to this host's failure.
                                        Call HyperVFunctions.SetErrorInfo(strDBName, strHostname, mstrTabName, mstrTabName, Err.Number, Err.Description, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport", "Snapshots", TimeStamp)
                                    End Try
                                    ' The progress update and MoveNext come after the Catch, so a
                                    ' host that fails still advances the recordset; if they were
                                    ' moved inside the Try, a failing host would be read again
                                    ' forever.
                                    iCount += 1
                                    objProcessingDlg.SetProgress(iCount, lngCount)
                                    rsHostList.MoveNext()
                                Loop

                                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                    Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsHostList, True)
                                Else
                                    Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsHostList)
                                End If
                            End If

                            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                Call Hyper_V_Suite_Common.mGlob.CloseConnection(conHostList)
                            Else
                                Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conHostList)
                            End If
                        End If

                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                            Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsInsert, True)
                        Else
                            Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsInsert)
                        End If
                    End If

                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        Call Hyper_V_Suite_Common.mGlob.CloseConnection(conInsert)
                    Else
                        Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conInsert)
                    End If
                End If

                'The second pair is closed above only when the first pair opened, so close it here otherwise
                If Not (blnInsertConnOpen And blnInsertRsOpen) Then
                    If blnHostListRsOpen Then
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                            Call Hyper_V_Suite_Common.mGlob.CloseRecordset(rsHostList, True)
                        Else
                            Call Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rsHostList)
                        End If
                    End If
                    If blnHostListConnOpen Then
                        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                            Call Hyper_V_Suite_Common.mGlob.CloseConnection(conHostList)
                        Else
                            Call Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(conHostList)
                        End If
                    End If
                End If

            Catch ex As Exception
                Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, ex.Message, "DataCollection-VMSnapshotsInfo", "GetSnapshotsReport")
            End Try
        End Sub

    End Class


End Namespace
