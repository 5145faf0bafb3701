' Builds the SQL text for the current-status report of domains, hosts and VMs, and drives the
' collection of that data. Callers set the data handler, credentials, connection manager, scan
' mode and scheduled VM list before using anything else, since every query property and Collect
' read the shared data handler. The query properties take the category from the data handler's tab
' text and build table names for the MDB or SQL Server back end, the latter using the table
' timestamp. Collect checks the saved report status, may delete the old rows for the chosen
' domain, host or VM, and hands every stored setting to a separate collector object. It then
' re-reads the status for the caller.
Imports Microsoft.VisualBasic
Imports System
Imports Hyper_V_Suite_Common

''' <summary>
''' The ProgId lets COM clients create this class by that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VmCurrentStatusInfo")> _
Public Class VMCurrentStatusInfo

#Region "Class Variable Decalaration"

    ''' <summary>
    ''' Passed to WriteToLog so that logged errors name this class.
    ''' </summary>
    Private Const CLASS_NAME As String = "VmCurrentStatusInfo"
    ''' <summary>
    ''' The shared context for every property and for Collect: tab text, domain, host, VM,
    ''' application path and table timestamp. It must be set through GObj_DataHandler first, or
    ''' every member that reads it fails.
    ''' </summary>
    Private objDataHandler As DataHandler
    ''' <summary>
    ''' Declared without a type, so it is an Object. It is never used here, only passed on to the
    ''' collector in Collect.
    ''' </summary>
    Private p_ConnectionMGRObject
    Private strConnectAsUserName As String
    Private strConnectAsUserPassword As String
    Private objScheduleVMCollection As List(Of String)
    ''' <summary>
    ''' Holds the EnumMode value, which is only stored here and copied to the collector.
    ''' </summary>
    Dim iVMScanOption As Integer

#End Region

#Region "Property Definitions"

    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            ' The list is stored as given and passed unchanged to the collector.
            objScheduleVMCollection = value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            Return iVMScanOption
        End Get
        Set(ByVal value As Integer)
            iVMScanOption = value
        End Set
    End Property

    ''' <summary>
    '''     Getting or Setting the ConnectAsUserName
    ''' </summary>
    ''' <value>ConnectAsUserName.</value>
    ''' <returns>ConnectAsUserName</returns>
    Public Property ConnectAsUserName() As String
        Get
            Return strConnectAsUserName
        End Get
        Set(ByVal value As String)
            strConnectAsUserName = value
        End Set
    End Property

    ''' <summary>
    '''     Getting or Setting the connectAsUserPassword
    ''' </summary>
    ''' <value>ConnectAsUserPassword.</value>
    ''' <returns>ConnectAsUserPassword</returns>
    Public Property ConnectAsUserPassword() As String
        Get
            Return strConnectAsUserPassword
        End Get
        Set(ByVal value As String)
            strConnectAsUserPassword = value
        End Set
    End Property

    ''' <summary>
    '''     Setting the ConnectionMGRObject
    ''' </summary>
    ''' <value>ConnectionMGRObject.</value>
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            p_ConnectionMGRObject = value
        End Set
    End Property
    ''' <summary>
    '''     Setting the GObj_DataHandler
    ''' </summary>
    ''' <value>GObj_DataHandler.</value>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            ' The Object argument is converted to DataHandler on assignment, so passing any other
            ' type raises an InvalidCastException here instead of later.
            objDataHandler = value
        End Set
    End Property

    ''' <summary>
    '''     Getting the CATEGORIES.
    ''' </summary>
    ''' <value>The CATEGORIES.</value>
    ''' <returns> The CATEGORIES.</returns>
    Public ReadOnly Property Categories() As String()
        Get
            ' Summary is the only category this class knows, and the Fields, From and Tables
            ' properties build text for it alone.
            Dim lstrCategories(0) As String
            lstrCategories(0) = "Summary"
            ' Cloning gives each caller its own array, so changing the result cannot affect later
            ' calls.
            Categories = lstrCategories.Clone
            Return Categories
        End Get
    End Property

    ''' <summary>
    '''     Getting the FROM Clause of Report based on Category.
    ''' </summary>
    ''' <value>The FROM Clause of Report which is corresponds to the Clicked Category.</value>
    ''' <returns> The FROM Clause of Report.</returns>
    Private ReadOnly Property [From]() As String
        Get
            On Error GoTo HandleError
            Dim lstrTemp As String
            Dim lstrTemp1 As String
            ' Takes the text after the first dash of the tab name. For example "Current Status -
            ' Summary" gives " Summary", which Trim turns into "Summary". With no dash InStr
            ' returns 0, so Mid starts at 1 and the whole tab text is used.
            lstrTemp1 = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
            lstrTemp = lstrTemp1.Trim()
            If lstrTemp = "Summary" Then
                ' The MDB back end uses the plain table name. SQL Server needs the database name,
                ' the dbo schema and a table name that starts with the timestamp prefix.
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    ' Ending with a Where clause on the domain lets Query add further conditions
                    ' with " And ...".
                    [From] = " From tblCurrentStatus Where [Domain Name]=" & Quotes(objDataHandler.GStr_Domain)
                Else
                    [From] = " From [" & ADConnectionManager.GetSQLDBName() & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("CurrentStatus", objDataHandler.Gstr_TableTimeStamp) & "tblCurrentStatus] Where [Domain Name]=" & Quotes(objDataHandler.GStr_Domain)
                End If
            Else
                ' Any other category gives no FROM clause, so the query built from it has only a
                ' field list.
                [From] = ""
            End If

            Exit Property
' If an error occurs, it is logged and the property returns whatever was assigned so far, which is
' Nothing if no assignment happened.
HandleError:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")
        End Get
    End Property

    ''' <summary>
    '''     Getting the FIELDS that are going to display in the report.
    ''' </summary>
    ''' <value>The FIELDS that are going to display in the report.</value>
    ''' <returns> The FIELDS that are going to display in the report.</returns>
    ''' <note>FIELDS will varies based on category.</note>
    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo HandleError

            Dim lstrTemp As String
            Dim lstrTemp1 As String
            lstrTemp1 = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
            lstrTemp = lstrTemp1.Trim()
            If lstrTemp = "Summary" Then
                ' These column names must match the ones used in the Where conditions in Query and
                ' Collect, such as [Host Name] and [VM Name].
                Fields = "[Host Name], [VM Name], [State], [CPU Usage (%)], [Memory Usage (MB)], [Up Time], [Replication Health], [Currently Logged on User], [User Logged on Since], [Status Recorded as on]"
            Else
                Fields = ""
            End If

            Exit Property
HandleError:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")

        End Get
    End Property

    ''' <summary>
    '''     Getting the TABLES that need to build the SELECT query based on the ActiveControl
    ''' </summary>
    ''' <value>The TABLES that need to build the SELECT query based on the ActiveControl.</value>
    ''' <returns>The TABLES that need to build the SELECT query based on the ActiveControl.</returns>
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo HandleError

            Dim lstrTemp As String
            Dim lstrTemp1 As String
            Dim lTables() As String

            lstrTemp1 = Mid(objDataHandler.GStr_Tab, InStr(objDataHandler.GStr_Tab, "-") + 1)
            lstrTemp = lstrTemp1.Trim()
            If lstrTemp = "Summary" Then
                ReDim lTables(0)
                ' The table name always gets the timestamp prefix, whatever the back end, and
                ' Collect deletes old rows from each table listed here.
                lTables(0) = "[" & mGlob.GetSQLTablesPrefixName("CurrentStatus", objDataHandler.Gstr_TableTimeStamp) & "tblCurrentStatus]"
            End If
            ' Only the Summary category fills the array.
            Tables = lTables.Clone
            Exit Property
