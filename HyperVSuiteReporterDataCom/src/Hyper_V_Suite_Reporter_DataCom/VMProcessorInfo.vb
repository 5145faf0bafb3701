' Collects processor data for Hyper-V virtual machines over WMI and writes it as rows into three
' report tables in the report database: processor summary, NUMA topology and processor
' configuration. A caller sets the credential, host, domain and VM properties. CollectData then
' copies the report parameters into fields and shows a modal progress dialog that holds a
' reference to this object. PrepareReport picks one of nine private collectors from the tab name
' and from whether the resource is a domain, a host or a VM, then closes the dialog and saves a
' collection status of D or C. Domain collectors walk a host list read from the database, host
' collectors enumerate the VMs of mstrHostName, and VM collectors write at most one row for
' mstrVMName. The collectors share the progress dialog, the credentials and the cancel flag set by
' the dialog's cancel event, which they test before each host or VM.
Imports System.Management
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common
Imports HyperVCommonUtilities
Imports HyperVMonitoring

Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' ProgIdAttribute gives the class this COM programmatic identifier, so COM clients create it by
''' this string; the string is part of the class's external contract and clients that use it depend
''' on it staying the same.
''' </summary>
<ProgId("ComputerStatusInfo_NET.VMProcessorInfo")>
Public Class VMProcessorInfo
    Inherits DataCollectionBase

    ' Private variable
    Private Const mstrModuleName As String = "DataCollection-VMProcessorInfo"
    ''' <summary>
    ''' Declared WithEvents, so objProcessingDlg_onReportCollectionCanceled follows whatever dialog
    ''' is assigned here. CollectData assigns a new one for each run. PrepareReport and every
    ''' collector call into it, so calling PrepareReport before CollectData meets Nothing here and
    ''' ends in PrepareReport's error handler.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProgressDialog
    ''' <summary>
    ''' Profile used to filter the host list when the scan option is 2. CollectData overwrites it on
    ''' each call, with an empty string when the optional argument is left out.
    ''' </summary>
    Private mstrScanProfileName As String
    Dim objConnectionMGRObject As Object
    Private iScanOption As Integer
    ''' <summary>
    ''' Backing store for EnumMode; read only in the scan-option-0 branch of the three domain
    ''' collectors.
    ''' </summary>
    Private mvarEnumMode As Integer
    ''' <summary>
    ''' Starts as an empty list, so an instance whose ScheduleVMCollection is never set takes the
    ''' host-wide path in PrepareReport. The setter can also store Nothing, which PrepareReport
    ''' handles the same way as an empty list.
    ''' </summary>
    Private mlstScheduleVMCollection As New List(Of String)

    ''' <summary>
    ''' When the scan option is 0, decides which host list table the domain collectors read.
    ''' ADGM_DIRECTORY makes them call GetComputersInDomain first and then read tblServers; any
    ''' other value reads tblADServers as it stands.
    ''' </summary>
    Public Property EnumMode() As Integer
        Get
            EnumMode = mvarEnumMode
        End Get
        Set(ByVal vNewValue As Integer)
            mvarEnumMode = vNewValue
        End Set
    End Property
    ''' <summary>
    ''' Names of the VMs to collect when the resource is a host. The list reference itself is
    ''' stored, so items the caller adds to that same list before PrepareReport runs are still seen.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection As List(Of String)
        Set(value As List(Of String))
            mlstScheduleVMCollection = value
        End Set
    End Property

    Public WriteOnly Property ConnectionMGRObject As Object
        Set(value As Object)
            objConnectionMGRObject = value
        End Set
    End Property
    ''' <summary>
    ''' To set the Application Path
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
            ' Also written to ApplicationState.gstrAppPath, which is reached through the type name
            ' rather than this instance, so the last AppPath set by any collector is the value
            ' held there.
            ApplicationState.gstrAppPath = Value
        End Set
    End Property
    ''' <summary>
    ''' To set the Error log path
    ''' </summary>
    Public WriteOnly Property ErrorLogFileName() As String
        Set(ByVal Value As String)
            mstrErrorLogFile = Value
        End Set
    End Property
    ''' <summary>
    ''' To set hostname
    ''' </summary>
    Public WriteOnly Property HostName() As String
        Set(ByVal Value As String)
            ' Host that the host-level and VM-level collectors ping and connect to. It is also the
            ' key under which PrepareReport saves the status when the resource is a host.
            mstrHostName = Value
        End Set
    End Property
    ''' <summary>
    ''' To set ConnectAsPassword
    ''' </summary>
    Public WriteOnly Property ConnectAsPassword() As String
        Set(ByVal Value As String)
            ' Passed unchanged to the HyperVFunctions helpers that take credentials. It is set on
            ' a WMI scope only when the user name is also non-empty and the target is not the
            ' local machine.
            mstrPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' To set DomainName
    ''' </summary>
    Public WriteOnly Property DomainName() As String
        Set(ByVal Value As String)
            ' Used in the domain filter and progress text of the domain collectors and as the
            ' target of domain-level error records. In host-level and VM-level rows it is also the
            ' value written to the Domain Name column.
            mstrDomainName = Value
        End Set
    End Property
    ''' <summary>
    ''' To set VM Name
    ''' </summary>
    Public WriteOnly Property VMName() As String
        Set(ByVal Value As String)
            ' VM that the three ForVM collectors report on. PrepareReport overwrites it with each
            ' scheduled VM name in turn, so after a scheduled host run it holds the last name of
            ' that list.
            mstrVMName = Value
        End Set
    End Property

    ''' <summary>
    ''' To set User Name
    ''' </summary>
    Public WriteOnly Property ConnectAsUser() As String
        Set(ByVal Value As String)
            ' Paired with ConnectAsPassword: the credentials are applied to the WMI scope only
            ' when both are non-empty.
            mstrUserName = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a path under AppPath. strFileName is declared ByRef but is only read.
    ''' </summary>
    Public Function CurrentPath(ByRef strFileName As String) As String
        ' A separator is added only when mstrAppPath lacks a trailing backslash. For example,
        ' 'C:\Suite' with 'a.log' gives 'C:\Suite\a.log', and 'C:\Suite\' gives the same. An empty
        ' AppPath gives '\a.log', because Right of an empty string is not a backslash.
        CurrentPath = mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
    End Function

    ''' <summary>
    ''' Entry point of a collection run: it copies the arguments into the fields the collectors
    ''' read, then blocks in a modal progress dialog. The iScanOption parameter hides the field of
    ''' the same name inside this method; its value is carried on by miScanOption.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, _
                           ByVal strResourceName As String, _
                           ByVal strTabName As String, _
                           ByVal strDatabaseName As String, _
                           ByVal iScanOption As Short, _
                           ByVal blnRefreshData As Boolean, _
                           ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")

        ' Any failure below, including one raised while the dialog is shown, is written to the log
        ' under 'CollectData'. The method then returns normally, so the caller gets no exception.
        On Error GoTo ErrCollectData
        mstrReportID = strReportID 'Report ID

        ' A zero handle means no client window was given; it switches the dialog into schedule
        ' mode below.
        mClientWndHandle = lngWndHandle 'Client window handle

        ' Scan option read by the domain collectors: 0 for the entire domain, 1 for the hosts in
        ' the domain summary host list, 2 for a named profile.
        miScanOption = iScanOption 'Scan option( entire domain or profile)

        mstrReportDBName = strDatabaseName 'Database name

        mstrResourceName = strResourceName 'Resource name

        mstrTabName = strTabName 'Tab name

        mstrScanProfileName = strScanProfileName 'Profile Name

        ' A new dialog is created for each run. Because the field is WithEvents, this assignment
        ' moves the cancel handler onto the new instance.
        objProcessingDlg = New ProgressDialog

        Dim processingDlgInstance As New ProgressDialog2

        objProcessingDlg.ProgressDialog = processingDlgInstance

        objProcessingDlg.DataCollectorObject = Me

        ' Schedule mode is on exactly when no client window was given: a handle of 0 gives True,
        ' and any other value gives False.
        objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

        objProcessingDlg.ShowCancelButton(True)

        ' The Cancel button is shown but starts disabled. PrepareReport disables it again, and
        ' nothing in this class enables it.
        objProcessingDlg.CancelButtonEnabled = False

        ' ShowDialog is modal, so CollectData returns only after the dialog has closed.
        ' PrepareReport closes it with CloseDialog once collection is done.
        objProcessingDlg.ShowDialog()

        Exit Sub

