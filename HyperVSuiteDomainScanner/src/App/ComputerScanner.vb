' Keeps a local list of domains, and of the computers in each domain, in database tables, and
' fills each table from domain enumeration only when it has no matching rows yet; it also wraps
' NetBIOS name lookups and checks IPv4 text. Methods that choose a backend read
' ADConnectionManager.BackEndDatabase on each call. For MDB they use this class's own Jet helpers
' (OpenConnection, OpenRecordSet, CloseRecordset, CloseConnection) and plain table names.
' Otherwise they use the Hyper_V_Suite_Common helpers and put GetSQLTablesName() plus SCPRCOMP in
' front of each table name. GetDomainList and GetComputerList count rows through GetRecordCount,
' enumerate through the ScanProfile given to ProfileObject, then insert with SaveDomainList or
' SaveComputerList. Most methods catch their own errors, log them when ErrorLogFileName is set,
' and return False, -1 or an error array instead.
Namespace App
''' <summary>
''' Each method opens and closes its own connection, so no connection or recordset stays open
''' between calls; the only state kept across calls is the log file name, the scan profile and the
''' cached Utilities object.
''' </summary>
Friend Class ComputerScanner
    ''' <summary>
    ''' Must be set before GetComputerList or GetDomainList is called, because both call members of
    ''' objScanProfile; without it, GetComputerList logs the error and returns False, while
    ''' GetDomainList has no handler and passes the error to its caller.
    ''' </summary>
    Public WriteOnly Property ProfileObject() As HyperVSuiteDomainScanner.ScanProfile
        Set(ByVal Value As HyperVSuiteDomainScanner.ScanProfile)
            objScanProfile = Value
        End Set
    End Property
    Private objScanProfile As HyperVSuiteDomainScanner.ScanProfile
    ''' <summary>
    ''' Passed as the module name with every entry this class writes to the error log.
    ''' </summary>
    Private Const MODULE_NAME As String = "Utility"
    
    ''' <summary>
    ''' When this is empty, every caught error is dropped without logging, and the method only
    ''' signals failure through its return value.
    ''' </summary>
    Private strErrorLogFileName As String
    Public Property ErrorLogFileName() As String
        Get
            ErrorLogFileName = strErrorLogFileName
        End Get
        Set(ByVal Value As String)
            strErrorLogFileName = Value
        End Set
    End Property
    
    Private mstrAppPath As String
    Public Property AppPath() As String
        Get
            AppPath = mstrAppPath
        End Get
        Set(ByVal Value As String)
            mstrAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when at least one row in the servers table has both this domain name and
    ''' this host name; any failure gives False.
    ''' </summary>
    Public Function IsDomainMember(ByVal strDatabaseName As String, ByVal strDomainName As String, ByVal strHostName As String) As Boolean
        On Error GoTo LocalError
        Dim intRecordCount As Short
        Dim strCondition As String
        Dim strTableName As String = String.Empty
        IsDomainMember = False
        ' Both values go through mGlob.Quotes before they are joined into the SQL text that
        ' GetRecordCount appends after WHERE.
        strCondition = "[Domain Name]=" & mGlob.Quotes(strDomainName) & " AND [Host Name]=" & mGlob.Quotes(strHostName)
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            strTableName = "[tblServers]"
        Else
            strTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers]"
        End If
        ' GetRecordCount returns an Integer that is narrowed to Short here; its -1 failure result
        ' is not above 0, so an error in counting reads as "not a member".
        intRecordCount = GetRecordCount(strTableName, strDatabaseName, strCondition)
        If intRecordCount > 0 Then IsDomainMember = True
exit_function:
        IsDomainMember = IsDomainMember
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "IsDomainMember", Nothing)
        End If
        IsDomainMember = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Builds a SELECT count(*) over the table, optionally filtered, and returns the count; it
    ''' returns 0 when the connection could not be opened and -1 when any step raised an error.
    ''' </summary>
    Public Function GetRecordCount(ByVal strTableName As String, ByVal strDatabase As String, Optional ByVal strCondition As String = "") As Integer
        On Error GoTo LocalError
        Dim blnIsConnectionOpen As Boolean
        ' Late-bound ADO objects; the backend decides whether this class or the shared
        ' Hyper_V_Suite_Common helpers open and close them.
        Dim varConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim intRecordCount As Integer

        blnIsConnectionOpen = False
        intRecordCount = 0
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            blnIsConnectionOpen = OpenConnection(varConnection, strDatabase)
        Else
            blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(varConnection, strDatabase)
        End If
        If blnIsConnectionOpen = True Then
            ' strCondition is appended unchanged after WHERE, so callers must pass finished SQL
            ' with values already quoted; for example, an empty condition against [tblDomains]
            ' gives "Select count(*) as Field1 from [tblDomains]".
            objRecordSet = varConnection.Execute("Select count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))
            If Not objRecordSet Is Nothing Then
                ' A nonzero State means the recordset is open; an empty result (EOF) leaves the
                ' count at 0.
                If objRecordSet.State Then
                    If Not objRecordSet.EOF Then intRecordCount = objRecordSet("Field1").Value
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objRecordSet, True)
                    Else
                        Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSet)
                    End If
                End If
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(varConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(varConnection)
            End If
        End If
' Reached on success and, through Resume, after an error, so the connection and recordset are
' released on both paths.
exit_function:
        GetRecordCount = intRecordCount
        If Not varConnection Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseRecordset(objRecordSet, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSet)
            End If
        End If
        If Not varConnection Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(varConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(varConnection)
            End If
        End If
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "GetRecordCount", Nothing)
        End If
        intRecordCount = -1
        Resume exit_function
    End Function

    ''' <summary>
    ''' Opens a Jet OLE DB connection, passing strDatabaseName to Open as the connection string; a
    ''' connection object the caller already holds is reused, and a new ADODB.Connection is created
    ''' only when none is given.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean
        On Error GoTo LocalError
        Dim blnIsSuccess As Boolean
        blnIsSuccess = False
        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If
        If Not objConnection Is Nothing Then
            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)
            End With
            ' Set only after Open returned without raising; an Open failure jumps to LocalError
            ' and the result is False.
            blnIsSuccess = True
        End If

exit_function:
        OpenConnection = blnIsSuccess
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "OpenConnection", Nothing)
        End If
        blnIsSuccess = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Sets the lock type, cursor type, cursor location and connection before Open, because ADO
    ''' reads these when the recordset opens; the defaults give a dynamic, pessimistically locked,
    ''' server-side cursor.
    ''' </summary>
    Public Function OpenRecordSet(ByRef objRecordset As Object, ByVal strQuery As String, ByRef objConnection As Object, Optional ByVal CursorType As ScanConstants.CursorType = ScanConstants.CursorType.adOpenDynamic, Optional ByVal LockType As ScanConstants.LockType = ScanConstants.LockType.adLockPessimistic, Optional ByVal CursorLocation As ScanConstants.CursorLocation = ScanConstants.CursorLocation.adUseServer) As Boolean
        On Error GoTo LocalError
        Dim blnIsOpen As Boolean
        ' Starts as True and becomes False only through the error handler, so the result reports
        ' whether any step raised an error.
        blnIsOpen = True
        If objRecordset Is Nothing Then
            objRecordset = CreateObject("ADODB.Recordset")
        End If
        If Not objRecordset Is Nothing Then
            With objRecordset
                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CursorLocation
                .ActiveConnection = objConnection
                .Open(strQuery)
            End With
        End If
