Option Explicit On

Imports Hyper_V_Suite_Common

<System.Runtime.InteropServices.ProgId("VMHardDiskInfo_NET.VMHardDiskInfo")> _
Public Class VMHardDiskInfo
    ''' <summary>
    ''' Class name passed to WriteToLog by every error handler, so logged errors name this class as
    ''' their source.
    ''' </summary>
    Const CLASS_NAME = "VMHardDiskInfo"
    ''' <summary>
    ''' Gives the tab caption, domain, host and VM names, table timestamp, application path and
    ''' database names. It must be set through GObj_DataHandler before any query property or Collect
    ''' is used.
    ''' </summary>
    Private mobj_DataHandler As DataHandler
    ''' <summary>
    ''' Not used here; Collect hands it unchanged to the data collector.
    ''' </summary>
    Private mobj_ConnectionMGR As Object

    Private mstr_ConnectAsUserName As String
    Private mstr_ConnectAsUserPassword As String
    ''' <summary>
    ''' Not read here; Collect passes it on to the collector's ScheduleVMCollection.
    ''' </summary>
    Private mobjScheduleVMCollection As List(Of String)
    ''' <summary>
    ''' Backing field for EnumMode, which Collect copies onto the collector.
    ''' </summary>
    Private iOption As Integer


    WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            mobjScheduleVMCollection = value
        End Set
    End Property

    Property EnumMode() As Integer
        Get
            EnumMode = iOption
        End Get
        Set(ByVal value As Integer)
            iOption = value
        End Set
    End Property

    Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = mstr_ConnectAsUserName
        End Get
        Set(ByVal value As String)
            mstr_ConnectAsUserName = value
        End Set
    End Property

    Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = mstr_ConnectAsUserPassword
        End Get
        Set(ByVal value As String)
            mstr_ConnectAsUserPassword = value
        End Set
    End Property

    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobj_ConnectionMGR = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Object but stored in a DataHandler field, so the value is converted on assignment and
    ''' anything other than a DataHandler raises a cast error.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            mobj_DataHandler = value
        End Set
    End Property

    ' Name of the Categories of reports this class comes under
    Public ReadOnly Property Categories() As String()
        Get
            ' Only Summary is listed, although From, Fields and Tables also handle a Permissions
            ' tab.
            Dim strArray(0) As String
            strArray(0) = "Summary"
            Categories = strArray.Clone
            Exit Property
        End Get
    End Property

    ' 1. ADO string to collect information from
    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo ErrLabel
            Dim strTabName As String
            ' Takes the text after the first "-" of the tab caption, so "Hard Disk - Summary"
            ' gives " Summary", trimmed below to "Summary". With no "-", InStr returns 0, Mid
            ' starts at 1 and the whole caption is kept.
            strTabName = Mid(mobj_DataHandler.GStr_Tab, InStr(mobj_DataHandler.GStr_Tab, "-") + 1)
            ' A tab other than Summary or Permissions matches no case, so the property returns
            ' Nothing and queries get no From clause.
            Select Case strTabName.Trim
                Case "Summary"
                    ' Access uses the bare table name. SQL Server needs the database name, the dbo
                    ' schema and the timestamp-prefixed table name.
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        [From] = "From " + "tblHardDiskInfo" + " Where [Domain Name]=" + modGlob.Quotes(mobj_DataHandler.GStr_Domain)
                    Else
                        ' The prefix comes from GetSQLTablesPrefixName("HardDisk", timestamp), the
                        ' same call Tables and Collect use, so reads and deletes hit the same
                        ' snapshot table.
                        [From] = " From [" + ADConnectionManager.GetSQLDBName + "]" _
                                 + ".dbo." + "[" & GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblHardDiskInfo]" _
                                 + " Where [Domain Name]=" _
                                 & modGlob.Quotes(mobj_DataHandler.GStr_Domain)
                    End If
                ' The Permissions tab reads the ACL table with the same domain condition as
                ' Summary.
                Case "Permissions"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        [From] = "From " + "tblHardDiskACL" + " Where [Domain Name]=" + modGlob.Quotes(mobj_DataHandler.GStr_Domain)
                    Else
                        [From] = " From [" + ADConnectionManager.GetSQLDBName + "]" _
                                 + ".dbo." + "[" & GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblHardDiskACL]" _
                                 + " Where [Domain Name]=" _
                                 & modGlob.Quotes(mobj_DataHandler.GStr_Domain)
                    End If
            End Select
            Exit Property
' The log entry records "From" as the failing member. The property then returns whatever was
' assigned before the error, usually Nothing.
ErrLabel:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Column list chosen by the same tab-suffix rule as From. Unmatched tabs return Nothing.
    ''' </summary>
    ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrLabel
            Dim strTabName As String
            strTabName = Mid(mobj_DataHandler.GStr_Tab, InStr(mobj_DataHandler.GStr_Tab, "-") + 1)
            Select Case strTabName.Trim
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Hard Disk Name], [Format], [Type], " _
                    & " [Location], [Maximum Disk Size (GB)], [Current File Size (GB)], [Parent Path], [Status Recorded as on]"
                Case "Permissions"
                    Fields = "[Domain Name], [Host Name], [VM Name], [State], [Hard Disk Name], [Location], [User Name], [Access Type], [Permission], [Is Inherited], [Status Recorded as on]"
            End Select
            Exit Property
