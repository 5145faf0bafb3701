' Supplies the DVD drive report: it turns the current tab, filter and custom field settings held
' by the shared DataHandler into a Select statement, and runs data collection for a domain, host
' or VM. Set GObj_DataHandler before reading any query property or calling Collect, because all of
' them read m_DataHandler. Fields, FromClause and Tables all work from the text after the first
' hyphen in GStr_Tab. Query joins them with modGlob's custom field and filter strings and a host
' or VM condition. Collect checks the stored report status, may delete old rows, hands names,
' credentials and the connection manager to a DataCom collector, then reads the status again.
Option Strict Off
Option Explicit On

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common
Imports AnalyzerCommon

<ProgId("VmCurrentStatusInfo_NET.VMDVDDriveInfo")> Public Class VMDVDDriveInfo


    ''' <summary>
    ''' Class name passed to WriteToLog so that each logged error names this class.
    ''' </summary>
    Const ClsName As String = "VMDVDDriveInfo"
    Private m_DataHandler As DataHandler
    ''' <summary>
    ''' Held as Object and passed unchanged to the collector in Collect; this class makes no calls
    ''' on it.
    ''' </summary>
    Private m_ConnectionMGR As Object
    Private m_ConnectAsUserName As String
    Private m_ConnectAsUserPassword As String
    ''' <summary>
    ''' Passed straight to the collector's ScheduleVMCollection, and stays Nothing if the setter was
    ''' never called.
    ''' </summary>
    Private m_ScheduleVMCollection As List(Of String)
    ''' <summary>
    ''' Read only when Collect copies it to the collector's EnumMode.
    ''' </summary>
    Private int_EnumMode As Integer


    Public WriteOnly Property ScheduleVMCollection() As List(Of String)
        Set(ByVal value As List(Of String))
            m_ScheduleVMCollection = value
        End Set
    End Property
    Public Property EnumMode() As Integer
        Get
            Return int_EnumMode
        End Get
        Set(ByVal value As Integer)
            int_EnumMode = value
        End Set
    End Property
    Property ConnectAsUserName() As String
        Get
            ConnectAsUserName = m_ConnectAsUserName
        End Get
        Set(ByVal value As String)
            m_ConnectAsUserName = value
        End Set
    End Property
    Property ConnectAsUserPassword() As String
        Get
            ConnectAsUserPassword = m_ConnectAsUserPassword
        End Get
        Set(ByVal value As String)
            m_ConnectAsUserPassword = value
        End Set
    End Property

    WriteOnly Property ConnectionMGRObject() As Object
        Set(ByVal value As Object)
            m_ConnectionMGR = value
        End Set
    End Property

    ''' <summary>
    ''' Takes Object but stores it in a DataHandler field; with Option Strict Off the conversion
    ''' happens at run time, and any other type raises InvalidCastException.
    ''' </summary>
    WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            m_DataHandler = value
        End Set
    End Property
    ''' <summary>
    ''' Summary is the only category, matching the only case that Fields, FromClause and Tables
    ''' handle.
    ''' </summary>
    Public ReadOnly Property Categories() As String()
        Get
            Dim strCategories(0) As String
            strCategories(0) = "Summary"
            Categories = strCategories.Clone
            Return Categories
        End Get
    End Property

    ''' <summary>
    ''' Builds the From and Where text for the Summary tab, always limited to the current domain.
    ''' For an MDB back end the table is named directly. Otherwise it becomes [database].dbo.[prefix
    ''' + tblVMDVDDriveInfo], with the prefix from GetSQLTablesPrefixName for DVDDrive and the table
    ''' time stamp. Any other tab leaves the result Nothing, which joins as an empty string.
    ''' </summary>
    Private ReadOnly Property FromClause() As String
        Get
            On Error GoTo ErrHand
            Dim Tmp As String
            ' Takes the text after the first hyphen. For a tab of "DVD Drive - Summary", InStr
            ' gives 11, Mid starts at 12 and Trim yields "Summary". With no hyphen InStr returns
            ' 0, so Mid starts at 1 and the whole tab text is used.
            Tmp = Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1)
            Dim Selection As String
            Selection = Tmp.Trim
            Select Case Selection
                Case "Summary"
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        FromClause = "From tblVMDVDDriveInfo Where [Domain Name]=" & Quotes(m_DataHandler.GStr_Domain)
                    Else
                        FromClause = " From [" & ADConnectionManager.GetSQLDBName & "]" & "." & "dbo" & "." & "[" & GetSQLTablesPrefixName("DVDDrive", m_DataHandler.Gstr_TableTimeStamp) & "tblVMDVDDriveInfo] Where [Domain Name]=" & Quotes(m_DataHandler.GStr_Domain)
                    End If
            End Select
            Exit Property