ErrCollectData:

        ' Err still describes the failing statement at this point, so its number and description
        ' are what gets logged.
        mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "CollectData")

    End Sub

    ''' <summary>
    ''' Report collection method for report retrieval and data collection
    ''' </summary>
    Public Sub PrepareReport()

        ' Errors jump to ErrHandler, which logs them and resumes at ExitPrepareReport. The steps
        ' after the failing line, which can include CloseDialog and the status save, are skipped,
        ' while the cursor change at ExitPrepareReport still runs.
        On Error GoTo ErrHandler

        Dim strCurrentDateTime As String = String.Empty

        ' Collection starts with the Cancel button off, matching the state CollectData set.
        objProcessingDlg.EnableCancelButton(False)

        objProcessingDlg.SetReportDescription("Preparing to collect report...")

        'Change the cursor to default
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Dispatch is on the trimmed tab name. A name that matches none of the three cases
        ' collects nothing but still reaches CloseDialog and the status save below.
        Select Case Me.mstrTabName.Trim

            Case "Summary"

                ' The resource flags are tested in the order domain, host, VM, and only the first
                ' that is True is used. If none is set, no collector runs and the status is still
                ' saved.
                If mVariables.IS_RESOURCE_DOMAIN Then

                    ' The domain collector receives the scan option and database name as
                    ' arguments, while the host and VM collectors read mstrHostName and mstrVMName
                    ' from fields.
                    GetProcessorReport(Me.miScanOption, Me.mstrReportDBName)

                ElseIf mVariables.IS_RESOURCE_HOST Then
                    ' A non-empty schedule list makes a host resource report VM by VM; for example
                    ' {'A','B'} gives two GetProcessorReportForVM calls. Nothing or an empty list
                    ' reports the host's VMs in one call.
                    If Not IsNothing(mlstScheduleVMCollection) Then
                        If (mlstScheduleVMCollection.Count >= 1) Then
                            For Each strScheduleVMName As String In mlstScheduleVMCollection
                                ' GetProcessorReportForVM takes no VM argument and reads
                                ' mstrVMName, so the field has to be set before each call. Each
                                ' such call pings the host, connects to it and reads its VM states
                                ' again.
                                Me.mstrVMName = strScheduleVMName
                                GetProcessorReportForVM(Me.mstrReportDBName)
                            Next
                        Else
                            GetProcessorReportForHost(Me.mstrReportDBName)
                        End If
                    Else
                        GetProcessorReportForHost(Me.mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM Then

                    ' A VM resource reports only mstrVMName, on the host named by mstrHostName.
                    GetProcessorReportForVM(Me.mstrReportDBName)

                End If

            ' The NUMA Topology and Configuration cases repeat the same resource dispatch with
            ' their own collectors and result tables.
            Case "NUMA Topology"

                If mVariables.IS_RESOURCE_DOMAIN Then

                    ' Same scan-option handling as the summary collector, so the host list table
                    ' is chosen the same way.
                    GetNUMATopology(Me.miScanOption, Me.mstrReportDBName)

                ElseIf mVariables.IS_RESOURCE_HOST Then
                    If Not IsNothing(mlstScheduleVMCollection) Then
                        If (mlstScheduleVMCollection.Count >= 1) Then
                            For Each strScheduleVMName As String In mlstScheduleVMCollection
                                Me.mstrVMName = strScheduleVMName
                                ' Each scheduled VM gets its own host connection and its own
                                ' tblNUMATopology row.
                                GetNUMATopologyForVM(Me.mstrReportDBName)
                            Next
                        Else
                            GetNUMATopologyForHost(Me.mstrReportDBName)
                        End If
                    Else
                        GetNUMATopologyForHost(Me.mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM Then

                    GetNUMATopologyForVM(Me.mstrReportDBName)

                End If

            Case "Configuration"

                If mVariables.IS_RESOURCE_DOMAIN Then

                    ' Configuration rows go to tblConfiguration, separate from the rows the other
                    ' two tabs write.
                    GetConfiguration(Me.miScanOption, Me.mstrReportDBName)

                ElseIf mVariables.IS_RESOURCE_HOST Then
                    If Not IsNothing(mlstScheduleVMCollection) Then
                        If (mlstScheduleVMCollection.Count >= 1) Then
                            For Each strScheduleVMName As String In mlstScheduleVMCollection
                                Me.mstrVMName = strScheduleVMName
                                GetProcessorConfigurationForVM(Me.mstrReportDBName)
                            Next
                        Else
                            GetProcessorConfigurationForHost(Me.mstrReportDBName)
                        End If
                    Else
                        GetProcessorConfigurationForHost(Me.mstrReportDBName)
                    End If
                ElseIf mVariables.IS_RESOURCE_VM Then

                    GetProcessorConfigurationForVM(Me.mstrReportDBName)

                End If
        End Select

        'Close Dialog
        objProcessingDlg.CloseDialog()

        'If all threads are exited then collection is stopped 
        If mblnReportCollectionCanceled = False Then
            ' Completion is marked only if no cancel arrived. A cancel leaves
            ' mblnReportCollectionComplete as it was.
            mblnReportCollectionComplete = True
        End If

        Dim strReportCollectionStatus As String

        ' 'D' is kept when mblnReportCollectionComplete is True and replaced by 'C' otherwise. A
        ' run canceled through the dialog therefore records 'C' as long as that flag was still
        ' False.
        strReportCollectionStatus = "D"

        If mblnReportCollectionComplete = False Then
            strReportCollectionStatus = "C"
        End If

        'Save report collection status and time of collection
        strCurrentDateTime = Format(DateTime.Now(), "dd MMM, yyyy, hh:mm:ss tt")

        ' The status is keyed by the resource's own name: the domain, the host or the VM. A host
        ' run over scheduled VMs is still keyed by mstrHostName. The time text above has day,
        ' abbreviated month, year and a 12-hour clock with AM/PM.
        If mVariables.IS_RESOURCE_DOMAIN Then

            HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "Processor", TimeStamp, strCurrentDateTime)

        ElseIf mVariables.IS_RESOURCE_HOST Then

            HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "Processor", TimeStamp, strCurrentDateTime)

        ElseIf mVariables.IS_RESOURCE_VM Then

            HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strReportCollectionStatus, "Processor", TimeStamp, strCurrentDateTime)

        End If

' Reached both after a normal run and from ErrHandler through Resume, so the wait cursor is set
' after successful and failed runs alike.
ExitPrepareReport:

        'Change the cursor to wait cursor
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Exit Sub

ErrHandler:

        ' Logged under 'PrepareReport'. Exceptions inside the collectors are caught there and
        ' recorded with SetErrorInfo instead, so this handler mainly sees failures of
        ' PrepareReport's own steps.
        mGlob.WriteToLog(Err.Number, Err.Description, mstrModuleName, "PrepareReport")

        Resume ExitPrepareReport

    End Sub

#Region "Report Collection Events"
    ''' <summary>
    ''' Report Collection Canceled
    ''' </summary>
    Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled

        'Set the flag that says report collection canceled
        mblnReportCollectionCanceled = True

    End Sub