exit_function:
        OpenRecordSet = blnIsOpen
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CloseRecordset", Nothing)
        End If
        blnIsOpen = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Closes the recordset if ADO reports it open (State 1 is adStateOpen) and, unless
    ''' blnSetNothing is False, clears the caller's reference; the reference is cleared even after
    ''' an error because the handler resumes at exit_sub.
    ''' </summary>
    Public Sub CloseRecordset(ByRef objRecordset As Object, Optional ByRef blnSetNothing As Boolean = True)
        On Error GoTo LocalError
        If Not objRecordset Is Nothing Then
            If objRecordset.State = 1 Then
                objRecordset.Close()
                If Err.Number <> 0 Then objRecordset.CancelUpdate()
            End If
        End If
exit_sub:
        If blnSetNothing = True Then objRecordset = Nothing
        Exit Sub
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CloseRecordset", Nothing)
        End If
        Resume exit_sub
    End Sub

    ''' <summary>
    ''' Closes the connection only when it is open (State 1), and always sets the caller's reference
    ''' to Nothing, including after a logged error.
    ''' </summary>
    Public Sub CloseConnection(ByRef objConnection As Object)
        On Error GoTo LocalError
        If Not objConnection Is Nothing Then
            If objConnection.State = 1 Then objConnection.Close()
        End If
exit_sub:
        objConnection = Nothing
        Exit Sub
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "CloseConnection", Nothing)
        End If
        Resume exit_sub
    End Sub

    ''' <summary>
    ''' Runs a DELETE on the table through a connection opened for the current backend, adding
    ''' strCondition as the WHERE clause when it is not empty, so an empty condition deletes every
    ''' row.
    ''' </summary>
    Public Function DeleteRecords(ByVal strTableName As String, ByVal strDatabaseName As String, Optional ByVal strCondition As String = "") As Boolean
        On Error GoTo LocalError
        Dim varConnection As Object = Nothing
        Dim blnIsRecordDeleted As Boolean
        blnIsRecordDeleted = False
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            If OpenConnection(varConnection, strDatabaseName) = True Then
                ' adExecuteNoRecords tells ADO the command returns no rows; the result reports
                ' that the statement ran, not how many rows it removed.
                varConnection.Execute("Delete from " & strTableName & IIf(Len(strCondition) > 0, " WHERE " & strCondition, ""), , adExecuteNoRecords)
                blnIsRecordDeleted = True
            End If
        Else
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(varConnection, strDatabaseName) = True Then
                varConnection.Execute("Delete from " & strTableName & IIf(Len(strCondition) > 0, " WHERE " & strCondition, ""), , adExecuteNoRecords)
                blnIsRecordDeleted = True
            End If
        End If
