' Supplies the query pieces for one report category and drives its data collection. Collect reads
' the stored report status first. On a refresh, or when the user confirms, it deletes the earlier
' rows and status row for the current domain, host or VM. It then passes the resource names,
' credentials and connection object to the DataCom VMSettingsInfo collector. Collect also stores
' the host name and the collector's field list in fields that DbName and Query read later, so
' Collect must run before Query or DefaultQuery can build a usable statement.
Imports Hyper_V_Suite_Common

<System.Runtime.InteropServices.ProgId("VMSettingsInfo_NET.VMSettingsInfo")> _
Public Class VMSettingsInfo
	Const ModuleName As String = "VMSettingsInfo"
	Private m_DataHandler As DataHandler
	Private m_ConnectionMGRObject As Object
	Private m_ConnectAsUserName As String
	Private m_ConnectAsUserPassword As String
	Private m_EnumMode As Integer
	''' <summary>
	''' Set only inside Collect and used by DbName to build the per-host table name, so it is empty
	''' until Collect has run.
	''' </summary>
	Private m_HostName As String
	''' <summary>
	''' Holds the select list read back from the collector after CollectData; Query uses it in place
	''' of Fields.
	''' </summary>
	Private m_VMField As String
	''' <summary>
	''' Passed unchanged to the collector in Collect.
	''' </summary>
	Private m_VMScheDuleCollection As List(Of String)

	Public WriteOnly Property ScheduleVMCollection() As List(Of String)
		Set(ByVal value As List(Of String))
			m_VMScheDuleCollection = value
		End Set
	End Property

	Public Property VMField() As String
		Get
			VMField = m_VMField
		End Get
		Set(ByVal Value As String)
			m_VMField = Value
		End Set
	End Property

	Public Property EnumMode() As Integer
		Get
			EnumMode = m_EnumMode
		End Get
		Set(ByVal Value As Integer)
			m_EnumMode = Value
		End Set
	End Property

	Public Property ConnectAsUserName() As String
		Get
			ConnectAsUserName = m_ConnectAsUserName
		End Get
		Set(ByVal Value As String)
			m_ConnectAsUserName = Value
		End Set
	End Property

	Public Property ConnectAsUserPassword() As String
		Get
			ConnectAsUserPassword = m_ConnectAsUserPassword
		End Get
		Set(ByVal Value As String)
			m_ConnectAsUserPassword = Value
		End Set
	End Property

	Public WriteOnly Property ConnectionMGRObject() As Object
		Set(ByVal Value As Object)
			m_ConnectionMGRObject = Value
		End Set
	End Property

	Public ReadOnly Property Categories() As String()
		Get
			' Exactly one category is offered, and the getter returns a clone so callers cannot
			' change the array.
			Dim arrCategories(0) As String
			arrCategories(0) = "Summary"

			Categories = arrCategories.Clone
		End Get
	End Property

	Public WriteOnly Property GObj_DataHandler() As Object
		Set(ByVal Value As Object)
			m_DataHandler = Value
		End Set
	End Property

	Private ReadOnly Property DbName() As String
		Get
			On Error GoTo LocalError

			' The tab key is the trimmed text after the first hyphen in GStr_Tab, e.g. "Host -
			' VMSettings" gives "VMSettings"; with no hyphen InStr returns 0 and the whole string
			' is matched.
			Select Case Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1).Trim
				Case "VMSettings"
					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						Dim SourceName As String = m_HostName & "-" & "tblAllSettingInfo"
						DbName = "From [" & SourceName & "]"
					Else
						Dim SourceName As String = m_HostName & "-" & "tblAllSettingInfo"
						' On SQL Server the per-host table is database- and dbo-qualified and
						' carries the prefix from the table timestamp, e.g. host HV1 gives
						' "[db].dbo.[<prefix>HV1-tblAllSettingInfo]".
						DbName = " From [" & ADConnectionManager.GetSQLDBName & "].dbo." & "[" & mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & SourceName & "]"
					End If

				'20-Dec-2008-Begin-Changes for Reports Grouping requirement- Replace Configuration by AllSettings
				Case "All Settings"
					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						Dim SourceName As String = m_HostName & "-" & "tblAllSettingInfo"
						DbName = "From [" & SourceName & "]"
					Else
						Dim SourceName As String = m_HostName & "-" & "tblAllSettingInfo"
						' Unlike the VMSettings tab, this SQL name uses the same per-host table
						' but adds no timestamp prefix.
						DbName = " From [" & ADConnectionManager.GetSQLDBName & "].dbo.[" & SourceName & "]"
					End If
				'20-Dec-2008-End-Changes for Reports Grouping requirement- Replace Configuration by AllSettings
			End Select
			' A tab matching neither case leaves DbName unassigned, so the query gets no From
			' clause.
			Exit Property
LocalError:
			' After logging, the property returns whatever was assigned before the error.
			WriteToLog(Err.Number, Err.Description, ModuleName, "From")
		End Get
	End Property

	Public ReadOnly Property Fields() As String
		Get
			On Error GoTo LocalError

			Select Case Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1).Trim
				Case "VMSettings"
					' Only the VMSettings tab selects all columns; every other tab yields an empty
					' field list.
					Fields = "*"
				Case Else
					Fields = ""
			End Select
			Exit Property
LocalError:
			WriteToLog(Err.Number, Err.Description, ModuleName, "Fields")
		End Get
	End Property

	Public ReadOnly Property Tables() As String()
		Get
			On Error GoTo LocalError

			Dim arrTables() As String = Nothing
			Select Case Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1).Trim
				Case "VMSettings"
					ReDim arrTables(0)
					' Both branches build the same one-element array, so the delete loop in
					' Collect runs exactly once.
					arrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & "tblVMAllSettingInfo]"
				Case Else
					ReDim arrTables(0)
					arrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & "tblVMAllSettingInfo]"
			End Select

			Tables = arrTables.Clone
			Exit Property
LocalError:
			WriteToLog(Err.Number, Err.Description, ModuleName, "Tables")
		End Get
	End Property

	Private ReadOnly Property Cust() As String
		Get
			Cust = modGlob.GetCustom(m_DataHandler)
		End Get
	End Property

	Private ReadOnly Property Filter() As String
		Get
			Filter = modGlob.GetFilter(m_DataHandler)
		End Get
	End Property

	Public ReadOnly Property DefaultQuery() As String
		Get
			' Fields is joined straight onto DbName with no extra separator.
			DefaultQuery = "Select " & " " & Fields & DbName
		End Get
	End Property

	Public ReadOnly Property Query() As String
		Get
			Dim strCustom As String
			Dim strFilter As String

			strCustom = Cust
			If Len(strCustom) = 0 Then strCustom = Fields

			strFilter = Filter
			' A non-empty filter is appended with a leading " And ".
			If Len(strFilter) <> 0 Then
				strFilter = " And " & strFilter
			End If
			' Selects VMField, the list returned by the collector, rather than Fields, and sorts
			' by [S No].
			Query = "Select " & " " & VMField & DbName & strFilter & "ORDER BY [S No]"
		End Get
	End Property

	Public ReadOnly Property IsFiltered() As Boolean
		Get
			Dim strFilter As String

			strFilter = modGlob.GetFilter(m_DataHandler)
			' Len of the trimmed filter converts to True when nonzero, so a filter of only spaces
			' counts as unfiltered.
			If Len(Trim$(strFilter)) Then
				IsFiltered = True
			Else
				IsFiltered = False
			End If
		End Get
	End Property

	Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean

		On Error GoTo LocalError

		Dim blnShowMessage As Boolean
		' Message boxes are shown only when a positive window handle is passed.
		blnShowMessage = lngWndHandle > 0

		Dim iI As Short
		Dim Msg As MsgBoxResult

		Dim objVMSettings As Hyper_V_Suite_Reporter_DataCom.VMSettingsInfo
		Dim strDbName As String
		Dim strCollectionKey As String
		Dim strResource As String

		With m_DataHandler
			strResource = m_DataHandler.GStr_Resource
			strCollectionKey = m_DataHandler.CollectionKey
			' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called
			' whichever back end is active.
			strDbName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, m_DataHandler.DbName(strResource), m_DataHandler.SingleSQLDbName(strResource))
			' The result stays True on every path except a Cancel answer, or an error raised
			' before this line.
			Collect = True
			If blnRefreshData = False Then
				' The status source is the host name for host resources, else the VM name for VM
				' resources, else the domain name.
				strStatus = modGlob.GetReportStatus(IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain)), strCollectionKey, strDbName, blnShowMessage, .GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
				Select Case strStatus
					' Data already marked Error or Done is reused, and nothing is deleted or
					' recollected.
					Case "Error", "Done"
						Collect = True
						Exit Function
					Case "Canceled"
						Collect = True
						' Without a window there is no prompt, and canceled data is left as it is.
						If Not blnShowMessage Then
							Exit Function
						End If

						Msg = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data ?", MsgBoxStyle.DefaultButton1 + vbQuestion + vbYesNoCancel, GStr_MsgCap)
						' Cancel returns False, No returns True and keeps the old data, and Yes
						' falls through to the delete step.
						If Msg = MsgBoxResult.Cancel Then
							Collect = False
							Exit Function
						ElseIf Msg = MsgBoxResult.No Then
							Exit Function
						ElseIf Msg = MsgBoxResult.Yes Then

						End If
				End Select
			End If

			' Msg keeps its default unless the prompt ran, so a non-refresh call with any other
			' status skips the deletes but still runs the collector.
			If blnRefreshData OrElse Msg = MsgBoxResult.Yes Then
				' Removes earlier rows for the current resource from each report table, using Zap
				' for MDB and ZapSQLTable for SQL Server.
				For iI = 0 To UBound(Tables)
					If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
						If IS_RESOURCE_DOMAIN Then
							modGlob.Zap(Tables(iI), .DbName("."), "[Domain Name]" & "=" & modGlob.Quotes(.GStr_Domain))
						ElseIf IS_RESOURCE_HOST Then
							modGlob.Zap(Tables(iI), .DbName("."), "[Host Name]" & "=" & modGlob.Quotes(.GStr_Host))
						ElseIf IS_RESOURCE_VM Then
							modGlob.Zap(Tables(iI), .DbName("."), "[VM Name]" & "=" & modGlob.Quotes(.Gstr_VM))
						End If
					Else
						If IS_RESOURCE_DOMAIN Then
							modGlob.ZapSQLTable(Tables(iI), .SingleSQLDbName("."), "[Domain Name]" & "=" & modGlob.Quotes(.GStr_Domain))
						ElseIf IS_RESOURCE_HOST Then
							modGlob.ZapSQLTable(Tables(iI), .SingleSQLDbName("."), "[Host Name]" & "=" & modGlob.Quotes(.GStr_Host))
						ElseIf IS_RESOURCE_VM Then
							modGlob.ZapSQLTable(Tables(iI), .SingleSQLDbName("."), "[VM Name]" & "=" & modGlob.Quotes(.Gstr_VM))
						End If
					End If
				Next

				' Also clears the status row keyed by source name and CollectionKey; on SQL Server
				' the status table name carries the timestamp prefix.
				If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
					If IS_RESOURCE_DOMAIN Then
						modGlob.Zap("tblStatus", .DbName("."), "Src" & "=" & modGlob.Quotes(.GStr_Domain) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					ElseIf IS_RESOURCE_HOST Then
						modGlob.Zap("tblStatus", .DbName("."), "Src" & "=" & modGlob.Quotes(.GStr_Host) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					ElseIf IS_RESOURCE_VM Then
						modGlob.Zap("tblStatus", .DbName("."), "Src" & "=" & modGlob.Quotes(.Gstr_VM) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					End If
				Else
					If IS_RESOURCE_DOMAIN Then
						modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src" & "=" & modGlob.Quotes(.GStr_Domain) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					ElseIf IS_RESOURCE_HOST Then
						modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src" & "=" & modGlob.Quotes(.GStr_Host) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					ElseIf IS_RESOURCE_VM Then
						modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("VMSettings", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src" & "=" & modGlob.Quotes(.Gstr_VM) & " And " & "ReportName" & "=" & modGlob.Quotes(.CollectionKey))
					End If
				End If
			End If

			' The collector receives the app path, the resource names, the credentials, the shared
			' connection object, an error log file in the app path, and the timestamp.
			objVMSettings = New Hyper_V_Suite_Reporter_DataCom.VMSettingsInfo
			With objVMSettings
				.AppPath = m_DataHandler.GStr_Path
				.DomainName = m_DataHandler.GStr_Domain
				.ConnectAsUser = Me.ConnectAsUserName
				.HostName = m_DataHandler.GStr_Host
				.VMName = m_DataHandler.Gstr_VM
				' This is the only place m_HostName is set, and DbName depends on it.
				m_HostName = m_DataHandler.GStr_Host
				.ConnectAsPassword = ConnectAsUserPassword
				.ConnectionMGRObject = Me.m_ConnectionMGRObject
				.ErrorLogFileName = m_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
				.EnumMode = EnumMode
				.TimeStamp = m_DataHandler.Gstr_TableTimeStamp
				.ScheduleVMCollection = m_VMScheDuleCollection
				.CollectData(strCollectionKey, strResource, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
				' The collector's field list is stored for Query.
				VMField = .Field
			End With
		End With

LocalExit:
		' Both normal completion and the error handler end here, and the status is read again into
		' strStatus.
		objVMSettings = Nothing
		' Resume Next stops a failure in the status re-read from raising out of Collect.
		On Error Resume Next
		If IS_RESOURCE_DOMAIN Then
			strStatus = modGlob.GetReportStatus((m_DataHandler.GStr_Domain), strCollectionKey, strDbName, blnShowMessage, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
		ElseIf IS_RESOURCE_HOST Then
			strStatus = modGlob.GetReportStatus((m_DataHandler.GStr_Host), strCollectionKey, strDbName, blnShowMessage, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
		ElseIf IS_RESOURCE_VM Then
			strStatus = modGlob.GetReportStatus((m_DataHandler.Gstr_VM), strCollectionKey, strDbName, blnShowMessage, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
		End If
		Exit Function
LocalError:
		' The error is logged and control resumes at LocalExit, so the function returns the result
		' it held when the error occurred.
		WriteToLog(Err.Number, Err.Description, ModuleName, "Collect")
		Resume LocalExit
	End Function
End Class
