' Shared data-access helpers for the analyzer. They work against one of two back ends, chosen by
' BackEndDatabase: a Jet/Access file reached through late-bound ADO objects, or SQL Server reached
' through the mGlob connection helpers and SqlClient. Callers open a connection, run a query or a
' DELETE, then hand the objects to the close helpers, which accept Nothing and release each
' reference so a second close does nothing. Quotes builds the SQL string literals used by the
' report-status, filter and custom-view lookups. The same tables are named bare in the file back
' end and with a name prefix in SQL Server.
Option Explicit On


Imports System.Data.SqlClient
Imports System.Reflection
Imports Hyper_V_Suite_Common.mDatabase_Connection
Imports Hyper_V_Suite_Common
Imports System.IO

''' <summary>
''' Globals, ADO constants and helpers shared by the analyzer's forms and data handlers.
''' </summary>
Module modGlob
    'Module Name
    Public Const MODULE_NAME As String = "HyperVManagementSuite-Analyzer-modglob"
    Public GStr_AppPath As String
    ' Database name
    Public Const DB_NAME_ENUMERATION_DATABASE As String = "HyperVMain.lst"

    ' Resource Application Name
    Public GStr_ResourceName As String
    ''' <summary>
    ''' Win32 call that suspends painting of the window whose handle is passed; passing 0 lets
    ''' painting resume.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    ' Zap a Recordset
    Public Const adExecuteNoRecords As Short = 128
    ''' <summary>
    ''' Numeric values mirror the ADO option constants because the ADO objects here are late bound,
    ''' so no type library supplies them.
    ''' </summary>
    Public Const adAsyncFetchNonBlocking As Short = 64
    Public Const adCmdText As Short = 1
    Private Const RESERVED_VALUE As Short = 90
    ''' <summary>
    ''' Deletes rows from a table in a Jet database file and returns True when the DELETE runs. With
    ''' no condition, every row goes: Zap("tblError", path) runs "Delete from tblError". With
    ''' astrCondition "Src='a'" it runs "Delete from tblError Where Src='a'". The condition is raw
    ''' SQL text, so literals in it must already be quoted, for example with Quotes.
    ''' </summary>
    Public Function Zap(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        On Error GoTo Err_Zap
        Dim lObjCn As Object
        lObjCn = CreateObject("ADODB.Connection")
        lObjCn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
        ' adExecuteNoRecords tells ADO not to build a recordset for a statement that returns no
        ' rows.
        lObjCn.Execute("Delete from " _
            & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " _
            & astrCondition, ""), , adExecuteNoRecords)

        ' Closing and releasing here, before the Return, keeps the success path from falling into
        ' the error label below.
        lObjCn.Close()
        lObjCn = Nothing
        Return True
' Any failure while opening or executing lands here and returns False; CloseConnection exits at
' once if the object was never created.
Err_Zap:
        Zap = False
        CloseConnection(lObjCn)
    End Function
    ''' <summary>
    ''' Creates a new empty Jet database file at the given path through ADOX. No existence check is
    ''' made, so a Create that fails for any reason returns False.
    ''' </summary>
    Public Function CreateMDB(ByRef AStr_Path As String) As Boolean
        'This module checks if a Access DB file name with path exists, if not creates one
        On Error GoTo Err_CreateMDB
        ' True is set first, so only an error jump turns the result into False.
        CreateMDB = True
        Dim objCatalog As Object
        objCatalog = CreateObject("ADOX.Catalog")
        objCatalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_Path)
        objCatalog = Nothing
        Exit Function