' Logs the error, and the property returns whatever had been assigned before the failure.
ErrHand:
            WriteToLog(Err.Number, Err.Description, ClsName, "From")
        End Get
    End Property

    Public ReadOnly Property Fields() As String
        Get
            On Error GoTo ErrHand
            Dim Tmp As String
            Tmp = Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1)
            Dim Selection As String
            Selection = Tmp.Trim
            Select Case Selection
                Case "Summary"
                    ' The seven default report columns; Query uses them only when no custom field
                    ' list is set.
                    Fields = "[Host Name], [VM Name], [State], [Mounted Media], [Controller], [Location], [Status Recorded as on]"
            End Select
            Exit Property
ErrHand:
            WriteToLog(Err.Number, Err.Description, ClsName, "Fields")
        End Get
    End Property

    Public ReadOnly Property Tables() As String()
        Get
            On Error GoTo ErrHand
            Dim Tmp As String
            ' Starts as Nothing, so on a tab other than Summary the Clone call below raises, the
            ' handler logs it and Tables returns Nothing.
            Dim tbs() As String = Nothing
            Tmp = Mid(m_DataHandler.GStr_Tab, InStr(m_DataHandler.GStr_Tab, "-") + 1)
            Dim Selection As String
            Selection = Tmp.Trim
            Select Case Selection
                Case "Summary"
                    ReDim tbs(0)
                    ' Bracketed table name with the same prefix FromClause uses; Collect deletes
                    ' from this name on both back ends.
                    tbs(0) = "[" & GetSQLTablesPrefixName("DVDDrive", m_DataHandler.Gstr_TableTimeStamp) & "tblVMDVDDriveInfo" & "]"
            End Select
            Tables = tbs.Clone
            Exit Property

