' Builds the SQL for the Hyper-V replication status report and runs the data collection that fills
' its table. The data handler supplies the tab, the domain, host and VM, the table timestamp and
' the database names; Fields, FromClause, Tables and Query read these values from it. Custom and
' Filter apply any column list or filter held by the handler to the query. Collect first checks
' the stored report status. It may then delete the old rows and status entries, and it hands the
' scope and credentials to the DataCom collector. Afterwards it reads the status again for the
' caller.
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Reporter_DataCom
Imports Hyper_V_Suite_Reporter_Analyzer.ReportCustomizer
''' <summary>
''' Exposed to COM under this ProgId. The data handler must be set through GObj_DataHandler before
''' any query property or Collect is used, since every one of them reads it.
''' </summary>
<ProgIdAttribute("VmCurrentStatusInfo_NET.VMReplicationStatusInfo")> _
Public Class VMReplicationStatusInfo
    ''' <summary>
    ''' Module name passed to WriteToLog so that log entries show which class raised them.
    ''' </summary>
    Private Const C_MODULE = "VMReplicationStatusInfo"
    ''' <summary>
    ''' Assigned through GObj_DataHandler, whose setter takes Object. It is the source of the tab,
    ''' scope names, timestamp and database names for all members below.
    ''' </summary>
    Private mobj_DataHandler As DataHandler
    ''' <summary>
    ''' Never used here; Collect passes it unchanged to the DataCom collector.
    ''' </summary>
    Dim mobj_ConnectionMGR As Object
    ''' <summary>
    ''' The credentials are only stored here and copied to the collector in Collect.
    ''' </summary>
    Private gstr_UserName As String
    Private gstr_Password As String
    ''' <summary>
    ''' List of scheduled VMs that is handed as-is to the collector.
    ''' </summary>
    Private gobj_ScheduleVMCollection As List(Of String)
    ''' <summary>
    ''' Passed to the collector as its EnumMode; its values have no meaning inside this class.
    ''' </summary>
    Private mInt_enumMode As Integer
    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal Value As List(Of String))
            Me.gobj_ScheduleVMCollection = Value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            Return Me.mInt_enumMode
        End Get
        Set(ByVal val As Integer)
            Me.mInt_enumMode = val
        End Set
    End Property
    Public Property ConnectAsUserName() As String
        Get
            Return gstr_UserName
        End Get
        Set(ByVal value As String)
            gstr_UserName = value
        End Set
    End Property
    Public Property ConnectAsUserPassword() As String
        Get
            Return gstr_Password
        End Get
        Set(ByVal value As String)
            gstr_Password = value
        End Set
    End Property
    Public WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            mobj_ConnectionMGR = value
        End Set
    End Property
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            mobj_DataHandler = value
        End Set
    End Property
    ''' <summary>
    ''' Lists the one tab this report offers, "Summary", the only tab name that FromClause, Fields
    ''' and Tables act on.
    ''' </summary>
    ReadOnly Property Categories() As String()
        Get
            Dim l_Str_Temp(0) As String
            l_Str_Temp(0) = "Summary"
            Categories = l_Str_Temp.Clone
            Return Categories
        End Get
    End Property
    ''' <summary>
    ''' Picks the source table from the part of GStr_Tab after the first "-". For
    ''' "Replication-Summary", InStr returns 12 and Mid$ from 13 gives "Summary". With no "-", InStr
    ''' returns 0 and Mid$ from 1 keeps the whole string.
    ''' </summary>
    ReadOnly Private Property FromClause() As String
        Get
            On Error GoTo Herr
            Dim TabIndex As Integer
            Dim CurrentTab As String
            TabIndex = InStr(mobj_DataHandler.GStr_Tab, "-")
            CurrentTab = Mid$(mobj_DataHandler.GStr_Tab, TabIndex + 1)
            Select Case CurrentTab.Trim
                Case "Summary"
                    ' The MDB backend reads a plain tblReplicationInfo. SQL Server uses a
                    ' database-qualified table whose name gets the "Replication" prefix built from
                    ' the table timestamp. Both forms end in a Where clause on the domain, so
                    ' Query can append further conditions with "And".
                    If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        FromClause = "From tblReplicationInfo Where [Domain Name]=" & Quotes(mobj_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & GetSQLDBName() & "]" & "." & "dbo." & "[" & GetSQLTablesPrefixName("Replication", mobj_DataHandler.Gstr_TableTimeStamp) & "tblReplicationInfo] Where [Domain Name]=" & Quotes(mobj_DataHandler.GStr_Domain)
                    End If
                Case Else
                    ' Any tab other than Summary yields an empty From clause.
                    FromClause = ""
            End Select
            Exit Property
' Logs the error and returns whatever FromClause held when it failed.
Herr:
            Call WriteToLog(Err.Number, Err.Description, C_MODULE, "From")
            Return FromClause
        End Get
    End Property
    ''' <summary>
    ''' Column list for the Summary tab, used by DefaultQuery and by Query when no custom column
    ''' list is set. Other tabs get an empty string.
    ''' </summary>
    ReadOnly Property Fields() As String
        Get
            On Error GoTo Herr
            Dim TabIndex As Integer
            Dim CurrentTab As String
            TabIndex = InStr(mobj_DataHandler.GStr_Tab, "-")
            CurrentTab = Mid$(mobj_DataHandler.GStr_Tab, TabIndex + 1)
            Select Case CurrentTab.Trim
                Case "Summary"
                    Fields = "[Host Name], [VM Name], [State], [Replication Type], [Replication State], [Replication Health], [Current Primary Server], [Current Replica Server], [Last synchronized at], [Status Recorded as on]"
                Case Else
                    Fields = ""
            End Select
            Exit Property
Herr:
            Call WriteToLog(Err.Number, Err.Description, C_MODULE, "Fields")
            Return Fields
        End Get
    End Property
    ''' <summary>
    ''' Names the tables that Collect clears on refresh, one per tab, using the same timestamp
    ''' prefix as the SQL From clause.
    ''' </summary>
    ReadOnly Property Tables() As String()
        Get
            On Error GoTo Herr
            Dim l_Str_THs() As String = Nothing
            Dim TabIndex As Integer
            Dim CurrentTab As String
            TabIndex = InStr(mobj_DataHandler.GStr_Tab, "-")
            CurrentTab = Mid$(mobj_DataHandler.GStr_Tab, TabIndex + 1)

            Select Case CurrentTab.Trim
                Case "Summary"
                    ReDim l_Str_THs(0)
                    l_Str_THs(0) = "[" & GetSQLTablesPrefixName("Replication", mobj_DataHandler.Gstr_TableTimeStamp) & "tblReplicationInfo" & "]"
            End Select
            Tables = l_Str_THs.Clone

            Exit Property
Herr:
            Call WriteToLog(Err.Number, Err.Description, C_MODULE, "Tables")
            Return Tables
        End Get
    End Property
    ''' <summary>
    ''' Returns the custom column list that GetCustom finds for the current data handler; empty
    ''' means no customization.
    ''' </summary>
    ReadOnly Private Property Custom() As String
        Get
            Custom = GetCustom(mobj_DataHandler)
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' Returns the extra filter condition that GetFilter finds for the current data handler; empty
    ''' means no filter.
    ''' </summary>
    ReadOnly Private Property Filter() As String
        Get
            Filter = GetFilter(mobj_DataHandler)
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' The plain report query, with no custom columns, no user filter and no host or VM condition.
    ''' </summary>
    ReadOnly Property DefaultQuery() As String
        Get
            Return "Select  " & Me.Fields & Me.FromClause
        End Get
    End Property
    ''' <summary>
    ''' Builds the query that is actually run, from the custom or default columns, the From clause,
    ''' the user filter and a scope condition.
    ''' </summary>
    ReadOnly Property Query() As String
        Get
            Dim l_Str_Custom As String
            Dim l_Str_Filter As String
            l_Str_Custom = Me.Custom
            ' An empty custom list falls back to the default Fields, so the Select clause always
            ' names columns when the tab is Summary.
            If Len(l_Str_Custom) = 0 Then
                l_Str_Custom = Me.Fields
            End If

            l_Str_Filter = Me.Filter
            ' The filter is joined with " And " because FromClause already opens a Where. For
            ' example, "[State]='Running'" yields "... Where [Domain Name]=... And
            ' [State]='Running'".
            If Len(l_Str_Filter) <> 0 Then
                l_Str_Filter = " And " & l_Str_Filter
            End If

            ' A domain scope, or no known scope, keeps only the domain condition. A host or VM
            ' scope also restricts the query to that host or VM by name.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & l_Str_Custom & Me.FromClause & l_Str_Filter
            ElseIf IS_RESOURCE_HOST Then
                Query = "Select  " & l_Str_Custom & Me.FromClause & l_Str_Filter & "And [Host Name]=" & Quotes(mobj_DataHandler.GStrHost)
            ElseIf IS_RESOURCE_VM Then
                Query = "Select  " & l_Str_Custom & Me.FromClause & l_Str_Filter & "And [VM Name]=" & Quotes(mobj_DataHandler.GstrVM)
            Else
                Query = "Select  " & l_Str_Custom & Me.FromClause & l_Str_Filter
            End If
            Exit Property
        End Get
    End Property
    ''' <summary>
    ''' True only when the filter has non-blank text; a filter of only spaces counts as unfiltered.
    ''' </summary>
    ReadOnly Property IsFiltered() As Boolean
        Get
            Dim CustomQuery As String
            CustomQuery = Me.Filter()
            If Len(Trim(CustomQuery)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' True only when the custom column list has non-blank text after trimming.
    ''' </summary>
    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim Cust_Query As String
            Cust_Query = Me.Custom()
            If Len(Trim(Cust_Query)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs collection for the current domain, host or VM scope and returns the report status
    ''' through strStatus. It returns False only when the user cancels the prompt or an error occurs
    ''' before the result is first set. A refresh deletes earlier rows; otherwise an existing status
    ''' can end the call early.
    ''' </summary>
    Public Function Collect(ByRef strStatus As String, _
                            ByVal blnRefreshData As Boolean, _
                            ByRef lngWndHandle As Integer, _
                            Optional ByVal iScanOption As Short = 0, _
                            Optional ByVal strScanProfileName As String = "", _
                            Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo Herr
        Dim blnIsHwnd As Boolean
        Dim X As Short
        Dim l_Enu_Response As MsgBoxResult
        Dim l_Obj_DataCollection As Hyper_V_Suite_Reporter_DataCom.VMReplicationStatusInfo
        Dim Key As String
        Dim Resource As String
        Dim DBName As String
        ' A positive window handle means a caller with a UI is present, so the user may be
        ' prompted and the status lookup is told it has a window.
        If lngWndHandle > 0 Then
            blnIsHwnd = True
        Else
            blnIsHwnd = False
        End If

        With mobj_DataHandler
            '==============================================================================
            'variable Assignment
            '==============================================================================
            Resource = mobj_DataHandler.GStr_Resource
            Key = mobj_DataHandler.CollectionKey
            ' The status table and the collector are given the per-resource MDB name or the single
            ' SQL Server database name, depending on the backend.
            DBName = IIf(BackEndDatabase = mGlob.DatabaseOption.MDB, mobj_DataHandler.DbName(Resource), mobj_DataHandler.SingleSQLDbName(Resource))
            Collect = True
            ' A forced refresh skips the status check and goes straight to deleting the old data.
            If blnRefreshData Then
                GoTo refreshdata
            End If
            '==============================================================================
            'check the earlier status
            '==============================================================================
            If IS_RESOURCE_HOST Then
                ' Looks up the status of the earlier run for the resource in scope; domain is the
                ' fallback when neither host nor VM is in scope.
                strStatus = GetReportStatus(mobj_DataHandler.GStr_Host, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
            ElseIf IS_RESOURCE_VM Then
                strStatus = GetReportStatus(mobj_DataHandler.Gstr_VM, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
            Else
                strStatus = GetReportStatus(mobj_DataHandler.GStr_Domain, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
            End If
            ' "Error" and "Done" end the call with the stored status and Collect still True, so no
            ' new collection runs.
            If strStatus = "Error" Then
                Exit Function
            ElseIf strStatus = "Done" Then
                Exit Function
            ElseIf strStatus = "Canceled" Then
                If blnIsHwnd = False Then
                    Exit Function
                End If
                ' After a canceled run the user decides. Cancel returns False, No keeps the old
                ' data and exits, and Yes clears and collects again. Any other answer falls
                ' through to collection without clearing.
                l_Enu_Response = MsgBox("The previous data collection was canceled." & vbCrLf & "Do you want to refresh data ?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.AbortRetryIgnore, GStr_MsgCap)
                If l_Enu_Response = MsgBoxResult.Cancel Then
                    Collect = False
                    Exit Function
                ElseIf l_Enu_Response = MsgBoxResult.No Then
                    Exit Function
                ElseIf l_Enu_Response = MsgBoxResult.Yes Then
                    GoTo refreshdata
                End If
            End If
            ' Any other status, including none, collects without deleting earlier rows.
            GoTo collectdata
' Deletes only the rows of the domain, host or VM in scope from each report table, so data of
' other resources is kept.
refreshdata:
            '============================================================================================
            'Delete the earlier generated data
            '============================================================================================
            For X = 0 To UBound(Tables)
                If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        Zap(Tables(X), mobj_DataHandler.DbName("."), "[Domain Name]=" & Quotes(mobj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        Zap(Tables(X), mobj_DataHandler.DbName("."), "[Host Name]=" & Quotes(mobj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        Zap(Tables(X), mobj_DataHandler.DbName("."), "[VM Name]=" & Quotes(mobj_DataHandler.Gstr_VM))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        ZapSQLTable(Tables(X), mobj_DataHandler.SingleSQLDbName("."), "[Domain Name]=" & Quotes(mobj_DataHandler.GStr_Domain))
                    ElseIf IS_RESOURCE_HOST Then
                        ZapSQLTable(Tables(X), mobj_DataHandler.SingleSQLDbName("."), "[Host Name]=" & Quotes(mobj_DataHandler.GStr_Host))
                    ElseIf IS_RESOURCE_VM Then
                        ZapSQLTable(Tables(X), mobj_DataHandler.SingleSQLDbName("."), "[VM Name]=" & Quotes(mobj_DataHandler.Gstr_VM))
                    End If
                End If
            Next
            ' Removes the status row for this resource and report key, so the next status lookup
            ' reflects only the new run. On SQL Server the status table carries the same timestamp
            ' prefix as the report tables.
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                If IS_RESOURCE_DOMAIN Then
                    Zap("tblStatus", mobj_DataHandler.DbName("."), "Src=" & Quotes(mobj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    Zap("tblStatus", mobj_DataHandler.DbName("."), "Src=" & Quotes(mobj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    Zap("tblStatus", mobj_DataHandler.DbName("."), "Src=" & Quotes(mobj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                End If
            Else
                If IS_RESOURCE_DOMAIN Then
                    ZapSQLTable(GetSQLTablesPrefixName("Replication", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mobj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mobj_DataHandler.GStr_Domain) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_HOST Then
                    ZapSQLTable(GetSQLTablesPrefixName("Replication", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mobj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mobj_DataHandler.GStr_Host) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                ElseIf IS_RESOURCE_VM Then
                    ZapSQLTable(GetSQLTablesPrefixName("Replication", mobj_DataHandler.Gstr_TableTimeStamp) & "tblStatus", mobj_DataHandler.SingleSQLDbName("."), "Src=" & Quotes(mobj_DataHandler.Gstr_VM) & " And ReportName=" & Quotes(mobj_DataHandler.CollectionKey))
                End If
            End If
' Reached from both paths: directly when no refresh is needed, or by falling through after the
' deletes.
collectdata:
            '============================================================================================
            'Call the Data collection object for DATA collection
            '============================================================================================
            l_Obj_DataCollection = New Hyper_V_Suite_Reporter_DataCom.VMReplicationStatusInfo
            ' The collector gets the full scope, credentials, connection manager, timestamp and
            ' schedule list from this object and the data handler. It writes errors to a log file
            ' under the application path.
            l_Obj_DataCollection.AppPath = mobj_DataHandler.GStr_Path
            l_Obj_DataCollection.DomainName = mobj_DataHandler.GStr_Domain
            l_Obj_DataCollection.HostName = mobj_DataHandler.GStr_Host
            l_Obj_DataCollection.VMName = mobj_DataHandler.Gstr_VM
            l_Obj_DataCollection.ConnectAsUser = Me.ConnectAsUserName
            l_Obj_DataCollection.ConnectAsPassword = Me.ConnectAsUserPassword
            l_Obj_DataCollection.ConnectionMGRObject = mobj_ConnectionMGR
            l_Obj_DataCollection.ErrorLogFileName = mobj_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            l_Obj_DataCollection.EnumMode = EnumMode
            l_Obj_DataCollection.TimeStamp = mobj_DataHandler.Gstr_TableTimeStamp
            l_Obj_DataCollection.ScheduleVMCollection = gobj_ScheduleVMCollection
            ' Key is passed both as the collection key and as the report name, the same key used
            ' for the status rows deleted above.
            l_Obj_DataCollection.CollectData(Key, Resource, Key, DBName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Reached after collection or after an error. It releases the collector and reads the status again
' so the caller sees the outcome of this run.
Collect_Exit:
        l_Obj_DataCollection = Nothing
        ' Errors from here on are skipped, so a failed status read cannot re-enter Herr and loop
        ' back to Collect_Exit.
        On Error Resume Next
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus(mobj_DataHandler.GStr_Domain, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus(mobj_DataHandler.GStr_Host, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus(mobj_DataHandler.Gstr_VM, Key, DBName, blnIsHwnd, mobj_DataHandler.GetTableResName(Resource), GeneratedDate, mobj_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
Herr:
        ' Logs the error, then resumes at Collect_Exit so the status is still refreshed. Collect
        ' keeps the value it held when the error occurred.
        Call WriteToLog(Err.Number, Err.Description, C_MODULE, "Collect")
        Resume Collect_Exit
    End Function
End Class