Err_CreateMDB:
        CreateMDB = False
    End Function

    ''' <summary>
    ''' Returns True when the query yields at least one row and False on no rows or on any error,
    ''' which is logged. The file back end opens its own forward-only, read-only recordset; the SQL
    ''' back end uses the mGlob helpers with AStr_DbFullName as the database name.
    ''' </summary>
    Public Function HasData(ByRef AStr_Query As String, ByRef AStr_DbFullName As String) As Boolean
        Dim adoConPrivate As Object
        Dim adoRsPrivate As Object
        HasData = False
        Try
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                adoConPrivate = CreateObject("ADODB.Connection")
                adoRsPrivate = CreateObject("ADODB.Recordset")
                adoConPrivate.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AStr_DbFullName)
                ' A nonzero ADO State means the object is open (adStateOpen is 1).
                If adoConPrivate.State Then
                    adoRsPrivate.Open(AStr_Query, _
                          adoConPrivate, _
                          (CursorTypeEnum.adOpenForwardOnly), _
                   (LockTypeEnum.adLockReadOnly))
                    If adoRsPrivate.State Then
                        ' On a fresh recordset EOF is False exactly when a first row exists, so no
                        ' fetch loop is needed.
                        HasData = (Not adoRsPrivate.EOF)
                        adoRsPrivate.Close()
                    End If
                    adoConPrivate.Close()
                End If
                ' These calls set both references to Nothing, so the Finally block's second round
                ' of closes returns early.
                CloseRecordset(adoRsPrivate)
                CloseConnection(adoConPrivate)
            ElseIf BackEndDatabase = mGlob.DatabaseOption.SQL Then
                If mGlob.OpenDBConnectionEx(adoConPrivate, AStr_DbFullName) Then
                    If mGlob.OpenRecordsetEx(adoConPrivate, adoRsPrivate, AStr_Query) Then
                        If adoRsPrivate.State Then
                            HasData = (Not adoRsPrivate.EOF)
                            mGlob.CloseRecordsetEx(adoRsPrivate)
                        End If
                    End If
                    mGlob.CloseDBConnectionEx(adoConPrivate)
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "HasData")
        Finally
            ' Runs on success and after an exception, so objects left open by a failure mid-query
            ' are still closed.
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                CloseRecordset(adoRsPrivate)
                CloseConnection(adoConPrivate)
            End If
            If BackEndDatabase = mGlob.DatabaseOption.SQL Then
                mGlob.CloseRecordsetEx(adoRsPrivate)
                mGlob.CloseDBConnectionEx(adoConPrivate)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Wraps a value in single quotes and doubles any embedded single quote, giving a SQL string
    ''' literal: O'Brien becomes 'O''Brien'.
    ''' </summary>
    Public Function Quotes(ByVal Data As Object) As String
        'This module add quotes within the passed arguement and returns the string
        Quotes = "'" & Replace(Data, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Same idea with double quotes: a"b becomes "a""b".
    ''' </summary>
    Public Function DoubleQuotes(ByVal Data As Object) As String
        'This module add quotes within the passed arguement and returns the string
        DoubleQuotes = """" & Replace(Data, """", """""") & """"
    End Function

    ''' <summary>
    ''' Only DBNull is replaced by the default; Nothing and empty strings pass through unchanged.
    ''' </summary>
    Public Function Nvl(ByRef AData As Object, ByRef AStr_Default As String) As Object
        'This module substitutes a null value
        If IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If
    End Function
    ''' <summary>
    ''' Builds a path under the application's startup folder. With "C:\App" and "x.lst" the result
    ''' is "C:\App\x.lst". A startup path already ending in "\" gets no second separator. With
    ''' IncludeBackSlash False the name is appended directly, giving "C:\Appx.lst", so the caller
    ''' must supply the separator.
    ''' </summary>
    Public Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash Then
            ProgramFilePath = Application.StartupPath _
                        & IIf(Microsoft.VisualBasic.Right(Application.StartupPath, 1) = "\", "", "\") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If
    End Function
    ''' <summary>
    ''' Opens a Jet connection on a database file path and returns True on success. A connection
    ''' object passed in is reused, otherwise one is created. On failure the error is logged, the
    ''' caller's reference is set to Nothing and False is returned.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean
        On Error GoTo OpenConnnection_Err

        Static blnAddError As Boolean, blnHandleError As Boolean

        OpenConnection = False
        ' The flag is Static, so it is reset on every call to keep a failure from an earlier call
        ' from clearing this call's connection.
        blnHandleError = False
        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If

        If Not objConnection Is Nothing Then
            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                ' With Provider already set, the path alone is the connection string passed to
                ' Open.
                .Open((strDatabaseName))
            End With
            OpenConnection = True
        End If

OpenConnection_End:
        If blnHandleError Then
            If Not objConnection Is Nothing Then
                objConnection = Nothing
            End If
        End If
        Exit Function

' Resume jumps to the shared exit, where blnHandleError makes the reference get dropped.
OpenConnnection_Err:
        OpenConnection = False
        blnHandleError = True
        mGlob.WriteToLog(Err().Number, Err().Description, "modGlob", "OpenConnection")
        Resume OpenConnection_End

    End Function

    ''' <summary>
    ''' Opens a recordset on an existing connection and returns True on success. The defaults are a
    ''' dynamic, pessimistically locked, server-side cursor, so callers wanting a cheap read-only
    ''' pass must ask for one. A recordset passed in is reused. On failure the error is logged, the
    ''' reference becomes Nothing and False is returned.
    ''' </summary>
    Public Function OpenRecordSet(ByRef objRecordset As Object, _
            ByVal strQuery As String, _
            ByVal objConnection As Object, _
            Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, _
            Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, _
            Optional ByVal CurorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer) As Boolean


        Static blnAddError As Boolean, blnHandleError As Boolean

        On Error GoTo OpenRecordset_Err

        ' Starts True; only the error handler sets it False.
        OpenRecordSet = True
        blnHandleError = False

        If objRecordset Is Nothing Then
            objRecordset = CreateObject("ADODB.Recordset")
        End If

        If Not objRecordset Is Nothing Then
            ' Lock type, cursor type, location and connection must all be set before Open, because
            ' ADO fixes them once the recordset is open.
            With objRecordset
                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CurorLocation
                .ActiveConnection = objConnection
                .Open(strQuery)
            End With
        End If

OpenRecordset_End:
        If blnHandleError Then
            If Not objRecordset Is Nothing Then
                objRecordset = Nothing
            End If
        End If
        Exit Function

OpenRecordset_Err:
        OpenRecordSet = False
        blnHandleError = True
        mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "OpenRecordset")
        Resume OpenRecordset_End

    End Function
    ''' <summary>
    ''' Closes an open ADO connection and always releases the reference. Nothing is ignored. State 1
    ''' is adStateOpen, so a connection already closed is only released.
    ''' </summary>
    Public Sub CloseConnection(ByRef objConnection As Object)
        On Error GoTo CloseConnection_Err
        If objConnection Is Nothing Then
            Exit Sub
        End If
        If objConnection.State = 1 Then
            objConnection.Close()
        End If
        objConnection = Nothing
        Exit Sub
CloseConnection_Err:
        mGlob.WriteToLog(Err().Number, Err().Description, "modGlob", "CloseConnection")
        ' Resume Next goes on after a failing line, so a failed Close is logged and the reference
        ' is still set to Nothing.
        Resume Next
    End Sub

    ''' <summary>
    ''' Closes an ADO recordset and, unless blnSetNothing is False, releases the reference. Passing
    ''' False keeps the object for reopening.
    ''' </summary>
    Public Sub CloseRecordset(ByRef objRecordset As Object _
        , Optional ByRef blnSetNothing As Boolean = True)

        Static blnAddError As Boolean

        On Error GoTo CloseRecordset_Err

        If objRecordset Is Nothing Then
            Exit Sub
        End If

        If objRecordset.State = 1 Then
            ' If Close fails, the handler logs the error and Resume Next comes back to the Err
            ' check. The error is still set there, so any pending edit is cancelled and a second
            ' Close is tried.
            objRecordset.Close()
            If Err.Number <> 0 Then
                objRecordset.CancelUpdate()
            End If
            If objRecordset.State = 1 Then
                objRecordset.Close()
            End If
        End If

        If blnSetNothing Then
            objRecordset = Nothing
        End If

        Exit Sub

CloseRecordset_Err:
        mGlob.WriteToLog(Err().Number, Err().Description, "modGlob", "CloseRecordset")
        Resume Next

    End Sub
    ''' <summary>
    ''' Whitespace-only text counts as empty, and Trim turns Nothing into "", so Nothing counts as
    ''' empty too.
    ''' </summary>
    Public Function ISEmpty(ByVal strName As String) As Boolean
        If Trim(strName) = "" Then
            ISEmpty = True
        Else
            ISEmpty = False
        End If
    End Function
    ''' <summary>
    ''' Returns True when a SQL Server database of the given name exists, by counting matching rows
    ''' of sys.databases over a connection to master. It returns False when the back end is not SQL,
    ''' when the connection fails, when no row matches, or on an error, which is logged.
    ''' </summary>
    Public Function CheckSQLExistence(ByVal SQLDBName As String) As Boolean
        'This module is used to find the existing database inthe sql server instance
        Dim blnStatus As Boolean = False
        Dim Sqlcon As New SqlClient.SqlConnection
        Dim strsql As String = String.Empty
        Dim Sqlcom As SqlCommand = Nothing
        Dim count As Integer = 0
        Dim StrErr As String = String.Empty
        CheckSQLExistence = False
        Dim SqlDatabaseName As String = String.Empty
        Try
            If BackEndDatabase = mGlob.DatabaseOption.SQL Then
                strsql = "Select count(*) from sys.databases where name= @name"
                If mGlob.OpenSQLConnection(Sqlcon, "Master") Then
                    Sqlcom = New SqlCommand(strsql, Sqlcon)
                    ' The name is passed as a parameter; If() turns Nothing into an empty string
                    ' so the parameter always has a value.
                    Sqlcom.Parameters.AddWithValue("@name", If(SQLDBName, String.Empty))
                    count = Sqlcom.ExecuteScalar
                    ' COUNT(*) is 0 or more, so any positive count means the name exists.
                    If Not count <= 0 Then
                        CheckSQLExistence = True

                    Else
                        CheckSQLExistence = False
                    End If

                    mGlob.CloseSQLConnection(Sqlcon, False)
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "CheckSQLExistence")
            mGlob.CloseSQLConnection(Sqlcon, False)
        Finally
            Sqlcon = Nothing
            Sqlcom = Nothing
        End Try
        Return CheckSQLExistence
    End Function
    ''' <summary>
    ''' Creates a SQL Server database through a connection to master and returns True only if the
    ''' CREATE ran without error. It does nothing for the file back end.
    ''' </summary>
    Public Function CreateSQLDatabase(ByVal SQLDBName As String) As Boolean
        Dim sqlstr As String
        Dim blnstatus As Boolean = False
        Dim cnObj As Object = Nothing
        Try
            If BackEndDatabase = mGlob.DatabaseOption.SQL Then
                If mGlob.OpenDBConnectionEx(cnObj, "Master") Then
                    ' The name is bracketed and each "]" inside is doubled, so "My]DB" becomes
                    ' "Create database [My]]DB]".
                    sqlstr = "Create database" & " [" & Replace(SQLDBName, "]", "]]") & "]"
                    cnObj.Execute(sqlstr, , adExecuteNoRecords)
                    blnstatus = True
                End If
                mGlob.CloseDBConnectionEx(cnObj)
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "CreateSQLDatabase")
        Finally
            ' Runs on every path; closing twice is left to CloseDBConnectionEx.
            mGlob.CloseDBConnectionEx(cnObj)
            cnObj = Nothing
        End Try
        Return blnstatus
    End Function
    ''' <summary>
    ''' SQL Server version of Zap that opens its own connection to Astr_DbName. The table name is
    ''' used as given, so callers pass it already bracketed, as GetReportStatus does. The result
    ''' stays at its default False when the connection cannot be opened or the DELETE throws.
    ''' </summary>
    Public Function ZapSQLTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        'This function is to delete all the rows 
        Dim deletedQuery As String
        Dim Alobj_ADOCon As Object = Nothing
        Dim Alobj_ADOCmd As Object = Nothing
        Dim deletecommand As String = String.Empty

        Try
            If mGlob.OpenDBConnectionEx(Alobj_ADOCon, Astr_DbName) Then
                Alobj_ADOCon.Execute("Delete from " _
                & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " _
                & astrCondition, ""), , adExecuteNoRecords)
                ZapSQLTable = True
                mGlob.CloseDBConnectionEx(Alobj_ADOCon)
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "ZapSQLTable")
            mGlob.CloseDBConnectionEx(Alobj_ADOCon)
        End Try
        Return ZapSQLTable

    End Function
    ''' <summary>
    ''' Runs the same DELETE on a connection the caller already holds and leaves that connection
    ''' open. Nothing runs, and the result stays False, unless State is 1; ConnectionState.Open and
    ''' ADO's adStateOpen share that value.
    ''' </summary>
    Public Function ZapSQLTableWithConnection(ByVal objConnection As Object, ByVal Astr_TableName As String, ByVal Astr_DbName As String _
                                        , Optional ByVal astrCondition As String = "") As Boolean
        Dim deletecommand As String = String.Empty
        Try
            If objConnection.State = ConnectionState.Open Then
                objConnection.Execute("Delete from " _
                & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " _
                & astrCondition, ""), , adExecuteNoRecords)
                ZapSQLTableWithConnection = True
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "ZapSQLTableWithConnection")
        End Try

    End Function
    ''' <summary>
    ''' Checks connection settings before use. A server name is always required, while a user name
    ''' and password are required only when IsWindows is False, meaning SQL authentication. The
    ''' result is True or False, returned untyped.
    ''' </summary>
    Public Function IsValidDBInputs(ByVal Servername As String, ByVal IsWindows As Boolean, ByVal Username As String, ByVal password As String)
        'with this module servername, sqlusername- null or empty should be  checked
        Dim blnValid As Boolean = False
        Try
            If String.IsNullOrEmpty(Servername) Then
                ' Exit Try skips to End Try with blnValid still False.
                Exit Try
            End If
            If Not IsWindows Then
                If String.IsNullOrEmpty(Username) Then
                    Exit Try
                End If
                If String.IsNullOrEmpty(password) Then
                    Exit Try
                End If
            End If
            blnValid = True
        Catch ex As Exception
            mGlob.WriteToLog(Err().Number, Err().Description, MODULE_NAME, "IsValidDBInputs")
        End Try
        IsValidDBInputs = blnValid
    End Function
    '*****************************************************************************
    ' Function      :  GetReportStatus
    ' Description   : Retrieve Status against the supplied key and reportstatus
    '                       Returns "Canceled" if Report status is canceled
    '                       Returns "Error" if Report status is error. If Showmessage arguement is
    '                       true then form frmshowerror is displayed for about error
    '                       else error table deleted
    '                       retuern "Done" if Report status is done
    '                       Returns "notCollected" if Record is not found
    '*****************************************************************************
    Public Function GetReportStatus(ByRef AStr_Key As String, ByVal StatusOf As String _
                                    , ByVal Astr_DbName As String, ByVal ABShowMessage As Boolean, ByVal strResname As String, ByRef ReportGeneratedDate As String, ByVal TimeStamp As String) As String

        ' Any runtime error jumps to GetStatus_Err, which logs it, returns "Error" and then runs
        ' the shared cleanup.
        On Error GoTo GetStatus_Err

        Dim lCon As Object = Nothing
        Dim strerrstr As String
        Dim frmError As frmshowerror
        Dim Lrs As Object = Nothing
        Dim strsql As String
        Dim intCount As Integer

        ' The file back end opens Jet directly, while SQL Server goes through OpenDBConnectionEx,
        ' whose result is not checked; the State test below stops the lookup if no connection
        ' opened.
        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
            lCon = CreateObject("ADODB.Connection")
            Lrs = CreateObject("ADODB.Recordset")
            lCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
        Else
            mGlob.OpenDBConnectionEx(lCon, Astr_DbName)
        End If

        If lCon.State Then
            Dim strquery As String = String.Empty
            If BackEndDatabase = mGlob.DatabaseOption.SQL Then
                ' SQL Server table names join the tables prefix, the timestamp, the resource name
                ' and the base name inside brackets. For example prefix "P", timestamp "T1" and
                ' resource "R" give [PT1Rtblerror].
                strquery = "Select * from [" & ADConnectionManager.GetSQLTablesName _
                    & TimeStamp & strResname & "tblerror] order by src"
            ElseIf BackEndDatabase = mGlob.DatabaseOption.MDB Then
                strquery = "Select * from tblerror order by src"
            End If
            ' HasData opens its own connection, so the error check does not depend on lCon.
            If HasData(strquery, Astr_DbName) Then
                If ABShowMessage Then
                    ' The dialog is modal; the error rows are deleted only after the user closes
                    ' it.
                    frmError = New frmshowerror
                    With frmError
                        .mstr_DbName = Astr_DbName
                        .mstr_ErrorTableName = ADConnectionManager.GetSQLTablesName & TimeStamp & strResname & "tblError"
                        .ShowDialog()
                        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                            lCon.Execute("Delete from " & "tblError")
                        Else
                            ZapSQLTable(("[" & ADConnectionManager.GetSQLTablesName _
                                         & TimeStamp & strResname & "tblError]"), Astr_DbName)
                        End If
                        While lCon.State <> 1

                        End While

                    End With
                Else
                    ' Without the dialog the error rows are discarded at once, so they are never
                    ' shown.
                    If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                        Zap("tblError", Astr_DbName)
                    ElseIf BackEndDatabase = mGlob.DatabaseOption.SQL Then
                        ZapSQLTable(("[" & ADConnectionManager.GetSQLTablesName _
                                     & TimeStamp & strResname & "tblError]"), Astr_DbName)
                    End If

                End If
                ' This value can be replaced below when the status row says "C" or "D".
                GetReportStatus = "Error"

            End If
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                ' An empty StatusOf drops the ReportName filter, so the first row for the key is
                ' used whatever its report.
                Lrs.Open((("Select ReportStatus,ReportDate" _
                            & " from tblStatus Where Src=" _
                             & Quotes(AStr_Key) & IIf(StatusOf = "", _
                             "", " And ReportName=" & Quotes(StatusOf)))) _
                            , lCon, (CursorTypeEnum.adOpenForwardOnly), (LockTypeEnum.adLockReadOnly))
            ElseIf BackEndDatabase = mGlob.DatabaseOption.SQL Then
                mGlob.OpenRecordsetEx(lCon, Lrs, "Select ReportStatus,ReportDate" _
                       & " from [" & ADConnectionManager.GetSQLTablesName _
                       & TimeStamp & strResname & "tblStatus]" & " Where Src=" _
                       & Quotes(AStr_Key) & IIf(StatusOf = "", _
                       "", " And ReportName=" & Quotes(StatusOf)))

            End If
            ' No row gives "NotCollected". A status other than "C" or "D" leaves the result
            ' unchanged, so it is "Error" when error rows were found and unassigned otherwise.
            If Lrs.State Then
                If Lrs.EOF Then
                    GetReportStatus = "NotCollected"
                Else
                    If Lrs("ReportStatus").Value = "C" Then
                        GetReportStatus = "Canceled"
                        ReportGeneratedDate = Lrs("ReportDate").Value.ToString()
                    ElseIf Lrs("ReportStatus").Value = "D" Then
                        GetReportStatus = "Done"
                        ReportGeneratedDate = Lrs("ReportDate").Value.ToString()
                    End If
                End If

            End If
        End If
GetStatus_End:
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Cleanup shared by the normal and error paths; the State checks skip objects that never
        ' opened or are already closed.
        If Not Lrs Is Nothing Then
            If Lrs.State Then
                Lrs.Close()
            End If
        End If
        If Not lCon Is Nothing Then
            If lCon.State Then
                lCon.Close()
            End If
        End If

        lCon = Nothing
        Lrs = Nothing
        frmError = Nothing

        Exit Function

GetStatus_Err:
        Dim lErrnum As Integer
        Dim lErrdesc As String
        lErrnum = Err().Number
        lErrdesc = Err().Description
        mGlob.WriteToLog(lErrnum, lErrdesc, "modGlob", "GetReportStatus")
        GetReportStatus = "Error"
        Resume GetStatus_End

    End Function

    ''' <summary>
    ''' Builds a filter expression from tblFilter rows matching the data handler's resource and tab,
    ''' and its domain when one is set. The file back end reads HyperVInfo.src in GStr_Path; SQL
    ''' Server reads the table prefixed with the tables name plus "Info". Every matching Conditions
    ''' value is appended in row order, and the result is wrapped in parentheses. Rows "A=1" and "
    ''' and B=2" give "(A=1 and B=2)"; no rows give "".
    ''' </summary>
    Public Function GetFilter(ByRef AObj_DataHandler As DataHandler) As String
        On Error GoTo GetFilter_Err

        Dim Lcon As Object = Nothing
        Dim strFilterPath As String
        Dim Lrs As Object = Nothing
        Dim StrQuery As String
        Dim Str_ConOpen As Boolean
        Str_ConOpen = "False"
        Dim strCriteria As String
        Dim blnRecOpen As Boolean = False


        Dim strinfoTable As String = String.Empty
        With AObj_DataHandler
            GetFilter = ""
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                Lcon = CreateObject("ADODB.Connection")
                Lrs = CreateObject("ADODB.Recordset")
                Lcon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "HyperVInfo.src")
            Else
                OpenDBConnectionEx(Lcon, ADConnectionManager.GetSQLDBName)
                ' For the file back end strinfoTable stays empty, so the query names [tblFilter]
                ' directly.
                strinfoTable = ADConnectionManager.GetSQLTablesName & "Info"
            End If

            If Lcon.State Then
                StrQuery = "Select * from [" & strinfoTable & "tblFilter] Where " _
                            & _
                            "RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                ' An empty domain adds no domain clause, so rows for every domain match.
                StrQuery = StrQuery & IIf(Len(.GStr_Domain) = 0, "", " And [Domain Name]" _
                    & "=" & Quotes(.GStr_Domain))
                If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    Lrs.Open(StrQuery, Lcon, (CursorTypeEnum.adOpenForwardOnly), _
                        (LockTypeEnum.adLockReadOnly))
                Else
                    OpenRecordsetEx(Lcon, Lrs, StrQuery)
                End If

                If Lrs.State Then
                    While Not Lrs.EOF
                        GetFilter = GetFilter & Lrs("Conditions").Value
                        Lrs.MoveNext()
                    End While
                    Lrs.Close()
                End If
                Lcon.Close()
            End If
        End With

        ' On the normal path both references are already closed and cleared here, so the close
        ' helpers below get Nothing and return at once; on the error path they close whatever is
        ' still open.
        Lcon = Nothing
        Lrs = Nothing
