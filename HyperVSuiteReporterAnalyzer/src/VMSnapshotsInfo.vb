' Builds the SQL for the VM snapshot report and runs its data collection. A category is read from
' the text after the first hyphen of the data handler's tab name, and FromClause, Fields and
' Tables each map that category to one snapshot table or column list. FromClause uses a bare table
' name for the MDB backend and a database-qualified, prefixed name for SQL. Query and DefaultQuery
' join these pieces; Query also adds custom columns, the user filter and a host or VM condition
' that depends on the current scope. Collect reads the stored report status, may clear the scope's
' rows and status row through Tables, hands its settings to a collector object, and then reads the
' status again. The data handler must be set through GObj_DataHandler before any of these members
' is read, because every one of them reads it.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports Hyper_V_Suite_Common

''' <summary>
''' COM callers can create this class by the ProgId given here.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VMSnapshotsInfo")> Public Class VMSnapshotsInfo
    ''' <summary>
    ''' Class name passed to WriteToLog, so logged errors show which class raised them; each error
    ''' handler adds its own member name.
    ''' </summary>
    Const cn As String = "VmSnapshotsInfo"
	''' <summary>
	''' Supplies tab, domain, host, VM, time stamp, path and database names to every query member
	''' and to Collect, so it must be set before any of them is read.
	''' </summary>
	Private mGobj_DataHandler As DataHandler
	''' <summary>
	''' Held only to be handed to the collector object in Collect.
	''' </summary>
	Private mConnectionManagerObj As Object
    Private mstrConnectAsUserName As String 'class level variable holds user name 
    Private mstrConnectAsUserPassword As String 'class level variable holds password
    ''' <summary>
    ''' Passed unchanged to the collector object in Collect.
    ''' </summary>
    Private mlngEnumMode As Integer ' class level variable holds enumeration mode


    Public Property EnumMode() As Integer            'Input/Output property that sets enumeration mode
        Get
            EnumMode = mlngEnumMode
        End Get
        Set(ByVal Value As Integer)
            mlngEnumMode = Value
        End Set
    End Property


    Public Property ConnectAsUserName() As String   'Input/Output property that sets user name 
        Get
            ConnectAsUserName = mstrConnectAsUserName

        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserName = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given and copied to the collector object in Collect.
    ''' </summary>
    Public Property ConnectAsUserPassword() As String  'Input/Output property that sets the password 
        Get
            ConnectAsUserPassword = mstrConnectAsUserPassword

        End Get
        Set(ByVal Value As String)
            mstrConnectAsUserPassword = Value
        End Set
    End Property


    Public WriteOnly Property ConnectionMGRObject() As Object 'Input only property that sets the connection manager COM object
        Set(ByVal Value As Object)
            mConnectionManagerObj = Value
        End Set
    End Property


	''' <summary>
	''' The parameter is typed Object but is stored in a DataHandler field; with Option Strict Off
	''' the conversion happens at run time, so a value of another type raises an
	''' InvalidCastException on assignment.
	''' </summary>
	Public WriteOnly Property GObj_DataHandler As Object
		Set(ByVal Value As Object)
            mGobj_DataHandler = Value
        End Set
    End Property


    ''' <summary>
    ''' Lists only "Summary", although the query members also recognise Memory, Network, Processor,
    ''' Replication, Integration Services, Management Actions, Show All and Permissions. Each read
    ''' builds a new array and returns a clone of it, so callers may change the result.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim arrCat(0) As String
            arrCat(0) = "Summary"
            Categories = arrCat.Clone
        End Get
    End Property


    ' VM snapshot collection specific property
    Private mScheduleVMCollection As List(Of String) ' VMs collection for report schedule case.
    ''' <summary>
    ''' The list reference is stored as given, so later changes the caller makes to that list are
    ''' visible through this field.
    ''' </summary>
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mScheduleVMCollection = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the FROM part with a domain WHERE condition for the current category. The category is
    ''' the text after the first hyphen of GStr_Tab, trimmed. For a tab of "Snapshots - Memory",
    ''' InStr finds the hyphen at 11, Mid starts at 12 and gives " Memory", and Trim leaves
    ''' "Memory". With no hyphen, InStr returns 0 and Mid starts at 1, so the whole tab name is
    ''' compared.
    ''' </summary>
    Private ReadOnly Property FromClause As String
        Get
            Dim strCat As String                  ' Catagory string
            On Error GoTo HandlerErr
            strCat = Mid(mGobj_DataHandler.GStr_Tab, InStr(mGobj_DataHandler.GStr_Tab, "-") + 1)
            strCat = strCat.Trim
            If strCat = "Summary" Then
                ' MDB names the table alone, while SQL qualifies it as [database].dbo.[prefix +
                ' table], with the prefix taken from GetSQLTablesPrefixName for "Snapshots" and
                ' the handler's table time stamp. Every branch limits rows to the handler's
                ' domain.
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotsInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotsInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Memory" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotMemoryInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotMemoryInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Network" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotNetworkInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotNetworkInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf Trim(strCat) = "Processor" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotProcessorInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotProcessorInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Replication" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotReplicationInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotReplicationInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Integration Services" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotIntegrationInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotIntegrationInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Management Actions" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotManagementInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotManagementInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Show All" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotAllInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotAllInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            ElseIf strCat = "Permissions" Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    FromClause = "From " & "tblSnapshotsACLInfo" & " Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                Else
                    FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotsACLInfo" & "] Where [Domain Name]=" & modGlob.Quotes(mGobj_DataHandler.GStr_Domain)
                End If
            Else
                ' An unrecognised category gives an empty clause.
                FromClause = ""
            End If
            Exit Property
' The error is logged under "From"; execution then reaches End Get, so the property returns
' whatever was assigned before the failure, or Nothing if no branch ran.
HandlerErr:
            mGlob.WriteToLog(Err.Number, Err.Description, cn, "From")
        End Get
    End Property

    ''' <summary>
    ''' Column list for each category, matching the table that FromClause picks for it. Query uses
    ''' it whenever no custom column list is set, and an unrecognised category gives an empty list.
    ''' </summary>
    Public ReadOnly Property Fields() As String
        Get
            Dim strCat As String                  ' Catagory string
            On Error GoTo HandlerErr
            ' The category is derived exactly as in FromClause, so the three members always agree
            ' on the category.
            strCat = Mid(mGobj_DataHandler.GStr_Tab, InStr(mGobj_DataHandler.GStr_Tab, "-") + 1)
            strCat = strCat.Trim
            If strCat = "Summary" Then
                Fields = "[Host Name], [VM Name], [State], [Snapshot Name], [Creation Time], [Snapshot Path], [Status Recorded as on]"
            ElseIf strCat = "Memory" Then
                Fields = "[Host Name] , [VM Name] , [Snapshot Name] , " & _
                "[Startup Memory] , [Dynamic Memory Enabled] , [Minimum Memory] , " & _
                "[Maximum Memory] , [Memory Buffer] , [Memory Weight] , [Status Recorded as on]"
            ElseIf strCat = "Network" Then
                Fields = "[Host Name] , [VM Name] ," & _
                "[Snapshot Name] ," & _
                "[Adapter] , [Connection] , [Connection Type] , " & _
                "[MAC Address Spoofing] , [DHCP Guard] , [Router Guard] , " & _
                "[Port Mirroring Mode] , [NIC Teaming] , [Status Recorded as on]"
            ElseIf strCat = "Processor" Then
                Fields = "[Host Name] , [VM Name] , [Snapshot Name] , " & _
                "[Number of Processors] , [Virtual machine reserve (Percentage)]" & _
                " , [Virtual machine limit (Percentage)] , [Relative weight] , [Status Recorded as on] "
            ElseIf strCat = "Replication" Then
                Fields = "[Host Name] , [VM Name] , [Snapshot Name] ," & _
                 "[Replication Type] , [Replication State] , [Replication Health] , [Current Primary Server] , [Current Replica Server] , [Last synchronized at] , [Status Recorded as on]"
            ElseIf strCat = "Integration Services" Then
                Fields = "[Host Name] , [VM Name] , [Snapshot Name] , " & _
                 "[Operating system shutdown] , [Time synchronization] , [Data Exchange] , " & _
                 "[Heartbeat] , [Backup (Volume snapshot)] , [Status Recorded as on]"
            ElseIf strCat = "Management Actions" Then
                Fields = "[Host Name]  , [VM Name] , [Snapshot Name] , [Automatic Start Action] ," & _
                 " [Automatic Start Delay] , [Automatic Stop Action]  ,  [Status Recorded as on]"
            ElseIf strCat = "Show All" Then
                Fields = "[Host Name], [VM Name] , [Snapshot Name]  , [Memory] , " & _
                "[Processor], [Integration Services], [Management Actions], [Status Recorded as on]"
            ElseIf strCat = "Permissions" Then
                ' Only Permissions selects [Domain Name], and only Summary and Permissions select
                ' [State]; the other categories depend on FromClause's domain condition alone.
                Fields = "[Domain Name], [Host Name], [VM Name], [State], [Snapshot Name], [Snapshot Path], [User Name], " & _
                         "[Access Type], [Permission], [Is Inherited], [Status Recorded as on]"
            Else
                Fields = ""
            End If
            Exit Property
HandlerErr:
            ' Errors are logged under "Fields", and the property then returns whatever was
            ' assigned, or Nothing.
            mGlob.WriteToLog(Err.Number, Err.Description, cn, "Fields")
        End Get
    End Property

    ''' <summary>
    ''' Returns the bracketed, prefixed table name for the category as a one-element array, which
    ''' Collect uses to delete old rows. The SQL prefix is applied whatever the backend, whereas
    ''' FromClause uses bare names for MDB.
    ''' </summary>
    Public ReadOnly Property Tables() As String()
        Get
            Dim strTable() As String = Nothing
            Dim strVmSnapshotsInfoTables() As String
            ' Each category reads one table, so the array has one slot; a category that reads more
            ' tables needs this raised and the extra slots filled.
            Const MAX_JOINED_TABLES As Integer = 1
            Dim strCat As String
            On Error GoTo HandlerErr
            strCat = Mid(mGobj_DataHandler.GStr_Tab, InStr(mGobj_DataHandler.GStr_Tab, "-") + 1)
            strCat = strCat.Trim
            If strCat = "Summary" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotsInfo" & "]"
            ElseIf strCat = "Memory" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotMemoryInfo" & "]"
            ElseIf strCat = "Network" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotNetworkInfo" & "]"
            ElseIf strCat = "Processor" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotProcessorInfo" & "]"
            ElseIf strCat = "Replication" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotReplicationInfo" & "]"
            ElseIf strCat = "Integration Services" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotIntegrationInfo" & "]"
            ElseIf strCat = "Management Actions" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotManagementInfo" & "]"
            ElseIf strCat = "Show All" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotAllInfo" & "]"
            ElseIf strCat = "Permissions" Then
                ReDim strTable(MAX_JOINED_TABLES - 1)
                strTable(0) = "[" & mGlob.GetSQLTablesPrefixName("Snapshots", mGobj_DataHandler.Gstr_TableTimeStamp) & "tblSnapshotsACLInfo" & "]"
            End If
            ' If no category matched, strTable is still Nothing, so calling Clone raises an error;
            ' the handler logs it and the property returns Nothing.
            strVmSnapshotsInfoTables = strTable.Clone
            Tables = strVmSnapshotsInfoTables
            Exit Property
