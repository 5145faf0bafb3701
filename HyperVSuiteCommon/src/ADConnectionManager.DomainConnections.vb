' Builds and maintains the per-domain host lists and connection entries used by the suite, against
' either an Access file backend (MDB) or a SQL backend, as chosen by the shared BackEndDatabase
' setting. SaveComputerListForADEntireDomainScan gets a domain's hosts either by live enumeration
' or from stored server rows. It passes each domain filter to mGlob.Zap or mGlob.ZapSQLTable, then
' writes one row per host into two summary tables. The connect, edit, status and password-mask
' routines all read or write the shared ConnectionTable and TempProfileTable, keyed by domain
' name. ConnectToServer and ConnectToServerForWPF call MakeBinding with the shared
' ServerEnumUserName and ServerEnumPassword, then record a successful connection in both tables.
' GetDomainsComboAD and the two validity checks read tblADDomains.
Imports System.DirectoryServices
Imports System.Drawing
Imports System.Management
Imports System.Windows.Forms

Partial Public Class ADConnectionManager

#Region "Constants and Variables"

#End Region

    ''' <summary>
    ''' Writes one row per host of strDomainName into the domain summary tables. strDatabaseName is
    ''' the MDB file passed to Zap, and strResName forms one of the SQL table names. Connections and
    ''' the recordset are opened in nested order: info store first, then the second store, then the
    ''' recordset.
    ''' </summary>
    Public Shared Sub SaveComputerListForADEntireDomainScan(ByVal strDomainName As String, ByVal strDatabaseName As String,
                                                            ByVal strResName As String)
        ' Any runtime error jumps to L1, which logs it and resumes at L0, so the cleanup block
        ' runs on both paths.
        On Error GoTo L1
        Dim StrQuery As String = String.Empty
        Dim StrADQuery As String = String.Empty
        Dim ComputerList As New Dictionary(Of String, String)
        Dim StrTableName As String = String.Empty
        Dim rs As Object = Nothing
        Dim rsAD As Object = Nothing
        Dim ABResult As Boolean = False
        Dim ABOpen As Boolean = False
        Dim ABADOpen As Boolean = False
        Dim ABEnum As Boolean = False
        Dim StrADFilter As String = String.Empty
        Dim objInfoConnection As Object = Nothing
        Dim StrTable1 As String
        Dim strComputerName As String = String.Empty
        Dim strSQLTable As String = String.Empty
        ' In MDB mode the prefix stays empty, so queries name bare tables such as [tblADServers].
        ' In SQL mode, a GetSQLTablesName() result of "X_" gives [X_MainDBtblADServers].
        If BackEndDatabase = DatabaseOption.SQL Then
            strSQLTable = GetSQLTablesName() & "MainDB"
        End If
        ' When GetBindingOptions returns False, ComputerList stays empty, so the insert loop below
        ' adds no hosts. Only the stored server rows for the domain are handed to Zap.
        If GetBindingOptions(strDomainName, ABEnum, Nothing) = True Then
            ' Apostrophes are doubled so the name stays inside the SQL literal, for example a'b
            ' becomes a''b.
            StrADFilter = "Select * from [" & strSQLTable & "tblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"
            ' The second argument is the MDB path of HyperVMain.lst or the SQL database name. If
            ' no stored server rows exist for the domain, the hosts are enumerated live with the
            ' shared enumeration credentials.
            If mGlob.HasData(StrADFilter, CStr(IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst", True), GetSQLDBName()))) = False Then
                ComputerList = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName,
                                                          ServerEnumPassword, ABEnum)
            Else
                ' ComputerList is handed in so that any hosts added there end up in the dictionary
                ' iterated below.
                StoredADComputersForDomain(strDomainName, ComputerList)
            End If
        Else
            ' This branch uses the same domain filter in both backends, with the table name
            ' prefixed only for SQL.
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.Zap("tblADServers", strDatabaseName, "[Domain Name]=" & mGlob.Quotes(strDomainName))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                mGlob.ZapSQLTable("[" & strSQLTable & "tblADServers]", strDatabaseName, "[Domain Name]=" & mGlob.Quotes(strDomainName))
            End If
        End If
        ' The same lower-cased filter goes to three stores. LCase applied to the quoted literal
        ' turns 'Corp.Local' into 'corp.local', which is compared with lcase([Domain Name]).
        If BackEndDatabase = DatabaseOption.MDB Then
            StrTableName = "tblDomainSummaryHostsList"
            StrQuery = "lcase([Domain Name]) = " & LCase(mGlob.Quotes(strDomainName))
            Call mGlob.Zap("tblDomainSummaryHostsList", mGlob.CurrentPath("HyperVMain.lst", True), StrQuery)
            Call mGlob.Zap("tblDomainSummaryHostsList", strDatabaseName, StrQuery)
            ' The third store gets the extra TaskName is null condition, so only rows without a
            ' task match its filter.
            StrQuery = StrQuery + " And TaskName is null"
            Call mGlob.Zap("tblDomainSummaryHostsList", mGlob.CurrentPath("HyperVInfo.src", True), StrQuery)
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            ' In SQL mode StrTableName serves only as a Zap target. The recordset below opens the
            ' Info table directly.
            StrTableName = "[" & GetSQLTablesName() & strResName & "tblDomainSummaryHostsList]"
            StrQuery = "LOWER([Domain Name]) = " & LCase(mGlob.Quotes(strDomainName))
            Call mGlob.ZapSQLTable("[" & GetSQLTablesName() & "StandardDomtblDomainSummaryHostsList]", GetSQLDBName(), StrQuery)
            Call mGlob.ZapSQLTable(StrTableName, GetSQLDBName(), StrQuery)
            StrQuery = StrQuery + " And TaskName is null"
            Call mGlob.ZapSQLTable("[" & GetSQLTablesName() & "InfotblDomainSummaryHostsList]", GetSQLDBName(), StrQuery)
        End If
        ' The info connection must open before anything is written. If it fails, no host rows are
        ' written and only the cleanup at L0 runs.
        If BackEndDatabase = DatabaseOption.MDB Then
            objInfoConnection = CreateObject("ADODB.Connection")
            ABOpen = mGlob.OpenConnection(objInfoConnection, mGlob.CurrentPath("HyperVInfo.src", True))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            ABOpen = mGlob.OpenDBConnectionEx(objInfoConnection, GetSQLDBName())
        End If
        If ABOpen = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsAD = CreateObject("ADODB.Connection")
                ABADOpen = mGlob.OpenConnection(rsAD, mGlob.CurrentPath("NTFSSADom.ark", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                ABADOpen = mGlob.OpenDBConnectionEx(rsAD, GetSQLDBName())
            End If
            ' In MDB mode the second connection points to NTFSSADom.ark. In SQL mode both
            ' connections go to the same database.
            If ABADOpen = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    rs = CreateObject("ADODB.Recordset")
                    ' WHERE 1=2 matches no rows, so the client-side recordset starts empty and
                    ' serves only as a target for AddNew. The dynamic cursor and pessimistic lock
                    ' allow updating it.
                    ABResult = mGlob.OpenRecordSet(rs, "SELECT * FROM " & StrTableName & " WHERE 1=2",
                                                   objInfoConnection, mGlob.CursorTypeEnum.adOpenDynamic,
                                                   mGlob.LockTypeEnum.adLockPessimistic,
                                                   mGlob.CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    ABResult = mGlob.OpenRecordsetEx(objInfoConnection, rs, "SELECT * FROM [" & GetSQLTablesName() & "InfotblDomainSummaryHostsList] WHERE 1=2")
                End If
                If ABResult = True Then
                    ' Only the dictionary keys are read. Each key gives one recordset row and,
                    ' when the second connection is open, one Insert.
                    For Each itm As String In ComputerList.Keys
                        rs.AddNew()
                        rs("Domain Name").Value = strDomainName
                        strComputerName = itm
                        rs("Host Name").Value = strComputerName
                        ' Update commits the new row through the ADO recordset before the matching
                        ' Insert runs on the other connection.
                        rs.Update()
                        ' StrTable1 stays empty in MDB mode, so the Insert targets
                        ' tblDomainSummaryHostsList in NTFSSADom.ark. In SQL mode it targets the
                        ' StandardDom-prefixed table.
                        StrTable1 = String.Empty
                        If BackEndDatabase = DatabaseOption.SQL Then
                            StrTable1 = GetSQLTablesName() & "StandardDom"
                        End If
                        ' The late-bound ADO State property is nonzero when the connection is
                        ' open, and a nonzero value converts to True here.
                        If rsAD.state Then
                            ' adExecuteNoRecords tells ADO that the statement returns no rows.
                            ' Both values go through mGlob.Quotes.
                            rsAD.Execute("Insert into [" & StrTable1 & "tblDomainSummaryHostsList] ([Domain Name],[Host Name]) values (" & mGlob.Quotes(strDomainName) & "," & mGlob.Quotes(strComputerName) & ")", , adExecuteNoRecords)
                        End If
                    Next
                    If BackEndDatabase = DatabaseOption.MDB Then
                        mGlob.CloseRecordset(rs, True)
                    Else
                        mGlob.CloseRecordsetEx(rs)
                    End If
                End If
                If BackEndDatabase = DatabaseOption.MDB Then
                    mGlob.CloseConnection(rsAD)
                Else
                    mGlob.CloseDBConnectionEx(rsAD)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.CloseConnection(objInfoConnection)
            Else
                mGlob.CloseDBConnectionEx(objInfoConnection)
            End If
        End If
' Normal completion falls through to this label as well, so the recordset and both connections are
' passed to the close helpers here again.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            mGlob.CloseRecordset(rs, True)
        Else
            mGlob.CloseRecordsetEx(rs)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            mGlob.CloseConnection(rsAD)
        Else
            mGlob.CloseDBConnectionEx(rsAD)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            mGlob.CloseConnection(objInfoConnection)
        Else
            mGlob.CloseDBConnectionEx(objInfoConnection)
        End If
        Exit Sub
' The error number and description are logged under this method's name before resuming at the
' cleanup label.
L1:
        mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveComputerListForADEntireDomainScan")
        Resume L0
    End Sub

    ''' <summary>
    ''' Looks up a domain controller name through a late-bound COM object created by its ProgID. The
    ''' object is configured with window handle 0, the error log path, the Reports path and IsMDB
    ''' True. GetDCName returns the name through its third argument. If GetDCName leaves it
    ''' unchanged, the result is an empty string.
    ''' </summary>
    Public Shared Function GetDomainController(ByRef strDomainName As String) As String
        Dim strDCName As String = String.Empty
        Dim objAuditor As Object = CreateObject("HyperVSuiteAuditorRPT.ARKStandardReports")
        With objAuditor
            .WndHandle = 0
            .ErrorLogFileName = mGlob.CurrentPath("HyperVSuiteErrorLog.Log", True)
            .DBFileName = mGlob.CurrentPath("Reports", True)
            .IsMDB = True
            .GetDCName(strDomainName, Nothing, strDCName)
        End With
        ' The reference is dropped as soon as the name has been read.
        objAuditor = Nothing
        GetDomainController = strDCName
    End Function

    ''' <summary>
    ''' Opens the edit dialog for the first ConnectionTable row whose Domain Name matches. Fields
    ''' are read by position: column 0 is the domain, 2 is a flag, 3 is the user name and 4 is the
    ''' store-applet flag. If the table is empty or nothing matches, no dialog is shown.
    ''' </summary>
    Public Shared Sub EditExistingConnection(ByVal strDomainName As String)
        Dim rows() As DataRow
        Dim ObjConnection As New ConnectionSelInfo()
        Dim fmEnumeration As New frmEnumeration()
        Try
            If (ConnectionTable.Rows.Count > 0) Then
                Call processupdater.OnProcessStatusUpdate("Collecting existing connection information...")
                rows = ConnectionTable.Select("[Domain Name]=" & mGlob.Quotes(strDomainName))
                Dim ConnectionInfo As DataRow
                For Each ConnectionInfo In rows
                    Call processupdater.OnProcessStatusUpdate("Loading connection information...")
                    ObjConnection.OperationMode = frmEnumeration.Mode.Edit
                    ' A column 2 value of "1" marks the entry as picked from the domain list. Any
                    ' other value marks it as typed in.
                    If String.Equals(ConnectionInfo(2).ToString(), "1", StringComparison.InvariantCultureIgnoreCase) Then
                        ObjConnection.SelectDomain = True
                        Dim RowIndex As Integer = -1
                        ObjConnection.DomainName = ConnectionInfo.Item(0).ToString()
                    Else
                        ObjConnection.EnterDomainName = True
                        ObjConnection.DomainName = ConnectionInfo.Item(0).ToString()
                    End If
                    ' Connect is set only when the same column holds the text "True", compared
                    ' case-insensitively.
                    If String.Equals(ConnectionInfo(2).ToString(), "True", StringComparison.InvariantCultureIgnoreCase) Then
                        ObjConnection.Connect = True
                    Else
                        ObjConnection.Connect = False
                    End If
                    If String.Equals(CStr(ConnectionInfo(4)), "True", StringComparison.InvariantCultureIgnoreCase) Then
                        ObjConnection.StoreApplet = True
                    Else
                        ObjConnection.StoreApplet = False
                    End If
                    ObjConnection.UserName = ConnectionInfo.Item(3).ToString()
                    fmEnumeration.ConnectInfo = ObjConnection
                    fmEnumeration.Text = "Edit domain"
                    ' ShowDialog blocks until the user closes the form, and the form is disposed
                    ' right after.
                    fmEnumeration.ShowDialog()
                    fmEnumeration.Dispose()
                    fmEnumeration = Nothing
                    ' Only the first matching row is loaded, even when the Select returns several.
                    Exit For
                Next
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EditExistingConnection")
        Finally
            fmEnumeration = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Selects the grid row that has a cell equal to DomainToProcess. RowIndex starts at 0, so an
    ''' empty domain or no match selects the first row. Nothing happens on an empty grid.
    ''' </summary>
    Public Shared Sub SelectDomainInGrid(ByVal dgConnectEntries As DataGridView, ByVal DomainToProcess As String)
        Dim RowIndex As Long = 0
        Dim ABFound As Boolean = False
        Dim iRow As Integer
        Try
            If dgConnectEntries.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(DomainToProcess) Then
                    For iRow = 0 To dgConnectEntries.Rows.Count - 1
                        For Each Cell As DataGridViewCell In dgConnectEntries.Rows(iRow).Cells
                            ' Cell.Value is an Object, so this uses Visual Basic's late-bound
                            ' comparison against the string.
                            If Cell.Value = DomainToProcess Then
                                RowIndex = iRow
                                ABFound = True
                                Exit For
                            End If
                            If ABFound = True Then
                                Exit For
                            End If
                        Next
                    Next
                End If
                dgConnectEntries.Rows(CInt(RowIndex)).Selected = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SelectDomainInGrid")
        End Try
    End Sub

    ''' <summary>
    ''' Returns through Password a string of asterisks as long as the stored password. For example,
    ''' a six-character password gives "******". The password comes from the named profile if it
    ''' exists, otherwise from column 2 of the TempProfileTable row keyed by StrDomainName. An empty
    ''' profile name yields an empty string.
    ''' </summary>
    Public Shared Sub SetPassWordChar(ByVal strProfileName As String, ByRef Password As String, ByVal StrDomainName As String)
        Dim strProfile As String = String.Empty
        Dim StrVal As String = String.Empty
        Dim strPassword As String = String.Empty
        Try
            strProfile = strProfileName
            If Not String.IsNullOrEmpty(strProfile) Then
                If ProfileManagment.IsProfileExists(strProfile) Then
                    strPassword = ProfileManagment.GetPasswordForProfile(strProfile)
                    For Each chById As Char In strPassword
                        StrVal = StrVal & "*"
                    Next
                ElseIf TempProfileTable.Rows.Count > 0 AndAlso TempProfileTable.Rows.Contains(StrDomainName) = True Then
                    Dim Rows As DataRow = TempProfileTable.Rows.Find(StrDomainName)
                    If Rows IsNot Nothing Then
                        strPassword = Rows(2).ToString
                        For Each chById As Char In strPassword
                            StrVal = StrVal & "*"
                        Next
                    End If
                End If
            End If
            Password = StrVal
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SetPassWordChar")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the ConnectionTable row found by primary key has Connection Status
    ''' "Connected", compared case-insensitively. Only then is strUserName overwritten with that
    ''' row's User Name. On an exception the error is logged and no explicit value is returned, so
    ''' the Boolean default False is the result.
    ''' </summary>
    Public Shared Function IsDomainConnected(ByVal strDomainName As String, ByRef strUserName As String) As Boolean
        Dim ABConnectionStatus As Boolean = False
        Try
            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then
                    Dim indexOf As Integer
                    ' Find returns Nothing when no row has the key, and IndexOf(Nothing) gives -1,
                    ' which skips the status check.
                    indexOf = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                    If indexOf > -1 Then
                        If String.Equals(CStr(ConnectionTable.Rows(indexOf)("Connection Status")), "Connected", StringComparison.InvariantCultureIgnoreCase) Then
                            ABConnectionStatus = True
                            strUserName = CStr(ConnectionTable.Rows(indexOf)("User Name"))
                        End If
                    End If
                End If
            End If
            Return ABConnectionStatus
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsDomainConnected")
        End Try
    End Function

    ''' <summary>
    ''' Binds to the domain with the shared enumeration credentials and shows the result in the
    ''' first selected grid row, green for Connected and red for Not Connected. On success the
    ''' credentials go to the temp table and ConnectionTable is marked Connected. With no selected
    ''' row, SelectedRows(0) throws and the catch logs it.
    ''' </summary>
    Public Shared Sub ConnectToServer(ByVal strDomainName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window, ByVal dgConnectEntries As DataGridView)
        Try
            ' Assigning Nothing to a Boolean gives False.
            Dim ABMakeBinding As Boolean = Nothing
            ABMakeBinding = MakeBinding(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal, parent, Nothing)
            If (ABMakeBinding) Then
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Green
                SaveInTempTable(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal)
                UpdateConnectionTable(strDomainName, "Connected")
            Else
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Red
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServer")
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same binding and bookkeeping as ConnectToServer but reports through IsConnected
    ''' instead of a grid. Its log entries use the ConnectToServer name.
    ''' </summary>
    Public Shared Sub ConnectToServerForWPF(ByVal strDomainName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window, ByRef IsConnected As Boolean)
        Try
            Dim ABMakeBinding As Boolean = Nothing
            ABMakeBinding = MakeBinding(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal, parent, Nothing)
            If (ABMakeBinding) Then
                IsConnected = True
                SaveInTempTable(strDomainName, ServerEnumUserName, ServerEnumPassword, IsLocal)
                UpdateConnectionTable(strDomainName, "Connected")
            Else
                IsConnected = False
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServer")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every TempProfileTable row for DomainName. The primary key is set to Domain Name on
    ''' each call so that Rows.Contains can be used. Matching rows are first copied into an array by
    ''' Select, so removing them does not change the collection being iterated.
    ''' </summary>
    Public Shared Sub RemoveEntryFromTempTable(ByVal DomainName As String)
        Dim status As Boolean
        Dim Rows As DataRow()
        Try
            status = True
            If TempProfileTable IsNot Nothing AndAlso TempProfileTable.Rows.Count > 0 Then
                TempProfileTable.PrimaryKey = New DataColumn() {TempProfileTable.Columns("Domain Name")}
                If TempProfileTable.Rows.Contains(DomainName) Then
                    Rows = Nothing
                    Rows = TempProfileTable.Select("[Domain Name]=" & mGlob.Quotes(DomainName))
                    For Each Row As DataRow In Rows
                        TempProfileTable.Rows.Remove(Row)
                    Next
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveEntryFromTempTable")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when tblADDomains, with the MainDB prefix in SQL mode, has a row for
    ''' DomainName. On an exception the error is logged and False is returned.
    ''' </summary>
    Public Shared Function IsValidDomainName(ByVal DomainName As String) As Boolean
        Dim ABResult As Boolean = False
        Dim StrQuery As String = String.Empty
        Dim strTable As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then
            strTable = GetSQLTablesName() & "MainDB"
        End If
        Try
            StrQuery = "Select [Domain Name] from [" & strTable & "tblADDomains] where [Domain Name]=" & mGlob.Quotes(DomainName)
            If mGlob.HasData(StrQuery, CStr(IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst", True), GetSQLDBName()))) = True Then
                ABResult = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidDomainName")
        End Try
        Return ABResult
    End Function

    ''' <summary>
    ''' Runs the same tblADDomains lookup as IsValidDomainName and returns False if an error is
    ''' logged.
    ''' </summary>
    Public Shared Function CheckIsValidDomainName(ByVal DomainName As String, ByVal strHostName As String,
                                                  ByVal UserName As String, ByVal strPassword As String) As Boolean
        Dim ABResult As Boolean = False
        Dim StrQuery As String = String.Empty
        Dim strTable As String = String.Empty
        If BackEndDatabase = DatabaseOption.SQL Then
            strTable = GetSQLTablesName() & "MainDB"
        End If
        Try
            StrQuery = "Select [Domain Name] from [" & strTable & "tblADDomains] where [Domain Name]=" & mGlob.Quotes(DomainName)
            If mGlob.HasData(StrQuery, CStr(IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst", True), GetSQLDBName()))) = True Then
                ABResult = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckIsValidDomainName")
        End Try
        Return ABResult
    End Function

    ''' <summary>
    ''' Adds each distinct domain name in tblADDomains to cboReference, skipping names already
    ''' present. With ABForced True, Zap is first called on tblADDomains and tblADServers with an
    ''' empty filter. If tblADDomains then has no data, LoadADDomainList runs before the read.
    ''' </summary>
    Public Shared Function GetDomainsComboAD(ByRef cboReference As System.Windows.Forms.ComboBox, ByRef ABOnlyDomains As Boolean,
        Optional ByRef ABWithRoot As Boolean = False, Optional ByRef AStr_SelPict As String = "",
        Optional ByRef ABForced As Boolean = False) As Boolean

        On Error GoTo L1
        Dim CONN As Object = Nothing
        Dim rs As Object = Nothing
        Dim ABOpen As Boolean = False
        Dim ABResult As Boolean = False
        Dim StrTable As String = String.Empty
        ' The return value is set once here, so it stays True on the error path as well.
        GetDomainsComboAD = True
        If ABForced = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.Zap("tblADDomains", mGlob.CurrentPath("HyperVMain.lst", True), "")
                mGlob.Zap("tblADServers", mGlob.CurrentPath("HyperVMain.lst", True), "")
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If
        If BackEndDatabase = DatabaseOption.SQL Then
            StrTable = GetSQLTablesName() & "MainDB"
        End If
        ' For example, after a forced Zap reports the table empty, LoadADDomainList runs before
        ' the recordset is opened.
        If mGlob.HasData("Select * from [" & StrTable & "tblADDomains]", CStr(IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst", True), GetSQLDBName()))) = False Then
            Call LoadADDomainList()
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            CONN = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")
            ABOpen = mGlob.OpenConnection(CONN, mGlob.CurrentPath("HyperVMain.lst", True))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            ABOpen = mGlob.OpenDBConnectionEx(CONN, GetSQLDBName())
        End If
        If ABOpen = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                ABResult = mGlob.OpenRecordSet(rs, "Select distinct * from tblADDomains", CONN, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                ABResult = mGlob.OpenRecordsetEx(CONN, rs, "Select distinct * from [" & StrTable & "tblADDomains]")
            End If
            If ABResult = True Then
                While Not rs.EOF
                    ' The combo may already hold items from earlier calls, and this Contains check
                    ' keeps repeated calls from adding duplicates.
                    If Not cboReference.Items.Contains(rs("Domain Name").Value) Then
                        cboReference.Items.Add(rs("Domain Name").Value)
                    End If
                    rs.MoveNext()
                End While
            End If
        End If
' Reached after normal completion and after Resume from L1, so the recordset and connection always
' reach the close helpers.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            mGlob.CloseRecordset(rs, True)
        Else
            mGlob.CloseRecordsetEx(rs)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            mGlob.CloseConnection(CONN)
        Else
            mGlob.CloseDBConnectionEx(CONN)
        End If
        Exit Function
L1:
        ' Errors from this method are logged under the module name "Hyper-V Suite-mGlob".
        mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsComboAD")
        Resume L0
    End Function

End Class
