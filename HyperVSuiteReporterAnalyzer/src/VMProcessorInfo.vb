' Supplies the reporting layer with SQL text, table names and column lists for a VM processor
' report, and runs data collection for it. The query members read the current tab name and source
' names from the DataHandler set through GObj_DataHandler, so that setter must be called first.
' The tab suffix picks one of three tables: processor info, NUMA topology or configuration. The
' backend setting of ADConnectionManager then picks either a bare table name or a
' database-qualified, prefixed one. Collect checks the stored report status and clears earlier
' rows for the current scope. It then hands the settings given through the other setters to a
' DataCom VMProcessorInfo object, which gathers the data.
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Reporter_DataCom
Imports Hyper_V_Suite_Common
<ProgId("VmSummaryInfo_NET.VMProcessorInfo")> _
Public Class VMProcessorInfo
    ''' <summary>
    ''' Module name passed to WriteToLog so that logged errors point to this class.
    ''' </summary>
    Private Const mstrModuleName As String = "VmProcessorInfo"
    ''' <summary>
    ''' Supplies the tab, domain, host, VM, path, database and timestamp values read by most
    ''' members; it is Nothing until GObj_DataHandler is set.
    ''' </summary>
    Dim m_dh As DataHandler
    ''' <summary>
    ''' Held only to pass on to the collector object in Collect.
    ''' </summary>
    Dim m_cmgrobject As Object
    Dim m_Username As String
    Dim m_Password As String
    ''' <summary>
    ''' Forwarded as is to the collector's ScheduleVMCollection in Collect.
    ''' </summary>
    Dim m_VMscheduleQuery As List(Of String)


    ''' <summary>
    ''' Copied to the collector's EnumMode in Collect; it has no other use here.
    ''' </summary>
    Private mIntEnumMode As Integer
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            m_VMscheduleQuery = value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            EnumMode = mIntEnumMode
        End Get
        Set(value As Integer)
            mIntEnumMode = value
        End Set
    End Property


    Public Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = m_Username
        End Get
        Set(ByVal value As String)
            m_Username = value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            m_cmgrobject = value
        End Set
    End Property
    ''' <summary>
    ''' The property takes an Object but stores it into a DataHandler field, so the value is
    ''' converted on assignment and a non-DataHandler argument raises a cast error here.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            m_dh = value
        End Set
    End Property
    Public ReadOnly Property Categories() As String()
        Get
            ' Only one category exists; Clone hands the caller its own copy of the array.
            Dim savArr() As String = {"Summary"}
            Categories = CType(savArr.Clone, String())
            Return Categories
        End Get
    End Property
    Private ReadOnly Property PfromClause() As String
        Get
            On Error GoTo Err_
            Dim str As String
            PfromClause = ""
            ' Keeps the text after the first hyphen, e.g. "Tab-Summary": InStr gives 4, Mid from 5
            ' gives "Summary". With no hyphen InStr gives 0, so Mid starts at 1 and the whole name
            ' is used.
            str = Mid(m_dh.GStr_Tab, InStr(m_dh.GStr_Tab, "-") + 1)
            Select Case str.Trim
                Case "Summary"
                    ' The MDB form names the table directly; the SQL form qualifies it with
                    ' database and dbo schema and adds the prefix built from the table timestamp.
                    ' Both filter on the current domain.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        PfromClause = "From " & "tblProcessorInfo" & " Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    Else
                        PfromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblProcessorInfo" & "] Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    End If
                Case "NUMA Topology"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        PfromClause = "From " & "tblNUMATopology" & " Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    Else
                        PfromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblNUMATopology" & "] Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    End If

                Case "Configuration"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        PfromClause = "From " & "tblConfiguration" & " Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    Else
                        PfromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblConfiguration" & "] Where [Domain Name]=" & Quotes(m_dh.GStr_Domain)
                    End If
            End Select
            ' Exit Property keeps the success path out of the logging handler; on an error the
            ' result stays the empty string set above, as it also does for a tab matching no case.
            Exit Property
Err_:     WriteToLog(Err.Number, Err.Description, mstrModuleName, "From")
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo Err_
            Dim str As String
            Fields = ""
            str = Mid(m_dh.GStr_Tab, InStr(m_dh.GStr_Tab, "-") + 1)
            Select Case str.Trim
                Case "Summary"
                    ' Each tab's column list must match columns of the table that PfromClause
                    ' picks for the same tab.
                    Fields = "[Host Name], [VM Name], [State], [Number of Processors],  [Characteristics], [Status], [LoadPercentage],  [Virtual machine reserve (Percentage)], [Virtual machine limit (Percentage)], [Relative weight], [Status Recorded as on]"
                Case "NUMA Topology"
                    Fields = "[Host Name], [VM Name], [State], [MaxProcessorsPerNumaNode], [MaxMemoryPerNumaNode], [MaxNumaNodesPerSocket], [Status Recorded as on]"
                Case "Configuration"
                    Fields = "[Host Name] , [VM Name] , [State] , [Number of Processors] , [Number of NUMA nodes] , [Number of Sockets] , [Processor Compatibility] , [Status Recorded as on]"
            End Select
            Exit Property
Err_:     WriteToLog(Err.Number, Err.Description, mstrModuleName, "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo Err_
            ' Tables starts as Nothing. If the tab matches no case, SavArr stays Nothing, so Clone
            ' fails, the handler logs it and Nothing is returned.
            Dim SavArr() As String = Nothing
            Dim str As String
            Tables = SavArr
            str = Mid(m_dh.GStr_Tab, InStr(m_dh.GStr_Tab, "-") + 1)
            Select Case str.Trim
                Case "Summary"
                    ReDim SavArr(0)
                    ' Each case yields a single-element array; the bracketed name always carries
                    ' the GetSQLTablesPrefixName prefix, whatever the backend.
                    SavArr(0) = "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblProcessorInfo" & "]"
                Case "NUMA Topology"
                    ReDim SavArr(0)
                    SavArr(0) = "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblNUMATopology" & "]"
                Case "Configuration"
                    ReDim SavArr(0)
                    SavArr(0) = "[" & GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblConfiguration" & "]"
            End Select
            Tables = CType(SavArr.Clone, String())
            Exit Property
Err_:     WriteToLog(Err.Number, Err.Description, mstrModuleName, "Tables")
        End Get
    End Property

    ''' <summary>
    ''' Custom column list from GetCustom; Query uses it in place of Fields when it is non-empty.
    ''' </summary>
    Private ReadOnly Property PCustom() As String
        Get
            PCustom = GetCustom(m_dh)
        End Get
    End Property
    Private ReadOnly Property PFilters() As String
        Get
            PFilters = GetFilter(m_dh)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Ignores custom columns, filters and scope, giving the tab's fixed columns with only
            ' the domain condition from PfromClause.
            DefaultQuery = "Select  " & Fields & PfromClause
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim SelectClause As String
            Dim WhereClause As String
            Dim WhereCondition As String
            SelectClause = PCustom
            If Len(SelectClause) = 0 Then SelectClause = Fields
            ' PfromClause already ends in a domain condition, so a user filter is joined to it
            ' with And.
            WhereCondition = PFilters
            If Len(WhereCondition) <> 0 Then
                WhereCondition = " And " & WhereCondition
            End If
            ' Scope flags are tested in the order domain, host, VM, and the first true one wins.
            ' Host and VM scopes add one more equality condition after the filter; domain scope or
            ' no scope uses just the domain condition and filter.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & SelectClause & PfromClause & WhereCondition
            ElseIf IS_RESOURCE_HOST Then
                WhereClause = "And [Host Name]=" & Quotes(m_dh.GStrHost)
                Query = "Select  " & SelectClause & PfromClause & WhereCondition & WhereClause
            ElseIf IS_RESOURCE_VM Then
                WhereClause = "And [VM Name]=" & Quotes(m_dh.GstrVM)
                Query = "Select  " & SelectClause & PfromClause & WhereCondition & WhereClause
            Else
                Query = "Select  " & SelectClause & PfromClause & WhereCondition
            End If
        End Get
    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim SavFilter As String
            SavFilter = GetFilter(m_dh)
            ' Len gives an Integer that converts to Boolean: any non-blank filter gives True, and
            ' a filter of only spaces gives False.
            If Len(Trim(SavFilter)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim SavCustom As String
            SavCustom = GetCustom(m_dh)
            If Len(Trim(SavCustom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the user cancels the prompt about a canceled earlier collection, or
    ''' when an error occurs before Collect is set True. strStatus and GeneratedDate come back ByRef
    ''' from GetReportStatus.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional iScanOption As Short = 0, Optional strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo Err_
        Dim blnInteractive As Boolean
        ' A positive window handle marks an interactive run, which decides whether the prompt
        ' below is shown and is passed on to GetReportStatus and CollectData.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        Dim objDC As Hyper_V_Suite_Reporter_DataCom.VMProcessorInfo
        Dim strCollectionKey As String
        Dim strDbName As String
        Dim strResource As String
        strResource = m_dh.GStr_Resource
        strCollectionKey = m_dh.CollectionKey
        ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever the
        ' backend; only the matching result is kept.
        strDbName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, m_dh.DbName(strResource), m_dh.SingleSQLDbName(strResource))
        Collect = True
        If blnRefreshData = False Then
            ' Without a refresh request, the stored status decides what happens. The nested IIf
            ' picks the host name in host scope, the VM name in VM scope and the domain otherwise.
            strStatus = GetReportStatus(IIf(IS_RESOURCE_HOST, m_dh.GStr_Host, IIf(IS_RESOURCE_VM, m_dh.Gstr_VM, m_dh.GStr_Domain)), strCollectionKey, strDbName, blnInteractive, m_dh.GetTableResName(strResource), GeneratedDate, m_dh.Gstr_TableTimeStamp)
            ' Error and Done return True at once and keep the existing rows; any status not named
            ' here jumps to L0, collecting without the cleanup below.
            Select Case strStatus
                Case "Error"
                    Exit Function
                Case "Done"
                    Exit Function
                Case "Canceled"
                    Dim MsgReply As MsgBoxResult
                    If blnInteractive = False Then
                        Exit Function
                    End If
                    ' Cancel returns False and No returns True without collecting. Yes falls
                    ' through to the cleanup below, and any other reply jumps to L0, which
                    ' collects without cleanup.
                    MsgReply = MsgBox("The previous data collection was canceled." & vbNewLine & "Do you want to refresh data ?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore, GStr_MsgCap)
                    If MsgReply = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf MsgReply = MsgBoxResult.No Then
                        Exit Function
                    ElseIf MsgReply = MsgBoxResult.Yes Then

                    Else
                        GoTo L0
                    End If
                Case Else
                    GoTo L0
            End Select
        End If
        '*****Cleanup the Tables Corresponding to this section
        Dim I As Short
        ' Reached on a refresh request or after Yes. Each name from Tables goes to Zap for MDB or
        ' ZapSQLTable for SQL, with a condition on the current scope's domain, host or VM name.
        For I = 0 To UBound(Tables)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    Zap(Tables(I), m_dh.DbName, "[Domain Name]=" & Quotes(m_dh.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    Zap(Tables(I), m_dh.DbName, "[Host Name]=" & Quotes(m_dh.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    Zap(Tables(I), m_dh.DbName, "[VM Name]=" & Quotes(m_dh.Gstr_VM))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(Tables(I), m_dh.SingleSQLDbName, "[Domain Name]=" & Quotes(m_dh.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(Tables(I), m_dh.SingleSQLDbName, "[Host Name]=" & Quotes(m_dh.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(Tables(I), m_dh.SingleSQLDbName, "[VM Name]=" & Quotes(m_dh.Gstr_VM))
                End If
            End If
        Next

        ' The status table entry for this source and collection key is handled the same way; on
        ' SQL its table name carries the same prefix as the data tables.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            If IS_RESOURCE_DOMAIN Then
                Zap("tblStatus", m_dh.DbName, "Src=" & Quotes(m_dh.GStr_Domain) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                Zap("tblStatus", m_dh.DbName, "Src=" & Quotes(m_dh.GStr_Host) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                Zap("tblStatus", m_dh.DbName, "Src=" & Quotes(m_dh.Gstr_VM) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            End If
        Else
            If IS_RESOURCE_DOMAIN Then
                ZapSQLTable(GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblStatus", m_dh.SingleSQLDbName, "Src=" & Quotes(m_dh.GStr_Domain) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            ElseIf IS_RESOURCE_HOST Then
                ZapSQLTable(GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblStatus", m_dh.SingleSQLDbName, "Src=" & Quotes(m_dh.GStr_Host) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            ElseIf IS_RESOURCE_VM Then
                ZapSQLTable(GetSQLTablesPrefixName("Processor", m_dh.Gstr_TableTimeStamp) & "tblStatus", m_dh.SingleSQLDbName, "Src=" & Quotes(m_dh.Gstr_VM) & " And ReportName=" & Quotes(m_dh.CollectionKey))
            End If

        End If
L0:
        ' A fresh collector receives the source names, credentials, connection manager, log path,
        ' enumeration mode, timestamp and schedule list before CollectData runs.
        objDC = New Hyper_V_Suite_Reporter_DataCom.VMProcessorInfo
        objDC.AppPath = m_dh.GStr_Path
        objDC.DomainName = m_dh.GStr_Domain
        objDC.HostName = m_dh.GStr_Host
        objDC.VMName = m_dh.Gstr_VM
        objDC.ConnectAsUser = ConnectAsUserName
        objDC.ConnectAsPassword = ConnectAsUserPassword
        objDC.ConnectionMGRObject = m_cmgrobject
        ' The log file name is appended straight onto GStr_Path, so that path has to end with a
        ' separator.
        objDC.ErrorLogFileName = m_dh.GStr_Path & "HyperVSuiteErrorLog.Log"
        objDC.EnumMode = EnumMode
        objDC.TimeStamp = m_dh.Gstr_TableTimeStamp
        objDC.ScheduleVMCollection = m_VMscheduleQuery
        ' strCollectionKey is passed as both the first and the third argument.
        objDC.CollectData(strCollectionKey, strResource, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)

' Reached after collection or from Err_; releases the collector and re-reads the status for the
' current scope.
L1:
        objDC = Nothing
        ' Replaces the Err_ handler; since Err_ ends with Resume L1, an error in the status calls
        ' below would otherwise loop back here.
        On Error Resume Next
        ' With no scope flag set, strStatus keeps its earlier value.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((m_dh.GStr_Domain), strCollectionKey, strDbName, blnInteractive, m_dh.GetTableResName(strResource), GeneratedDate, m_dh.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((m_dh.GStr_Host), strCollectionKey, strDbName, blnInteractive, m_dh.GetTableResName(strResource), GeneratedDate, m_dh.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((m_dh.Gstr_VM), strCollectionKey, strDbName, blnInteractive, m_dh.GetTableResName(strResource), GeneratedDate, m_dh.Gstr_TableTimeStamp)
        End If
        Exit Function
' Logs the error and resumes at L1 so the status is still refreshed; Collect keeps whatever value
' it had when the error occurred.
Err_:   WriteToLog(Err.Number, Err.Description, mstrModuleName, "Collect")
        Resume L1
    End Function
End Class
