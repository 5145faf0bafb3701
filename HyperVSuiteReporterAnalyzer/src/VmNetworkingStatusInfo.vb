' Builds the SQL text for the networking-status report on virtual machines and runs the collection
' that refreshes its stored rows, over either an MDB file or a SQL Server back end. The host sets
' the connection, credentials, scan options and a DataHandler first; every query and table
' property reads the current tab, domain, host, VM and table timestamp from that DataHandler.
' Query combines Fields, From, a custom column list, a filter and a scope clause into one Select.
' Collect may return a stored status, clear old rows for the current scope, run the collector and
' then read back the new status.
Imports Hyper_V_Suite_Common

''' <summary>
''' The ProgId attribute registers the class for COM under this name, so hosts that create it by
''' ProgID reach this type.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VMNetworkingStatusInfo")> _
Public Class VMNetworkingStatusInfo
    Private Const msclsName = "VmNetworkingStatusInfo"
    ''' <summary>
    ''' Shared by every property and by Collect; it must be assigned through GObj_DataHandler before
    ''' any of them is read.
    ''' </summary>
    Private obj_DataHandler As DataHandler
    Private obj_Connection As Object
    Private m_ConnectAsUserName As String
    Private m_ConnectAsUserPassword As String
    ''' <summary>
    ''' Stored only to be passed on unchanged to the collector in Collect.
    ''' </summary>
    Private msc_ScheduleVMCollection As List(Of String)
    Private m_EnumMode As Integer
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            msc_ScheduleVMCollection = Value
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
            obj_Connection = Value
        End Set
    End Property
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            ' CType makes a wrong object type fail here, when the value is assigned, rather than
            ' when it is later used.
            obj_DataHandler = CType(Value, DataHandler)
        End Set
    End Property
    Public ReadOnly Property Categories() As String()
        Get
            ' Only "Summary" is offered, although Fields, From and Tables also handle an "Advanced
            ' Features" tab.
            Dim retArray() As String = {"Summary"}
            Categories = retArray.Clone
        End Get
    End Property
    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo ErrorHandler
            Dim tmpvalue As String
            ' The tab name is the text after the first dash. For "Networking - Summary", InStr
            ' gives 12, Mid starts at 13 and gives " Summary", and Trim leaves "Summary". With no
            ' dash, InStr gives 0 and the whole tab name is used.
            tmpvalue = Mid(obj_DataHandler.GStr_Tab, InStr(obj_DataHandler.GStr_Tab, "-") + 1)
            Select Case tmpvalue.Trim
                Case "Summary"
                    ' An MDB holds one unprefixed table. On SQL Server the table is named as
                    ' [database].dbo.[prefix + table], with the prefix built from "Networking" and
                    ' the table timestamp, so each timestamp reads its own set of tables.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        [From] = "From tblVMNetworkingStatus Where [Domain Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Domain)
                    Else
                        [From] = " From [" & _
                        ADConnectionManager.GetSQLDBName & "]" & ".dbo." & _
                        "[" & mGlob.GetSQLTablesPrefixName("Networking", obj_DataHandler.Gstr_TableTimeStamp) & _
                        "tblVMNetworkingStatus] Where [Domain Name]=" & _
                         modGlob.Quotes(obj_DataHandler.GStr_Domain)
                    End If
                Case "Advanced Features"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        [From] = "From tblAdvancedFeatures Where [Domain Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Domain)
                    Else
                        [From] = " From [" & _
                        ADConnectionManager.GetSQLDBName & "]" & ".dbo." & _
                        "[" & mGlob.GetSQLTablesPrefixName("Networking", obj_DataHandler.Gstr_TableTimeStamp) & _
                        "tblAdvancedFeatures] Where [Domain Name]=" & _
                         modGlob.Quotes(obj_DataHandler.GStr_Domain)
                    End If
                Case Else
                    ' For any other tab the clause is empty, so DefaultQuery and Query get no From
                    ' part.
                    [From] = ""
            End Select
            Exit Property
