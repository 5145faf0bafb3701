' Looks up domain-related data for the UI: it reads the scan option stored for a domain, fetches
' the computer list of a scan profile, and loads domain names into a list or a TreeView. Every
' database routine first checks ADConnectionManager.BackEndDatabase to choose between a local MDB
' file and SQL Server. It then builds table and database names for that backend, opens a
' connection and recordset with the matching helper pair (OpenConnection/OpenRecordSet or
' OpenDBConnectionEx/OpenRecordsetEx), reads rows, and closes with the matching close helpers. The
' domain loaders can clear their cached tables when forced, and refill them before reading.
' Runtime errors are caught and passed to WriteToLog instead of reaching the caller.
Option Explicit On
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common
Imports System

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob
    'Function to get the Scan Option for a Domain
    Public Function GetDomainScanOption(ByRef strDomainName As String, _
                                        Optional ByRef strReport As String = "", _
                                        Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False) As Short
        ' Any runtime error jumps to ERR_HANDLER, which logs it and resumes at ERR_HANDLER_EXIT,
        ' so cleanup still runs and the caller gets whatever value the function held at the time
        ' (0 unless a row was already read).
        On Error GoTo ERR_HANDLER
        Dim ADOcn, ADOrs As Object
        Dim blnOK, blnRSOK As Boolean
        Dim strQuery, strSubQuery As String
        Dim strTbl As String
        Dim strDB As String
        ADOcn = Nothing
        ADOrs = Nothing
        blnOK = False
        blnRSOK = False
        Dim sTbl As String = String.Empty
        ' Both blnFromSchedule branches yield the same table and database, so the flag does not
        ' change what is queried; only the backend type does.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If blnFromSchedule Then
                strTbl = "tblDomainScanOption"
                strDB = GObj_DataHandler.DbName("Schedule")
            Else
                strTbl = "tblDomainScanOption"
                strDB = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule Then
                sTbl = GObj_DataHandler.GetTableResName("Schedule")
                ' The SQL table name concatenates the prefix from GetSQLTablesName, the Schedule
                ' resource name and "tblDomainScanOption" with no separators, and wraps the result
                ' in brackets so it parses as a single identifier.
                strTbl = "[" & ADConnectionManager.GetSQLTablesName() & sTbl & "tblDomainScanOption]"
                strDB = GObj_DataHandler.SingleSQLDbName("Schedule")

            Else
                sTbl = GObj_DataHandler.GetTableResName("Schedule")
                strTbl = "[" & ADConnectionManager.GetSQLTablesName() & sTbl & "tblDomainScanOption]"
                strDB = GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If
        ' The domain filter is always applied; task and report filters are appended with And only
        ' when ISEmpty reports them non-empty. For example, with an empty report and task "T1",
        ' the clause is where [Domain Name] = <quoted domain> And [TaskName] = <quoted T1>.
        strSubQuery = " where [Domain Name] = " & Quotes(strDomainName)
        If Not ISEmpty(strTaskName) Then
            strSubQuery = strSubQuery & " And " & "[TaskName] = " & Quotes(strTaskName)
        End If
        If Not ISEmpty(strReport) Then
            strSubQuery = strSubQuery & " And [Report Name] = " & Quotes(strReport)
        End If
        ' On MDB the ADODB COM objects are created here and the recordset is opened forward-only,
        ' read-only and client-side; on SQL, OpenDBConnectionEx and OpenRecordsetEx receive the
        ' empty variables and fill them in.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            ADOcn = CreateObject("ADODB.Connection")
            blnOK = OpenConnection(ADOcn, strDB)
            If blnOK Then
                ADOrs = CreateObject("ADODB.Recordset")
                blnRSOK = OpenRecordSet(ADOrs, "Select * from " & strTbl & strSubQuery, ADOcn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            End If
        Else
            blnOK = OpenDBConnectionEx(ADOcn, strDB)
            If blnOK Then
                blnRSOK = OpenRecordsetEx(ADOcn, ADOrs, "Select * from " & strTbl & strSubQuery)
            End If
        End If
        ' 0 is returned when a connection or recordset fails to open or no row matches; when
        ' several rows match, only the first row's Scan Option is used.
        GetDomainScanOption = 0
        If blnOK Then
            If blnRSOK Then
                If Not ADOrs.EOF Then
                    GetDomainScanOption = ADOrs("Scan Option").Value
                End If
                ' The exit label below closes both objects again, so on the success path the close
                ' helpers run twice, and when an open failed they get objects that were never
                ' opened or are still Nothing.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(ADOrs)
                Else
                    CloseRecordsetEx(ADOrs)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(ADOcn)
            Else
                CloseDBConnectionEx(ADOcn)
            End If
        End If
ERR_HANDLER_EXIT:
        GetDomainScanOption = GetDomainScanOption
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(ADOrs)
        Else
            CloseRecordsetEx(ADOrs)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(ADOcn)
        Else
            CloseDBConnectionEx(ADOcn)
        End If
        Exit Function
ERR_HANDLER:
        ' Logging tags the error with "mGlob"; Resume then clears the error state and continues at
        ' the cleanup label.
        Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainScanOption")
        Resume ERR_HANDLER_EXIT
    End Function

    ''' <summary>
    ''' Initializes a ScanProfile with the application folder, the error-log path and "1.0", then
    ''' asks it for the profile's computers in the given domain. The list and its count come back
    ''' through the ByRef arguments, and False is returned if Initialize fails or an error occurs.
    ''' </summary>
    Public Function GetComputerListForScanProfile(ByVal strProfileName As String, _
                                                  ByVal strDomainName As String, _
                                                  ByRef varComputerList As Object, ByRef varEntriesRead As Object) As Boolean
        On Error GoTo errHandler
        Dim blnOK As Boolean = False
        Dim objScanProfile As New HyperVSuiteDomainScanner.ScanProfile
        With objScanProfile
            If .Initialize(CurrentPath(Nothing), CurrentPath("HyperVSuiteErrorLog.Log"), "1.0") Then
                blnOK = objScanProfile.GetProfileComputerList(strProfileName, strDomainName, varComputerList, varEntriesRead)
            End If
        End With
errExit:
        ' This reference is released on both the normal and the error path, because errHandler
        ' resumes at errExit.
        objScanProfile = Nothing
        GetComputerListForScanProfile = blnOK
        Exit Function
errHandler:
        ' The log source here is "HyperVManagementSuite-mMain", not "mGlob", so search the log
        ' under that name.
        Call WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetComputerListForScanProfile")
        Resume errExit
    End Function


    ''' <summary>
    ''' Appends domain names to the caller's list without clearing it, so calling twice with the
    ''' same list repeats entries. The return value is set to True at the start and never changed,
    ''' so failures show up only in the log.
    ''' </summary>
    Public Function GetDomainsForBrowserService(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean

        Dim ADOcn, ADORs As Object
        Dim blnOK, blnRSOK As Boolean
        Dim strQuery As String = String.Empty

        ADOcn = Nothing
        ADORs = Nothing
        blnOK = False
        blnRSOK = False
        GetDomainsForBrowserService = True

        Try
            If AB_Forced Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' Forcing empties the cached domain and server tables, so the HasData check
                    ' below finds no rows and the list is rebuilt.
                    Call Zap("tblDomains", CurrentPath("HyperVMain.lst"), "")
                    Call Zap("tblServers", CurrentPath("HyperVMain.lst"), "")
                    strQuery = HYPERV_MDB_DOMAIN_QUERY
                Else
                    ' If the backend is neither MDB nor SQL, strQuery stays empty and no table is
                    ' cleared.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName())
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName())
                        strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If
                End If
            Else
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    strQuery = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If
                End If
            End If
            ' The cache is rebuilt only when the domain query returns no rows, checked against the
            ' SQL database or the HyperVMain.lst file depending on the backend. A "greencomputer"
            ' caller also records the refresh time in TreeLastRefreshed.
            If Not HasData(strQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.SQL, ADConnectionManager.GetSQLDBName(), CurrentPath("HyperVMain.lst"))) Then
                If AStr_SelPict = "greencomputer" Then
                    TreeLastRefreshed = Now
                End If
                ' GetDomainList always receives the HyperVMain.lst path, even when the backend is
                ' SQL.
                Call Utilities.GetDomainList(CurrentPath("HyperVMain.lst"))
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                ADOcn = CreateObject("ADODB.Connection")
                ADORs = CreateObject("ADODB.Recordset")
                ' Reading uses the database resolved by DbName("DomainList"), not the
                ' HyperVMain.lst path that was checked and cleared above.
                blnOK = OpenConnection(ADOcn, GObj_DataHandler.DbName("DomainList"))
                If blnOK Then
                    blnRSOK = OpenRecordSet(ADORs, HYPERV_MDB_DOMAIN_QUERY, ADOcn,
                    CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                blnOK = OpenDBConnectionEx(ADOcn, GObj_DataHandler.SingleSQLDbName("DomainList"))
                If blnOK Then
                    blnRSOK = OpenRecordsetEx(ADOcn, ADORs, "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                End If
            End If

            If blnOK Then
                If blnRSOK Then
                    Do While Not ADORs.EOF
                        ' Each row's Domain Name is added exactly as stored; nothing here trims
                        ' values or removes duplicates.
                        Domains.Add(ADORs("Domain Name").Value)
                        ADORs.MoveNext()
                    Loop
                End If
            End If
        Catch ex As Exception
            ' Err.Number and Err.Description still describe the caught exception here; the entry
            ' is logged under the name "GetDomains".
            Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")
        Finally
            ' Finally closes the objects whether or not reading succeeded, and any backend other
            ' than MDB goes through the Ex helpers.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Call CloseRecordset(ADORs)
                Call CloseConnection(ADOcn)
            Else
                Call CloseRecordsetEx(ADORs)
                Call CloseDBConnectionEx(ADOcn)
            End If

        End Try
    End Function


    ''' <summary>
    ''' Runs the same cache check and refresh as GetDomainsForBrowserService, then adds one node per
    ''' domain, keyed and labelled by its name. Nodes go under ATree.Nodes(0) when ABWithRoot is
    ''' set, so the tree must already have a root node; otherwise they go at top level. The return
    ''' value is always True.
    ''' </summary>
    Public Function GetDomains(ByRef ATree As System.Windows.Forms.TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean

        Dim ADOcn, ADORs As Object
        ' When a domain node already exists, no node is added and oNewNode keeps the previous
        ' iteration's node (or this detached node on the first row), so the placeholder and
        ' renaming steps below act on that node.
        Dim oNewNode As New System.Windows.Forms.TreeNode()
        Dim blnOK, blnRSOK As Boolean
        Dim strQuery As String = String.Empty

        ADOcn = Nothing
        ADORs = Nothing
        blnOK = False
        blnRSOK = False
        GetDomains = True

        Try
            If ABForced Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Call Zap("tblDomains", CurrentPath("HyperVMain.lst"), "")
                    Call Zap("tblServers", CurrentPath("HyperVMain.lst"), "")
                    strQuery = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", ADConnectionManager.GetSQLDBName())
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", ADConnectionManager.GetSQLDBName())
                        strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If
                End If
            Else
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    strQuery = HYPERV_MDB_DOMAIN_QUERY
                Else
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If
                End If
            End If
            If Not HasData(strQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.SQL, ADConnectionManager.GetSQLDBName(), CurrentPath("HyperVMain.lst"))) Then
                If AStr_SelPict = "greencomputer" Then
                    TreeLastRefreshed = Now
                End If
                Call Utilities.GetDomainList(CurrentPath("HyperVMain.lst"))
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                ADOcn = CreateObject("ADODB.Connection")
                ADORs = CreateObject("ADODB.Recordset")
                blnOK = OpenConnection(ADOcn, GObj_DataHandler.DbName("DomainList"))
                If blnOK Then
                    blnRSOK = OpenRecordSet(ADORs, HYPERV_MDB_DOMAIN_QUERY, ADOcn, _
                    CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                blnOK = OpenDBConnectionEx(ADOcn, GObj_DataHandler.SingleSQLDbName("DomainList"))
                If blnOK Then
                    blnRSOK = OpenRecordsetEx(ADOcn, ADORs, "Select * from " & "[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                End If
            End If

            If blnOK Then
                If blnRSOK Then
                    Do While Not ADORs.EOF
                        If ABWithRoot Then
                            ' ContainsKey is checked against the domain name, so reloading into a
                            ' populated tree skips domains that already have a node with that key.
                            If Not ATree.Nodes(0).Nodes.ContainsKey(ADORs("Domain Name").Value) Then
                                oNewNode = ATree.Nodes(0).Nodes.Add(ADORs("Domain Name").Value, ADORs("Domain Name").Value, AStr_SelPict, AStr_SelPict)

                            End If
                        Else
                            If Not ATree.Nodes.ContainsKey(ADORs("Domain Name").Value) Then
                                oNewNode = ATree.Nodes.Add(ADORs("Domain Name").Value, ADORs("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                            End If
                        End If
                        If Not ABOnlyDomains Then
                            ' A "Searching computers..." child with the "torch" image gives each
                            ' domain an expand marker before its computers are loaded. The key
                            ' check keeps a second placeholder from being added.
                            If Not oNewNode.Nodes.ContainsKey("Searching computers...") Then
                                oNewNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                            End If
                            ' In frmChooseComputers, the node key gets a "D" prefix after being
                            ' added, so domain CORP ends up keyed "DCORP". A later ContainsKey on
                            ' "CORP" then fails to find it.
                            If ATree.FindForm.Name = "frmChooseComputers" Then
                                oNewNode.Name = "D" & oNewNode.Text
                            End If
                        Else
                            ' In domains-only mode, the key is reset to the display text, which
                            ' matches the key used when the node was added.
                            oNewNode.Name = oNewNode.Text
                        End If
                        ADORs.MoveNext()
                    Loop
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")
        Finally
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Call CloseRecordset(ADORs)
                Call CloseConnection(ADOcn)
            Else
                Call CloseRecordsetEx(ADORs)
                Call CloseDBConnectionEx(ADOcn)
            End If

        End Try

    End Function


    ''' <summary>
    ''' Loads Active Directory domain names into the caller's list, which is not cleared first.
    ''' ADConnectionManager.LoadADDomainList runs on every call, so unlike the other loaders there
    ''' is no HasData check. The return value stays True; errors only reach the log.
    ''' </summary>
    Public Function GetDomainsAD(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
        On Error GoTo ERR_HANDLER
        Dim ADOcn, ADORs As Object

        Dim oNewNode As New System.Windows.Forms.TreeNode()
        Dim blnOK, blnRSOK As Boolean
        Dim strADDB As String = String.Empty
        ADOcn = Nothing
        ADORs = Nothing
        blnOK = False
        blnRSOK = False
        GetDomainsAD = True

        ' Forcing clears the AD domain and server tables before the reload.
        If AB_Forced Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Call Zap("tblADDomains", CurrentPath("HyperVMain.lst"), "")
                Call Zap("tblADServers", CurrentPath("HyperVMain.lst"), "")
            Else
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", ADConnectionManager.GetSQLDBName())
                    Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName())
                End If
            End If
        End If

        ' On SQL, "MainDB" is placed between the table prefix and "tblADDomains", producing the
        ' same MainDBtbl naming as the other SQL tables; MDB uses plain tblADDomains.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            strADDB = "MainDB"
        End If
        If AStr_SelPict = "greencomputer" Then
            TreeLastRefreshed = Now
        End If
        ' The TreeLastRefreshed stamp and this reload happen before any connection is opened, so
        ' they take effect even if the read below fails.
        ADConnectionManager.LoadADDomainList()
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            ADOcn = CreateObject("ADODB.Connection")
            ADORs = CreateObject("ADODB.Recordset")
            ' On MDB this opens HyperVMain.lst directly, not a name resolved through
            ' GObj_DataHandler.
            blnOK = OpenConnection(ADOcn, CurrentPath("HyperVMain.lst"))
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            blnOK = OpenDBConnectionEx(ADOcn, ADConnectionManager.GetSQLDBName())
        End If
        If blnOK Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                ' Select distinct * removes only rows identical in every column; two rows with the
                ' same Domain Name but different other values both get added.
                blnRSOK = OpenRecordSet(ADORs, "Select distinct * from " & "tblADDomains", ADOcn, CursorTypeEnum.adOpenForwardOnly,
                LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                blnRSOK = OpenRecordsetEx(ADOcn, ADORs, "Select distinct * from " & "[" & ADConnectionManager.GetSQLTablesName() & strADDB & "tblADDomains]")
            End If

            If blnRSOK Then
                Do While Not ADORs.EOF
                    Domains.Add(ADORs("Domain Name").Value)
                    ADORs.MoveNext()
                Loop

            End If
        End If

' Normal flow falls through this label too, so the recordset and connection are closed on both the
' success and the error path.
ERR_HANDLER_EXIT:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(ADORs)
        Else
            CloseRecordsetEx(ADORs)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(ADOcn)
        Else
            CloseDBConnectionEx(ADOcn)
        End If
        Exit Function
ERR_HANDLER:
        ' The log source here is "Hyper-V Suite-mGlob"; Resume returns to the cleanup label so the
        ' objects are still closed.
        Call WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsAD")
        Resume ERR_HANDLER_EXIT
    End Function

End Module
End Namespace