GetFilter_End:
        ' Runs on the error path too, so conditions gathered before a failure are still wrapped
        ' and returned.
        If Len(GetFilter) Then GetFilter = "(" & GetFilter & ")"
        strCriteria = GetFilter
        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
            CloseRecordset(Lrs)
            CloseConnection(Lcon)
        Else
            CloseRecordsetEx(Lrs)
            CloseDBConnectionEx(Lcon)
        End If
        GetFilter = strCriteria

        Exit Function

GetFilter_Err:
        WriteToLog(Err().Number, Err().Description, "modGlob", "GetFilter")
        Resume GetFilter_End

    End Function

    ''' <summary>
    ''' Returns the SFields value of the first tblCustomview row matching the data handler's
    ''' resource, tab and optional domain, or "" when none matches or an error occurs. The source
    ''' and table naming follow GetFilter, but the value is returned as stored, without parentheses.
    ''' </summary>
    Public Function GetCustom(ByRef AObj_DataHandler As DataHandler) As String
        Dim Lcon As Object = Nothing
        Dim strCustomPath As String
        Dim Lrs As Object = Nothing
        Dim StrQuery As String

        On Error GoTo GetCustom_Err
        Dim strInfoTable As String = String.Empty

        With AObj_DataHandler
            GetCustom = ""
            If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                Lcon = CreateObject("ADODB.Connection")
                Lrs = CreateObject("ADODB.Recordset")
                Lcon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & .GStr_Path & "HyperVInfo.src")
            Else
                OpenDBConnectionEx(Lcon, ADConnectionManager.GetSQLDBName)
                strInfoTable = ADConnectionManager.GetSQLTablesName & "Info"
            End If
            If Lcon.State Then
                StrQuery = "Select SFields from [" & strInfoTable & "tblCustomview] Where " _
                    & "RLevel=" & Quotes(.GStr_Resource) & " And STab=" & Quotes(.GStr_Tab)
                StrQuery = StrQuery & IIf(Len(.GStr_Domain) = 0, "", " And [Domain Name]" _
                        & "=" & Quotes(.GStr_Domain))
                If BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    Lrs.Open(StrQuery, _
                             Lcon, _
                          (CursorTypeEnum.adOpenForwardOnly), _
                 (LockTypeEnum.adLockReadOnly))
                Else
                    OpenRecordsetEx(Lcon, Lrs, StrQuery)
                End If

                If Lrs.State Then
                    ' Only the first row is read; other matching rows are ignored.
                    If (Not Lrs.EOF) Then
                        GetCustom = Lrs("SFields").Value
                    End If
                    Lrs.Close()
                End If
                Lcon.Close()
            End If
        End With
        ' Clearing both references here leaves the cleanup below only the objects still open after
        ' an error.
        Lcon = Nothing
        Lrs = Nothing
GetCustom_End:
        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
            CloseRecordset(Lrs)
        Else
            CloseRecordsetEx(Lrs)
        End If
        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
            CloseConnection(Lcon)
        Else
            CloseDBConnectionEx(Lcon)
        End If
        Exit Function

GetCustom_Err:
        WriteToLog(Err().Number, Err().Description, "modGlob", "GetCustom")
        Resume GetCustom_End

    End Function

    ''' <summary>
    ''' Values mirror ADO's LockTypeEnum so they can be passed straight to late-bound recordsets.
    ''' </summary>
    Public Enum LockTypeEnum As Integer
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    ''' <summary>
    ''' Values mirror ADO's CursorTypeEnum; forward-only (0) is the cheapest choice for a single
    ''' read pass.
    ''' </summary>
    Public Enum CursorTypeEnum As Integer
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    ''' <summary>
    ''' Values mirror ADO's CursorLocationEnum.
    ''' </summary>
    Public Enum CursorLocationEnum As Integer
        adUseServer = 2
        adUseClient = 3
    End Enum
End Module