ErrHand:
            WriteToLog(Err.Number, Err.Description, ClsName, "Tables")
            Exit Property
        End Get
    End Property

    Private ReadOnly Property GetCustom() As String
        Get
            ' Custom field list from the shared module; an empty result makes Query fall back to
            ' Fields.
            GetCustom = modGlob.GetCustom(m_DataHandler)
        End Get
    End Property

    Private ReadOnly Property GetFilter() As String
        Get
            GetFilter = modGlob.GetFilter(m_DataHandler)
        End Get
    End Property

    ''' <summary>
    ''' Leaves out custom fields, filter and any host or VM condition, giving the plain domain-wide
    ''' Summary query.
    ''' </summary>
    ReadOnly Property DefaultQuery() As String
        Get
            DefaultQuery = "Select  " & Fields & FromClause
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Dim flds As String
            flds = GetCustom
            If Len(flds) = 0 Then flds = Fields
            Dim flt As String
            flt = GetFilter
            ' A non-empty filter gets " And " in front because FromClause already ends in a Where
            ' condition on the domain.
            If Len(flt) <> 0 Then flt = " And " & flt
            ' The domain branch and the fallback build the same text; the host and VM branches
            ' each add one condition after the domain condition and any filter.
            If IS_RESOURCE_DOMAIN Then
                Query = "Select  " & flds & FromClause & flt
            ElseIf IS_RESOURCE_HOST = True Then
                Query = "Select  " & flds & FromClause & flt & "And [Host Name]=" & Quotes(m_DataHandler.GstrHost)
            ElseIf IS_RESOURCE_VM = True Then
                Query = "Select  " & flds & FromClause & flt & "And [VM Name]=" & Quotes(m_DataHandler.GstrVM)
            Else
                Query = "Select  " & flds & FromClause & flt
            End If
        End Get
    End Property

    ''' <summary>
    ''' Trims before testing, so a filter made only of spaces counts as unfiltered here, although
    ''' Query, which tests the untrimmed length, would still append it.
    ''' </summary>
    Public ReadOnly Property IsFiltered() As Boolean
        Get
            Dim Resp As String
            Resp = modGlob.GetFilter(m_DataHandler)
            If Len(Trim(Resp)) <> 0 Then
                IsFiltered = True
            Else
                IsFiltered = False
            End If
        End Get
    End Property

    ReadOnly Property IsCustomized() As Boolean
        Get
            Dim Resp As String
            Resp = modGlob.GetCustom(m_DataHandler)
            If Len(Trim(Resp)) <> 0 Then
                IsCustomized = True
            Else
                IsCustomized = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when the user answers Cancel to the refresh prompt; every other path,
    ''' errors included, returns True and reports the outcome through strStatus. A positive
    ''' lngWndHandle marks a GUI caller, and only a GUI caller sees the prompt.
    ''' </summary>
    Function Collect(ByRef strStatus As String, ByVal blnRefreshData As Boolean, ByRef lngWndHandle As Integer, Optional ByVal iScanOption As Short = 0, Optional ByVal strScanProfileName As String = "", Optional ByRef GeneratedDate As String = "") As Boolean
        On Error GoTo ErrHand2
        Dim blnInGUI As Boolean
        Dim i As Short
        If lngWndHandle > 0 Then
            blnInGUI = True
        Else
            blnInGUI = False
        End If
        Dim Resp As MsgBoxResult
        Dim objDVDDriveInfo As Hyper_V_Suite_Reporter_DataCom.VMDVDDriveInfo
        Dim strCollectionKey, strResource As String
        Dim strDbName As String
        With m_DataHandler
            strResource = m_DataHandler.GStr_Resource
            strCollectionKey = m_DataHandler.CollectionKey
            ' MDB uses a database name per resource, SQL Server a single database name; IIf
            ' evaluates both calls before choosing.
            strDbName = IIf(ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, m_DataHandler.DbName(strResource), m_DataHandler.SingleSQLDbName(strResource))
            Collect = True
            ' A refresh request skips the status check and goes straight to deleting the old rows.
            If blnRefreshData Then
            Else
                ' Looks up the stored status by host name, VM name or domain name, tested in that
                ' order.
                strStatus = GetReportStatus(IIf(IS_RESOURCE_HOST, .GStr_Host, IIf(IS_RESOURCE_VM, .Gstr_VM, .GStr_Domain)), strCollectionKey, strDbName, blnInGUI, .GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
                ' "Error" and "Done" end here with Collect True and the stored data left alone;
                ' these early exits also skip the status re-read at ErrHand.
                If strStatus = "Error" Then
                    Exit Function
                Else
                    If strStatus = "Done" Then
                        Exit Function
                    ElseIf strStatus = "Canceled" Then
                        If blnInGUI = False Then
                            Exit Function
                        End If
                        Resp = MsgBox("The previous data collection was canceled." + vbNewLine + "Do you want to refresh data ?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, GStr_MsgCap)
                        ' Cancel is the only answer that sets Collect to False.
                        If Resp = MsgBoxResult.Cancel Then
                            Collect = False
                            Exit Function
                        ElseIf Resp = MsgBoxResult.Yes Then
                        ElseIf Resp = MsgBoxResult.No Then
                            Exit Function
                        End If
                    End If
                End If
            End If
            ' Without a refresh, Resp keeps its default unless a prompt was shown. So a status
            ' other than Error, Done or Canceled goes on to collect without deleting old rows.
            If blnRefreshData OrElse Resp = MsgBoxResult.Yes Then
                ' Deletes this resource's rows from each report table before collecting. Only the
                ' call differs between back ends: Zap for MDB, ZapSQLTable for SQL Server, and
                ' both get the "." database name.
                For i = 0 To UBound(Tables)
                    If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        If IS_RESOURCE_DOMAIN Then
                            modGlob.Zap(Tables(i), .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                        ElseIf IS_RESOURCE_HOST Then
                            modGlob.Zap(Tables(i), .DbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                        ElseIf IS_RESOURCE_VM Then
                            modGlob.Zap(Tables(i), .DbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                        End If
                    Else
                        If IS_RESOURCE_DOMAIN Then
                            modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                        ElseIf IS_RESOURCE_HOST Then
                            modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[Host Name]=" & Quotes(.GStr_Host))
                        ElseIf IS_RESOURCE_VM Then
                            modGlob.ZapSQLTable(Tables(i), .SingleSQLDbName("."), "[VM Name]=" & Quotes(.Gstr_VM))
                        End If
                    End If
                Next
                ' Deletes the status row for this resource and report key, so later status lookups
                ' no longer find the previous result; on SQL Server the status table has the same
                ' DVDDrive prefix as the data table.
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    If IS_RESOURCE_DOMAIN Then
                        modGlob.Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_HOST Then
                        modGlob.Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_VM Then
                        modGlob.Zap("tblStatus", .DbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                    End If
                Else
                    If IS_RESOURCE_DOMAIN Then
                        modGlob.ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_HOST Then
                        modGlob.ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Host) & " And ReportName=" & Quotes(.CollectionKey))
                    ElseIf IS_RESOURCE_VM Then
                        modGlob.ZapSQLTable(GetSQLTablesPrefixName("DVDDrive", m_DataHandler.Gstr_TableTimeStamp) & "tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.Gstr_VM) & " And ReportName=" & Quotes(.CollectionKey))
                    End If
                End If
            End If
            ' The collector gets the same resource names, credentials, connection manager and time
            ' stamp this class holds. The error log path is plain concatenation, so GStr_Path must
            ' already end in a separator.
            objDVDDriveInfo = New Hyper_V_Suite_Reporter_DataCom.VMDVDDriveInfo
            objDVDDriveInfo.AppPath = m_DataHandler.GStr_Path
            objDVDDriveInfo.DomainName = m_DataHandler.GStr_Domain
            objDVDDriveInfo.HostName = m_DataHandler.GStr_Host
            objDVDDriveInfo.VMName = m_DataHandler.Gstr_VM
            objDVDDriveInfo.ConnectAsUser = ConnectAsUserName
            objDVDDriveInfo.ConnectAsPassword = ConnectAsUserPassword
            objDVDDriveInfo.ConnectionMGRObject = m_ConnectionMGR
            objDVDDriveInfo.ErrorLogFileName = m_DataHandler.GStr_Path & "HyperVSuiteErrorLog.Log"
            objDVDDriveInfo.EnumMode = EnumMode
            ' TimeStamp is set through a DirectCast to DataCollectionBase, which raises
            ' InvalidCastException if the collector does not derive from it.
            DirectCast(objDVDDriveInfo, DataCollectionBase).TimeStamp = m_DataHandler.Gstr_TableTimeStamp
            objDVDDriveInfo.ScheduleVMCollection = m_ScheduleVMCollection
            ' Runs the collection with the report key, resource and database name chosen above;
            ' refresh flag, window handle, scan option and profile name pass through unchanged.
            objDVDDriveInfo.CollectData(strCollectionKey, strResource, strCollectionKey, strDbName, iScanOption, blnRefreshData, lngWndHandle, strScanProfileName)
        End With
' Normal completion and the error path both arrive here. The collector reference is dropped and
' the stored status is read again, so strStatus reflects this run. On Error Resume Next stops a
' failure in that lookup from going back to ErrHand2.
ErrHand:
        objDVDDriveInfo = Nothing
        On Error Resume Next
        ' Unlike the first lookup, this one tests domain first, and a scope that is none of the
        ' three leaves strStatus unchanged.
        If IS_RESOURCE_DOMAIN Then
            strStatus = GetReportStatus((m_DataHandler.GStr_Domain), strCollectionKey, strDbName, blnInGUI, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_HOST Then
            strStatus = GetReportStatus((m_DataHandler.GStr_Host), strCollectionKey, strDbName, blnInGUI, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
        ElseIf IS_RESOURCE_VM Then
            strStatus = GetReportStatus((m_DataHandler.Gstr_VM), strCollectionKey, strDbName, blnInGUI, m_DataHandler.GetTableResName(strResource), GeneratedDate, m_DataHandler.Gstr_TableTimeStamp)
        End If
        Exit Function
' Logs the error; Resume ErrHand then clears the error state and jumps to the cleanup, so the
' status is still read again.
ErrHand2:
        WriteToLog(Err.Number, Err.Description, ClsName, "Collect")
        Resume ErrHand
    End Function

End Class