HandlerErr:
            mGlob.WriteToLog(Err.Number, Err.Description, cn, "Tables")
        End Get
    End Property
    Private ReadOnly Property Custom() As String
        Get
            ' Custom column list from modGlob for the handler; an empty result makes Query fall
            ' back to Fields.
            Custom = modGlob.GetCustom(mGobj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property Filter() As String
        Get
            ' User filter from modGlob; Query appends it after the domain condition when it is not
            ' empty.
            Filter = modGlob.GetFilter(mGobj_DataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Only the column list and the FROM clause, with no custom columns, no filter and no host or
    ''' VM condition.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            Dim strQry As String
            strQry = "Select " & " " & Fields & FromClause
            DefaultQuery = strQry
        End Get
    End Property

    ''' <summary>
    ''' Custom columns replace Fields when they are set. A non-empty filter is joined with " And "
    ''' because FromClause already ends in a WHERE on the domain name.
    ''' </summary>
    Public ReadOnly Property Query() As String
        Get
            Dim strTmpCustom As String
            Dim strTmpFilter As String
            Dim strTmpQuery As String
            strTmpCustom = Custom
            If Len(strTmpCustom) = 0 Then
                strTmpCustom = Fields
            End If
            strTmpFilter = Filter
            If Len(strTmpFilter) <> 0 Then
                strTmpFilter = " And " & strTmpFilter
            End If
            ' The domain scope needs nothing beyond FromClause's domain condition. The host and VM
            ' scopes add a match on the handler's host or VM name, and any other scope builds the
            ' same query as the domain scope.
            If IS_RESOURCE_DOMAIN Then
                strTmpQuery = "Select " & " " & strTmpCustom & FromClause & strTmpFilter
                Query = strTmpQuery
            ElseIf IS_RESOURCE_HOST Then
                strTmpQuery = "Select " & " " & strTmpCustom & FromClause & strTmpFilter & "And [Host Name]=" & modGlob.Quotes(mGobj_DataHandler.GStrHost)
                Query = strTmpQuery

            ElseIf IS_RESOURCE_VM Then
                strTmpQuery = "Select " & " " & strTmpCustom & FromClause & strTmpFilter & "And [VM Name]=" & modGlob.Quotes(mGobj_DataHandler.GstrVM)
                Query = strTmpQuery
            Else
                strTmpQuery = "Select " & " " & strTmpCustom & FromClause & strTmpFilter
                Query = strTmpQuery
            End If
        End Get
    End Property
    ''' <summary>
    ''' The filter is trimmed before testing, so a filter of only spaces reports False here, while
    ''' Query still appends it because it checks length alone.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strTmpFilter As String
            strTmpFilter = modGlob.GetFilter(mGobj_DataHandler)
            If Len(Trim(strTmpFilter)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' The custom text is trimmed before testing, so custom text of only spaces counts as not
    ''' customised.
    ''' </summary>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strTmpCustom As String
            strTmpCustom = modGlob.GetCustom(mGobj_DataHandler)
            If Len(Trim(strTmpCustom)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the user presses Cancel at the prompt, or when an error occurs before
    ''' Collect is set to True; otherwise it returns True. strStatus holds the last status read, and
    ''' GeneratedDate is passed by reference to every GetReportStatus call.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo HandlerErr
        Dim blnInteractive As Boolean
        Dim strReportDatabase As String
        Dim i As Short
        Dim response As MsgBoxResult
        Dim objVmSnapshotsInfo As Hyper_V_Suite_Reporter_DataCom.VMSnapshotsInfo
        Dim strCollectionKey As String
        Dim strResource As String
        ' A positive window handle marks an interactive run. This enables the MsgBox prompt, and
        ' the flag and the handle are passed on to the status check and to the collector.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        Dim mdlDataHandler As DataHandler
        ' Local reference to the handler; it is cleared after collection, and the code after
        ' resume_1 reads the field instead.
        mdlDataHandler = Me.mGobj_DataHandler
        strResource = Me.mGobj_DataHandler.GStr_Resource
        strCollectionKey = Me.mGobj_DataHandler.CollectionKey
        ' Report database is the per-resource MDB name or the single SQL database name, depending
        ' on the backend. IIf evaluates both arguments, so both DbName and SingleSQLDbName are
        ' called whichever backend is active.
        strReportDatabase = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Me.mGobj_DataHandler.DbName(strResource), Me.mGobj_DataHandler.SingleSQLDbName(strResource))
        ' Set before any early exit, so Error, Done, No and a non-interactive Canceled all return
        ' True.
        Collect = True
        ' A refresh skips the status check and goes straight to deleting old rows.
        If blnRefreshData = True Then
            GoTo RefreshData
        End If
        ' The status is keyed on the name for the current scope: host, VM, or else the domain.
        strStatus = modGlob.GetReportStatus(IIf(IS_RESOURCE_HOST, mdlDataHandler.GStr_Host, IIf(IS_RESOURCE_VM, mdlDataHandler.Gstr_VM, mdlDataHandler.GStr_Domain)), strCollectionKey, strReportDatabase, blnInteractive, mdlDataHandler.GetTableResName(strResource), GeneratedDate, Me.mGobj_DataHandler.Gstr_TableTimeStamp)
        ' Error and Done end the call without collecting anything.
        If strStatus = "Error" Then Exit Function
        If strStatus = "Done" Then Exit Function
        ' A non-interactive run leaves a canceled collection as it is. An interactive run asks:
        ' Yes deletes and collects again, No keeps the existing data, and Cancel returns False.
        If strStatus = "Canceled" Then
            If blnInteractive = False Then
                Exit Function
            Else
                response = MsgBox("The previous data collection was canceled." & vbNewLine & "Do you want to refresh data ?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, mVariables.GStr_MsgCap)
                If response = MsgBoxResult.Cancel Then
                    Collect = False
                    Exit Function
                ElseIf response = MsgBoxResult.No Then
                    Exit Function
                ElseIf response = MsgBoxResult.Yes Then
                    GoTo RefreshData
                End If

            End If
        End If
        ' Any status other than Error, Done or Canceled collects without deleting rows first.
        GoTo CollectData
RefreshData:
        ' Deletes the current scope's rows from each report table, matching on domain, host or VM
        ' name; with no scope flag set, nothing is deleted. Tables is rebuilt on each read,
        ' including each pass of this loop. The database name here comes from DbName(".") or
        ' SingleSQLDbName("."), not from strReportDatabase.
        For i = 0 To UBound(Tables)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If mVariables.IS_RESOURCE_DOMAIN Then
                    modGlob.Zap(Tables(i), mdlDataHandler.DbName("."), "[Domain Name]=" & Quotes(mdlDataHandler.GStr_Domain))
                ElseIf mVariables.IS_RESOURCE_HOST Then
                    modGlob.Zap(Tables(i), mdlDataHandler.DbName("."), "[Host Name]=" & Quotes(mdlDataHandler.GStr_Host))
                ElseIf mVariables.IS_RESOURCE_VM Then
                    modGlob.Zap(Tables(i), mdlDataHandler.DbName("."), "[VM Name]=" & Quotes(mdlDataHandler.Gstr_VM))
                End If
            Else
                If mVariables.IS_RESOURCE_DOMAIN Then
                    modGlob.ZapSQLTable(Tables(i), mdlDataHandler.SingleSQLDbName("."), "[Domain Name]=" & Quotes(mdlDataHandler.GStr_Domain))
                ElseIf mVariables.IS_RESOURCE_HOST Then
                    modGlob.ZapSQLTable(Tables(i), mdlDataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(mdlDataHandler.GStr_Host))
                ElseIf mVariables.IS_RESOURCE_VM Then
                    modGlob.ZapSQLTable(Tables(i), mdlDataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(mdlDataHandler.Gstr_VM))
                End If
            End If
        Next
        ' Also deletes the status row for this source and collection key, so no earlier status for
        ' this scope remains when the status is read after collection. Under SQL the status table
        ' carries the same "Snapshots" prefix as the report tables.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            If mVariables.IS_RESOURCE_DOMAIN Then
                'for case 1
                modGlob.Zap("tblStatus", mdlDataHandler.DbName("."), "Src=" & Quotes(mdlDataHandler.GStr_Domain) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))
            ElseIf mVariables.IS_RESOURCE_HOST Then
                'for case 2
                modGlob.Zap("tblStatus", mdlDataHandler.DbName("."), "Src=" & Quotes(mdlDataHandler.GStr_Host) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))
            ElseIf mVariables.IS_RESOURCE_VM Then
                'for case 2
                modGlob.Zap("tblStatus", mdlDataHandler.DbName("."), "Src=" & Quotes(mdlDataHandler.Gstr_VM) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))

            End If
        Else
            ' For the SQL backend the status table name takes the prefix for "Snapshots".
            If mVariables.IS_RESOURCE_DOMAIN Then
                'for case 1
                modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("Snapshots", Me.mGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mdlDataHandler.SingleSQLDbName("."), "Src=" & Quotes(mdlDataHandler.GStr_Domain) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))
            ElseIf mVariables.IS_RESOURCE_HOST Then
                modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("Snapshots", Me.mGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mdlDataHandler.SingleSQLDbName("."), "Src=" & Quotes(mdlDataHandler.GStr_Host) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))
            ElseIf mVariables.IS_RESOURCE_VM Then
                modGlob.ZapSQLTable(mGlob.GetSQLTablesPrefixName("Snapshots", Me.mGobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mdlDataHandler.SingleSQLDbName("."), "Src=" & Quotes(mdlDataHandler.Gstr_VM) & " And " & "ReportName=" & Quotes(mdlDataHandler.CollectionKey))

            End If
        End If
' Reached after a refresh, after a Yes at the prompt, or directly from the status check. The
' collector gets location, scope names, credentials, the connection manager, a log path, the
' enumeration mode and the time stamp before CollectData runs.
CollectData:
            objVmSnapshotsInfo = New Hyper_V_Suite_Reporter_DataCom.VMSnapshotsInfo
            objVmSnapshotsInfo.AppPath = mdlDataHandler.GStr_Path
            objVmSnapshotsInfo.DomainName = mdlDataHandler.GStr_Domain
            objVmSnapshotsInfo.HostName = mdlDataHandler.GStr_Host
            objVmSnapshotsInfo.VMName = mdlDataHandler.Gstr_VM
            objVmSnapshotsInfo.ConnectAsUser = Me.ConnectAsUserName
            objVmSnapshotsInfo.ConnectAsPassword = Me.ConnectAsUserPassword
            objVmSnapshotsInfo.ConnectionMGRObject = mConnectionManagerObj
            ' The log file name is joined straight onto GStr_Path, so that path must already end
            ' with a separator.
            objVmSnapshotsInfo.ErrorLogFileName = mdlDataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            objVmSnapshotsInfo.EnumMode = EnumMode
            objVmSnapshotsInfo.TimeStamp = mdlDataHandler.Gstr_TableTimeStamp
            ' The collection key is passed as both the first and the third argument, and the
            ' refresh flag, window handle, scan option and profile name are passed on unchanged.
            objVmSnapshotsInfo.CollectData(strCollectionKey, strResource, strCollectionKey, strReportDatabase, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
            ' The local reference is cleared here, which is why the status read below uses the
            ' field instead.
            mdlDataHandler = Nothing
    ' Reached after normal collection and, through Resume, after any error. Later errors are
    ' ignored, so the final status read still runs.
    resume_1:
        objVmSnapshotsInfo = Nothing
        On Error Resume Next
        ' As in the first check, the status source follows the scope: domain, host or VM name.
        ' With no scope flag set, strStatus keeps its earlier value.
        If IS_RESOURCE_DOMAIN Then
            strStatus = modGlob.GetReportStatus(mGobj_DataHandler.GStr_Domain, strCollectionKey, strReportDatabase, blnInteractive, mGobj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mGobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = modGlob.GetReportStatus(mGobj_DataHandler.GStr_Host, strCollectionKey, strReportDatabase, blnInteractive, mGobj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mGobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = modGlob.GetReportStatus(mGobj_DataHandler.Gstr_VM, strCollectionKey, strReportDatabase, blnInteractive, mGobj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mGobj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
' Logs the error under "Collect" and resumes at resume_1, so the collector is released and the
' status is read again even after a failure. Collect keeps whatever value it had when the error
' occurred.
HandlerErr:
        mGlob.WriteToLog(Err.Number, Err.Description, cn, "Collect")
        Resume resume_1
    End Function
End Class