ErrorHandler:
            ' On error the property is logged and returns Nothing.
            WriteToLog(Err.Number, Err.Description, msclsName, "From")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim tmpvalue As String
            tmpvalue = Mid(obj_DataHandler.GStr_Tab, InStr(obj_DataHandler.GStr_Tab, "-") + 1)
            Select Case tmpvalue.Trim
                Case "Summary"
                    ' The column lists must match the columns of the table chosen by From for the
                    ' same tab; the two lists share only the host, VM and recorded-time columns.
                    Fields = "[Host Name], [VM Name], [State], [Adapter], [Connection], [Connection Type], [IP Addresses], [Status], [Status Recorded as on]"
                Case "Advanced Features"
                    Fields = "[Host Name], [VM Name], [MAC address spoofing], [DHCP guard], [Router guard], [Mirroring Mode], [NIC Teaming], [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, msclsName, "Fields")
            Exit Property
        End Get
    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            ' For an unknown tab no case runs, so the array stays Nothing. Clone on Nothing then
            ' raises an error, which is logged, and the property returns Nothing.
            Dim l_arr_strtables() As String = Nothing
            Dim tmpvalue As String
            tmpvalue = Mid(obj_DataHandler.GStr_Tab, InStr(obj_DataHandler.GStr_Tab, "-") + 1)
            Select Case tmpvalue.Trim
                Case "Summary"
                    ReDim l_arr_strtables(0)
                    ' The name carries the SQL prefix even on an MDB back end; Collect passes it
                    ' to the delete helpers of both back ends.
                    l_arr_strtables(0) = "[" & mGlob.GetSQLTablesPrefixName("Networking", obj_DataHandler.Gstr_TableTimeStamp) & _
                    "tblVMNetworkingStatus]"
                Case "Advanced Features"
                    ReDim l_arr_strtables(0)
                    l_arr_strtables(0) = "[" & mGlob.GetSQLTablesPrefixName("Networking", obj_DataHandler.Gstr_TableTimeStamp) & _
                    "tblAdvancedFeatures]"
            End Select
            Tables = l_arr_strtables.Clone
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, msclsName, "Tables")
            Exit Property
        End Get
    End Property
    Private ReadOnly Property GetCustom() As String
        Get
            GetCustom = modGlob.GetCustom(obj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property GetFilter() As String
        Get
            GetFilter = modGlob.GetFilter(obj_DataHandler)
        End Get
    End Property
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Uses the full default column list and restricts rows by domain only, without the
            ' custom columns, the filter or the host or VM scope.
            DefaultQuery = "Select  " & Me.Fields & Me.From
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get
            Dim Fld As String
            Dim Fltr As String
            Fld = Me.GetCustom
            ' A custom column list from the DataHandler replaces the default one whenever it is
            ' not empty.
            If Len(Fld) = 0 Then Fld = Me.Fields
            Fltr = Me.GetFilter
            If Len(Fltr) <> 0 Then
                ' The filter is joined to the Where clause that From already opened. For example,
                ' a filter of [State]='Running' becomes " And [State]='Running'".
                Fltr = " And " & Fltr
            End If
            ' The IS_RESOURCE flags choose the scope: domain scope adds nothing beyond From, while
            ' host or VM scope adds an equality test on that name. When no flag is set, the result
            ' is the same as for a domain.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & Fld & Me.From & Fltr
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & Fld & Me.From & Fltr & "And [Host Name]=" & modGlob.Quotes(obj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & Fld & Me.From & Fltr & "And [VM Name]=" & modGlob.Quotes(obj_DataHandler.GstrVM)
            Else
                Query = "Select  " & Fld & Me.From & Fltr
            End If
        End Get
    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String
            strFilter = modGlob.GetFilter(obj_DataHandler)
            ' Len returns a nonzero count for any non-blank filter, and VB turns that count into
            ' True. A filter made only of spaces counts as not set.
            If Len(Trim(strFilter)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strCustom As String
            strCustom = modGlob.GetCustom(obj_DataHandler)
            If Len(Trim(strCustom)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    Public Function Collect(ByRef strStatus As String, _
                ByVal blnRefreshData As Boolean, _
                ByRef lngWndHandle As Integer, _
                Optional ByVal iScanOption As Short = 0, _
                Optional ByVal strScanProfileName As String = "", _
                Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim BlnUi As Boolean
        ' A positive window handle means an interactive caller, so status reads may show UI and
        ' the cancelled-run prompt below may appear.
        If lngWndHandle > 0 Then
            BlnUi = True
        Else
            BlnUi = False
        End If
        Dim l_int_Tables As Short
        Dim l_collection_key As String
        Dim l_str_database As String
        Dim l_obj_dataCom As Hyper_V_Suite_Reporter_DataCom.VMNetworkingStatusInfo
        Dim obj_DataHandler As DataHandler = Me.obj_DataHandler
        Dim l_str_resource_name As String = Me.obj_DataHandler.GStr_Resource()
        l_collection_key = Me.obj_DataHandler.CollectionKey()
        ' The database argument is the MDB file name for the resource on MDB, or the single SQL
        ' database name otherwise. It is passed to the status reads and to the collector.
        l_str_database = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Me.obj_DataHandler.DbName(l_str_resource_name), Me.obj_DataHandler.SingleSQLDbName(l_str_resource_name))
        ' Set before any step that can fail, so later errors still return True. Only an error
        ' raised before this line, or Cancel at the prompt, returns False.
        Collect = True
        If Not blnRefreshData Then
            ' Without a refresh, the stored status is read first, keyed by the host name in host
            ' scope, the VM name in VM scope, and the domain otherwise. "Error" and "Done" return
            ' at once with that status and collect nothing.
            strStatus = modGlob.GetReportStatus(IIf(IS_RESOURCE_HOST, obj_DataHandler.GStr_Host, IIf(IS_RESOURCE_VM, obj_DataHandler.Gstr_VM, obj_DataHandler.GStr_Domain)), l_collection_key, l_str_database, BlnUi, obj_DataHandler.GetTableResName(l_str_resource_name), GeneratedDate, Me.obj_DataHandler.Gstr_TableTimeStamp)
            Select Case strStatus
                Case "Error"
                    Exit Function
                Case "Done"
                    Exit Function
                Case "Canceled"
                    If Not BlnUi Then Exit Function
                    Dim ret As MsgBoxResult
                    ret = MsgBox("The previous data collection was canceled." & vbCrLf & _
                                    "Do you want to refresh data ?", _
                                    MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, _
                                    GStr_MsgCap)
                    ' Cancel returns False and No returns with the stored data. Yes goes on to
                    ' delete the old rows and then collects. Any other result jumps straight to
                    ' collection and keeps the old rows.
                    If ret = MsgBoxResult.Cancel Then
                        Collect = False
                        Exit Function
                    ElseIf ret = MsgBoxResult.No Then
                        Exit Function
                    ElseIf ret = MsgBoxResult.Yes Then
                        'Do nothing
                    Else
                        GoTo StartCollection
                    End If
                Case Else
                    ' An unknown or empty status starts collection at once and skips the deletion
                    ' below. Only a refresh request, or Yes at the prompt, clears the old data
                    ' first.
                    GoTo StartCollection
            End Select
        End If
        ' Old report rows are deleted for the current scope only: the rows whose domain, host or
        ' VM name matches. If no scope flag is set, nothing is deleted. Tables is evaluated again
        ' on each pass.
        For l_int_Tables = 0 To UBound(Tables)
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    Call modGlob.Zap(Tables(l_int_Tables), obj_DataHandler.DbName("."), "[Domain Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    Call modGlob.Zap(Tables(l_int_Tables), obj_DataHandler.DbName("."), "[Host Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    Call modGlob.Zap(Tables(l_int_Tables), obj_DataHandler.DbName("."), "[VM Name]=" & modGlob.Quotes(obj_DataHandler.Gstr_VM))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    Call modGlob.ZapSQLTable(Tables(l_int_Tables), obj_DataHandler.SingleSQLDbName("."), "[Domain Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Domain))
                ElseIf IS_RESOURCE_HOST Then
                    Call modGlob.ZapSQLTable(Tables(l_int_Tables), obj_DataHandler.SingleSQLDbName("."), "[Host Name]=" & modGlob.Quotes(obj_DataHandler.GStr_Host))
                ElseIf IS_RESOURCE_VM Then
                    Call modGlob.ZapSQLTable(Tables(l_int_Tables), obj_DataHandler.SingleSQLDbName("."), "[VM Name]=" & modGlob.Quotes(obj_DataHandler.Gstr_VM))
                End If
            End If
        Next
        ' The status row for this scope and report, with Src as the scope name and ReportName as
        ' the collection key, is deleted too. On SQL Server the status table carries the same
        ' Networking prefix as the data tables.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            If IS_RESOURCE_DOMAIN Then
                Call modGlob.Zap("tblStatus", obj_DataHandler.DbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.GStr_Domain) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            ElseIf IS_RESOURCE_HOST Then
                Call modGlob.Zap("tblStatus", obj_DataHandler.DbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.GStr_Host) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            ElseIf IS_RESOURCE_VM Then
                Call modGlob.Zap("tblStatus", obj_DataHandler.DbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.Gstr_VM) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            End If
        Else
            If IS_RESOURCE_DOMAIN Then
                Call modGlob.ZapSQLTable(GetSQLTablesPrefixName("Networking", Me.obj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", obj_DataHandler.SingleSQLDbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.GStr_Domain) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            ElseIf IS_RESOURCE_HOST Then
                Call modGlob.ZapSQLTable(GetSQLTablesPrefixName("Networking", Me.obj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", obj_DataHandler.SingleSQLDbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.GStr_Host) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            ElseIf IS_RESOURCE_VM Then
                Call modGlob.ZapSQLTable(GetSQLTablesPrefixName("Networking", Me.obj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", obj_DataHandler.SingleSQLDbName("."), "Src=" & modGlob.Quotes(obj_DataHandler.Gstr_VM) & " And ReportName=" & modGlob.Quotes(obj_DataHandler.CollectionKey()))
            End If
        End If
StartCollection:
        ' The collector gets the paths, scope names, credentials, connection manager, enum mode,
        ' timestamp and VM list that were set on this object. It writes its error log as
        ' HyperVSuiteErrorLog.Log in the application path.
        l_obj_dataCom = New Hyper_V_Suite_Reporter_DataCom.VMNetworkingStatusInfo
        l_obj_dataCom.AppPath = Me.obj_DataHandler.GStr_Path
        l_obj_dataCom.DomainName = Me.obj_DataHandler.GStr_Domain
        l_obj_dataCom.HostName = Me.obj_DataHandler.GStr_Host
        l_obj_dataCom.VMName = Me.obj_DataHandler.Gstr_VM
        l_obj_dataCom.ConnectAsUser = ConnectAsUserName
        l_obj_dataCom.ConnectAsPassword = ConnectAsUserPassword
        l_obj_dataCom.ConnectionMGRObject = obj_Connection
        l_obj_dataCom.ErrorLogFileName = Me.obj_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
        l_obj_dataCom.EnumMode = EnumMode

        l_obj_dataCom.TimeStamp = Me.obj_DataHandler.Gstr_TableTimeStamp
        l_obj_dataCom.ScheduleVMCollection = msc_ScheduleVMCollection
        ' The collection key is passed as both the first and the third argument.
        l_obj_dataCom.CollectData(l_collection_key, _
            l_str_resource_name, l_collection_key, _
                    l_str_database, _
                                iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)

        ' This clears only the local copy declared at the top of Collect. The status read below
        ' goes through Me.obj_DataHandler, so it still sees the handler.
        obj_DataHandler = Nothing
CleanUp:
        l_obj_dataCom = Nothing
        ' Both normal completion and the error path reach this point. Errors while rereading the
        ' status are ignored, so strStatus keeps its previous value if that read fails.
        On Error Resume Next
        ' Here the status is keyed by the name of the current scope (domain, host or VM), as in
        ' the read before collection.
        If IS_RESOURCE_DOMAIN Then
            strStatus = modGlob.GetReportStatus(Me.obj_DataHandler.GStr_Domain, l_collection_key, l_str_database, BlnUi, Me.obj_DataHandler.GetTableResName(l_str_resource_name), GeneratedDate, Me.obj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = modGlob.GetReportStatus(Me.obj_DataHandler.GStr_Host, l_collection_key, l_str_database, BlnUi, Me.obj_DataHandler.GetTableResName(l_str_resource_name), GeneratedDate, Me.obj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = modGlob.GetReportStatus(Me.obj_DataHandler.Gstr_VM, l_collection_key, l_str_database, BlnUi, Me.obj_DataHandler.GetTableResName(l_str_resource_name), GeneratedDate, Me.obj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, msclsName, "Collect")
        ' Resume goes to CleanUp so that the status is read back after an error too. The return
        ' value stays whatever it was when the error occurred.
        Resume CleanUp
    End Function

End Class