ErrLabel:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Bracketed, timestamp-prefixed names of the tables behind the current tab; Collect deletes
    ''' old rows from each of them.
    ''' </summary>
    ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrLabel
            ' For an unmatched tab strArray stays Nothing, so Clone raises. The handler logs it
            ' and the property returns Nothing, and UBound(Tables) in Collect then fails into
            ' Collect's own handler.
            Dim strArray() As String = Nothing
            Dim str As String
            str = Mid(mobj_DataHandler.GStr_Tab, InStr(mobj_DataHandler.GStr_Tab, "-") + 1)
            Select Case str.Trim
                Case "Summary"
                    ReDim strArray(0)
                    strArray(0) = "[" & GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblHardDiskInfo]"
                Case "Permissions"
                    ReDim strArray(0)
                    strArray(0) = "[" & GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblHardDiskACL]"
            End Select
            Tables = strArray.Clone
            Exit Property
ErrLabel:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")
            Exit Property
        End Get
    End Property

    ''' <summary>
    ''' A saved custom column list for the report, or an empty string when none is saved; Query uses
    ''' it in place of Fields.
    ''' </summary>
    Private ReadOnly Property GetCustomScript() As String
        Get
            Return modGlob.GetCustom(mobj_DataHandler)
        End Get
    End Property
    ''' <summary>
    ''' The user's filter condition, without a leading Where or And.
    ''' </summary>
    Private ReadOnly Property GetWhereClauseForFilters() As String
        Get
            Return modGlob.GetFilter(mobj_DataHandler)
        End Get
    End Property

    ' This function returns default ADO query for reporting.
    ReadOnly Property DefaultQuery() As String
        Get
            ' Ignores custom columns, filter and host or VM scope, keeping only the domain
            ' condition built by From.
            DefaultQuery = "Select  " + Fields + [From]()
            Exit Property
        End Get
    End Property
    ' This function returns current ADO query for reporting
    ReadOnly Property Query() As String
        Get
            Dim strCustom As String
            Dim strWhereFilter As String
            strCustom = GetCustomScript()
            ' An empty custom selection falls back to the default column list for the tab.
            If Len(strCustom) = 0 Then strCustom = Fields()
            strWhereFilter = GetWhereClauseForFilters()
            ' From always ends in a Where clause, so a filter such as "[State]='Running'" becomes
            ' " And [State]='Running'".
            If Len(strWhereFilter) <> 0 Then
                strWhereFilter = " And " + strWhereFilter
            End If

            ' The scope flags decide whether rows are narrowed further to one host or one VM.
            ' Domain scope and no scope give the same query.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " + strCustom + [From]() + strWhereFilter
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " + strCustom + [From]() + strWhereFilter + "And [Host Name]=" + modGlob.Quotes(mobj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " + strCustom + [From]() + strWhereFilter + "And [VM Name]=" + modGlob.Quotes(mobj_DataHandler.GstrVM)
            Else
                Query = "Select  " + strCustom + [From]() + strWhereFilter
            End If
        End Get
    End Property
    ' This function returns true if user applies Filter for the report otherwise returns false
    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strTemp As String
            strTemp = modGlob.GetFilter(mobj_DataHandler)
            ' Len of a non-blank filter is nonzero, which converts to True. A filter of only
            ' spaces counts as not filtered.
            If Len(Trim(strTemp)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
            Exit Property
        End Get
    End Property
    ' This function returns true if user applies customization for the report otherwise returns false
    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strTemp As String
            strTemp = modGlob.GetCustom(mobj_DataHandler)
            ' Same rule as IsFiltered, applied to the custom column selection.
            If Len(Trim(strTemp)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
            Exit Property
        End Get
    End Property

    ' Function to connect to Subscription Service and gather information properly based on user request
    ' Data gathering may take long sometime
    ' this function also used to refresh data by connecting to the subscription service
    ' iSCanOption determines that user want to scan or rescan . meanings for different values follows
    ' 0 - Scan
    ' 1 - ReScan
    ' IF Progress window is invoked 'WndHandle' will give its window handle
    Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrLabel
        Dim blnDispPrgs As Boolean
        'if lngWndHandle is greater than zero, we have to invoke a progress window to show
        'progress on data collection
        'if lngWndHandle is equal to zero, we have to invoke write data to db by extracting from backend
        ' Show Progress Requested
        If lngWndHandle > 0 Then
            blnDispPrgs = True
        Else
            blnDispPrgs = False
        End If
        Dim i As Short
        Dim objVMHardDiskInfo As Hyper_V_Suite_Reporter_DataCom.VMHardDiskInfo
        Dim strTable As String, strResKey As String, strResName As String
        Dim strDBName As String
        With mobj_DataHandler
            strResName = mobj_DataHandler.GStr_Resource
            strResKey = mobj_DataHandler.CollectionKey
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called whatever
            ' the back end.
            strDBName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mobj_DataHandler.DbName(strResName), mobj_DataHandler.SingleSQLDbName(strResName))
            ' Every later exit reports True except a Cancel from the prompt. An error raised
            ' before this line leaves the default False.
            Collect = True
            ' Without a refresh request, the stored status decides whether collection runs at all.
            ' An explicit refresh skips this check and goes straight to clearing old rows.
            If blnRefreshData = False Then   ' result from previous snapshot display
                ' The nested IIf picks the host name for host scope, the VM name for VM scope and
                ' otherwise the domain name.
                strStatus = modGlob.GetReportStatus(IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain)), strResKey, strDBName, blnDispPrgs, .GetTableResName(strResName), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
                ' Stored data that ended in an error or finished is left as it is, and no
                ' collection runs.
                If strStatus = "Error" Then Exit Function
                If strStatus = "Done" Then Exit Function
                If strStatus = "Canceled" Then
                    Dim rtn As MsgBoxResult
                    If blnDispPrgs = True Then
                        'Resume analysis requested
                        rtn = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data ?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, mVariables.GStr_MsgCap)
                        If rtn = vbCancel Then
                            Collect = False
                            Exit Function
                        ElseIf rtn = vbNo Then
                            Exit Function
                        ElseIf rtn = vbYes Then
                            'continue the function
                        Else
                            ' Any other answer collects again without clearing old rows.
                            GoTo StartCollection
                        End If
                    Else
                        ' Without a window, cancelled data is kept and no prompt is shown.
                        Exit Function
                    End If
                Else
                    ' Any other status collects without deleting existing rows or the status row.
                    GoTo StartCollection
                End If
            End If

            ' Old rows are removed only for the scope being refreshed, so data for other domains,
            ' hosts or VMs stays. With no scope flag set, nothing is deleted.
            For i = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        modGlob.Zap(Tables(i), .DbName("."), "[Domain Name]=" + modGlob.Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        modGlob.Zap(Tables(i), .DbName("."), "[Host Name]=" + modGlob.Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        modGlob.Zap(Tables(i), .DbName("."), "[VM Name]=" + modGlob.Quotes(.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Domain Name]=" + modGlob.Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Host Name]=" + modGlob.Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[VM Name]=" + modGlob.Quotes(.Gstr_VM))
                    End If
                End If
            Next i
            ' The status row is matched by source name and report key, so status rows of other
            ' reports stay. SQL Server uses the same HardDisk timestamp prefix for tblStatus,
            ' while Access uses the bare name.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    modGlob.Zap("tblStatus", .DbName("."), "Src=" & modGlob.Quotes(.GStr_Domain) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    modGlob.Zap("tblStatus", .DbName("."), "Src=" & modGlob.Quotes(.GStr_Host) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    modGlob.Zap("tblStatus", .DbName("."), "Src=" & modGlob.Quotes(.Gstr_VM) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    modGlob.ZapSQLTable(GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & modGlob.Quotes(.GStr_Domain) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    modGlob.ZapSQLTable(GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & modGlob.Quotes(.GStr_Host) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    modGlob.ZapSQLTable(GetSQLTablesPrefixName("HardDisk", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & modGlob.Quotes(.Gstr_VM) & " And ReportName=" & modGlob.Quotes(.CollectionKey))
                End If
            End If
StartCollection:
            ' A new collector is built on every run and filled from the data handler and this
            ' object's settings before CollectData is called.
            objVMHardDiskInfo = New Hyper_V_Suite_Reporter_DataCom.VMHardDiskInfo
            objVMHardDiskInfo.AppPath = mobj_DataHandler.GStr_Path
            objVMHardDiskInfo.DomainName = mobj_DataHandler.GStr_Domain
            objVMHardDiskInfo.HostName = mobj_DataHandler.GStr_Host
            objVMHardDiskInfo.VMName = mobj_DataHandler.Gstr_VM
            objVMHardDiskInfo.ConnectAsUser = ConnectAsUserName
            objVMHardDiskInfo.ConnectAsPassword = ConnectAsUserPassword
            objVMHardDiskInfo.ConnectionMGRObject = mobj_ConnectionMGR
            ' GStr_Path is joined directly to the file name, so it must end with a path separator.
            objVMHardDiskInfo.ErrorLogFileName = mobj_DataHandler.GStr_Path + "HyperVSuiteErrorLog.Log"
            objVMHardDiskInfo.EnumMode = Me.EnumMode
            ' The collector gets the same table timestamp used by Tables and From, so it writes
            ' the tables that are read back.
            objVMHardDiskInfo.TimeStamp = mobj_DataHandler.Gstr_TableTimeStamp
            'Invoke the function in data collector class that avoids discovery
            objVMHardDiskInfo.ScheduleVMCollection = Me.mobjScheduleVMCollection
            ' The collection key is passed twice, once as the key and once as the prefix key.
            objVMHardDiskInfo.CollectData(strResKey, strResName, strResKey, strDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached both after a normal collection and through Resume from the error handler, so the status
' is always read again.
Final:
        objVMHardDiskInfo = Nothing
        ' Errors while re-reading the status are skipped, so they cannot re-enter ErrLabel and
        ' loop back here.
        On Error Resume Next
        ' With no scope flag set, strStatus keeps the value it had before.
        If IS_RESOURCE_DOMAIN Then
            ' The parentheses make the name a temporary expression, so even a ByRef parameter in
            ' GetReportStatus cannot change GStr_Domain.
            strStatus = modGlob.GetReportStatus((mobj_DataHandler.GStr_Domain), strResKey, strDBName, blnDispPrgs, mobj_DataHandler.GetTableResName(strResName), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = modGlob.GetReportStatus((mobj_DataHandler.GStr_Host), strResKey, strDBName, blnDispPrgs, mobj_DataHandler.GetTableResName(strResName), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = modGlob.GetReportStatus((mobj_DataHandler.Gstr_VM), strResKey, strDBName, blnDispPrgs, mobj_DataHandler.GetTableResName(strResName), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
ErrLabel:
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        ' Clears the error and continues at Final, so the caller still gets a fresh status and
        ' Collect keeps the value set before the failure.
        Resume Final
    End Function
End Class
