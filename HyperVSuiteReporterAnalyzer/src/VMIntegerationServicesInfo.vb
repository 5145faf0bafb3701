' Builds the SQL text behind the Summary view of the VM integration-services table and runs data
' collection for that view. Each query property reads the current tab, domain, host, VM and table
' timestamp from the data handler, and it picks Access (MDB) or SQL Server table naming from the
' configured back end. Collect checks the stored report status, clears old rows for the current
' scope when a new run is due, then hands the context to a collector object and reads the status
' again. The data handler must be assigned before any query property or Collect is used, and
' credentials, connection manager, scan mode and schedule list should be set before Collect.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_DataCom
<System.Runtime.InteropServices.ProgId("VmCurrentStatusInfo_NET.VMIntegerationServicesInfo")> _
Public Class VMIntegerationServicesInfo
    ''' <summary>
    ''' Class name passed to WriteToLog so that logged errors show where they came from.
    ''' </summary>
    Const mClassName As String = "VMIntegerationServicesInfo"
    ''' <summary>
    ''' Shared context for every query property and for Collect. It supplies the tab, domain, host,
    ''' VM, paths, database names and table timestamp, and it is set through GObj_DataHandler.
    ''' </summary>
    Dim mObj_DataHandler As DataHandler
    ''' <summary>
    ''' Opaque connection manager object, handed unchanged to the collector in Collect.
    ''' </summary>
    Dim m_ConnectionMGRObject As Object
    Dim m_ConnectAsUserName As String
    Dim m_ConnectAsUserPassword As String

    ''' <summary>
    ''' VM name list for scheduled scans, passed as is to the collector and never read here.
    ''' </summary>
    Private mcolScheduleVMCollection As System.Collections.Generic.List(Of String)

    ''' <summary>
    ''' Scan mode, exposed as EnumMode and copied to the collector.
    ''' </summary>
    Private m_ScanOption As Integer

    Public WriteOnly Property ScheduleVMCollection() As System.Collections.Generic.List(Of String)
        Set(ByVal Value As System.Collections.Generic.List(Of String))
            mcolScheduleVMCollection = Value
        End Set
    End Property

    Public Property EnumMode() As Integer
        Get
            EnumMode = m_ScanOption
        End Get
        Set(ByVal Value As Integer)
            m_ScanOption = Value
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
        Set(ByVal value As Object)
            m_ConnectionMGRObject = value
        End Set
    End Property


    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mObj_DataHandler = Value

        End Set
    End Property
    ''' <summary>
    ''' Only one category, "Summary", is offered, which matches the one tab name that the query
    ''' properties handle. Clone gives each caller its own array.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get

            Dim strTmp(0) As String
            Dim strCategories() As String
            strTmp(0) = "Summary"

            strCategories = strTmp.Clone

            Categories = strCategories

        End Get
    End Property
    Private ReadOnly Property From() As String
        Get
            On Error GoTo ErrorHandler
            Dim strTabName As String
            Dim mName As String
            ' Takes the text after the first "-" of the tab name. For "Integration Services -
            ' Summary" this gives " Summary", which trims to "Summary". With no "-", InStr returns
            ' 0 and Mid starts at 1, so the whole name is used.
            strTabName = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1)
            mName = strTabName.Trim
            Select Case mName
                Case "Summary"
                    ' The MDB table has no prefix. On SQL Server the table is named
                    ' "[db].dbo.[<prefix>tblIntegerationServices]", where the prefix depends on
                    ' the table timestamp. Both forms end in a Where clause on the domain, so
                    ' Query can add more conditions with "And".
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        From = "From tblIntegerationServices Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        From = " From [" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & GetSQLTablesPrefixName("IntegrationServices", mObj_DataHandler.Gstr_TableTimeStamp) & "tblIntegerationServices] Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If

                Case Else
                    From = ""
            End Select
            Exit Property
ErrorHandler:
            ' After a logged error the property returns Nothing.
            WriteToLog(Err.Number, Err.Description, mClassName, "From")
        End Get
    End Property

    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrorHandler
            Dim strTabName As String
            Dim mName As String
            strTabName = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1)
            mName = strTabName.Trim
            Select Case mName
                Case "Summary"
                    ' Column list used when no custom selection is set. Its order sets the
                    ' report's column order.
                    Fields = "[Host Name], [VM Name], [State], [Operating system shutdown], [Time synchronization], [Data Exchange],  [Heartbeat], [Backup (Volume snapshot)], [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, mClassName, "Fields")
        End Get

    End Property
    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrorHandler

            ' Stays Nothing for any tab other than Summary. The Clone call then raises an error,
            ' which the handler logs, and the result is Nothing.
            Dim pstrTabs() As String = Nothing
            Dim strTabName As String
            Dim mName As String
            strTabName = Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1)
            mName = strTabName.Trim
            Select Case mName

                Case "Summary"
                    ReDim pstrTabs(0)
                    ' Holds only the bracketed, prefixed table name with no database qualifier.
                    ' Collect passes it to the delete helpers along with a separate database name.
                    pstrTabs(0) = "[" & GetSQLTablesPrefixName("IntegrationServices", mObj_DataHandler.Gstr_TableTimeStamp) & "tblIntegerationServices]"

            End Select
            Tables = pstrTabs.Clone
            Exit Property
ErrorHandler:
            WriteToLog(Err.Number, Err.Description, mClassName, "Tables")

        End Get


    End Property


    Private ReadOnly Property CustomSelection() As String
        Get
            CustomSelection = GetCustom(mObj_DataHandler)

        End Get
    End Property

    Private ReadOnly Property FilterCondition() As String
        Get
            FilterCondition = GetFilter(mObj_DataHandler)
        End Get
    End Property

    ''' <summary>
    ''' Always selects the default columns with the domain restriction, ignoring custom selection,
    ''' filter and scope.
    ''' </summary>
    Public ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & From
        End Get
    End Property
    Public ReadOnly Property Query() As String
        Get

            Dim strCustom As String
            Dim strFilter As String
            ' A user column selection, if present, replaces the default Fields list.
            strCustom = CustomSelection
            If Len(strCustom) = 0 Then
                strCustom = Fields
            End If
            strFilter = FilterCondition
            ' A filter such as "[State]='Running'" becomes " And [State]='Running'", which extends
            ' the Where clause that From already opened.
            If Len(strFilter) <> 0 Then
                strFilter = " And " & strFilter
            End If
            ' Domain scope, or no scope flag at all, uses only the domain clause. Host or VM scope
            ' adds a condition on the host or VM name.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & strCustom & From & strFilter
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & strCustom & From & strFilter & "And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & strCustom & From & strFilter & "And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
            Else
                Query = "Select  " & strCustom & From & strFilter
            End If


        End Get

    End Property
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' Len of the trimmed filter is converted to Boolean, so any non-blank filter counts as
            ' True.
            If Len(Trim(GetFilter(mObj_DataHandler))) Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    Public ReadOnly Property IsCustomized() As Boolean
        Get
            If Len(Trim(GetCustom(mObj_DataHandler))) Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns False only when the user cancels at the prompt. The final status is returned through
    ''' strStatus. A window handle above zero allows message boxes, and zero keeps the run silent.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim VMDynamicObject As Hyper_V_Suite_Reporter_DataCom.VMIntegerationServicesInfo
        Dim lngAnswer As Microsoft.VisualBasic.MsgBoxResult
        Dim blnInteractive As Boolean
        Dim strDBName As String
        Dim strKey As String
        Dim strPrefixKey As String
        Dim strResource As String
        Dim blnAtStatusRead As Boolean
        blnInteractive = False
        If lngWndHandle > 0 Then
            blnInteractive = True
        End If

        With mObj_DataHandler
            strResource = mObj_DataHandler.GStr_Resource
            strKey = mObj_DataHandler.CollectionKey
            strPrefixKey = strKey
            ' The report database is the per-resource MDB file or the single SQL database,
            ' depending on the back end.
            strDBName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mObj_DataHandler.DbName(strResource), mObj_DataHandler.SingleSQLDbName(strResource))

            Dim intCount As Short
            Collect = True

            ' A forced refresh skips the status check and goes straight to clearing old rows and
            ' collecting.
            If blnRefreshData Then
            Else

                ' The status lookup key is the domain, host or VM name for the current scope, with
                ' the domain as the fallback.
                strStatus = GetReportStatus(IIf(IS_RESOURCE_DOMAIN, .GStr_Domain, IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain))), strKey, strDBName, blnInteractive, .GetTableResName(strResource), GeneratedDate, Me.mObj_DataHandler.Gstr_TableTimeStamp)

                Select Case strStatus
                    Case "Error"
                        Exit Function
                    ' An earlier run that finished or failed ends the call with True, and its
                    ' stored status is returned.
                    Case "Done"
                        Exit Function
                    Case "Canceled"
                        ' A silent run never restarts a canceled collection.
                        If blnInteractive = False Then Exit Function
                        lngAnswer = MsgBox("The previous data collection was canceled." & vbCr & vbLf & "Do you want to refresh data ?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore, GStr_MsgCap)
                        ' Cancel returns False and No keeps the old data. Yes falls through and
                        ' clears the data before collecting. Any other answer goes to Ptr_1 and
                        ' collects without clearing first.
                        If lngAnswer = vbCancel Then

                            Collect = False
                            Exit Function

                        ElseIf lngAnswer = vbNo Then

                            Exit Function
                        ElseIf lngAnswer = vbYes Then
                        Else
                            GoTo Ptr_1
                        End If
                    Case Else
                        ' Any other status collects again without deleting existing rows.
                        GoTo Ptr_1
                End Select
            End If
            ' Removes this view's rows for the current scope from the main database ("."), so the
            ' new collection does not mix with old results. If no scope flag is set, nothing is
            ' deleted.
            For intCount = 0 To UBound(Tables)
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(intCount), mObj_DataHandler.DbName("."), "[Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(intCount), mObj_DataHandler.DbName("."), "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(intCount), mObj_DataHandler.DbName("."), "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(intCount), mObj_DataHandler.SingleSQLDbName("."), "[Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(intCount), mObj_DataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(intCount), mObj_DataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))
                    End If
                End If

            Next
            ' Also removes the status record for this scope and collection key, so GetReportStatus
            ' reflects only the new run. On SQL Server the status table carries the same timestamp
            ' prefix.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", mObj_DataHandler.DbName("."), "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(GetSQLTablesPrefixName("IntegrationServices", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(GetSQLTablesPrefixName("IntegrationServices", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(GetSQLTablesPrefixName("IntegrationServices", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                End If

            End If


            '''''''''''''''''''''''''''VMDynamicObject
Ptr_1:      VMDynamicObject = New Hyper_V_Suite_Reporter_DataCom.VMIntegerationServicesInfo
            ' The collector gets everything it needs from this object and the data handler, so any
            ' property left unset here reaches CollectData empty.
            VMDynamicObject.AppPath = .GStr_Path
            VMDynamicObject.DomainName = .GStr_Domain
            VMDynamicObject.HostName = .GStr_Host
            VMDynamicObject.VMName = .Gstr_VM
            VMDynamicObject.ConnectAsUser = Me.ConnectAsUserName
            VMDynamicObject.ConnectAsPassword = Me.ConnectAsUserPassword
            VMDynamicObject.ConnectionMGRObject = m_ConnectionMGRObject
            ' GStr_Path is joined directly to the file name, so it has to end with a path
            ' separator.
            VMDynamicObject.ErrorLogFileName = mObj_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            VMDynamicObject.EnumMode = Me.EnumMode
            VMDynamicObject.TimeStamp = mObj_DataHandler.Gstr_TableTimeStamp
            VMDynamicObject.ScheduleVMCollection = mcolScheduleVMCollection
            VMDynamicObject.CollectData(strKey, strResource, strPrefixKey, strDBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
Ptr_3:
        ' Marks the point where status is read again. If the reread raises an error, the handler
        ' then exits instead of resuming here again.
        blnAtStatusRead = True
        VMDynamicObject = Nothing


        ' Like the first status check, this one uses the name for the current scope.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus(mObj_DataHandler.GStr_Domain, strKey, strDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(mObj_DataHandler.GStr_Host, strKey, strDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(mObj_DataHandler.Gstr_VM, strKey, strDBName, blnInteractive, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, Me.mObj_DataHandler.Gstr_TableTimeStamp)
        End If


        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, mClassName, "Collect")
        If blnAtStatusRead Then Exit Function
        ' An error before this point still releases the collector and reads the stored status, so
        ' the caller receives whatever status the run left.
        Resume Ptr_3

    End Function
End Class
