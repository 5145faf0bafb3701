' Collects the mounted DVD media, with its controller and location, for virtual machines and
' writes one row per machine into the timestamp-prefixed tblVMDVDDriveInfo table. CollectData
' stores the report parameters and shows a modal progress dialog. PrepareReport then picks a
' collector by resource type: a whole domain read from a host list table, one host, or one or more
' named VMs. It then records a collection status. Each collector pings the host, confirms it hosts
' virtual machines, connects a WMI scope in the namespace that matches its OS version, lists its
' VMs with their states, and asks VMSummaryInformation for the media. A cancel event from the
' dialog sets a flag that the loops poll, and the back-end database option decides which open and
' close helpers are used for every connection and recordset.
Imports System.Management
Imports HyperVCommonUtilities
Imports HyperVMonitoring
Imports Hyper_V_Suite_Common
Namespace Hyper_V_Suite_Reporter_DataCom
''' <summary>
''' The ProgId lets COM clients create this collector under that registered name.
''' </summary>
<System.Runtime.InteropServices.ProgId("ComputerStatusInfo_NET.VMDVDDriveInfo")> _
Public Class VMDVDDriveInfo
	Inherits DataCollectionBase

	''' <summary>
	''' Module tag passed to every WriteToLog and SetErrorInfo call, so log and error rows can be
	''' traced back to this collector.
	''' </summary>
	Private Const MODULE_NAME As String = "DataCollection-VMDVDDriveInfo"

	'Variables for tracking the progress in the status dialog box
	Private WithEvents objProcessingDlg As ProgressDialog
	''' <summary>
	''' Set by CollectData. It is read only by the domain collector's scan option 2, where it
	''' narrows the host list to one profile.
	''' </summary>
	Private msProfileName As String
	Private mConnectionMGRObject As Object
	Private mintProgressCount As Integer
	''' <summary>
	''' Read only by the domain collector under scan option 0. ADGM_DIRECTORY makes it enumerate the
	''' domain into tblServers first, and any other value reads tblADServers instead.
	''' </summary>
	Private _EnumMode As Integer
	''' <summary>
	''' Starts as an empty list, so host mode collects the whole host unless a caller sets a
	''' non-empty list. Setting Nothing behaves the same as empty, because PrepareReport checks for
	''' both cases.
	''' </summary>
	Private mstrScheduleVMCollection As List(Of String) = New List(Of String)


	Public Property EnumMode() As Integer
		Get
			Return _EnumMode
		End Get
		Set(ByVal Value As Integer)
			_EnumMode = Value
		End Set
	End Property

	Public WriteOnly Property ScheduleVMCollection() As List(Of String)
		Set(ByVal value As List(Of String))
			mstrScheduleVMCollection = value
		End Set
	End Property

	Public WriteOnly Property ConnectionMGRObject() As Object
		Set(ByVal value As Object)
			mConnectionMGRObject = value
		End Set
	End Property

	''' <summary>
	''' Also copies the path into ApplicationState.gstrAppPath, so shared code that reads that
	''' global sees the same folder as this collector.
	''' </summary>
	Public Overloads Property AppPath() As String
		Get
			Return mstrAppPath
		End Get
		Set(ByVal Value As String)
			mstrAppPath = Value
			ApplicationState.gstrAppPath = Value
		End Set
	End Property

	Public WriteOnly Property ErrorLogFileName() As String
		Set(ByVal Value As String)
			mstrErrorLogFile = Value
		End Set
	End Property

	Public WriteOnly Property HostName() As String
		Set(ByVal Value As String)
			mstrHostName = Value
		End Set
	End Property

	Public WriteOnly Property VMName() As String
		Set(ByVal Value As String)
			mstrVMName = Value
		End Set
	End Property

	''' <summary>
	''' The user name and password serve two purposes: they are passed to the helper calls, and they
	''' are applied to the WMI scope when connecting to remote hosts.
	''' </summary>
	Public WriteOnly Property ConnectAsPassword() As String
		Set(ByVal Value As String)
			mstrPassword = Value
		End Set
	End Property

	Public WriteOnly Property DomainName() As String
		Set(ByVal Value As String)
			mstrDomainName = Value
		End Set
	End Property

	Public WriteOnly Property ConnectAsUser() As String
		Set(ByVal Value As String)
			mstrUserName = Value
		End Set
	End Property

	''' <summary>
	''' Adds a backslash only when the path lacks one. For example, "C:\App" with "x.txt" gives
	''' "C:\App\x.txt", and "C:\App\" gives the same result. An empty app path yields "\x.txt".
	''' </summary>
	Public Function CurrentPath(ByRef strFileName As String) As String
		Return mstrAppPath & IIf(Right(mstrAppPath, 1) <> "\", "\", "") & strFileName
	End Function

	''' <summary>
	''' Copies the call parameters into fields that the collectors and PrepareReport read later,
	''' then blocks in the progress dialog. Any error here is only logged, and nothing is rethrown
	''' to the caller.
	''' </summary>
	Public Sub CollectData(ByVal strReportID As String, ByVal strResourceName As String, ByVal strTabName As String, ByVal strDatabaseName As String, ByVal iScanOption As Short, ByVal blnRefreshData As Boolean, ByVal lngWndHandle As Integer, Optional ByVal strScanProfileName As String = "")
		On Error GoTo CollectData_Err

		mstrReportID = strReportID
		mClientWndHandle = lngWndHandle
		miScanOption = iScanOption
		mstrReportDBName = strDatabaseName
		mstrResourceName = strResourceName
		mstrTabName = strTabName
		msProfileName = strScanProfileName

		' The ProgressDialog wraps a ProgressDialog2 form. It receives this collector through
		' DataCollectorObject, and the WithEvents field routes its cancel event back to this
		' class.
		objProcessingDlg = New ProgressDialog
		Dim objFmProgress As New ProgressDialog2
		objProcessingDlg.ProgressDialog = objFmProgress

		objProcessingDlg.DataCollectorObject = Me

		' A zero window handle means no client window was supplied, and this is treated as
		' schedule mode.
		objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)

		'We should show the Cancel button for this data collector
		objProcessingDlg.ShowCancelButton(True)
		' The cancel button is shown but starts disabled.
		objProcessingDlg.CancelButtonEnabled = False

		' ShowDialog is modal, so CollectData does not return until the dialog closes.
		' PrepareReport closes it through CloseDialog once collection ends.
		objProcessingDlg.ShowDialog()

		Exit Sub
CollectData_Err:
		WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectData")
	End Sub

	''' <summary>
	''' Runs the collector that matches the tab and resource type, closes the dialog, and then
	''' writes the collection status. Any error jumps to the handler, which logs it and resumes at
	''' Exit_Prepare. That path skips the status write if the error came before it.
	''' </summary>
	Public Sub PrepareReport()
		On Error GoTo PrepareReport_Err

		Dim strCollectionStatus As String
		Dim strErrorMsg As String
		strErrorMsg = String.Empty
		'Suppress the cancel button while collecting the reports
		objProcessingDlg.EnableCancelButton(False)
		objProcessingDlg.SetReportDescription("Preparing to collect report...")

		' The default cursor is kept during collection. The wait cursor is set again on every exit
		' path through Exit_Prepare.
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

		' Only the trimmed tab name "Summary" triggers collection. Any other tab still closes the
		' dialog and records a status without adding rows.
		Select Case mstrTabName.Trim
			Case "Summary"
				If IS_RESOURCE_DOMAIN = True Then
					GetDVDDriveInfo(miScanOption, mstrReportDBName)
				ElseIf IS_RESOURCE_HOST Then
					' In host mode a non-empty schedule list makes GetDVDDriveInfoForVM run once
					' per listed VM, reusing mstrVMName for each one. Each call opens and closes
					' its own connection and recordset.
					If Not IsNothing(mstrScheduleVMCollection) Then
						If mstrScheduleVMCollection.Count >= 1 Then
							For Each strScheduleVM As String In mstrScheduleVMCollection
								Me.mstrVMName = strScheduleVM
								GetDVDDriveInfoForVM(mstrReportDBName)
							Next
						Else
							GetDVDDriveInfoForHost(mstrReportDBName)
						End If
					Else
						GetDVDDriveInfoForHost(mstrReportDBName)
					End If
				ElseIf IS_RESOURCE_VM Then
					GetDVDDriveInfoForVM(mstrReportDBName)
				End If
		End Select
		' The dialog is closed before the completion flags are evaluated. A cancel raised during
		' collection has therefore already set mblnReportCollectionCanceled by this point.
		objProcessingDlg.CloseDialog()

		If Not mblnReportCollectionCanceled Then
			mblnReportCollectionComplete = True
		End If

		' The status is "D" when the completion flag is set and "C" otherwise. The completion flag
		' is only set here when no cancel was received.
		strCollectionStatus = "D"
		If Not mblnReportCollectionComplete Then
			strCollectionStatus = "C"
		End If

		' The message argument carries the current time formatted as day, abbreviated month, year,
		' and 12-hour time with an AM/PM marker.
		strErrorMsg = Format(Date.Now, "dd MMM, yyyy, hh:mm:ss tt")

		' The status row is keyed on the domain, host or VM name, matching the resource type that
		' chose the collector above.
		If IS_RESOURCE_DOMAIN = True Then
			HyperVFunctions.SetReportCollectionStatus(mstrDomainName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "DVDDrive", Me.TimeStamp, strErrorMsg)
		ElseIf IS_RESOURCE_HOST = True Then
			HyperVFunctions.SetReportCollectionStatus(mstrHostName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "DVDDrive", Me.TimeStamp, strErrorMsg)
		ElseIf IS_RESOURCE_VM = True Then
			HyperVFunctions.SetReportCollectionStatus(mstrVMName, mstrReportID, mstrTabName, mstrReportDBName, strCollectionStatus, "DVDDrive", Me.TimeStamp, strErrorMsg)
		End If

Exit_Prepare:
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		Exit Sub

PrepareReport_Err:

		WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
		' Resume clears the error state and continues at Exit_Prepare, so the cursor is restored
		' even after a failure.
		Resume Exit_Prepare

	End Sub

	''' <summary>
	''' Sets the flag that the domain loop, the host loop, the single-VM collector and PrepareReport
	''' all check.
	''' </summary>
	Private Sub objProcessingDlg_onReportCollectionCanceled() Handles objProcessingDlg.onReportCollectionCanceled
		mblnReportCollectionCanceled = True
	End Sub

	''' <summary>
	''' Walks a host list chosen by iScanOption and adds one report row per VM on every reachable
	''' host. Hosts that fail to ping, that do not host VMs, or that throw are skipped and logged
	''' per host, so a single bad host does not stop the domain.
	''' </summary>
	Private Sub GetDVDDriveInfo(ByVal iScanOption As Short, ByVal strDatabaseName As String)

		Dim strCondition As String
		Dim blnReportConnOpen As Boolean
		Dim intCount As Integer
		Dim intRecordCount As Integer
		Dim strSQL As String
		Dim rsReportInfo As Object
		Dim connReportInfo As Object
		rsReportInfo = Nothing
		connReportInfo = Nothing
		Dim blnHostListRsOpen As Boolean
		Dim blnHostListConnOpen As Boolean
		Dim strHostListTable As String
		Dim strSourceDatabase As String
		strHostListTable = ""
		rsReportInfo = Nothing
		connReportInfo = Nothing
		blnHostListRsOpen = False
		blnHostListConnOpen = False
		Dim objHostListConnection As Object
		objHostListConnection = Nothing
		Dim objHostListRecordSet As Object
		objHostListRecordSet = Nothing
		Dim bIsHostAlive As Boolean
		Dim blnReportRsOpen As Boolean
		Dim sVMName As String
		Dim sWindowsversion As String
		Dim sHostName, sDomain, sController, slocation As String
		Dim strTmpBuff As String

		Dim blnIsHyperVHost As Boolean

		Dim blnV2Scope As Boolean = False
		bIsHostAlive = False
		sVMName = String.Empty
		sWindowsversion = String.Empty
		strTmpBuff = String.Empty
		sController = String.Empty
		slocation = String.Empty

		Try
			' Every host list query is limited to the current domain. Scan option 2 adds a profile
			' filter on top of that.
			strCondition = "[Domain Name] = " & Quotes(mstrDomainName)
			Select Case iScanOption
				Case 0 'Last scanned detail
					' In directory mode the domain is enumerated first by GetComputersInDomain,
					' and the servers table is read afterwards. Otherwise the AD servers table is
					' read as it stands.
					If Me.EnumMode = mVariables.ADGroupsEnumMode.ADGM_DIRECTORY Then
						HyperVFunctions.GetComputersInDomain(mstrDomainName, strDatabaseName, "DVDDrive", Me.TimeStamp)
						strSourceDatabase = strDatabaseName
						strHostListTable = GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblServers"
					Else
						strSourceDatabase = strDatabaseName
						strHostListTable = GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblADServers"
					End If

				Case 1 ' All scanned in current domain
					strSourceDatabase = strDatabaseName
					strHostListTable = GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblDomainSummaryHostsList"
				Case 2 'Last scanned in profile
					strSourceDatabase = strDatabaseName
					strHostListTable = GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblProfileComputerList"
					strCondition = strCondition & " AND [Profile Name] = " & Quotes(msProfileName)
			End Select
			strSQL = "SELECT * from " & strHostListTable & _
						" WHERE " & _
							strCondition

			' The count uses the same table and condition as the host query, so the progress bar
			' maximum matches the number of hosts the loop will visit.
			intRecordCount = HyperVFunctions.GetRecordCount(strHostListTable, strDatabaseName, "DVDDrive", strCondition)
			objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
			objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
			objProcessingDlg.SetProgress(intCount, intRecordCount)

			'Establish a connection with the database and create a recordset
			If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
				blnReportConnOpen = OpenConnection(connReportInfo, strDatabaseName)
				' "where 1=2" matches no rows, so this opens an empty recordset that carries the
				' table's columns. AddNew can then append rows without reading existing data.
				blnReportRsOpen = OpenRecordSet(rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2", connReportInfo, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)

				' The host list is opened only when the report table opened successfully. If it
				' did not, the nested checks below skip the loop and close only what was opened.
				If blnReportConnOpen And blnReportRsOpen Then
					blnHostListConnOpen = OpenConnection(objHostListConnection, strDatabaseName)
					blnHostListRsOpen = OpenRecordSet(objHostListRecordSet, strSQL, objHostListConnection, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
				End If
			Else
				blnReportConnOpen = OpenDBConnectionEx(connReportInfo, strDatabaseName)
				blnReportRsOpen = OpenRecordsetEx(connReportInfo, rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2")

				If blnReportConnOpen And blnReportRsOpen Then
					blnHostListConnOpen = OpenDBConnectionEx(objHostListConnection, strDatabaseName)
					blnHostListRsOpen = OpenRecordsetEx(objHostListConnection, objHostListRecordSet, strSQL)
				End If
			End If
			If blnReportConnOpen = True Then
				If blnReportRsOpen = True Then
					If blnHostListConnOpen = True Then
						If blnHostListRsOpen Then
							' The loop ends at the end of the host list or as soon as a cancel has
							' been flagged. Hosts after a cancel are neither queried nor counted.
							While (Not mblnReportCollectionCanceled And Not objHostListRecordSet.EOF)
								Try
									' Messages are pumped only when input is pending. This keeps
									' the dialog responsive and lets the cancel event arrive
									' between hosts.
									If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
									Dim oVMScope As System.Management.ManagementScope = Nothing
									Dim oManagementPath As System.Management.ManagementPath = Nothing
									Dim VMList As Dictionary(Of String, String) = Nothing
									sHostName = CStr(objHostListRecordSet("Host Name").Value)
									sDomain = objHostListRecordSet("Domain Name").Value
									objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrDomainName), vbNewLine, sHostName))
									Dim lngPingStatus As Long
									lngPingStatus = 0
									' IsHostPinging returns the ping outcome in lngPingStatus,
									' which the else branch logs.
									bIsHostAlive = HyperVFunctions.IsHostPinging(sHostName, lngPingStatus)
									If bIsHostAlive = True Then
										blnIsHyperVHost = HyperVFunctions.IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomain)
										' Hosts that do not host virtual machines jump straight to
										' GetNextHost. This skips collection but still advances
										' progress and the recordset.
										If blnIsHyperVHost = False Then GoTo GetNextHost
										sWindowsversion = HyperVFunctions.GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
										' Hosts reporting version 6.0 or 6.1 are read through
										' root\virtualization and every other version through
										' root\virtualization\v2. blnV2Scope records which
										' namespace was chosen, and it alone decides which
										' GetMountedMedia variant runs for each VM.
										If sWindowsversion.StartsWith("6.0") Or sWindowsversion.StartsWith("6.1") Then

											oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
											blnV2Scope = False
										Else
											oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
											blnV2Scope = True
										End If

										' Credentials are applied only when both are non-empty and
										' the host is not the local machine, compared
										' case-insensitively. WMI rejects explicit credentials on
										' local connections.
										If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
											oVMScope.Options.Username = mstrUserName
											oVMScope.Options.Password = mstrPassword
										End If

										' A failed Connect throws, and the per-host Catch below
										' logs the failure against the host name.
										oVMScope.Connect()

										If oVMScope.IsConnected = True Then
											' GetVMState returns a dictionary keyed by VM name,
											' where each value is stored as the row's State.
											VMList = HyperVFunctions.GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsversion, "", Nothing)
											If Not VMList Is Nothing Then
												If VMList.Count > 0 Then
													For Each vm As KeyValuePair(Of String, String) In VMList
														sVMName = vm.Key
														' An entry whose name equals the host name is
														' skipped, so the host itself never gets a DVD row.
														If Not String.Equals(sVMName, sHostName) Then


															rsReportInfo.AddNew()
															rsReportInfo("Domain Name") = sDomain
															Dim VMnames() As String = Nothing
															VMnames = New String(0) {}
															VMnames(0) = sVMName
															' The media, controller and location buffers are
															' reset for each VM. If the media lookup fails, the
															' row is still written, with empty values instead of
															' the previous VM's data.
															strTmpBuff = ""
															sController = ""
															slocation = ""
															Try
																If blnV2Scope Then
																	VMSummaryInformation.GetMountedMedia(sVMName, oVMScope, strTmpBuff, sController, slocation)
																Else
																	VMSummaryInformation.GetMountedMediaforV(sVMName, oVMScope, strTmpBuff, sController, slocation)
																End If

															Catch ex As Exception
																' The failure is logged against the VM name.
																' Execution then falls through to fill and update
																' the row that AddNew already started.
																HyperVFunctions.SetErrorInfo(strDatabaseName, sVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
															End Try
															rsReportInfo("Host Name") = sHostName
															rsReportInfo("VM Name") = sVMName
															rsReportInfo("State") = vm.Value
															rsReportInfo("Mounted Media") = strTmpBuff
															rsReportInfo("Controller") = sController
															rsReportInfo("Location") = slocation
															rsReportInfo("Status Recorded as on") = Date.Now
															rsReportInfo.Update()

														End If
													Next
												End If
											End If

										End If

									Else
										' lngPingStatus starts at 0 for each host, and whatever
										' it holds after the ping is logged as the error number.
										HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
									End If

								Catch ex As Exception
									' A failure anywhere in one host is logged against that host.
									' Execution then continues at GetNextHost, so the loop moves
									' on.
									HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
								End Try
GetNextHost:
								' Progress is counted per host, not per VM, to match the maximum
								' set from the host list count.
								intCount = intCount + 1
								objProcessingDlg.SetProgress(intCount, intRecordCount)
								objHostListRecordSet.MoveNext()

							End While

							' The host list recordset is closed before its connection, and the
							' report recordset before its connection, using the helpers that match
							' the back end.
							If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
								CloseRecordset(objHostListRecordSet, True)
							Else
								mGlob.CloseRecordsetEx(objHostListRecordSet)
							End If
						End If

						If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
							CloseConnection(objHostListConnection)
						Else
							mGlob.CloseDBConnectionEx(objHostListConnection)
						End If
					End If

					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						CloseRecordset(rsReportInfo, True)
					Else
						mGlob.CloseRecordsetEx(rsReportInfo)
					End If

				End If

				If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
					CloseConnection(connReportInfo)
				Else
					mGlob.CloseDBConnectionEx(connReportInfo)
				End If

			End If

		Catch ex As Exception
			' Errors outside the per-host handler land here and are logged against the domain.
			' Both recordset/connection pairs are then closed according to the flags recorded when
			' they were opened.
			HyperVFunctions.SetErrorInfo(strDatabaseName, mstrDomainName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
			CloseReportObjects(objHostListRecordSet, objHostListConnection, blnHostListRsOpen, blnHostListConnOpen)
			CloseReportObjects(rsReportInfo, connReportInfo, blnReportRsOpen, blnReportConnOpen)
		End Try

	End Sub

	''' <summary>
	''' Collects DVD rows for every VM on mstrHostName. The VM list is read before the database is
	''' opened, so an unreachable host or an empty VM list returns without touching the report
	''' table.
	''' </summary>
	Private Sub GetDVDDriveInfoForHost(ByVal strDatabaseName As String)

		Dim blnReportConnOpen As Boolean
		Dim intCount As Integer
		Dim intRecordCount As Integer
		Dim rsReportInfo As Object
		Dim connReportInfo As Object
		rsReportInfo = Nothing
		connReportInfo = Nothing
		Dim bIsHostAlive As Boolean
		Dim blnReportRsOpen As Boolean
		Dim sVMName As String
		Dim sWindowsversion As String

		Dim blnIsHyperVHost As Boolean

		Dim blnV2Scope As Boolean = False
		bIsHostAlive = False
		sVMName = String.Empty
		sWindowsversion = String.Empty

		Try

			Dim oVMScope As System.Management.ManagementScope = Nothing
			Dim oManagementPath As System.Management.ManagementPath = Nothing
			' Starts as an empty dictionary. If the host does not host VMs or the scope does not
			' connect, the loop below has nothing to write.
			Dim HostVMList As New Dictionary(Of String, String)
			Dim sHostName, sDomain, sController, slocation As String
			Dim strTmpBuff As String
			Dim lngPingStatus As Long
			sHostName = mstrHostName
			sDomain = mstrDomainName

			lngPingStatus = 0

			bIsHostAlive = HyperVFunctions.IsHostPinging(sHostName, lngPingStatus)
			If bIsHostAlive = True Then
				blnIsHyperVHost = HyperVFunctions.IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomain)
				If blnIsHyperVHost = True Then
					sWindowsversion = HyperVFunctions.GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
					' This uses the same version test as the domain collector to choose the
					' namespace and the matching GetMountedMedia variant.
					If sWindowsversion.StartsWith("6.0") Or sWindowsversion.StartsWith("6.1") Then

						oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
						blnV2Scope = False
					Else
						oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
						blnV2Scope = True
					End If

					If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
						oVMScope.Options.Username = mstrUserName
						oVMScope.Options.Password = mstrPassword
					End If

					oVMScope.Connect()

					If oVMScope.IsConnected = True Then
						HostVMList = HyperVFunctions.GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsversion, "", Nothing)
						' An empty or missing VM list ends the method here. No error is logged,
						' and nothing has been opened yet, so there is nothing to close.
						If Not HostVMList Is Nothing AndAlso HostVMList.Count > 0 Then
							intRecordCount = HostVMList.Count
						Else
							Exit Sub
						End If
					End If

				End If
			Else
				' An unreachable host is logged with the ping status and the method returns before
				' any database work.
				HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetDVDDriveReportForHost", "DVDDrive", Me.TimeStamp)
				Exit Sub
			End If

			objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
			objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrDomainName) & "...")
			objProcessingDlg.SetProgress(intCount, intRecordCount)

			'Establish a connection with the database and create a recordset
			If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
				blnReportConnOpen = OpenConnection(connReportInfo, strDatabaseName)
				blnReportRsOpen = OpenRecordSet(rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2", connReportInfo, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
			Else
				blnReportConnOpen = OpenDBConnectionEx(connReportInfo, strDatabaseName)
				blnReportRsOpen = OpenRecordsetEx(connReportInfo, rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2")
			End If

			If blnReportConnOpen = True Then
				If blnReportRsOpen = True Then

					Try
						' Messages are pumped once before the loop, not once per VM.
						If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

						For Each HostVM As KeyValuePair(Of String, String) In HostVMList
							' After a cancel, the remaining entries are still iterated but neither
							' written nor counted.
							If Not mblnReportCollectionCanceled Then
								sVMName = HostVM.Key

								If Not String.Equals(sVMName, sHostName) Then


									rsReportInfo.AddNew()
									rsReportInfo("Domain Name") = sDomain
									Dim VMnames() As String = Nothing
									VMnames = New String(0) {}
									VMnames(0) = sVMName
									strTmpBuff = ""
									sController = ""
									slocation = ""
									Try
										If blnV2Scope Then
											VMSummaryInformation.GetMountedMedia(sVMName, oVMScope, strTmpBuff, sController, slocation)
										Else
											VMSummaryInformation.GetMountedMediaforV(sVMName, oVMScope, strTmpBuff, sController, slocation)
										End If

									Catch ex As Exception
										HyperVFunctions.SetErrorInfo(strDatabaseName, sVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
									End Try
									rsReportInfo("Host Name") = sHostName
									rsReportInfo("VM Name") = sVMName
									rsReportInfo("State") = HostVM.Value
									rsReportInfo("Mounted Media") = strTmpBuff
									rsReportInfo("Controller") = sController
									rsReportInfo("Location") = slocation
									rsReportInfo("Status Recorded as on") = Date.Now
									rsReportInfo.Update()

								End If
								' Skipped host-named entries are counted too, so a full run
								' reaches the maximum set from HostVMList.Count.
								intCount = intCount + 1
								objProcessingDlg.SetProgress(intCount, intRecordCount)
							End If
						Next
					Catch ex As Exception
						' A failure inside the loop stops the remaining VMs. Execution still falls
						' through to close the report recordset and connection.
						HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReportForHost", "DVDDrive", Me.TimeStamp)
					End Try


					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						CloseRecordset(rsReportInfo, True)
					Else
						mGlob.CloseRecordsetEx(rsReportInfo)
					End If

				End If

				If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
					CloseConnection(connReportInfo)
				Else
					mGlob.CloseDBConnectionEx(connReportInfo)
				End If

			End If
		Catch ex As Exception
			HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReportForHost", "DVDDrive", Me.TimeStamp)
		End Try

	End Sub


	''' <summary>
	''' Writes at most one row, for mstrVMName on mstrHostName. The host's full VM list is fetched
	''' only to look up that VM's state.
	''' </summary>
	Private Sub GetDVDDriveInfoForVM(ByVal strDatabaseName As String)

		Dim blnReportConnOpen As Boolean
		Dim intCount As Integer
		Dim intRecordCount As Integer
		Dim rsReportInfo As Object
		Dim connReportInfo As Object
		rsReportInfo = Nothing
		connReportInfo = Nothing
		Dim bIsHostAlive As Boolean
		Dim blnReportRsOpen As Boolean
		Dim sVMName As String
		Dim sWindowsversion As String

		Dim blnIsHyperVHost As Boolean

		Dim blnV2Scope As Boolean = False
		bIsHostAlive = False
		sVMName = String.Empty
		sWindowsversion = String.Empty


		Try

			Dim oVMScope As System.Management.ManagementScope = Nothing
			Dim oManagementPath As System.Management.ManagementPath = Nothing
			Dim HostVMList As New Dictionary(Of String, String)
			Dim sHostName, sDomain, sController, slocation As String
			Dim strTmpBuff As String
			Dim lngPingStatus As Long
			sHostName = mstrHostName
			sDomain = mstrDomainName
			sVMName = mstrVMName

			lngPingStatus = 0

			bIsHostAlive = HyperVFunctions.IsHostPinging(sHostName, lngPingStatus)
			If bIsHostAlive = True Then
				blnIsHyperVHost = HyperVFunctions.IsHostingComputerSystem(sHostName, mstrUserName, mstrPassword, sDomain)
				If blnIsHyperVHost = True Then
					sWindowsversion = HyperVFunctions.GetWindowsVersion(sHostName, mstrUserName, mstrPassword)
					If sWindowsversion.StartsWith("6.0") Or sWindowsversion.StartsWith("6.1") Then

						oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization")
						blnV2Scope = False
					Else
						oVMScope = New System.Management.ManagementScope("\\" & sHostName & "\root\virtualization\v2")
						blnV2Scope = True
					End If

					If Not String.IsNullOrEmpty(mstrUserName) And Not String.IsNullOrEmpty(mstrPassword) And Not sHostName.Equals(System.Environment.MachineName, StringComparison.CurrentCultureIgnoreCase) Then
						oVMScope.Options.Username = mstrUserName
						oVMScope.Options.Password = mstrPassword
					End If

					oVMScope.Connect()

					If oVMScope.IsConnected = True Then
						HostVMList = HyperVFunctions.GetVMState(sHostName, mstrUserName, mstrPassword, sWindowsversion, "", Nothing)
						If Not HostVMList Is Nothing AndAlso HostVMList.Count > 0 Then
							' Only one VM is written, so the progress maximum is 1.
							intRecordCount = 1
						Else
							Exit Sub
						End If
					Else
						' When the scope does not connect, the current Err values are logged
						' against the host before returning.
						HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReportforVM", "DVDDrive", Me.TimeStamp)
						Exit Sub
					End If
				End If
			Else
				HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, lngPingStatus, "Unable to Bind to computer", MODULE_NAME, "GetDVDDriveReportforVM", "DVDDrive", Me.TimeStamp)
				Exit Sub
			End If

			objProcessingDlg.SetMaxProgressBarValue(intRecordCount)
			objProcessingDlg.SetReportDescription("Collecting " & mstrTabName & " Information for " & Quotes(mstrVMName) & "...")
			objProcessingDlg.SetProgress(intCount, intRecordCount)

			'Establish a connection with the database and create a recordset
			If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
				blnReportConnOpen = OpenConnection(connReportInfo, strDatabaseName)
				blnReportRsOpen = OpenRecordSet(rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2", connReportInfo, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic, mGlob.CursorLocationEnum.adUseClient)
			Else
				blnReportConnOpen = OpenDBConnectionEx(connReportInfo, strDatabaseName)
				blnReportRsOpen = OpenRecordsetEx(connReportInfo, rsReportInfo, "select * from " & GetSQLTablesPrefixName("DVDDrive", Me.TimeStamp) & "tblVMDVDDriveInfo where 1=2")
			End If

			If blnReportConnOpen = True Then
				If blnReportRsOpen = True Then

					Try

						If ApplicationState.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

						objProcessingDlg.SetReportDescription(String.Format("Collecting {0} Information for {1}... {2}Processing: {3}", mstrTabName, Quotes(mstrHostName), vbNewLine, mstrVMName))


						' Both conditions are evaluated because And does not short-circuit. No row
						' is added when the VM name equals the host name or a cancel has been
						' flagged.
						If Not String.Equals(mstrVMName, sHostName) And Not mblnReportCollectionCanceled Then
							' If the VM is not in the host's list, this lookup throws before
							' AddNew runs. The Catch below logs it, and no row is added.
							Dim strVMState As String = HostVMList(mstrVMName).ToString
							rsReportInfo.AddNew()
							rsReportInfo("Domain Name") = sDomain
							Dim VMnames() As String = Nothing
							VMnames = New String(0) {}
							VMnames(0) = sVMName
							strTmpBuff = ""
							sController = ""
							slocation = ""
							Try
								If blnV2Scope Then
									VMSummaryInformation.GetMountedMedia(sVMName, oVMScope, strTmpBuff, sController, slocation)
								Else
									VMSummaryInformation.GetMountedMediaforV(sVMName, oVMScope, strTmpBuff, sController, slocation)
								End If

							Catch ex As Exception
								HyperVFunctions.SetErrorInfo(strDatabaseName, sVMName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReport", "DVDDrive", Me.TimeStamp)
							End Try
							rsReportInfo("Host Name") = sHostName
							rsReportInfo("VM Name") = sVMName
							rsReportInfo("State") = strVMState
							rsReportInfo("Mounted Media") = strTmpBuff
							rsReportInfo("Controller") = sController
							rsReportInfo("Location") = slocation
							rsReportInfo("Status Recorded as on") = Date.Now
							rsReportInfo.Update()
							intCount = intCount + 1
							objProcessingDlg.SetProgress(intCount, intRecordCount)

						End If

					Catch ex As Exception
						HyperVFunctions.SetErrorInfo(strDatabaseName, sHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReportforVM", "DVDDrive", Me.TimeStamp)
					End Try


					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						CloseRecordset(rsReportInfo, True)
					Else
						mGlob.CloseRecordsetEx(rsReportInfo)
					End If

				End If

				If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
					CloseConnection(connReportInfo)
				Else
					mGlob.CloseDBConnectionEx(connReportInfo)
				End If

			End If
		Catch ex As Exception
			HyperVFunctions.SetErrorInfo(strDatabaseName, mstrHostName, mstrTabName, mstrTabName, Err.Number, Err.Description, MODULE_NAME, "GetDVDDriveReportforVM", "DVDDrive", Me.TimeStamp)
			' The report pair is closed only if it was opened. When failures happen before the
			' database work, both flags are still False and nothing is closed.
			CloseReportObjects(rsReportInfo, connReportInfo, blnReportRsOpen, blnReportConnOpen)
		End Try

	End Sub

	''' <summary>
	''' Closes only the objects whose open flags are True, always the recordset before its
	''' connection. It uses the MDB helpers or the mGlob Ex helpers depending on the back end.
	''' </summary>
	Private Sub CloseReportObjects(ByRef rs As Object, ByRef conn As Object, ByVal blnRsOpen As Boolean, ByVal blnConnOpen As Boolean)
		If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
			If blnRsOpen Then CloseRecordset(rs, True)
			If blnConnOpen Then CloseConnection(conn)
		Else
			If blnRsOpen Then mGlob.CloseRecordsetEx(rs)
			If blnConnOpen Then mGlob.CloseDBConnectionEx(conn)
		End If
	End Sub
End Class
End Namespace