' The connection is closed here on both the success path and the error path.
exit_function:
        If Not varConnection Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(varConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(varConnection)
            End If
        End If
        DeleteRecords = blnIsRecordDeleted
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "DeleteRecords", Nothing)
        End If
        DeleteRecords = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Fills the servers table for one domain only when it holds no rows for that domain yet;
    ''' returns True when rows already exist or enumeration found nothing, and otherwise returns the
    ''' result of the enumeration or the save.
    ''' </summary>
    Public Function GetComputerList(ByVal strDatabaseName As String, ByVal strDomainName As String) As Boolean
        On Error GoTo LocalError
        Dim arrComputerDetails As Object = Nothing
        Dim intComputerCount As Object = Nothing
        Dim strCondition As String
        Dim intRecordCount As Integer
        ' Stays empty for MDB, so the name passed below becomes "[tblServers]"; for SQL it becomes
        ' the prefix plus SCPRCOMP, giving "[<prefix>SCPRCOMPtblServers]".
        Dim strTableName As String = String.Empty

        strCondition = "[Domain Name]=" & mGlob.Quotes(strDomainName)
        GetComputerList = True
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
            strTableName = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMP"
        End If
        intRecordCount = GetRecordCount("[" & strTableName & "tblServers]", strDatabaseName, strCondition)
        ' Only an exact count of 0 starts enumeration; a count of -1 from a failed query skips it,
        ' and the function still returns the True set above.
        If intRecordCount = 0 Then
            ' The scan profile fills arrComputerDetails and intComputerCount through its ByRef
            ' parameters; the last argument 0 is passed through unchanged.
            GetComputerList = objScanProfile.EnumerateDomain(strDomainName, arrComputerDetails, intComputerCount, 0)
            If GetComputerList = True Then
                If intComputerCount > 0 Then
                    GetComputerList = SaveComputerList(strDatabaseName, strDomainName, arrComputerDetails)
                End If
            End If
        End If
exit_function:
        If Not IsNothing(arrComputerDetails) Then
            arrComputerDetails = Nothing
        End If
        GetComputerList = GetComputerList
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "GetComputerList", Nothing)
        End If
        GetComputerList = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Inserts one row per name in varComputerList, each tagged with strDomainName, and returns
    ''' True once at least one row has been written; a Nothing list writes nothing and returns
    ''' False.
    ''' </summary>
    Public Function SaveComputerList(ByVal strDatbaseName As String, ByVal strDomainName As String, ByVal varComputerList As Object) As Boolean
        On Error GoTo LocalError
        Dim intIndex As Integer
        Dim intTotalComputer As Integer
        Dim varConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnIsConnectionOpen As Boolean
        Dim blnIsRecordsetOpen As Boolean
        Dim objShell As Object = Nothing
        Dim blnIsComputerAdded As Boolean
        blnIsConnectionOpen = False
        blnIsRecordsetOpen = False
        blnIsComputerAdded = False
        If Not IsNothing(varComputerList) Then
            ' The wait cursor is set here and put back to the default cursor at exit_function,
            ' which runs on success and after errors.
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnIsConnectionOpen = OpenConnection(varConnection, strDatbaseName)
            Else
                blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(varConnection, strDatbaseName)
            End If
            If blnIsConnectionOpen = True Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    ' The WHERE 1=2 filter never matches, so the recordset opens empty but carries
                    ' the table's columns, which AddNew needs to build new rows.
                    blnIsRecordsetOpen = OpenRecordSet(objRecordSet, "SELECT * FROM [tblServers] WHERE 1=2", varConnection, ScanConstants.CursorType.adOpenForwardOnly, ScanConstants.LockType.adLockOptimistic, ScanConstants.CursorLocation.adUseServer)
                Else
                    blnIsRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(varConnection, objRecordSet, "SELECT * FROM [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers] WHERE 1=2")
                End If
                If blnIsRecordsetOpen = True Then
                    ' The list is walked from index 0 to its upper bound; for example, three names
                    ' give UBound 2 and the loop runs for 0, 1 and 2.
                    intTotalComputer = UBound(varComputerList, 1)
                    For intIndex = 0 To intTotalComputer
                        objRecordSet.AddNew()
                        objRecordSet("Domain Name") = strDomainName
                        objRecordSet("Host Name") = varComputerList(intIndex)
                        ' Each row is written by its own Update, so if a later row fails, the rows
                        ' before it stay stored even though the error handler makes the function
                        ' return False.
                        objRecordSet.Update()
                        blnIsComputerAdded = True
                    Next
                End If
            End If
        End If