#End Region
    ''' <summary>
    ''' Domain-wide summary collector. It reads the host list for the scan option and, for each
    ''' reachable Hyper-V host, enumerates its VMs and adds one tblProcessorInfo row per VM.
    ''' Processor columns are filled only for VMs in the 'Running' state. Progress is counted per
    ''' host, and the cancel flag is tested before each host, so a cancel takes effect once the
    ''' current host is done.
    ''' </summary>
    Private Sub GetProcessorReport(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        Dim strDomainName As String
        Dim strHostName As String
        Dim strVMName As String = String.Empty
        Dim conView As ApplicationState.ConnectionStatus
        Dim iCurrentRow As Integer
        Dim iRecordCount As Integer
        Dim varConnectionFM As Object = Nothing
        Dim strSQL As String
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False
        Dim rsDetails As Object = Nothing
        Dim rsDetailsHostList As Object = Nothing
        Dim strHostListTable As String = ""
        Dim strSourceDatabase As String
        Dim lngLastError As Long

        Dim strWindowsVersion As String
        Dim objScope As System.Management.ManagementScope
        Dim objPath As ManagementPath
        Dim strProcessorStatus As String

        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim strHostListCondition As String
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)
        ' Any exception outside the per-host Try ends the method through the Catch at the end,
        ' which records it against the domain. PrepareReport still saves the collection status
        ' afterwards.
        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            ' Base filter on the domain; scan option 2 extends it with the profile. Values pass
            ' through mGlob.Quotes before being placed in the SQL text.
            strHostListCondition = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)

            ' Scan options 0, 1 and 2 each choose a host list table. For another value,
            ' strHostListTable keeps its empty starting value.
            Select Case iScanOption

                Case 0 ' Entire Domain

                    ' In directory mode GetComputersInDomain is called first, before the list is
                    ' read from tblServers. In enumeration mode tblADServers is read as it stands.
                    If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then 'Active Directory Mode

                        'Retrieve the computers in the domain
                        HyperVFunctions.GetComputersInDomain(Me.mstrDomainName, strDatabaseName, "Processor", TimeStamp)

                        strSourceDatabase = strDatabaseName

                        ' Every table name in this class is built from
                        ' GetSQLTablesPrefixName('Processor', TimeStamp) plus a base name, so the
                        ' host list and the result tables are resolved under the same prefix.
                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"

                    Else 'Host Enumeration

                        strSourceDatabase = strDatabaseName

                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"

                    End If

                Case 1 'Domain Summary Report Hosts

                    strSourceDatabase = strDatabaseName

                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"

                Case 2 ' Profile

                    strSourceDatabase = strDatabaseName

                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"

                    ' For a profile scan the WHERE clause becomes [Domain Name] = <quoted domain>
                    ' AND [Profile Name] = <quoted profile>.
                    strHostListCondition = strHostListCondition & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)

            End Select

            ' The same condition goes to GetRecordCount below, so the progress maximum is the
            ' count of rows this query returns.
            strSQL = "SELECT * from " & strHostListTable & " WHERE " & strHostListCondition

            'Get number of records to process and set as one of progress bar value
            iRecordCount = HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "Processor", strHostListCondition)

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)

            ' Two connections to the same database are opened: one holds the recordset that
            ' receives new rows, the other reads the host list. The MDB backend uses calls with
            ' explicit ADO cursor and lock settings; other backends use the Ex variants, which
            ' take none.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                ' WHERE 1=2 is never true, so the recordset opens with tblProcessorInfo's columns
                ' and no rows and serves only as the target of AddNew and Update. Optimistic
                ' locking is what lets it accept those writes.
                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

                ' The host list is opened only when the write side is ready. Otherwise both
                ' host-list flags stay False, and the checks below go straight to closing whatever
                ' did open.
                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenConnection(varConnectionHostList, strDatabaseName)

                    ' Read-only and forward-only: the loop below reads it once, from the first row
                    ' to EOF, with MoveNext.
                    blnRecordSetHostListOpened = mGlob.OpenRecordSet(rsDetailsHostList, strSQL, varConnectionHostList, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If

            Else

                ' For non-MDB backends the same two-connection layout is built with the Ex
                ' helpers.
                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")

                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenDBConnectionEx(varConnectionHostList, strDatabaseName)

                    blnRecordSetHostListOpened = mGlob.OpenRecordsetEx(varConnectionHostList, rsDetailsHostList, strSQL)
                End If

            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                ' The nested flags pair each close below with one successful open. Resources are
                ' closed innermost first: host-list recordset, host-list connection, result
                ' recordset, result connection.
                If blnRecordSetOpened = True Then

                    If blnConnectionHostListOpened = True Then

                        If blnRecordSetHostListOpened = True Then

                            'Process each record
                            Do While Not mblnReportCollectionCanceled And Not rsDetailsHostList.EOF

                                ' Per-host Try: a failure for one host is recorded against that
                                ' host, and the loop still advances the progress count and moves
                                ' to the next row.
                                Try

                                    ' Pending input is pumped with DoEvents so the progress dialog
                                    ' can repaint and react while this loop runs. This is how a
                                    ' cancel click can set mblnReportCollectionCanceled before the
                                    ' next loop test.
                                    If ApplicationState.GetInputState() <> 0 Then

                                        'Display processing information on progress dialog
                                        System.Windows.Forms.Application.DoEvents()

                                    End If

                                    ' Reset for each host so nothing from the previous host's
                                    ' connection carries over.
                                    objScope = Nothing
                                    objPath = Nothing

                                    ' Host list rows must provide Host Name and Domain Name
                                    ' columns. The row's domain, not mstrDomainName, is written
                                    ' into the result rows and passed to IsHostingComputerSystem.
                                    strHostName = rsDetailsHostList("Host Name").Value

                                    strDomainName = rsDetailsHostList("Domain Name").Value

                                    'Set progress information in the Progress Dialog
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrDomainName), vbNewLine, strHostName))

                                    'Check whether the host is reachable
                                    lngLastError = 0

                                    ' lngLastError is filled by the ping check. For an unreachable
                                    ' host it becomes the error number of the 'Unable to Bind to
                                    ' computer' record below.
                                    If (HyperVFunctions.IsHostPinging(strHostName, lngLastError) = True) Then

                                        ' A host that answers but fails this check, or whose scope
                                        ' reports not connected after Connect, adds neither rows
                                        ' nor an error record, though it still counts toward
                                        ' progress.
                                        If (HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True) Then

                                            strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)

                                            ' A version beginning with 6.0 or 6.1 is queried in
                                            ' root\virtualization, and any other version in
                                            ' root\virtualization\v2. For example, '6.1.7601'
                                            ' takes the first namespace, while '6.3.9600' and
                                            ' '10.0.17763' take the second.
                                            If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then

                                                objScope = New System.Management.ManagementScope(("\\" + (strHostName + "\root\virtualization")))

                                            Else

                                                objScope = New System.Management.ManagementScope(("\\" + (strHostName + "\root\virtualization\v2")))

                                            End If

                                            ' WMI rejects explicit credentials on a connection to
                                            ' the local computer, so they are set only for remote
                                            ' hosts, and only when both user name and password are
                                            ' non-empty. Otherwise the scope connects as the
                                            ' current process identity. The host comparison
                                            ' ignores case.
                                            If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False)) Then

                                                objScope.Options.Username = mstrUserName

                                                objScope.Options.Password = mstrPassword

                                            End If

                                            'Connects VirtualizationScope
                                            objScope.Connect()

                                            'Check what we have connected
                                            If (objScope.IsConnected = True) Then

                                                ' GetVMState returns a map from VM name to state
                                                ' text. The state 'Running' is what selects the full
                                                ' processor detail below.
                                                dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                                                If dictVMStates IsNot Nothing Then

                                                    If dictVMStates.Count > 0 Then

                                                        For Each pair As KeyValuePair(Of String, String) In dictVMStates

                                                            strVMName = pair.Key

                                                            ' An entry keyed by the host's own name is skipped,
                                                            ' so the host gets no VM row. String.Equals compares
                                                            ' ordinally and case-sensitively, so 'HV01' and
                                                            ' 'hv01' do not match.
                                                            If Not String.Equals(strVMName, strHostName) Then

                                                                ' AddNew opens a pending row that the Update at the
                                                                ' end of this block commits.
                                                                rsDetails.AddNew()

                                                                rsDetails("Domain Name") = strDomainName

                                                                strVMNames = Nothing
                                                                ' GetSummaryInformation takes an array of names, so
                                                                ' the single VM name is wrapped in a one-element
                                                                ' array. GetProcessorInformation takes its first
                                                                ' element.
                                                                strVMNames = {strVMName}

                                                                ' The GetSummaryInformation outputs, the limit,
                                                                ' reserve, weight and socket outputs, the NUMA count
                                                                ' and the status are reset here. A call that leaves
                                                                ' one of them untouched therefore cannot carry the
                                                                ' previous VM's value into this row.
                                                                strUpTime = ""
                                                                strHeartbeat = ""
                                                                strMemoryUsage = ""
                                                                strMemoryAvailable = ""
                                                                strGuestOperatingSystem = ""
                                                                intAvailableMemoryBuffer = 0
                                                                iNumberOfProcessors = 0
                                                                iProcessorLoad = 0
                                                                strCreationTime = ""
                                                                strNotes = ""
                                                                iNuofofNUMAnodes = 0
                                                                iVMLimit = 0
                                                                iVMReserve = 0
                                                                iVMRelativeWeight = 0
                                                                iNumOfSocket = 0
                                                                strProcessorStatus = ""

                                                                ' Processor status is queried for every VM in the
                                                                ' map but written below only for running ones.
                                                                HyperVFunctions.GetVMProcessorStatus(strHostName, strVMName, mstrUserName, mstrPassword, strProcessorStatus)
                                                                ' Only running VMs get GetSummaryInformation and
                                                                ' GetProcessorInformation. For other states those
                                                                ' outputs keep their reset values and are not
                                                                ' written.
                                                                If pair.Value = "Running" Then
                                                                    VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)
                                                                    VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)
                                                                End If

                                                                ' The NUMA node count and the GetVMProcessorInfo
                                                                ' values are read whatever the state, though they
                                                                ' reach the row only for running VMs.
                                                                iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostName, strVMName, mstrUserName, mstrPassword)

                                                                HyperVFunctions.GetVMProcessorInfo(strHostName, strVMName, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)

                                                                rsDetails("Host Name") = strHostName

                                                                rsDetails("VM Name") = strVMName

                                                                rsDetails("State") = pair.Value

                                                                ' Rows for VMs in any other state carry only Domain
                                                                ' Name, Host Name, VM Name, State and the time; the
                                                                ' detail columns are left unassigned.
                                                                If (pair.Value = "Running") Then

                                                                    rsDetails("Number of Processors") = iNumberOfProcessors.ToString

                                                                    rsDetails("Role") = strRole

                                                                    rsDetails("Characteristics") = strCharacteristics

                                                                    rsDetails("Status") = strProcessorStatus

                                                                    rsDetails("CurrentClockSpeed") = strCurrentclockSpeed

                                                                    rsDetails("ExternalBusClockSpeed") = strExternalBusClockSpeed

                                                                    rsDetails("LoadPercentage") = strLoadPercentage

                                                                    ' Limit, reserve and weight are stored as decimal
                                                                    ' text; for example, a limit of 100 is stored as
                                                                    ' '100'.
                                                                    rsDetails("Virtual machine limit (Percentage)") = iVMLimit.ToString
                                                                    rsDetails("Virtual machine reserve (Percentage)") = iVMReserve.ToString
                                                                    rsDetails("Relative weight") = iVMRelativeWeight.ToString
                                                                    rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                                                                    rsDetails("Number of Sockets") = iNumOfSocket.ToString

                                                                End If

                                                                ' Each row gets its own DateTime.Now, so rows from
                                                                ' one run can differ by the time the WMI queries
                                                                ' took.
                                                                rsDetails("Status Recorded as on") = DateTime.Now()

                                                                ' Update commits the pending row. An exception
                                                                ' before this point leaves the remaining entries of
                                                                ' this host unprocessed, because the per-host Catch
                                                                ' takes over.
                                                                rsDetails.Update()
                                                            End If
                                                        Next

                                                    End If
                                                End If

                                            End If

                                        End If

                                    Else

                                        ' Only unreachable hosts get this record. It is filed
                                        ' under the host name, with the ping error as its number.
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)

                                    End If

                                Catch Excep As Exception

                                    ' Exceptions for this host, such as a failed scope Connect,
                                    ' are recorded under the host name. Err's number and
                                    ' description come from the caught exception.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)

                                End Try

                                ' Update the Progress bar
                                iCurrentRow = iCurrentRow + 1

                                'Set the progress bar value in the Progress Dialog
                                objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)

                                ' move to the next record
                                rsDetailsHostList.MoveNext()

                            Loop

                            'Close recordset and connection symbols
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                                ' The host-list recordset is closed only when it opened, which the
                                ' enclosing flag guarantees.
                                mGlob.CloseRecordset(rsDetailsHostList, True)

                            Else

                                mGlob.CloseRecordsetEx(rsDetailsHostList)

                            End If

                        End If

                        ' The host-list connection is closed whenever it opened, even if its
                        ' recordset did not.
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                            mGlob.CloseConnection(varConnectionHostList)

                        Else

                            mGlob.CloseDBConnectionEx(varConnectionHostList)

                        End If

                    End If

                    ' rsDetails is closed before its connection, and only if it opened.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                ' The result connection is closed last, even when its recordset failed to open.
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch excpErrorReport As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    ''' Function to collect Report for Specified Host
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetProcessorReportForHost(ByVal strDatabaseName As String)

        ' GetProcessorReportForHost writes one tblProcessorInfo row per VM of mstrHostName, with
        ' the same columns and Running rule as GetProcessorReport. The VM list is read before the
        ' database is opened, so a host with no VMs returns without touching the database or the
        ' progress dialog.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim strWindowsVersion As String
        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim strProcessorStatus As String
        Dim conView As ApplicationState.ConnectionStatus
        Dim strHostNameProcessor As String

        Dim strVMNameProcessor As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

        Try

            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objPath = Nothing

            ' Host and domain come from fields, so HostName and DomainName must be set before the
            ' run.
            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            ' An unreachable host is recorded with the ping error, and the method returns before
            ' anything else runs.
            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then

                ' A host that fails this check falls through with iTotalRecords at 0 and
                ' dictVMStates still the empty dictionary it started as. The progress maximum
                ' becomes 0, the database is opened and closed, and no row is written. A scope
                ' that reports not connected behaves the same way.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then

                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)

                    'Define the scopes and paths
                    If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization")))

                    Else

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))

                    End If

                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    'Connects VirtualizationScope
                    objScope.Connect()

                    'Check what we have connected
                    If (objScope.IsConnected = True) Then

                        dictVMStates = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        ' A Nothing or empty map ends the method here, with no row and no error
                        ' record.
                        If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                            ' The progress maximum counts every map entry, including one named
                            ' after the host, which gets no row. For example, three entries with
                            ' one host entry give a maximum of 3 and two rows.
                            iTotalRecords = dictVMStates.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else

                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetProcessorReportForHost", "Processor", TimeStamp)
                Exit Sub
            End If

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else

                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")
            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                If blnRecordSetOpened = True Then
                    ' A single Try covers the whole VM loop: an exception for one VM skips the VMs
                    ' after it and is recorded against the host.
                    Try

                        ' Pending input is pumped once before the loop, not per VM, so the dialog
                        ' is serviced less often here than in the domain collectors.
                        If ApplicationState.GetInputState() <> 0 Then

                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()

                        End If

                        For Each pair As KeyValuePair(Of String, String) In dictVMStates

                            ' After a cancel the remaining entries write nothing, but the counter
                            ' below still advances for them, so the bar still reaches its maximum.
                            If mblnReportCollectionCanceled = False Then
                                strVMNameProcessor = pair.Key

                                ' Same host-name skip as in GetProcessorReport.
                                If Not String.Equals(strVMNameProcessor, strHostNameProcessor) Then

                                    rsDetails.AddNew()
                                    rsDetails("Domain Name") = strDomainNameProcessor

                                    strVMNames = Nothing
                                    strVMNames = {strVMNameProcessor}

                                    ' Same resets as in GetProcessorReport, so a call that assigns
                                    ' nothing leaves a zero or empty value rather than the
                                    ' previous VM's.
                                    strUpTime = ""
                                    strHeartbeat = ""
                                    strMemoryUsage = ""
                                    strMemoryAvailable = ""
                                    strGuestOperatingSystem = ""
                                    intAvailableMemoryBuffer = 0
                                    iNumberOfProcessors = 0
                                    iProcessorLoad = 0
                                    strCreationTime = ""
                                    strNotes = ""
                                    iNuofofNUMAnodes = 0
                                    iVMLimit = 0
                                    iVMReserve = 0
                                    iVMRelativeWeight = 0
                                    iNumOfSocket = 0
                                    strProcessorStatus = ""

                                    HyperVFunctions.GetVMProcessorStatus(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword, strProcessorStatus)

                                    ' Summary and processor details are read only for running VMs,
                                    ' as in the domain collector.
                                    If pair.Value = "Running" Then
                                        VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)
                                        VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)
                                    End If

                                    iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword)

                                    HyperVFunctions.GetVMProcessorInfo(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)

                                    rsDetails("Host Name") = strHostNameProcessor
                                    rsDetails("VM Name") = strVMNameProcessor
                                    rsDetails("State") = pair.Value

                                    ' Non-running VMs get a row with only identity, state and
                                    ' time.
                                    If (pair.Value = "Running") Then

                                        rsDetails("Number of Processors") = iNumberOfProcessors.ToString
                                        rsDetails("Role") = strRole
                                        rsDetails("Characteristics") = strCharacteristics
                                        rsDetails("Status") = strProcessorStatus
                                        rsDetails("CurrentClockSpeed") = strCurrentclockSpeed
                                        rsDetails("ExternalBusClockSpeed") = strExternalBusClockSpeed
                                        rsDetails("LoadPercentage") = strLoadPercentage

                                        rsDetails("Virtual machine limit (Percentage)") = iVMLimit.ToString
                                        rsDetails("Virtual machine reserve (Percentage)") = iVMReserve.ToString
                                        rsDetails("Relative weight") = iVMRelativeWeight.ToString
                                        rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                                        rsDetails("Number of Sockets") = iNumOfSocket.ToString

                                    End If

                                    rsDetails("Status Recorded as on") = DateTime.Now()
                                    rsDetails.Update()

                                End If

                            End If
                            ' Counted for every map entry, whether or not a row was written.
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

                        Next

                    Catch ex As Exception

                        ' The VMs after the failing one are not processed; the record names the
                        ' host and this method.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorReportForHost", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch ex As Exception
            ' Failures before the VM loop, such as a failed scope Connect, land here and are
            ' recorded against mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorReportForHost", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    ''' Function to get the Processor Report of a VM
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetProcessorReportForVM(ByVal strDatabaseName As String)

        ' GetProcessorReportForVM writes at most one tblProcessorInfo row, for mstrVMName on
        ' mstrHostName. It reads the whole host's state map to learn that VM's state, and writes
        ' nothing if the VM name equals the host name or a cancel has arrived.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim strWindowsBuildNoProcessor As String
        Dim strProcessorStatus As String
        Dim conView As ApplicationState.ConnectionStatus
        Dim strHostNameProcessor As String

        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim conVFView As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objPath = Nothing

            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then

                ' A host that fails this check falls through with conVFView still empty. The
                ' lookup of mstrVMName below then throws, and the inner Catch records it.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then

                    strWindowsBuildNoProcessor = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)

                    'Define the scopes and paths
                    If strWindowsBuildNoProcessor.StartsWith("6.0") = True Or strWindowsBuildNoProcessor.StartsWith("6.1") = True Then

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization")))

                    Else

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))

                    End If

                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If

                    'Connects VirtualizationScope
                    objScope.Connect()

                    'Check what we have connected
                    If (objScope.IsConnected = True) Then

                        ' The state map covers every VM on the host; only the entry for mstrVMName
                        ' is used below.
                        conVFView = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsBuildNoProcessor, "", Nothing)

                        If conVFView IsNot Nothing AndAlso conVFView.Count > 0 Then
                            ' One row is expected, so the progress maximum is 1. It reaches 1 only
                            ' once the row is committed.
                            iTotalRecords = 1
                        Else
                            Exit Sub
                        End If

                    Else
                        ' No exception was raised for a scope that reports not connected, so this
                        ' record carries whatever Err holds at this point.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorReportForVM", "Processor", TimeStamp)
                        Exit Sub
                    End If

                End If
            Else

                ' An unreachable host is recorded with the ping error, and the method returns
                ' before the database is opened.
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetProcessorReportForVM", "Processor", TimeStamp)
                Exit Sub
            End If

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

            Else

                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProcessorInfo where 1=2")

            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                If blnRecordSetOpened = True Then

                    Try

                        If ApplicationState.GetInputState() <> 0 Then

                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()

                        End If

                        'Set progress information in the Progress Dialog
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrHostName), vbNewLine, Me.mstrVMName))

                        ' If mstrVMName equals the host name, or a cancel has arrived, no row is
                        ' written and the progress stays at 0 of 1.
                        If Not (String.Equals(mstrVMName, strHostNameProcessor)) And mblnReportCollectionCanceled = False Then

                            rsDetails.AddNew()
                            rsDetails("Domain Name") = strDomainNameProcessor

                            strVMNames = Nothing
                            strVMNames = {mstrVMName}

                            strUpTime = ""
                            strHeartbeat = ""
                            strMemoryUsage = ""
                            strMemoryAvailable = ""
                            strGuestOperatingSystem = ""
                            intAvailableMemoryBuffer = 0
                            iNumberOfProcessors = 0
                            iProcessorLoad = 0
                            strCreationTime = ""
                            strNotes = ""
                            iNuofofNUMAnodes = 0
                            iVMLimit = 0
                            iVMReserve = 0
                            iVMRelativeWeight = 0
                            iNumOfSocket = 0
                            strProcessorStatus = ""

                            ' Status, NUMA count and GetVMProcessorInfo values are read for the VM
                            ' whatever its state; only the running case writes them.
                            HyperVFunctions.GetVMProcessorStatus(strHostNameProcessor, mstrVMName, mstrUserName, mstrPassword, strProcessorStatus)
                            ' Dictionary.Item throws KeyNotFoundException when mstrVMName is not
                            ' on this host. AddNew has already run by then, and the inner Catch
                            ' records the failure against the host.
                            If conVFView.Item(mstrVMName).ToString = "Running" Then
                                VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)
                                VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)
                            End If

                            iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostNameProcessor, mstrVMName, mstrUserName, mstrPassword)

                            HyperVFunctions.GetVMProcessorInfo(strHostNameProcessor, mstrVMName, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)

                            rsDetails("Host Name") = strHostNameProcessor
                            rsDetails("VM Name") = mstrVMName

                            ' The state column comes from the host's map, the same text that
                            ' decides the Running branch.
                            rsDetails("State") = conVFView.Item(mstrVMName).ToString

                            If conVFView.Item(mstrVMName).ToString = "Running" Then

                                rsDetails("Number of Processors") = iNumberOfProcessors.ToString
                                rsDetails("Role") = strRole
                                rsDetails("Characteristics") = strCharacteristics
                                rsDetails("Status") = strProcessorStatus
                                rsDetails("CurrentClockSpeed") = strCurrentclockSpeed
                                rsDetails("ExternalBusClockSpeed") = strExternalBusClockSpeed
                                rsDetails("LoadPercentage") = strLoadPercentage

                                rsDetails("Virtual machine limit (Percentage)") = iVMLimit.ToString
                                rsDetails("Virtual machine reserve (Percentage)") = iVMReserve.ToString
                                rsDetails("Relative weight") = iVMRelativeWeight.ToString
                                rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                                rsDetails("Number of Sockets") = iNumOfSocket.ToString

                            End If

                            rsDetails("Status Recorded as on") = DateTime.Now()
                            rsDetails.Update()
                            ' Progress advances only after the row is committed.
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)
                        End If

                    Catch excep As Exception

                        ' Recorded under the host name, not the VM name.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorReportForVM", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch ex As Exception
            ' Failures before the database is opened, such as a refused Connect, are recorded here
            ' against mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorReportForVM", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    ''' Function to collect Report for NUMA Topology
    ''' </summary>
    ''' <param name="iScanOption">Scan Option</param>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetNUMATopology(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Domain-wide NUMA collector. It walks the host list chosen by the scan option exactly as
        ' GetProcessorReport does, and writes one tblNUMATopology row per VM, whatever its state.
        ' Each row holds nodes per socket, processors per node and memory per node.
        Dim strDomainName As String
        Dim strHostName As String
        Dim conView As ApplicationState.ConnectionStatus
        Dim iCurrentRow As Integer
        Dim iRecordCount As Integer
        Dim varConnectionFM As Object = Nothing
        Dim strSQL As String
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False
        Dim rsDetails As Object = Nothing
        Dim rsDetailsHostList As Object = Nothing
        Dim strHostListTable As String = ""
        Dim strSourceDatabase As String
        Dim lngLastError As Long

        Dim strWindowsVersion As String
        Dim objScope As System.Management.ManagementScope
        Dim objPath As ManagementPath
        Dim strProcessorStatus As String = String.Empty

        Dim strHostListCondition As String
        Dim strVMNameProcessor As String = String.Empty
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)
        ' Outputs of the two VMSummaryInformation NUMA calls: intCount goes to
        ' MaxNumaNodesPerSocket, intCount1 to MaxProcessorsPerNumaNode and intNoOfMemoryAsNuma to
        ' MaxMemoryPerNumaNode.
        Dim intCount As ULong = 0
        Dim intCount1 As ULong = 0
        Dim intNoOfMemoryAsNuma As ULong = 0

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            strHostListCondition = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)
            ' Same host-list choice as GetProcessorReport; the results go to tblNUMATopology
            ' instead.
            Select Case iScanOption
                Case 0 ' Entire Domain 
                    If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then 'Active Directory Mode
                        'Retrieve the computers in the domain
                        HyperVFunctions.GetComputersInDomain(Me.mstrDomainName, strDatabaseName, "Processor", TimeStamp)
                        strSourceDatabase = strDatabaseName
                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"
                    Else 'Host Enumeration
                        strSourceDatabase = strDatabaseName
                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"
                    End If
                Case 1 'Domain Summary Report Hosts
                    strSourceDatabase = strDatabaseName
                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2 ' Profile
                    strSourceDatabase = strDatabaseName
                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"
                    strHostListCondition = strHostListCondition & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End Select
            strSQL = "SELECT * from " & strHostListTable & " WHERE " & strHostListCondition
            'Get number of records to process and set as one of progress bar value
            iRecordCount = HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "Processor", strHostListCondition)
            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)
                ' Empty-schema recordset on tblNUMATopology, opened only as the target of AddNew.
                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenConnection(varConnectionHostList, strDatabaseName)
                    blnRecordSetHostListOpened = mGlob.OpenRecordSet(rsDetailsHostList, strSQL, varConnectionHostList, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)
                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")
                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenDBConnectionEx(varConnectionHostList, strDatabaseName)
                    blnRecordSetHostListOpened = mGlob.OpenRecordsetEx(varConnectionHostList, rsDetailsHostList, strSQL)
                End If
            End If
            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then
                If blnRecordSetOpened = True Then
                    If blnConnectionHostListOpened = True Then
                        If blnRecordSetHostListOpened = True Then
                            'Process each record
                            Do While Not mblnReportCollectionCanceled And Not rsDetailsHostList.EOF
                                ' Per-host Try, as in GetProcessorReport: a failure is recorded
                                ' against the host, and the loop moves on.
                                Try
                                    If ApplicationState.GetInputState() <> 0 Then
                                        'Display processing information on progress dialog
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    objScope = Nothing
                                    objPath = Nothing
                                    strHostName = rsDetailsHostList("Host Name").Value
                                    strDomainName = rsDetailsHostList("Domain Name").Value
                                    'Set progress information in the Progress Dialog
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrDomainName), vbNewLine, strHostName))
                                    'Check whether the host is reachable
                                    lngLastError = 0
                                    If (HyperVFunctions.IsHostPinging(strHostName, lngLastError) = True) Then
                                        If (HyperVFunctions.IsHostingComputerSystem(strHostName, mstrUserName, mstrPassword, strDomainName) = True) Then
                                            ' Unlike the summary and configuration collectors,
                                            ' this one builds the v2 namespace without first
                                            ' checking the host's Windows version.
                                            objScope = New System.Management.ManagementScope(("\\" + (strHostName + "\root\virtualization\v2")))
                                            If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False)) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            'Connects VirtualizationScope
                                            objScope.Connect()
                                            'Check what we have connected
                                            If (objScope.IsConnected = True) Then
                                                ' The version is read only after connecting, and
                                                ' only to pass on to GetVMState.
                                                strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostName, mstrUserName, mstrPassword)
                                                dictVMStates = HyperVFunctions.GetVMState(strHostName, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)
                                                If dictVMStates IsNot Nothing Then
                                                    If dictVMStates.Count > 0 Then
                                                        For Each pair As KeyValuePair(Of String, String) In dictVMStates
                                                            strVMNameProcessor = pair.Key
                                                            ' Same host-name skip as in the other collectors.
                                                            If Not String.Equals(strVMNameProcessor, strHostName) Then
                                                                rsDetails.AddNew()
                                                                rsDetails("Domain Name") = strDomainName

                                                                strVMNames = Nothing
                                                                strVMNames = {strVMNameProcessor}
                                                                strProcessorStatus = ""
                                                                ' Reset so that a NUMA call which assigns nothing
                                                                ' leaves 0 rather than the previous VM's figures.
                                                                intCount = 0
                                                                intCount1 = 0
                                                                intNoOfMemoryAsNuma = 0

                                                                ' No state filter here: the NUMA figures are read
                                                                ' and written for VMs in any state.
                                                                Call VMSummaryInformation.GetNUMATopology(strVMNameProcessor, objScope, intCount, intCount1)

                                                                VMSummaryInformation.GetMaxMemoyForNUMA(strVMNameProcessor, objScope, intNoOfMemoryAsNuma)

                                                                rsDetails("Host Name") = strHostName
                                                                rsDetails("VM Name") = strVMNameProcessor
                                                                rsDetails("State") = pair.Value
                                                                ' The counts are assigned as ULong values rather
                                                                ' than converted to text as in the summary rows.
                                                                rsDetails("MaxNumaNodesPerSocket") = intCount
                                                                rsDetails("MaxProcessorsPerNumaNode") = intCount1
                                                                ' The ULong is converted to its decimal text for
                                                                ' this test, and the memory column is written with
                                                                ' an ' MB' suffix. For example, 2048 becomes '2048
                                                                ' MB', and a 0 left by the reset becomes '0 MB'.
                                                                If (String.IsNullOrWhiteSpace(intNoOfMemoryAsNuma)) Then
                                                                Else
                                                                    rsDetails("MaxMemoryPerNumaNode") = intNoOfMemoryAsNuma.ToString & " MB"
                                                                End If

                                                                rsDetails("Status Recorded as on") = DateTime.Now()
                                                                rsDetails.Update()
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)
                                    End If
                                Catch Excep As Exception
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)
                                End Try
                                ' Update the Progress bar
                                iCurrentRow = iCurrentRow + 1
                                'Set the progress bar value in the Progress Dialog
                                objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)
                                ' move to the next record
                                rsDetailsHostList.MoveNext()
                            Loop
                            'Close recordset and connection symbols
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(rsDetailsHostList, True)
                            Else
                                mGlob.CloseRecordsetEx(rsDetailsHostList)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(varConnectionHostList)
                        Else
                            mGlob.CloseDBConnectionEx(varConnectionHostList)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(rsDetails, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDetails)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(varConnection)
                Else
                    mGlob.CloseDBConnectionEx(varConnection)
                End If
            End If
        Catch excpErrorReport As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetCurrentStatusReport", "Processor", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Function to Collect Report for  NUMA Topology of a Host
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetNUMATopologyForHost(ByVal strDatabaseName As String)

        ' Host-level NUMA collector: one tblNUMATopology row per VM of mstrHostName, whatever its
        ' state. It follows the flow of GetProcessorReportForHost: ping, connect, read the state
        ' map, then open the database and write.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim strWindowsVersion As String
        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim strProcessorStatus As String = String.Empty
        Dim conView As ApplicationState.ConnectionStatus

        Dim strHostNameProcessor As String
        Dim strVMNameProcessor As String = String.Empty
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)
        Dim intCount As ULong = 0
        Dim intCount1 As ULong = 0
        Dim intNoOfMemoryAsNuma As ULong = 0

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected

            objScope = Nothing
            objPath = Nothing

            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then
                ' A host that fails this check, or whose scope reports not connected, falls
                ' through with iTotalRecords at 0 and the empty starting map, so the database is
                ' opened and closed with nothing written.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then
                    ' The scope is always v2, as in GetNUMATopology. A Connect failure here
                    ' reaches the outer catch, which records it against the host.
                    objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))
                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    'Connects VirtualizationScope
                    objScope.Connect()
                    'Check what we have connected
                    If (objScope.IsConnected = True) Then
                        ' As in GetNUMATopology, the version serves only as an argument to
                        ' GetVMState.
                        strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)
                        dictVMStates = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        ' A Nothing or empty map returns here, before the progress dialog or the
                        ' database is touched.
                        If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                            iTotalRecords = dictVMStates.Count
                        Else
                            Exit Sub
                        End If

                    End If
                End If
            Else

                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetNUMATopologyForHost", "Processor", TimeStamp)
                Exit Sub
            End If

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else

                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")
            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                If blnRecordSetOpened = True Then
                    ' A single Try covers the loop, so one exception ends the NUMA collection for
                    ' the remaining VMs of this host.
                    Try

                        If ApplicationState.GetInputState() <> 0 Then

                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()

                        End If

                        For Each pair As KeyValuePair(Of String, String) In dictVMStates

                            ' Every map entry advances the progress counter below, even when it is
                            ' skipped for a cancel or for being the host.
                            If mblnReportCollectionCanceled = False Then
                                strVMNameProcessor = pair.Key
                                If Not String.Equals(strVMNameProcessor, strHostNameProcessor) Then
                                    rsDetails.AddNew()
                                    rsDetails("Domain Name") = strDomainNameProcessor

                                    strVMNames = Nothing
                                    strVMNames = {strVMNameProcessor}

                                    strProcessorStatus = ""
                                    intCount = 0
                                    intCount1 = 0
                                    intNoOfMemoryAsNuma = 0

                                    ' NUMA topology and maximum memory per node are read through
                                    ' the host's v2 scope.
                                    VMSummaryInformation.GetNUMATopology(strVMNameProcessor, objScope, intCount, intCount1)

                                    VMSummaryInformation.GetMaxMemoyForNUMA(strVMNameProcessor, objScope, intNoOfMemoryAsNuma)

                                    rsDetails("Host Name") = strHostNameProcessor
                                    rsDetails("VM Name") = strVMNameProcessor
                                    rsDetails("State") = pair.Value
                                    rsDetails("MaxNumaNodesPerSocket") = intCount
                                    rsDetails("MaxProcessorsPerNumaNode") = intCount1
                                    ' Memory text as in GetNUMATopology: the value followed by '
                                    ' MB'.
                                    If (String.IsNullOrWhiteSpace(intNoOfMemoryAsNuma)) Then
                                    Else
                                        rsDetails("MaxMemoryPerNumaNode") = intNoOfMemoryAsNuma.ToString & " MB"
                                    End If

                                    rsDetails("Status Recorded as on") = DateTime.Now()
                                    rsDetails.Update()
                                End If

                            End If
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

                        Next

                    Catch ex As Exception

                        ' Recorded against the host; the VMs after the failing one get no row.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetNUMATopologyForHost", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch ex As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetNUMATopologyForHost", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    ''' Function to Collect Report for  NUMA Topology of a VM
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetNUMATopologyForVM(ByVal strDatabaseName As String)

        ' VM-level NUMA collector: at most one tblNUMATopology row for mstrVMName, with its state
        ' looked up in the host's state map.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim strProcessorStatus As String = String.Empty
        Dim conView As ApplicationState.ConnectionStatus

        Dim strWindowsBuildNoProcessor As String
        Dim strHostNameProcessor As String
        Dim conVFView As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)
        Dim intCount As ULong = 0
        Dim intCount1 As ULong = 0
        Dim intNoOfMemoryAsNuma As ULong = 0

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objPath = Nothing

            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then
                ' A host that fails this check falls through with conVFView empty, so the Item
                ' lookup below throws and the inner Catch records it.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then
                    ' The scope is always v2. A Connect failure reaches the outer catch, which
                    ' records it against the host.
                    objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))
                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    'Connects VirtualizationScope
                    objScope.Connect()
                    'Check what we have connected
                    If (objScope.IsConnected = True) Then
                        ' As in the other NUMA collectors, the version is read after connecting
                        ' and serves only GetVMState.
                        strWindowsBuildNoProcessor = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)
                        conVFView = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsBuildNoProcessor, "", Nothing)
                        ' The map only has to be non-empty here; whether mstrVMName is in it is
                        ' decided by the Item lookup below.
                        If conVFView IsNot Nothing AndAlso conVFView.Count > 0 Then
                            iTotalRecords = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' Recorded with the current Err values, because no exception was raised
                        ' for a scope that reports not connected.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetNUMATopologyForVM", "Processor", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else

                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetNUMATopologyForVM", "Processor", TimeStamp)
                Exit Sub
            End If

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else

                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblNUMATopology where 1=2")
            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                If blnRecordSetOpened = True Then

                    Try

                        If ApplicationState.GetInputState() <> 0 Then

                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()

                        End If

                        'Set progress information in the Progress Dialog
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrHostName), vbNewLine, Me.mstrVMName))

                        ' No row is written when the VM name equals the host name or a cancel has
                        ' arrived; progress then stays at 0.
                        If Not (String.Equals(mstrVMName, strHostNameProcessor)) And mblnReportCollectionCanceled = False Then
                            rsDetails.AddNew()
                            rsDetails("Domain Name") = strDomainNameProcessor

                            strVMNames = Nothing
                            strVMNames = {mstrVMName}

                            strProcessorStatus = ""
                            intCount = 0
                            intCount1 = 0
                            intNoOfMemoryAsNuma = 0

                            ' NUMA figures are read for this VM whatever its state.
                            VMSummaryInformation.GetNUMATopology(mstrVMName, objScope, intCount, intCount1)

                            VMSummaryInformation.GetMaxMemoyForNUMA(mstrVMName, objScope, intNoOfMemoryAsNuma)

                            rsDetails("Host Name") = strHostNameProcessor
                            rsDetails("VM Name") = mstrVMName
                            ' Item throws KeyNotFoundException if mstrVMName is absent. AddNew has
                            ' already run by then, and the Catch below records the failure against
                            ' the host.
                            rsDetails("State") = conVFView.Item(mstrVMName).ToString
                            rsDetails("MaxNumaNodesPerSocket") = intCount
                            rsDetails("MaxProcessorsPerNumaNode") = intCount1
                            If (String.IsNullOrWhiteSpace(intNoOfMemoryAsNuma)) Then
                            Else
                                rsDetails("MaxMemoryPerNumaNode") = intNoOfMemoryAsNuma.ToString & " MB"
                            End If

                            rsDetails("Status Recorded as on") = DateTime.Now()
                            rsDetails.Update()
                            ' Progress reaches 1 of 1 only after the row is committed.
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)
                        End If

                    Catch excep As Exception

                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetNUMATopologyForVM", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch excpErrorReport As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetNUMATopologyForVM", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    '''  Function to Collect Report for  Processor Configuration
    ''' </summary>
    ''' <param name="iScanOption">Scan Option</param>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetConfiguration(ByVal iScanOption As Short, ByVal strDatabaseName As String)
        ' Domain-wide configuration collector. It walks the host list chosen by the scan option,
        ' as GetProcessorReport does, and writes one tblConfiguration row per VM, whatever its
        ' state. Each row holds processor count, NUMA node count, socket count and the
        ' compatibility setting.
        Dim strDomainName As String
        Dim strHostNameProcessor As String
        Dim conView As ApplicationState.ConnectionStatus
        Dim iCurrentRow As Integer
        Dim iRecordCount As Integer
        Dim varConnectionFM As Object = Nothing
        Dim strSQL As String
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False
        Dim rsDetails As Object = Nothing
        Dim rsDetailsHostList As Object = Nothing
        Dim strHostListTable As String = ""
        Dim strSourceDatabase As String
        Dim lngLastError As Long

        Dim objScope As System.Management.ManagementScope
        Dim objPath As ManagementPath
        Dim strOSVersion As String

        Dim strVMNameProcessor As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim strHostListCondition As String
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            strHostListCondition = "[Domain Name] = " & mGlob.Quotes(mstrDomainName)
            ' Same scan-option mapping to host list tables as the other two domain collectors.
            Select Case iScanOption
                Case 0 ' Entire Domain 
                    If EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then 'Active Directory Mode
                        'Retrieve the computers in the domain
                        HyperVFunctions.GetComputersInDomain(Me.mstrDomainName, strDatabaseName, "Processor", TimeStamp)
                        strSourceDatabase = strDatabaseName
                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblServers"
                    Else 'Host Enumeration
                        strSourceDatabase = strDatabaseName
                        strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblADServers"
                    End If
                Case 1 'Domain Summary Report Hosts
                    strSourceDatabase = strDatabaseName
                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblDomainSummaryHostsList"
                Case 2 ' Profile
                    strSourceDatabase = strDatabaseName
                    strHostListTable = mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblProfileComputerList"
                    strHostListCondition = strHostListCondition & " AND [Profile Name] = " & mGlob.Quotes(mstrScanProfileName)
            End Select
            strSQL = "SELECT * from " & strHostListTable & " WHERE " & strHostListCondition
            'Get number of records to process and set as one of progress bar value
            iRecordCount = HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "Processor", strHostListCondition)
            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iRecordCount)
            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")
            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)
                ' Empty-schema recordset on tblConfiguration, opened only for AddNew and Update.
                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenConnection(varConnectionHostList, strDatabaseName)
                    blnRecordSetHostListOpened = mGlob.OpenRecordSet(rsDetailsHostList, strSQL, varConnectionHostList, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
                End If
            Else
                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)
                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")
                If blnConnectionOpened And blnRecordSetOpened Then
                    blnConnectionHostListOpened = mGlob.OpenDBConnectionEx(varConnectionHostList, strDatabaseName)
                    blnRecordSetHostListOpened = mGlob.OpenRecordsetEx(varConnectionHostList, rsDetailsHostList, strSQL)
                End If
            End If
            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then
                If blnRecordSetOpened = True Then
                    If blnConnectionHostListOpened = True Then
                        If blnRecordSetHostListOpened = True Then
                            'Process each record
                            Do While Not mblnReportCollectionCanceled And Not rsDetailsHostList.EOF
                                ' Per-host Try: a failure is recorded against the host, and the
                                ' loop continues with the next row.
                                Try
                                    If ApplicationState.GetInputState() <> 0 Then
                                        'Display processing information on progress dialog
                                        System.Windows.Forms.Application.DoEvents()
                                    End If
                                    objScope = Nothing
                                    objPath = Nothing
                                    strHostNameProcessor = rsDetailsHostList("Host Name").Value
                                    strDomainName = rsDetailsHostList("Domain Name").Value
                                    'Set progress information in the Progress Dialog
                                    objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrDomainName), vbNewLine, strHostNameProcessor))
                                    'Check whether the host is reachable
                                    lngLastError = 0
                                    If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then
                                        If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainName) = True) Then

                                            strOSVersion = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)

                                            'Define the scopes and paths
                                            If strOSVersion.StartsWith("6.0") = True Or strOSVersion.StartsWith("6.1") = True Then

                                                ' Namespace chosen by Windows version, as in
                                                ' GetProcessorReport.
                                                objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization")))

                                            Else

                                                objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))

                                            End If
                                            If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And (strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False)) Then
                                                objScope.Options.Username = mstrUserName
                                                objScope.Options.Password = mstrPassword
                                            End If
                                            'Connects VirtualizationScope
                                            objScope.Connect()
                                            'Check what we have connected
                                            If (objScope.IsConnected = True) Then
                                                ' Every VM except a host-named entry gets a
                                                ' configuration row, whatever its state.
                                                dictVMStates = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strOSVersion, "", Nothing)
                                                If dictVMStates IsNot Nothing Then
                                                    If dictVMStates.Count > 0 Then
                                                        For Each pair As KeyValuePair(Of String, String) In dictVMStates
                                                            strVMNameProcessor = pair.Key
                                                            If Not String.Equals(strVMNameProcessor, strHostNameProcessor) Then
                                                                rsDetails.AddNew()
                                                                rsDetails("Domain Name") = strDomainName

                                                                strVMNames = Nothing
                                                                strVMNames = {strVMNameProcessor}

                                                                ' Outputs reset before the calls that fill them, so
                                                                ' a call that assigns nothing leaves a zero or empty
                                                                ' value in this row.
                                                                strUpTime = ""
                                                                strHeartbeat = ""
                                                                strMemoryUsage = ""
                                                                strMemoryAvailable = ""
                                                                strGuestOperatingSystem = ""
                                                                intAvailableMemoryBuffer = 0
                                                                iNumberOfProcessors = 0
                                                                iProcessorLoad = 0
                                                                strCreationTime = ""
                                                                strNotes = ""
                                                                iNuofofNUMAnodes = 0
                                                                iVMLimit = 0
                                                                iVMReserve = 0
                                                                iVMRelativeWeight = 0
                                                                iNumOfSocket = 0

                                                                ' The two VMSummaryInformation calls share one Try
                                                                ' with an empty Catch, so a failure is not recorded
                                                                ' and the row is still written. If
                                                                ' GetProcessorInformation throws,
                                                                ' GetSummaryInformation is not reached and the
                                                                ' processor count stays 0.
                                                                Try

                                                                    ' Unlike the summary collector, processor
                                                                    ' information is read first, and for VMs in any
                                                                    ' state.
                                                                    VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)

                                                                    VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)

                                                                Catch excp As Exception

                                                                End Try

                                                                ' The NUMA node count is read through
                                                                ' HyperVFunctions with the credentials rather than
                                                                ' through objScope.
                                                                iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword)

                                                                HyperVFunctions.GetVMProcessorInfo(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)

                                                                rsDetails("Host Name") = strHostNameProcessor
                                                                rsDetails("VM Name") = strVMNameProcessor
                                                                rsDetails("State") = pair.Value
                                                                ' Counts are stored as decimal text; a VM whose
                                                                ' summary call failed is recorded with '0'
                                                                ' processors.
                                                                rsDetails("Number of Processors") = iNumberOfProcessors.ToString
                                                                rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                                                                rsDetails("Number of Sockets") = iNumOfSocket.ToString

                                                                ' "Processor Compatibility" is "Enabled" exactly
                                                                ' when blnProcessorCompatibility is True, and "Disabled"
                                                                ' otherwise.
                                                                If (blnProcessorCompatibility = True) Then

                                                                    rsDetails("Processor Compatibility") = "Enabled"

                                                                Else

                                                                    rsDetails("Processor Compatibility") = "Disabled"

                                                                End If

                                                                ' Timestamped and committed per VM, as in the other
                                                                ' collectors.
                                                                rsDetails("Status Recorded as on") = DateTime.Now()
                                                                rsDetails.Update()

                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetProcessorConfiguration", "Processor", TimeStamp)
                                    End If
                                Catch Excep As Exception
                                    ' Exceptions for this host are recorded under its name, and
                                    ' the loop goes on to the next host.
                                    HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfiguration", "Processor", TimeStamp)
                                End Try
                                ' Update the Progress bar
                                iCurrentRow = iCurrentRow + 1
                                'Set the progress bar value in the Progress Dialog
                                objProcessingDlg.SetProgress(iCurrentRow, iRecordCount)
                                ' move to the next record
                                rsDetailsHostList.MoveNext()
                            Loop
                            'Close recordset and connection symbols
                            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                                mGlob.CloseRecordset(rsDetailsHostList, True)
                            Else
                                mGlob.CloseRecordsetEx(rsDetailsHostList)
                            End If
                        End If
                        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            mGlob.CloseConnection(varConnectionHostList)
                        Else
                            mGlob.CloseDBConnectionEx(varConnectionHostList)
                        End If
                    End If
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(rsDetails, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDetails)
                    End If
                End If
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(varConnection)
                Else
                    mGlob.CloseDBConnectionEx(varConnection)
                End If
            End If
        Catch excpErrorReport As Exception
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfiguration", "Processor", TimeStamp)
        End Try
    End Sub
    ''' <summary>
    ''' Function to Collect Report for  Configuration of a Host
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetProcessorConfigurationForHost(ByVal strDatabaseName As String)

        ' Host-level configuration collector: one tblConfiguration row per VM of mstrHostName,
        ' whatever its state. It combines the flow of GetProcessorReportForHost with the columns
        ' of GetConfiguration.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim strWindowsVersion As String
        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim conView As ApplicationState.ConnectionStatus
        Dim strHostNameProcessor As String

        Dim strVMNameProcessor As String = String.Empty
        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim dictVMStates As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objPath = Nothing

            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then

                ' A host that fails this check, or whose scope reports not connected, falls
                ' through with 0 records and the empty starting map, so nothing is written.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then

                    strWindowsVersion = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)

                    'Define the scopes and paths
                    If strWindowsVersion.StartsWith("6.0") = True Or strWindowsVersion.StartsWith("6.1") = True Then
                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization")))
                    Else
                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))
                    End If
                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    'Connects VirtualizationScope
                    objScope.Connect()
                    'Check what we have connected
                    If (objScope.IsConnected = True) Then
                        dictVMStates = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsVersion, "", Nothing)

                        ' A Nothing or empty map returns before the progress dialog or the
                        ' database is touched.
                        If dictVMStates IsNot Nothing AndAlso dictVMStates.Count > 0 Then
                            ' The maximum includes a host-named entry, if there is one, even
                            ' though that entry gets no row.
                            iTotalRecords = dictVMStates.Count
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            Else

                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetProcessorConfigurationForHost", "Processor", TimeStamp)
                Exit Sub
            End If

            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)

            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrDomainName) & "...")

            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else

                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)

                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")
            End If

            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then

                If blnRecordSetOpened = True Then
                    ' A single Try covers the loop: an exception outside the inner
                    ' VMSummaryInformation Try ends the loop for the remaining VMs.
                    Try

                        If ApplicationState.GetInputState() <> 0 Then

                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()

                        End If

                        For Each pair As KeyValuePair(Of String, String) In dictVMStates

                            ' After a cancel, entries are skipped but still counted, so the bar
                            ' still runs to its maximum.
                            If mblnReportCollectionCanceled = False Then
                                strVMNameProcessor = pair.Key
                                If Not String.Equals(strVMNameProcessor, strHostNameProcessor) Then
                                    rsDetails.AddNew()
                                    rsDetails("Domain Name") = strDomainNameProcessor

                                    strVMNames = Nothing
                                    strVMNames = {strVMNameProcessor}

                                    strUpTime = ""
                                    strHeartbeat = ""
                                    strMemoryUsage = ""
                                    strMemoryAvailable = ""
                                    strGuestOperatingSystem = ""
                                    intAvailableMemoryBuffer = 0
                                    iNumberOfProcessors = 0
                                    iProcessorLoad = 0
                                    strCreationTime = ""
                                    strNotes = ""
                                    iNuofofNUMAnodes = 0
                                    iVMLimit = 0
                                    iVMReserve = 0
                                    iVMRelativeWeight = 0
                                    iNumOfSocket = 0

                                    ' Failures of these two calls are swallowed, and the row is
                                    ' written with the reset values, as in GetConfiguration.
                                    Try
                                        VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)
                                        VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)

                                    Catch excp As Exception

                                    End Try

                                    iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword)

                                    HyperVFunctions.GetVMProcessorInfo(strHostNameProcessor, strVMNameProcessor, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)

                                    rsDetails("Host Name") = strHostNameProcessor
                                    rsDetails("VM Name") = strVMNameProcessor
                                    rsDetails("State") = pair.Value
                                    ' Processor, NUMA and socket counts are stored as decimal
                                    ' text.
                                    rsDetails("Number of Processors") = iNumberOfProcessors.ToString
                                    rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                                    rsDetails("Number of Sockets") = iNumOfSocket.ToString

                                    If (blnProcessorCompatibility = True) Then

                                        rsDetails("Processor Compatibility") = "Enabled"

                                    Else

                                        rsDetails("Processor Compatibility") = "Disabled"

                                    End If

                                    rsDetails("Status Recorded as on") = DateTime.Now()
                                    rsDetails.Update()

                                End If

                            End If
                            ' Counted per map entry, whether or not a row was written.
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)

                        Next

                    Catch ex As Exception

                        ' Recorded against the host; the VMs after the failing one are not
                        ' processed.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfigurationForHost", "Processor", TimeStamp)

                    End Try

                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                        mGlob.CloseRecordset(rsDetails, True)

                    Else

                        mGlob.CloseRecordsetEx(rsDetails)

                    End If

                End If

                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then

                    mGlob.CloseConnection(varConnection)

                Else

                    mGlob.CloseDBConnectionEx(varConnection)

                End If

            End If

        Catch ex As Exception
            ' Failures before the loop, such as a refused Connect, are recorded here against
            ' mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfigurationForHost", "Processor", TimeStamp)
        End Try

    End Sub
    ''' <summary>
    ''' Function to Collect Report for  Configuration of a VM
    ''' </summary>
    ''' <param name="strDatabaseName">Database Name</param>
    Private Sub GetProcessorConfigurationForVM(ByVal strDatabaseName As String)

        ' VM-level configuration collector: at most one tblConfiguration row for mstrVMName on
        ' mstrHostName, with its state taken from the host's state map.
        Dim rsDetails As Object = Nothing
        Dim varConnection As Object = Nothing
        Dim varConnectionHostList As Object = Nothing
        Dim lngLastError As Long
        Dim strDomainNameProcessor As String
        Dim iTotalRecords As Integer
        Dim iCurrentRecord As Integer
        Dim blnConnectionOpened As Boolean = False
        Dim blnConnectionHostListOpened As Boolean = False
        Dim blnRecordSetOpened As Boolean = False
        Dim blnRecordSetHostListOpened As Boolean = False

        Dim objScope As System.Management.ManagementScope
        Dim objPath As System.Management.ManagementPath
        Dim strWindowsBuildNoProcessor As String
        Dim conView As ApplicationState.ConnectionStatus
        Dim strHostNameProcessor As String

        Dim strUpTime As String = String.Empty
        Dim strHeartbeat As String = String.Empty
        Dim strMemoryUsage As String = String.Empty
        Dim strMemoryAvailable As String = String.Empty
        Dim strGuestOperatingSystem As String = String.Empty
        Dim intAvailableMemoryBuffer As Integer = 0
        Dim iNumberOfProcessors As UShort = 0
        Dim iNuofofNUMAnodes As UShort = 0
        Dim iNumOfSocket As UShort = 0
        Dim iProcessorLoad As UShort = 0
        Dim strCreationTime As String = String.Empty
        Dim strNotes As String = String.Empty
        Dim strRole As String = String.Empty
        Dim strLoadPercentage As String = String.Empty
        Dim strCharacteristics As String = String.Empty
        Dim strCurrentclockSpeed As String = String.Empty
        Dim strExternalBusClockSpeed As String = String.Empty
        Dim iVMLimit As ULong = 0
        Dim iVMReserve As ULong = 0
        Dim iVMRelativeWeight As UInteger = 0
        Dim blnProcessorCompatibility As Boolean
        Dim conVFView As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim strVMNames() As String = Nothing
        Dim VMStatenNumberofSocket As Dictionary(Of String, ULong) = New Dictionary(Of String, ULong)

        Try
            conView = ApplicationState.ConnectionStatus.ConMGRConnectionStatusNotConnected
            objScope = Nothing
            objPath = Nothing

            strHostNameProcessor = Me.mstrHostName
            strDomainNameProcessor = Me.mstrDomainName

            lngLastError = 0

            If (HyperVFunctions.IsHostPinging(strHostNameProcessor, lngLastError) = True) Then

                ' A host that fails this check falls through with conVFView empty. The Item lookup
                ' for the state below then throws, and the inner Catch records it.
                If (HyperVFunctions.IsHostingComputerSystem(strHostNameProcessor, mstrUserName, mstrPassword, strDomainNameProcessor) = True) Then

                    strWindowsBuildNoProcessor = HyperVFunctions.GetWindowsVersion(strHostNameProcessor, mstrUserName, mstrPassword)

                    'Define the scopes and paths
                    If strWindowsBuildNoProcessor.StartsWith("6.0") = True Or strWindowsBuildNoProcessor.StartsWith("6.1") = True Then

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization")))

                    Else

                        objScope = New System.Management.ManagementScope(("\\" + (strHostNameProcessor + "\root\virtualization\v2")))

                    End If
                    If ((String.IsNullOrEmpty(mstrUserName) = False) And (String.IsNullOrEmpty(mstrPassword) = False) And ((strHostNameProcessor.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) = False))) Then
                        objScope.Options.Username = mstrUserName
                        objScope.Options.Password = mstrPassword
                    End If
                    'Connects VirtualizationScope
                    objScope.Connect()
                    'Check what we have connected
                    If (objScope.IsConnected = True) Then
                        conVFView = HyperVFunctions.GetVMState(strHostNameProcessor, mstrUserName, mstrPassword, strWindowsBuildNoProcessor, "", Nothing)
                        If conVFView IsNot Nothing AndAlso conVFView.Count > 0 Then
                            ' One row is expected, so the progress maximum is 1.
                            iTotalRecords = 1
                        Else
                            Exit Sub
                        End If
                    Else
                        ' No exception was raised for a scope that reports not connected, so this
                        ' record carries whatever Err holds at this point.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                        Exit Sub
                    End If
                End If
            Else
                HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, CInt(lngLastError), "Unable to Bind to computer", mstrModuleName, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                Exit Sub
            End If
            'Set maximum progress bar value 
            objProcessingDlg.SetMaxProgressBarValue(iTotalRecords)
            'Set progress information in the Progress Dialog
            objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & mGlob.Quotes(mstrVMName) & "...")
            'Set the progress bar value in the Progress Dialog
            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)
            'Code to Collect and Save Report Details
            'Open Database connection and open all recordset needed to store report data
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnConnectionOpened = mGlob.OpenConnection(varConnection, strDatabaseName)
                blnRecordSetOpened = mGlob.OpenRecordSet(rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2", varConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
            Else
                blnConnectionOpened = mGlob.OpenDBConnectionEx(varConnection, strDatabaseName)
                blnRecordSetOpened = mGlob.OpenRecordsetEx(varConnection, rsDetails, "select * from " & mGlob.GetSQLTablesPrefixName("Processor", TimeStamp) & "tblConfiguration where 1=2")
            End If
            'To check if recordset and collection is OPen.
            If blnConnectionOpened = True Then
                If blnRecordSetOpened = True Then
                    Try
                        If ApplicationState.GetInputState() <> 0 Then
                            'Display processing information on progress dialog
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        'Set progress information in the Progress Dialog
                        objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, mGlob.Quotes(Me.mstrHostName), vbNewLine, Me.mstrVMName))
                        ' If the VM name equals the host name or a cancel has arrived, no row is
                        ' written and progress stays at 0 of 1.
                        If Not (String.Equals(mstrVMName, strHostNameProcessor)) And mblnReportCollectionCanceled = False Then
                            rsDetails.AddNew()
                            rsDetails("Domain Name") = strDomainNameProcessor
                            strVMNames = Nothing
                            strVMNames = {mstrVMName}
                            strUpTime = ""
                            strHeartbeat = ""
                            strMemoryUsage = ""
                            strMemoryAvailable = ""
                            strGuestOperatingSystem = ""
                            intAvailableMemoryBuffer = 0
                            iNumberOfProcessors = 0
                            iProcessorLoad = 0
                            strCreationTime = ""
                            strNotes = ""
                            iNuofofNUMAnodes = 0
                            iVMLimit = 0
                            iVMReserve = 0
                            iVMRelativeWeight = 0
                            iNumOfSocket = 0
                            ' Failures here are swallowed, and the row goes on with the reset
                            ' counts.
                            Try
                                VMSummaryInformation.GetProcessorInformation(strVMNames(0), objScope, iVMLimit, iVMReserve, iVMRelativeWeight, iNumOfSocket, blnProcessorCompatibility)
                                VMSummaryInformation.GetSummaryInformation(strVMNames, objScope, strUpTime, strCreationTime, strHeartbeat, strMemoryUsage, strMemoryAvailable, strGuestOperatingSystem, intAvailableMemoryBuffer, iNumberOfProcessors, iProcessorLoad, strNotes)
                            Catch excp As Exception
                            End Try
                            iNuofofNUMAnodes = HyperVFunctions.GetNumberofNUMAnodes(strHostNameProcessor, mstrVMName, mstrUserName, mstrPassword)
                            HyperVFunctions.GetVMProcessorInfo(strHostNameProcessor, mstrVMName, mstrUserName, mstrPassword, strRole, strLoadPercentage, strCharacteristics, strCurrentclockSpeed, strExternalBusClockSpeed)
                            rsDetails("Host Name") = strHostNameProcessor
                            rsDetails("VM Name") = mstrVMName
                            ' Item throws KeyNotFoundException if mstrVMName is not on the host.
                            ' The pending row is then left uncommitted, and the Catch below
                            ' records the failure against the host.
                            rsDetails("State") = conVFView.Item(mstrVMName).ToString
                            rsDetails("Number of Processors") = iNumberOfProcessors.ToString
                            rsDetails("Number of NUMA nodes") = iNuofofNUMAnodes.ToString
                            rsDetails("Number of Sockets") = iNumOfSocket.ToString
                            If (blnProcessorCompatibility = True) Then
                                rsDetails("Processor Compatibility") = "Enabled"
                            Else
                                rsDetails("Processor Compatibility") = "Disabled"
                            End If
                            rsDetails("Status Recorded as on") = DateTime.Now()
                            rsDetails.Update()
                            ' Progress advances only once the row is committed.
                            iCurrentRecord = iCurrentRecord + 1
                            'Set the progress bar value in the Progress Dialog
                            objProcessingDlg.SetProgress(iCurrentRecord, iTotalRecords)
                        End If
                    Catch excp As Exception
                        ' Recorded under the host name and this method's tag.
                        HyperVFunctions.SetErrorInfo(strDatabaseName, strHostNameProcessor, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
                    End Try
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        mGlob.CloseRecordset(rsDetails, True)
                    Else
                        mGlob.CloseRecordsetEx(rsDetails)
                    End If
                End If
                'Close connection symbols
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    mGlob.CloseConnection(varConnection)
                Else
                    mGlob.CloseDBConnectionEx(varConnection)
                End If
            End If
        Catch ex As Exception
            ' Failures before the database is opened land here and are recorded against
            ' mstrHostName.
            HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, Me.mstrTabName, Me.mstrTabName, Err.Number, Err.Description, mstrModuleName, "GetProcessorConfigurationForVM", "Processor", TimeStamp)
        End Try
    End Sub
End Class
End Namespace
