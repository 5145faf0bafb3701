' Builds the SQL text for the VM summary and management reports, and runs a fresh data collection
' for them. The data handler set through GObj_DataHandler drives everything. Its tab text picks
' the category, which selects the column list, the table name and the From clause, and its domain,
' host and VM names form the Where conditions. Query joins those pieces with any custom field list
' and filter. Collect checks the stored report status, deletes the old rows and status entry for
' the chosen resource, then hands the work to a data-collection object. The data handler must be
' set before any query property or Collect is used, because each of them dereferences it.
Imports Hyper_V_Suite_Common
''' <summary>
''' The ProgId attribute lets COM clients create this class by that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("VmSummaryInfo_NET.VmSummaryInfo")> Public Class VMSummaryInfo
    Const CLASS_NAME As String = "VmSummaryInfo"
    ''' <summary>
    ''' Shared by every property and by Collect, so it must be set through GObj_DataHandler before
    ''' any of them is read.
    ''' </summary>
    Dim mObj_DataHandler As DataHandler
    Dim mObj_ConnectionMGR As Object
    Dim GStr_ConnectAsUserName As String
    Dim GstrConnectAsUserPassword As String
    ''' <summary>
    ''' Stored only to be passed on to the data-collection object in Collect.
    ''' </summary>
    Dim ALstrScheduleVMCollection As List(Of String)
    ''' <summary>
    ''' Copied as given to the collector's EnumMode, and not checked here.
    ''' </summary>
    Dim GInt_EnumMode As Integer
    WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            ALstrScheduleVMCollection = value
        End Set
    End Property
    Property EnumMode() As Integer
        Get
            Return GInt_EnumMode
        End Get
        Set(ByVal value As Integer)
            GInt_EnumMode = value
        End Set
    End Property
    Property ConnectAsUserName() As String
        Get
            Return GStr_ConnectAsUserName
        End Get
        Set(ByVal Value As String)
            GStr_ConnectAsUserName = Value
        End Set
    End Property
    Property ConnectAsUserPassword() As String
        Get
            Return GstrConnectAsUserPassword
        End Get
        Set(ByVal Value As String)
            GstrConnectAsUserPassword = Value
        End Set
    End Property
    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal Value As Object)
            mObj_ConnectionMGR = Value
        End Set
    End Property
    ''' <summary>
    ''' Takes Object but stores into a DataHandler field, so the value is converted when assigned,
    ''' and an object of another type fails the conversion here rather than later.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal Value As Object)
            mObj_DataHandler = Value
        End Set
    End Property
    ''' <summary>
    ''' Only one category is offered. Clone hands the caller a copy, so changing the returned array
    ''' does not affect later calls.
    ''' </summary>
    ReadOnly Property Categories() As String()
        Get
            Dim FunctionRetVal(0) As String
            FunctionRetVal(0) = "Summary"
            Categories = FunctionRetVal.Clone
        End Get
    End Property
    ''' <summary>
    ''' Returns the From clause with its Where on the domain, so Query can add further conditions
    ''' with And. The MDB backend uses the bare table name, while SQL Server qualifies it with the
    ''' database name, dbo, and a prefix built from the timestamp.
    ''' </summary>
    Private ReadOnly Property From() As String
        Get
            On Error GoTo ERR_From
            ' The category is the trimmed text after the first hyphen in the tab name, so "X -
            ' Management" gives "Management". Without a hyphen, InStr returns 0, Mid starts at 1,
            ' and the whole trimmed tab name is compared.
            Select Case Trim(Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1))
                Case "Summary"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        From = "From tblSummaryInfo Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        From = " From " & "[" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblSummaryInfo]" & " Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If
                Case "Management"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        From = "From tblManagementInfo Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    Else
                        From = " From " & "[" & ADConnectionManager.GetSQLDBName & "]" & ".dbo." & "[" & mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblManagementInfo]" & " Where [Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain)
                    End If
                ' For any other category the property returns Nothing, which concatenates as an
                ' empty string in DefaultQuery and Query.
                Case Else

            End Select
            Exit Property
        ' Errors are only logged, and the property returns whatever was assigned before the
        ' failure.
        ERR_From:
            Call WriteToLog(Err.Number, Err.Description, CLASS_NAME, "From")
        End Get
    End Property
    ''' <summary>
    ''' Both column lists end with the recorded-on time. Summary adds guest details, while
    ''' Management adds the start and stop actions and the file locations.
    ''' </summary>
    ReadOnly Property Fields() As String
        Get
            On Error GoTo ERR_Fields
            Select Case Trim(Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1))
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Created Date], [Notes] ,[Heartbeat] , [Number of Processors], [Guest Operating System] , [DNS Name], [Status Recorded as on]"
                Case "Management"
                    Fields = "[Host Name], [VM Name], [State], [Automatic Start Action], [Automatic Start Delay], [Automatic Stop Action],[Smart Paging File Location],[Snapshot File Location], [Status Recorded as on]"
                Case Else
            End Select
            Exit Property
        ERR_Fields:
            Call WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Fields")
        End Get
    End Property
    ''' <summary>
    ''' Yields one bracketed table name, without database qualification, for the categories it
    ''' knows. Collect walks this array to clear old rows.
    ''' </summary>
    ReadOnly Property Tables() As String()
        Get
            On Error GoTo ERR_Tables
            ' For an unknown category the array stays Nothing, so the Clone call raises an error,
            ' which the handler logs, and the property returns Nothing.
            Dim strArrTables() As String = Nothing
            Select Case Trim(Mid(mObj_DataHandler.GStr_Tab, InStr(mObj_DataHandler.GStr_Tab, "-") + 1))
                Case "Summary"
                    ReDim strArrTables(0)
                    strArrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblSummaryInfo]"
                Case "Management"
                    ReDim strArrTables(0)
                    strArrTables(0) = "[" & mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblManagementInfo]"
            End Select
            ' The Management table also takes its prefix from the "Summary" category, as in From.
            Tables = strArrTables.Clone
            Exit Property
        ERR_Tables:
            Call WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Tables")
        End Get
    End Property
    ''' <summary>
    ''' Empty when no custom column list is set, in which case Query falls back to Fields.
    ''' </summary>
    Private ReadOnly Property custom() As String
        Get
            custom = GetCustom(mObj_DataHandler)
        End Get
    End Property
    Private ReadOnly Property Filter() As String
        Get
            Filter = GetFilter(mObj_DataHandler)
        End Get
    End Property
    ''' <summary>
    ''' Ignores the custom fields and the filter, giving the plain category query.
    ''' </summary>
    ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & From
        End Get
    End Property
    ReadOnly Property Query() As String
        Get
            Dim strField, strFilter As String
            strField = custom
            ' Len is checked without Trim, so only a truly empty custom value falls back to the
            ' standard column list.
            If Len(strField) = 0 Then strField = Fields
            strFilter = Filter
            ' The From clause already ends in a Where, so the filter is joined with And.
            If Len(strFilter) <> 0 Then strFilter = " And " & strFilter
            ' A host or VM resource narrows the rows further by that name. A domain resource, or
            ' no resource flag, relies on the domain condition in From alone.
            If IS_RESOURCE_DOMAIN = True Then
                Query = "Select  " & strField & From & strFilter
            ElseIf IS_RESOURCE_HOST = True Then
                Query = "Select  " & strField & From & strFilter & "And [Host Name]=" & Quotes(mObj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM = True Then
                Query = "Select  " & strField & From & strFilter & "And [VM Name]=" & Quotes(mObj_DataHandler.GstrVM)
            Else
                Query = "Select  " & strField & From & strFilter
            End If
        End Get
    End Property
    ''' <summary>
    ''' Whitespace-only filter text counts as no filter here, because it is trimmed before its
    ''' length is checked.
    ''' </summary>
    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim strFilter As String
            strFilter = GetFilter(mObj_DataHandler)
            If Len(Trim(strFilter)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' As with IsFiltered, custom text that is only whitespace counts as not customized.
    ''' </summary>
    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim strCustom As String
            strCustom = GetCustom(mObj_DataHandler)
            If Len(Trim(strCustom)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns False only when the user cancels the prompt after an earlier canceled run. Every
    ''' other path, including errors, returns True, and strStatus carries the actual outcome.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = Nothing, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ERR_Collect
        Dim blnSendMessage As Boolean
        ' A positive window handle turns on progress messages and allows the prompt below. With
        ' zero or less, a canceled status just returns.
        If lngWndHandle > 0 Then blnSendMessage = True Else blnSendMessage = False
        Dim i As Short
        Dim lngRelease As Microsoft.VisualBasic.MsgBoxResult
        Dim objVMSummaryInfo As Hyper_V_Suite_Reporter_DataCom.VMSummaryInfo
        Dim strResource, strCollectionKey, strDbName As String
        With mObj_DataHandler
            strResource = mObj_DataHandler.GStr_Resource
            strCollectionKey = mObj_DataHandler.CollectionKey
            ' The MDB backend keeps a database per resource, while SQL Server uses a single
            ' database name for the resource.
            strDbName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, mObj_DataHandler.DbName(strResource), mObj_DataHandler.SingleSQLDbName(strResource))
            ' Set first so that early exits and the error path still return True.
            Collect = True
            ' A refresh skips the status check and goes straight to clearing and collecting again.
            If blnRefreshData Then
            Else 'Show existing data
                ' Without a refresh, the stored status decides the outcome. "Error" and "Done"
                ' return at once with the existing data. "Canceled" may prompt the user. Any
                ' other status falls through to clearing the tables and collecting again.
                strStatus = GetReportStatus(IIf(IS_RESOURCE_HOST, mObj_DataHandler.GStr_Host, IIf(IS_RESOURCE_VM, mObj_DataHandler.Gstr_VM, mObj_DataHandler.GStr_Domain)), strCollectionKey, strDbName, blnSendMessage, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
                If strStatus = "Error" Then
                    Exit Function
                ElseIf strStatus = "Done" Then
                    Exit Function
                ElseIf strStatus = "Canceled" Then
                    If blnSendMessage = False Then
                        Exit Function
                    End If
                    ' Only Cancel and No leave the function. Any other answer falls through to
                    ' clearing the tables and collecting again.
                    lngRelease = MsgBox("The previous data collection was canceled." & vbNewLine & "Do you want to refresh data ?", vbOKCancel Or vbAbortRetryIgnore Or vbQuestion, GStr_MsgCap)
                    If lngRelease = vbCancel Then
                        Collect = False
                        Exit Function
                    ElseIf lngRelease = vbNo Then
                        Exit Function
                    ElseIf lngRelease = vbYes Then
                    ElseIf lngRelease = vbAbort Then
                    ElseIf lngRelease = vbRetry Then
                    ElseIf lngRelease = vbIgnore Then
                    End If
                End If
            End If
            'Clear tables 
            For i = 0 To UBound(Tables)
                ' Deletes only the rows for the current domain, host or VM, so data for other
                ' resources stays. With no resource flag set, nothing is deleted. The Tables
                ' property is read again on each use.
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN = True Then
                        Call Zap(Tables(i), mObj_DataHandler.DbName(".") & "", "[Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST = True Then
                        Call Zap(Tables(i), mObj_DataHandler.DbName(".") & "", "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM = True Then
                        Call Zap(Tables(i), mObj_DataHandler.DbName(".") & "", "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN = True Then
                        Call ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName(".") & "", "[Domain Name]=" & Quotes(mObj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST = True Then
                        Call ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName(".") & "", "[Host Name]=" & Quotes(mObj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM = True Then
                        Call ZapSQLTable(Tables(i), mObj_DataHandler.SingleSQLDbName(".") & "", "[VM Name]=" & Quotes(mObj_DataHandler.Gstr_VM))
                    End If
                End If
            Next i
            ' Removing the status row for this resource and collection key means the status read
            ' after collection reflects the new run only.
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN = True Then
                    Call Zap("tblStatus", mObj_DataHandler.DbName(".") & "", "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST = True Then
                    Call Zap("tblStatus", mObj_DataHandler.DbName(".") & "", "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM = True Then
                    Call Zap("tblStatus", mObj_DataHandler.DbName(".") & "", "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN = True Then
                    ' The SQL Server status table takes its prefix from the "Summary" category,
                    ' combined with the same timestamp.
                    Call ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName(".") & "", "Src=" & Quotes(mObj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST = True Then
                    Call ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName(".") & "", "Src=" & Quotes(mObj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM = True Then
                    Call ZapSQLTable(mGlob.GetSQLTablesPrefixName("Summary", mObj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mObj_DataHandler.SingleSQLDbName(".") & "", "Src=" & Quotes(mObj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mObj_DataHandler.CollectionKey))
                End If
            End If

            ' The collector gets the paths, names, credentials, connection manager, scheduled VM
            ' list, enum mode and timestamp from this class and the handler before CollectData
            ' runs.
            objVMSummaryInfo = New Hyper_V_Suite_Reporter_DataCom.VMSummaryInfo
            objVMSummaryInfo.AppPath = mObj_DataHandler.GStr_Path
            objVMSummaryInfo.DomainName = mObj_DataHandler.GStr_Domain
            objVMSummaryInfo.HostName = mObj_DataHandler.GStr_Host
            objVMSummaryInfo.VMName = mObj_DataHandler.Gstr_VM
            objVMSummaryInfo.ConnectAsUser = Me.ConnectAsUserName
            objVMSummaryInfo.ConnectAsPassword = Me.ConnectAsUserPassword
            objVMSummaryInfo.ConnectionMGRObject = mObj_ConnectionMGR
            objVMSummaryInfo.ScheduleVMCollection = ALstrScheduleVMCollection
            ' The log file name is the application path with the name appended directly, so the
            ' path needs its own trailing separator.
            objVMSummaryInfo.ErrorLogFileName = mObj_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            objVMSummaryInfo.EnumMode = Me.EnumMode
            objVMSummaryInfo.TimeStamp = mObj_DataHandler.Gstr_TableTimeStamp
            ' The collection key is passed both as the first and the third argument.
            objVMSummaryInfo.CollectData(strCollectionKey, strResource, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached after a normal collection and, through Resume, after an error. The early status exits
' above skip this block.
EXIT_Collect:
        objVMSummaryInfo = Nothing
        ' Errors are ignored from here on, so a failed status read leaves strStatus with its
        ' earlier value. With no resource flag set, strStatus is not reread.
        On Error Resume Next
        If IS_RESOURCE_DOMAIN = True Then
            strStatus = GetReportStatus(mObj_DataHandler.GStr_Domain, strCollectionKey, strDbName, blnSendMessage, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST = True Then
            strStatus = GetReportStatus(mObj_DataHandler.GStr_Host, strCollectionKey, strDbName, blnSendMessage, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM = True Then
            strStatus = GetReportStatus(mObj_DataHandler.Gstr_VM, strCollectionKey, strDbName, blnSendMessage, mObj_DataHandler.GetTableResName(strResource), GeneratedDate, mObj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
ERR_Collect:
        Call WriteToLog(Err.Number, Err.Description, CLASS_NAME, "Collect")
        ' Resume clears the error and sends control back to read the final status, so the caller
        ' sees a status even after a failure.
        Resume EXIT_Collect
    End Function
End Class