exit_function:
        SaveComputerList = blnIsComputerAdded
        If Not objRecordSet Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseRecordset(objRecordSet, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSet)
            End If
        End If
        If Not varConnection Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(varConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(varConnection)
            End If
        End If
        If Not IsNothing(objShell) Then
            objShell = Nothing
        End If
        Windows.Forms.Cursor.Current = Cursors.Default
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "SaveComputerList", Nothing)
        End If
        blnIsComputerAdded = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Fills the domains table only when the whole table is empty, using the scan profile's domain
    ''' list; there is no error handler here, so errors from the count, the profile or the save pass
    ''' to the caller.
    ''' </summary>
    Public Function GetDomainList(ByVal strDatabaseName As String) As Boolean
        Dim intDomainCount As Object = Nothing
        Dim arrDomainList As Object = Nothing
        Dim intRecordCount As Integer
        Dim strTableName As String = String.Empty
        GetDomainList = True
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            strTableName = "[tblDomains]"
        Else
            strTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblDomains]"
        End If
        ' Called without a condition, so any row in the table, from any domain, skips enumeration
        ' and the function returns True.
        intRecordCount = GetRecordCount(strTableName, strDatabaseName)
        If intRecordCount = 0 Then
            GetDomainList = objScanProfile.GetDomains(arrDomainList, intDomainCount)
            If GetDomainList = True Then
                ' A count of 0 from GetDomains skips the save, and the function keeps the True
                ' returned by GetDomains.
                If intDomainCount > 0 Then
                    GetDomainList = SaveDomainList(strDatabaseName, arrDomainList)
                End If
            End If
        End If
        If Not IsNothing(arrDomainList) Then
            arrDomainList = Nothing
        End If
        GetDomainList = GetDomainList
    End Function

    ''' <summary>
    ''' Works like SaveComputerList but writes only the Domain Name column, one row per entry from
    ''' index 0 to UBound; returns True once any row is stored.
    ''' </summary>
    Public Function SaveDomainList(ByVal strDatbaseName As String, ByVal varDomainList As Object) As Boolean
        On Error GoTo LocalError
        Dim intIndex As Integer
        Dim intTotalDomains As Integer
        Dim varConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim blnIsConnectionOpen As Boolean
        Dim blnIsRecordsetOpen As Boolean
        Dim objShell As Object = Nothing
        Dim blnIsDomainAdded As Boolean
        blnIsConnectionOpen = False
        blnIsRecordsetOpen = False
        blnIsDomainAdded = False
        If Not IsNothing(varDomainList) Then
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                blnIsConnectionOpen = OpenConnection(varConnection, strDatbaseName)
            Else
                blnIsConnectionOpen = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(varConnection, strDatbaseName)
            End If
            If blnIsConnectionOpen = True Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    ' The empty WHERE 1=2 recordset is opened only so new domain rows can be added
                    ' through AddNew and Update.
                    blnIsRecordsetOpen = OpenRecordSet(objRecordSet, "SELECT * FROM [tblDomains] WHERE 1=2", varConnection, ScanConstants.CursorType.adOpenForwardOnly, ScanConstants.LockType.adLockOptimistic, ScanConstants.CursorLocation.adUseServer)
                Else
                    blnIsRecordsetOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(varConnection, objRecordSet, "SELECT * FROM [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblDomains] WHERE 1=2")
                End If
                If blnIsRecordsetOpen = True Then
                    intTotalDomains = UBound(varDomainList, 1)
                    For intIndex = 0 To intTotalDomains
                        objRecordSet.AddNew()
                        objRecordSet("Domain Name") = varDomainList(intIndex)
                        objRecordSet.Update()
                        blnIsDomainAdded = True
                    Next
                End If
            End If
        End If
exit_function:
        SaveDomainList = blnIsDomainAdded
        If Not objRecordSet Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseRecordset(objRecordSet, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(objRecordSet)
            End If
        End If
        If Not varConnection Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseConnection(varConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(varConnection)
            End If
        End If
        If Not IsNothing(objShell) Then
            objShell = Nothing
        End If
        Windows.Forms.Cursor.Current = Cursors.Default
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "SaveDomainList", Nothing)
        End If
        blnIsDomainAdded = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Created on the first LookupIPAddress call and reused by later calls on the same instance.
    ''' </summary>
    Dim mobjUtilities As Object
    ''' <summary>
    ''' Resolves an IP address to NetBIOS domain and computer names through a cached
    ''' Hyper_V_Suite_Common.Utilities object; the names and any error details come back through the
    ''' ByRef parameters.
    ''' </summary>
    Public Function LookupIPAddress(ByVal strIPaddress As String, ByVal blnEstablishSession As Boolean, ByRef strNetbiosDomainName As String, ByRef strNETBIOSComputerName As String, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo LocalError
        Dim blnIsComputerFound As Boolean
        blnIsComputerFound = False
        If mobjUtilities Is Nothing Then
            mobjUtilities = New Hyper_V_Suite_Common.Utilities
        End If
        If Not mobjUtilities Is Nothing Then
            blnIsComputerFound = mobjUtilities.LookupIPAddress(strIPaddress, blnEstablishSession, strNetbiosDomainName, strNETBIOSComputerName, varErrorInfo)
        End If
exit_function:
        LookupIPAddress = blnIsComputerFound
        Exit Function
LocalError:
        Dim intErrNumber As Integer
        Dim strErrDescription As String
        intErrNumber = Err.Number
        strErrDescription = Err.Description
        ' On error the caller receives a two-element array: index 0 holds the error number and
        ' index 1 its description.
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = intErrNumber
        varErrorInfo(1) = Err.Description
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, intErrNumber, strErrDescription, MODULE_NAME, "LookupIPAddress", Nothing)
        End If
        blnIsComputerFound = False
        Resume exit_function
    End Function

    Public Function IsValidIPAddress(ByVal strIPaddress As String) As Boolean
        Dim arrIPString() As String
        Dim blnIsValid As Boolean
        blnIsValid = False
        If Not mGlob.ISEmpty(Trim(strIPaddress)) Then
            ' Trim is used only for the empty test. The split uses the untrimmed text, so a
            ' leading space makes the first part invalid.
            arrIPString = Split(strIPaddress, ".")
            If Not IsNothing(arrIPString) Then
                If UBound(arrIPString, 1) = 3 Then
                    If IsIPOctet(arrIPString(0)) And IsIPOctet(arrIPString(1)) And IsIPOctet(arrIPString(2)) And IsIPOctet(arrIPString(3)) Then
                        blnIsValid = True
                    End If
                End If
                arrIPString = Nothing
            End If
        End If
        IsValidIPAddress = blnIsValid
    End Function

    ''' <summary>
    ''' A part is valid when it has one to three characters, all of them the digits 0 to 9, and its
    ''' value is at most 255; "255" and "007" pass, "256", "" and "1a" fail.
    ''' </summary>
    Private Function IsIPOctet(ByVal strPart As String) As Boolean
        Dim intIndex As Integer
        If strPart.Length = 0 Or strPart.Length > 3 Then Return False
        For intIndex = 0 To strPart.Length - 1
            If strPart.Chars(intIndex) < "0"c Or strPart.Chars(intIndex) > "9"c Then Return False
        Next
        ' Reached only after the digit check, so CInt here always receives one to three digits.
        Return CInt(strPart) <= 255
    End Function

    ''' <summary>
    ''' Clears the cached Utilities object so that the next LookupIPAddress call creates a new one.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        mobjUtilities = Nothing
    End Sub
    
    Public Sub New()
        MyBase.New()
        ' Makes sure mobjUtilities starts as Nothing, so the first lookup creates it.
        Call Class_Terminate_Renamed()
    End Sub
    
    ''' <summary>
    ''' Passes the call to GetComputerDomainName called through the Hyper_V_Suite_Common.Utilities
    ''' type name, forwarding the credentials and session flag; on error it fills varErrorInfo with
    ''' the error number and description in the same way as LookupIPAddress.
    ''' </summary>
    Public Function GetComputerDomainName(ByVal strComputerName As String, ByVal blnEstablishSession As Boolean, ByVal strUserName As String, ByVal strPassword As String, ByRef strNetbiosDomainName As String, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo LocalError
        Dim blnIsComputerFound As Boolean
        blnIsComputerFound = False
        blnIsComputerFound = Hyper_V_Suite_Common.Utilities.GetComputerDomainName(strComputerName, blnEstablishSession, strUserName, strPassword, strNetbiosDomainName, varErrorInfo)
exit_function:
        GetComputerDomainName = blnIsComputerFound
        Exit Function
LocalError:
        Dim intErrNumber As Integer
        Dim strErrDescription As String
        intErrNumber = Err.Number
        strErrDescription = Err.Description
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = intErrNumber
        varErrorInfo(1) = Err.Description
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, intErrNumber, strErrDescription, MODULE_NAME, "GetComputerDomainName", Nothing)
        End If
        blnIsComputerFound = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Follows the same count-then-enumerate-then-save steps as GetComputerList, but enumerates
    ''' through this class's EnumerateDomain instead of the scan profile, so it does not need
    ''' ProfileObject to be set.
    ''' </summary>
    Public Function GetComputerListForUserProfile(ByVal strDatabaseName As String, ByVal strDomainName As String) As Boolean
        On Error GoTo LocalError
        Dim arrComputerDetails As Object = Nothing
        Dim intComputerCount As Object = Nothing
        Dim strCondition As String
        Dim intRecordCount As Integer
        Dim strTableName As String = String.Empty
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            strTableName = "[tblServers]"
        Else
            strTableName = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers]"
        End If
        strCondition = "[Domain Name]=" & mGlob.Quotes(strDomainName)
        GetComputerListForUserProfile = True
        intRecordCount = GetRecordCount(strTableName, strDatabaseName, strCondition)
        ' A -1 result from a failed count skips enumeration here too, leaving the True result set
        ' above.
        If intRecordCount = 0 Then
            GetComputerListForUserProfile = EnumerateDomain(strDomainName, arrComputerDetails, intComputerCount, 0)
            If GetComputerListForUserProfile = True Then
                If intComputerCount > 0 Then
                    GetComputerListForUserProfile = SaveComputerList(strDatabaseName, strDomainName, arrComputerDetails)
                End If
            End If
        End If
exit_function:
        If Not IsNothing(arrComputerDetails) Then
            arrComputerDetails = Nothing
        End If
        GetComputerListForUserProfile = GetComputerListForUserProfile
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "GetComputerList", Nothing)
        End If
        GetComputerListForUserProfile = False
        Resume exit_function
    End Function

    ''' <summary>
    ''' Creates the HyperVDomainScannerHelper.ScanProfileHelper COM object by its ProgID, passes on
    ''' the log file name, and asks it to fill the computer count and array for the domain through
    ''' its ByRef parameters.
    ''' </summary>
    Friend Function EnumerateDomain(ByVal strDomainName As String, ByRef arrDomain As Object, ByRef intDomainCount As Object, ByVal intBrowserType As Integer) As Boolean
        On Error GoTo LocalError
        Dim blnIsSuccess As Boolean = False
        Dim objHost As Object
        If Not IsNothing(arrDomain) Then
            ' The output array is cleared first, so a caller never gets back the array it passed
            ' in when the helper fails.
            arrDomain = Nothing
        End If
        objHost = CreateObject("HyperVDomainScannerHelper.ScanProfileHelper")
        If mGlob.ISEmpty(strErrorLogFileName) = False Then
            objHost.ErrorLogFileName = strErrorLogFileName
        End If
        objHost.GetComputerList(strDomainName, intDomainCount, arrDomain, intBrowserType)
        ' True means only that the helper call did not raise an error; the caller still checks
        ' intDomainCount before using arrDomain.
        blnIsSuccess = True
exit_function:
        ' The helper object is released on both the success path and the error path.
        objHost = Nothing
        EnumerateDomain = blnIsSuccess
        Exit Function
LocalError:
        If Not mGlob.ISEmpty(strErrorLogFileName) Then
            DomainScannerHelper.WriteToLogFile(strErrorLogFileName, Err.Number, Err.Description, MODULE_NAME, "EnumerateDomain", Nothing)
        End If
        blnIsSuccess = False
        Resume exit_function
    End Function

End Class
End Namespace