HandleError:
            WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")
        End Get
    End Property

    ''' <summary>
    '''     Getting the value for clause
    ''' </summary>
    ''' <value> The value for clause </value>
    ''' <returns>DataCollection Reset Value</returns>
    Private ReadOnly Property CustomClause() As String
        Get
            CustomClause = GetCustom(objDataHandler)
        End Get
    End Property

    ''' <summary>
    '''     Getting the value for filter
    ''' </summary>
    ''' <value> The value for filter </value>
    ''' <returns>The ResourceFilter Value</returns>
    Private ReadOnly Property ResourceFilter() As String
        Get
            ResourceFilter = GetFilter(objDataHandler)
        End Get
    End Property

    ''' <summary>
    '''     Getting the DefaultQuery THat is Display when user open the category
    ''' </summary>
    ''' <value>The DefaultQuery THat is Display when user open the category</value>
    ''' <returns>The DefaultQuery</returns>
    Public ReadOnly Property DefaultQuery() As String
        Get
            ' The default query has no custom column list and no resource filter. It only limits
            ' rows to the current domain.
            DefaultQuery = "Select  " & Me.Fields & Me.From
        End Get
    End Property

    ''' <summary>
    '''     Getting the Query THat is Display when user click ok button in criteria screen
    ''' </summary>
    ''' <value>The Query THat is Display when user click ok button in criteria screen</value>
    ''' <returns>The Query</returns>
    Public ReadOnly Property Query() As String
        Get
            Dim lstrCustomData, lstrSQL, lstrCriteria As String

            ' A saved custom column list takes the place of the default Fields list. An empty one
            ' falls back to the default.
            lstrCustomData = CustomClause()
            If Len(lstrCustomData) = 0 Then lstrCustomData = Fields

            lstrCriteria = ResourceFilter()
            ' Any non-empty filter is added after the domain condition that From already ends
            ' with, so it needs the leading " And ".
            If Len(lstrCriteria) Then lstrCriteria = " And " & lstrCriteria

            ' The resource level decides how narrow the query is. For example, for host HV01 with
            ' no filter, the result is "Select  <fields> From tblCurrentStatus Where [Domain
            ' Name]=<domain> And [Host Name]=<HV01>". The domain level and any unknown level use
            ' the domain condition only.
            If IS_RESOURCE_DOMAIN Then
                lstrSQL = "Select  " & lstrCustomData & [From]() & lstrCriteria
            ElseIf IS_RESOURCE_HOST Then
                lstrSQL = "Select  " & lstrCustomData & [From]() & lstrCriteria & " And [Host Name]=" & Quotes(objDataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                lstrSQL = "Select  " & lstrCustomData & [From]() & lstrCriteria & " And [VM Name]=" & Quotes(objDataHandler.GstrVM)
            Else
                lstrSQL = "Select  " & lstrCustomData & [From]() & lstrCriteria
            End If

            Query = lstrSQL
        End Get
    End Property

    ''' <summary>
    '''     Getting the boolean value if resource is filtered
    ''' </summary>
    ''' <value> Getting the boolean value if resource is filtered </value>
    ''' <returns>(True) If the resource is filtered (False) If the resource is not filtered</returns>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim lstrResourceFilterStatus As String

            lstrResourceFilterStatus = GetFilter(objDataHandler)
            ' The filter text is trimmed first, so a filter of only spaces counts as not filtered.
            If Len(Trim(lstrResourceFilterStatus)) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    ''' <summary>
    '''     Getting the boolean value if the report is customized.
    ''' </summary>
    ''' <returns>(True) If the resource is customized (False)If the resource is not customized</returns>
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            Dim lstrReportCustomizeStatus As String
            lstrReportCustomizeStatus = GetCustom(objDataHandler)
            ' As with IsFiltered, a custom clause of only spaces counts as not customized.
            If Len(Trim(lstrReportCustomizeStatus)) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

#End Region

#Region "Method Implementations"

    Public Function Collect( _
                            ByRef strStatus As String, _
                            ByVal blnRefreshData As Boolean, _
                            ByRef lngWndHandle As Integer, _
                            Optional ByVal iScanOption As Short = 0, _
                            Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "" _
                            ) As Boolean
        On Error GoTo HandleError

        Dim iLoopCnt As Short
        Dim blnReportRunningFromWithInApp As Boolean
        Dim lvarReply As MsgBoxResult
        Dim lstrReportKey, lstrResName, lstrSQLdb As String

        ' A positive window handle means the call comes from inside the application. Only then is
        ' the user asked what to do about a canceled collection.
        If lngWndHandle > 0 Then
            blnReportRunningFromWithInApp = True
        Else
            blnReportRunningFromWithInApp = False
        End If

        With objDataHandler
            lstrResName = .GStr_Resource
            lstrReportKey = .CollectionKey()
            ' IIf evaluates both arguments, so DbName and SingleSQLDbName are both called before
            ' the back end picks one.
            lstrSQLdb = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, .DbName(lstrResName), .SingleSQLDbName(lstrResName))
            ' The result is True from here on, even if an error occurs later. An error before this
            ' line leaves the default, False.
            Collect = True
            ' A forced refresh skips the status check and goes straight to deleting the old rows.
            If blnRefreshData Then
                GoTo RefreshData
            End If

            ' The status source is the host or VM name at those levels, and the domain otherwise.
            ' The nested IIf calls evaluate all three names.
            strStatus = GetReportStatus(IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain)), lstrReportKey, lstrSQLdb, blnReportRunningFromWithInApp, objDataHandler.GetTableResName(lstrResName), GeneratedDate, objDataHandler.Gstr_TableTimeStamp)
            ' On "Error" or "Done" the function returns True without collecting, so existing data
            ' is kept.
            If strStatus = "Error" Then Exit Function

            If strStatus = "Done" Then Exit Function

            If strStatus = "Canceled" Then
                ' Outside the application a canceled collection is left as it is, and no prompt is
                ' shown.
                If blnReportRunningFromWithInApp = False Then Exit Function
                ' OkCancel (1) plus AbortRetryIgnore (2) gives 3, which is YesNoCancel. With
                ' Question added, the user sees Yes, No and Cancel.
                lvarReply = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data ?", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, mVariables.GStr_MsgCap)

                ' Cancel makes Collect return False. No keeps the old data and returns True. Yes
                ' falls through to RefreshData, so old rows are deleted before collecting again.
                If lvarReply = MsgBoxResult.Cancel Then
                    Collect = False
                    Exit Function
                ElseIf lvarReply = MsgBoxResult.No Then
                    Exit Function
                ElseIf lvarReply = MsgBoxResult.Yes Then
                Else
                    ' Any other reply collects without deleting the old rows first.
                    GoTo StartCollection
                End If
            Else
                ' Any status other than Error, Done or Canceled also collects without deleting
                ' anything first.
                GoTo StartCollection
            End If

RefreshData:
            'Delete Entries corresponding to the class from All Tables
            For iLoopCnt = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Me.Tables(iLoopCnt), .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Me.Tables(iLoopCnt), .DbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Me.Tables(iLoopCnt), .DbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Me.Tables(iLoopCnt), .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Me.Tables(iLoopCnt), .SingleSQLDbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Me.Tables(iLoopCnt), .SingleSQLDbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                    End If
                End If
            Next

            ' Also removes this resource's row for this report from the status table, so
            ' GetReportStatus does not return the old status while new data is being collected.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey()))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey()))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ' On SQL Server the status table name gets the same timestamp prefix as the
                    ' report tables.
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("CurrentStatus", objDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("CurrentStatus", objDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey()))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(mGlob.GetSQLTablesPrefixName("CurrentStatus", objDataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey()))
                End If
            End If
        End With
' Both paths arrive here: straight from the status check, or after the old rows are deleted.
StartCollection:

        Dim lobjCurrentStatus As Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo
        lobjCurrentStatus = New Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo
        With lobjCurrentStatus
            .AppPath = objDataHandler.GStr_Path
            .DomainName = objDataHandler.GStr_Domain
            .HostName = objDataHandler.GStr_Host
            .VMName = objDataHandler.Gstr_VM
            .ConnectAsUser = ConnectAsUserName
            .ConnectAsPassword = ConnectAsUserPassword
            .ConnectionMGRObject = p_ConnectionMGRObject
            ' The application path is joined to the file name with no separator, so the path must
            ' already end with one.
            .ErrorLogFileName = objDataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            .EnumMode = EnumMode
            .TimeStamp = objDataHandler.Gstr_TableTimeStamp
            .ScheduleVMCollection = objScheduleVMCollection
            ' The report key is passed twice, once before and once after the resource name, and
            ' the scan option, refresh flag and window handle go to the collector.
            .CollectData(lstrReportKey, lstrResName, lstrReportKey, lstrSQLdb, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Both normal completion and the error handler arrive here, so the status is read again even after
' a failure.
Finish:

        lobjCurrentStatus = Nothing
        ' Errors while the status is read again are ignored, so they cannot reach HandleError a
        ' second time.
        On Error Resume Next
        ' If no resource level is set, strStatus keeps the value it had before.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus(objDataHandler.GStr_Domain, lstrReportKey, lstrSQLdb, blnReportRunningFromWithInApp, objDataHandler.GetTableResName(lstrResName), GeneratedDate, objDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(objDataHandler.GStr_Host, lstrReportKey, lstrSQLdb, blnReportRunningFromWithInApp, objDataHandler.GetTableResName(lstrResName), GeneratedDate, objDataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(objDataHandler.Gstr_VM, lstrReportKey, lstrSQLdb, blnReportRunningFromWithInApp, objDataHandler.GetTableResName(lstrResName), GeneratedDate, objDataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function

HandleError:
        WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        ' Resume Finish clears the error and goes on to the status refresh. The value Collect
        ' already holds is returned.
        Resume Finish
    End Function

#End Region

End Class
