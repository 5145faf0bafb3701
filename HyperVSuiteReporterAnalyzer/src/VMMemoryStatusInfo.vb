' Builds the SQL text for a virtual machine memory status report and runs its data collection
' through a plugin object, storing rows in either an Access database or a SQL Server database. The
' host must first set the data handler, connection manager, credentials, enumeration mode and
' scheduled VM list, since every query property and Collect read them. The report category is
' parsed from the data handler's tab text, and only the Summary category produces table names,
' fields or a FROM clause. Collect checks the stored report status, may clear earlier rows, hands
' the settings to the plugin, and then reads the final status back into its ByRef argument.
Option Strict Off
Option Explicit On

Imports cCommon = Hyper_V_Suite_Common.mGlob
Imports ADConnMgr = Hyper_V_Suite_Common.ADConnectionManager
Imports Microsoft.VisualBasic.Compatibility
Imports DomPlugIn = Hyper_V_Suite_Reporter_DataCom
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common

''' <summary>
''' The ProgId exposes the class to COM callers under that name.
''' </summary>
<ProgId("VmCurrentStatusInfo_NET.VMMemoryStatusInfo")> Public Class VMMemoryStatusInfo
    '** Report ClassName
    Const MODULE_NAME As String = "VmMemoryStatusInfo"
    '** GlobalObject
    Private gObjDataHandler As DataHandler
    '** GlobalObject for Connection Manager
    Private gObjConnMgr
    '** AD User Connection Manager Pass-through
	Private vADUserName As String
	Private vADPassword As String
    '************** Filter Param Arr ***************
    Dim ScheduledVMs As List(Of String)
    '*************** DB EnumMode ********************
    Dim DBEnumMode As Integer
    '*************** Pass-through Properties *********
	Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            ' The list is not read here; Collect forwards it to the plugin.
            ScheduledVMs = value
        End Set
    End Property
	Public Property EnumMode() As Integer
        Get
            EnumMode = DBEnumMode
        End Get
        Set(ByVal Value As Integer)
            DBEnumMode = Value
        End Set
    End Property
    '** AD User Connection Manager Pass-throughs
    Public Property ConnectAsUserName() As String
		Get
			ConnectAsUserName = vADUserName
		End Get
        Set(ByVal Value As String)
			vADUserName = Value
        End Set
    End Property

    Public Property ConnectAsUserPassword() As String
		Get
			ConnectAsUserPassword = vADPassword
		End Get
        Set(ByVal Value As String)
			vADPassword = Value
        End Set
    End Property

    '** ConnectionMGRObject is used to SET Global Object of AD User ConnecitonMGR in this Component **
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            gObjConnMgr = Value
        End Set
    End Property
    '**  Set the Global Data handler Object received from host
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            gObjDataHandler = value
        End Set
    End Property
    '** Categories for this Component
    Public ReadOnly Property Categories() As String()
        Get
            Dim MyCategory(0) As String
            MyCategory(0) = "Summary"
            ' A clone is returned, so a caller that changes the array leaves no mark on later
            ' reads.
            Categories = MyCategory.Clone
            Return Categories
        End Get
    End Property
    '******************* Query Constructions ********************
    '** Obtain FROM clause with table of qualified components
    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo ErrorHandler
            Dim CatTitle As String
            ' Takes the text after the first hyphen and trims it. For "Memory - Summary", InStr
            ' gives 8, Mid starts at 9 and yields " Summary", and Trim leaves "Summary". With no
            ' hyphen, InStr gives 0 and the whole tab text is used.
            CatTitle = Trim(CStr(Mid(gObjDataHandler.GStr_Tab, InStr(gObjDataHandler.GStr_Tab, "-") + 1)))
            Select Case CatTitle
            Case ("Summary") 'For Hyper-V
                    ' Access keeps a fixed table name. SQL Server gets a database- and
                    ' schema-qualified name whose prefix comes from GetSQLTablesPrefixName with
                    ' the table timestamp, so every timestamped run has its own table.
                    If (ADConnMgr.BackEndDatabase = mGlob.DatabaseOption.MDB) Then
                        ' The clause always ends in a domain WHERE condition, which is why Query
                        ' joins further conditions with "And" rather than "Where".
                        [From] = "From tblMemoryStatus Where [Domain Name]=" & Quotes(gObjDataHandler.GStr_Domain)
                    Else
                        [From] = " From [" & ADConnMgr.GetSQLDBName() & "]" & "." & "dbo." & "[" & mGlob.GetSQLTablesPrefixName("Memory", gObjDataHandler.Gstr_TableTimeStamp) & "tblMemoryStatus] Where [Domain Name]=" & Quotes(gObjDataHandler.GStr_Domain)
                    End If
            End Select
            Exit Property
ErrorHandler:
            ' On error the property is left unassigned, so it returns Nothing after the failure is
            ' logged.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "From")
            Resume ErrorExit
ErrorExit:
        End Get
    End Property

    '** Obtain Fields List
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim CatTitle As String
            CatTitle = Trim(CStr(Mid(gObjDataHandler.GStr_Tab, InStr(gObjDataHandler.GStr_Tab, "-") + 1)))

            Select Case CatTitle
                Case ("Summary")
                    ' These columns are the default select list, used by DefaultQuery and by Query
                    ' whenever no custom field list is set.
                    Fields = "[Host Name], [VM Name], [State], [Startup Memory (MB)], [Dynamic Memory Enabled], [Minimum Memory (MB)], " & "[Maximum Memory (MB)], [Assigned Memory (MB)], [Memory Demand (MB)], [Status], [Memory Buffer (%)], [Memory Weight], [Status Recorded as on]"
            End Select
            Exit Property

ErrorHandler:
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Fields")
            Resume ErrorExit

ErrorExit:
        End Get
    End Property

    '** Tables of this Category
    ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler
            Dim CatTitle As String
            Dim tblArr() As String = Nothing
            CatTitle = Trim(CStr(Mid(gObjDataHandler.GStr_Tab, InStr(gObjDataHandler.GStr_Tab, "-") + 1)))
            Select Case CatTitle

                Case ("Summary")
                    ' Only the Summary category fills the array, with one bracketed table name
                    ' carrying the same timestamp prefix used in the SQL FROM clause.
                    ReDim tblArr(0)
                    tblArr(0) = "[" & mGlob.GetSQLTablesPrefixName("Memory", gObjDataHandler.Gstr_TableTimeStamp) & "tblMemoryStatus]"
            End Select
            ' Collect loops over this array to delete earlier rows, so each name here decides what
            ' a refresh clears.
            Tables = tblArr.Clone
            Exit Property

ErrorHandler:
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Tables")
            Resume ErrorExit

ErrorExit:
        End Get
    End Property

    '*** Get Customized Query for specific tab
    Private ReadOnly Property CustomQuery() As String
        Get
            '** Return Customized Query
            CustomQuery = GetCustom(gObjDataHandler)
        End Get
    End Property

    '** Get Filter Query appnended 
    Private ReadOnly Property FilterQuery() As String
        Get
            ' The data handler is passed to GetFilter, whose result Query joins onto the FROM
            ' clause.
            FilterQuery = GetFilter(gObjDataHandler)
        End Get
    End Property
    '** Query
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' Ignores any custom fields and filter, giving the unfiltered Summary query for the
            ' current domain.
            DefaultQuery = "Select  " & Fields & [From]
        End Get
    End Property
    '****************************** Filtered Query Construction ****************
    Public ReadOnly Property Query() As String
        Get
            '** Build the SQL Query as per the Customized Setup
            Dim strCustomClause As String
            Dim strFilterClause As String
            '** If No Customized SQL selected then Default Query Fields will be displayed
            strCustomClause = CustomQuery
            ' An empty custom list falls back to the default Fields.
            If Len(strCustomClause) = 0 Then strCustomClause = Fields
            strFilterClause = FilterQuery
            ' A non-zero length counts as True here, so the filter is appended only when it has
            ' text.
            If Len(strFilterClause) Then strFilterClause = " And " & strFilterClause
            ' The resource flags decide the scope. Domain scope uses only the domain condition
            ' from From. Host and VM scope add a condition on the host or VM name, and when no
            ' flag is set the query matches the domain case.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strCustomClause & [From] & strFilterClause
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & strCustomClause & [From] & strFilterClause & "And [Host Name]=" & Quotes(gObjDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strCustomClause & [From] & strFilterClause & "And [VM Name]=" & Quotes(gObjDataHandler.GstrVM)
            Else
                Query = "Select  " & strCustomClause & [From] & strFilterClause
            End If
        End Get
    End Property

    '** Function to find the Custom Fields is filtered or not.
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFiterClause As String
            strFiterClause = GetFilter(gObjDataHandler)
            ' The clause is trimmed first, so one made only of spaces counts as not filtered.
            If Len(Trim(strFiterClause)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    '*** Function to find the Custom Fields is Customized or not.
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strCustomClause As String
            'Return Customized Query
            strCustomClause = GetCustom(gObjDataHandler)
            'Check the Custom Fields are available
            If Len(Trim(strCustomClause)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ' ****  Collect XML Data for this Report
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim Idx As Short
        Dim dbhVMStatusInfo As DomPlugIn.VMMemoryStatusInfo
        Dim blnInteractive As Boolean
        Dim strCollectionKey As String, strResource As String, strDBName As String
        Dim Rtn As MsgBoxResult
        ' A positive window handle marks an interactive run. Only an interactive run asks the user
        ' about a cancelled collection.
        If lngWndHandle > 0 Then
            blnInteractive = True
        Else
            blnInteractive = False
        End If
        '** Initialize Report Source and Data Status
        With gObjDataHandler
            strResource = .GStr_Resource
            strCollectionKey = .CollectionKey
            ' The database name comes from DbName for Access and from SingleSQLDbName for SQL
            ' Server. It is used for the status checks and passed to the plugin.
            strDBName = IIf(ADConnMgr.BackEndDatabase = mGlob.DatabaseOption.MDB, .DbName(strResource), .SingleSQLDbName(strResource))
            ' Set before any early exit, so the Error and Done statuses, and a non-interactive
            ' cancel, all return True.
            Collect = True
            ' Without a refresh request the stored status is read first, scoped to the host, the
            ' VM or else the domain, and the method may return without collecting.
            If blnRefreshData = False Then
                '** Get the Status for this Report
                strStatus = GetReportStatus(IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain)), strCollectionKey, strDBName, blnInteractive, gObjDataHandler.GetTableResName(strResource), GeneratedDate, gObjDataHandler.Gstr_TableTimeStamp)

                If strStatus = "Error" Then
                    Exit Function
                ElseIf strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Canceled" Then
                    ' If not interactive, a cancelled run returns True with no refresh and no new
                    ' collection.
                    If Not blnInteractive Then Exit Function
                    ' OkCancel plus AbortRetryIgnore adds up to the Yes/No/Cancel button set, so
                    ' the reply is compared with vbYes, vbNo and vbCancel. Cancel returns False
                    ' and No keeps the old data.
                    Rtn = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data ?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, mVariables.GStr_MsgCap)
                    If Rtn = vbCancel Then Collect = False : Exit Function
                    If Rtn = vbNo Then Exit Function
                End If
            End If
            '** Delete the earlier data collected for this System/Category
            '** If BackEndDatabase is "0" it indicates ACCESS else SQL
            If blnRefreshData OrElse Rtn = vbYes Then
                For Idx = 0 To UBound(Tables)
                    ' Each report table loses only the rows of the current domain, host or VM, so
                    ' data for other resources stays.
                    If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        If IS_RESOURCE_DOMAIN Then
                            Zap(Tables(Idx), .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                        ElseIf IS_RESOURCE_HOST Then
                            Zap(Tables(Idx), .DbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                        ElseIf IS_RESOURCE_VM Then
                            Zap(Tables(Idx), .DbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                        End If
                    Else
                        If IS_RESOURCE_DOMAIN Then
                            ZapSQLTable(Tables(Idx), .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                        ElseIf IS_RESOURCE_HOST Then
                            ZapSQLTable(Tables(Idx), .SingleSQLDbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                        ElseIf IS_RESOURCE_VM Then
                            ZapSQLTable(Tables(Idx), .SingleSQLDbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                        End If
                    End If
                Next
                '** Clear status object for this category
                If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_VM Then
                        Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(mGlob.GetSQLTablesPrefixName("Memory", gObjDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(mGlob.GetSQLTablesPrefixName("Memory", gObjDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(mGlob.GetSQLTablesPrefixName("Memory", gObjDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                    End If
                End If
            End If
            '** Create Dom plugin object 
            dbhVMStatusInfo = New DomPlugIn.VMMemoryStatusInfo
            '** Set global properties of dom plugins
            dbhVMStatusInfo.AppPath = .GStr_Path
            dbhVMStatusInfo.DomainName = .GStr_Domain
            dbhVMStatusInfo.HostName = .GStr_Host
            dbhVMStatusInfo.VMName = .Gstr_VM
            dbhVMStatusInfo.ConnectAsUser = ConnectAsUserName
            dbhVMStatusInfo.ConnectAsPassword = ConnectAsUserPassword
            ' The plugin gets the same connection manager and credentials the host set on this
            ' object.
            dbhVMStatusInfo.ConnectionMGRObject = gObjConnMgr
            dbhVMStatusInfo.ErrorLogFileName = .GStr_Path & "HyperVSuiteErrorLog.Log"
            'Pass CollectionKey-Resource,iDBName
            dbhVMStatusInfo.EnumMode = EnumMode
            dbhVMStatusInfo.TimeStamp = .Gstr_TableTimeStamp
            dbhVMStatusInfo.ScheduleVMCollection = ScheduledVMs
            ' The collection key is passed twice, in the first and third positions. The plugin
            ' does the actual collection and storage.
            dbhVMStatusInfo.CollectData(strCollectionKey, strResource, strCollectionKey, strDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
        ' release the plugin object
ErrorExit:
        ' Reached both after a normal collection and through Resume from the error handler, so the
        ' plugin reference is always released here.
        dbhVMStatusInfo = Nothing
        ' From here on, errors are skipped so that a failing status read cannot return to the
        ' handler and loop.
        On Error Resume Next
        '** Has 2 Set the Final Status
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus(gObjDataHandler.GStr_Domain, strCollectionKey, strDBName, blnInteractive, gObjDataHandler.GetTableResName(strResource), GeneratedDate, gObjDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(gObjDataHandler.GStr_Host, strCollectionKey, strDBName, blnInteractive, gObjDataHandler.GetTableResName(strResource), GeneratedDate, gObjDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(gObjDataHandler.Gstr_VM, strCollectionKey, strDBName, blnInteractive, gObjDataHandler.GetTableResName(strResource), GeneratedDate, gObjDataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function

ErrorHandler:
        ' After logging, control resumes at ErrorExit, so the final status is still read. Collect
        ' keeps True if the error came after it was set.
        mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "Collect")

        Resume ErrorExit
    End Function
End Class
