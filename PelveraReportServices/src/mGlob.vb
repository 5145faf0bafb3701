''' <summary>
''' Holds shared settings as module properties, writes a tab-separated error log, opens and closes
''' late-bound ADO connections and recordsets, and supplies matching functions that decide whether a
''' report cell is highlighted. ErrLogFilePath has to be set before anything else runs, because
''' every error path here ends in WriteToLog, and that rethrows when the file cannot be appended.
''' OpenDBConnectionEx reads the SQL properties and CurrentAuthMode to build its connection string.
''' The resulting connection is passed to OpenRecordSet or OpenRecordsetEx_WithLocation and later
''' released through the matching Close routines. Each matching function tests a value only when the
''' column name is the one it serves, and reports the outcome both as its return value and through
''' the ByRef highlightitem flag.
''' </summary>
Public Module mGlob
    Public Const ERRLOG_PREFIX_NAME As String = "Pelvera.ReportServices - "
    ''' <summary>
    ''' Used as the object-name column in log lines written by the ADO helpers; the highlight
    ''' functions pass literal object names instead.
    ''' </summary>
    Private MODULE_NAME As String = "Pelvera.ReportServices - mGlob"
    ''' <summary>
    ''' Chooses which connection string OpenDBConnectionEx builds: 0 uses integrated Windows
    ''' security, 1 sends strSQLServerUserName and strSQLServerUserPassword.
    ''' </summary>
    Public Enum AuthenticationMode
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    Public Property EVAL_RECORD_COUNT() As Int64
    ''' <summary>
    ''' Target file for every WriteToLog call. If it is not set, File.AppendText throws, and
    ''' WriteToLog rethrows that to whichever helper was logging.
    ''' </summary>
    Public Property ErrLogFilePath() As String
    Public Property Productname() As String
    Public Property ProductShortName() As String
    Public Property productVersion() As String

    Public Const PRE_EXCEL_2007 As String = "Pre-Excel 2007"
    Public Const POST_EXCEL_2007 As String = "Excel 2007 and above"
    Public Const PRE_EXCEL As String = "PRE"
    Public Const POS_EXCEL As String = "POS"
    Public Const HTML_EXPORT As String = "HTML"
    Public Const CSV_EXPORT As String = "CSV"
    Public Const XLS_EXPORTX As String = "XLSX"
    Public Const XLS_EXPORT As String = "XLS"
    Public Const SQL_EXPORT As String = "SQL"
    Public Property ReportFormat() As String
    ''' <summary>
    ''' Connection settings read by OpenDBConnectionEx each time it runs, so a change affects only
    ''' connections opened afterwards.
    ''' </summary>
    Public Property strSQLDBname() As String
    Public Property strSQLServerName() As String
    Public Property strSQLServerUserPassword() As String
    Public Property strSQLServerUserName() As String
    Public Property CurrentAuthMode() As AuthenticationMode
    Public Property strSqlQuery() As String

    Public Property EvalCounter As Long
    Public Property ExcelColumnCount As Integer

    'The following function writes the error log

    Public Function WriteToLog(ByVal errorNumber As String, ByVal errorMessage As String, ByVal objectName As String, ByVal functionName As String) As Boolean
        Dim RetVal As Boolean
        Try
            RetVal = False
            ' Appends one tab-separated line: a timestamp padded to 20 characters, then the object
            ' name and function name each padded or cut to 40 by LSet, then the error number and
            ' message. For example, "CloseRecordset" (14 characters) gets 26 trailing spaces,
            ' while a 45-character name loses its last 5. AppendText creates the file if it is
            ' missing.
            Using LogFile As IO.StreamWriter = IO.File.AppendText(ErrLogFilePath) 'Opens an existing log and adds the transcation
                LogFile.Write(LSet(Format(Now, "MM/dd/yyyy HH:mm:ss"), 20) & ControlChars.Tab)                                                                  'Date of the error
                LogFile.Write(LSet(objectName, 40) & ControlChars.Tab)                                                                                          'Error class
                LogFile.Write(LSet(functionName, 40) & ControlChars.Tab)                                                                                     'Function name
                LogFile.WriteLine(errorNumber & ControlChars.Tab & errorMessage)                                                                                 'Error Number and Description
                LogFile.Close() 'Close the log
                RetVal = True
            End Using
        Catch ex As Exception
            RetVal = False
            ' Any failure is wrapped and rethrown, so callers see either True or an exception.
            ' Because the other helpers log from inside their error paths, a logging failure
            ' escapes from those helpers as well.
            Dim ET As New Exception(ex.Message, ex)
            Throw ET

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Opens objRsSrc on objCnSrc with a keyset cursor and optimistic locking. Location is applied
    ''' only when the recordset is created here; an existing recordset keeps whatever cursor
    ''' location it already had.
    ''' </summary>
    Public Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, _
                                ByRef objRsSrc As Object, _
                                ByVal strQuery As String, _
                                ByVal Location As CursorLocationEnum
                                ) As Boolean



        Dim blnRetVal As Boolean = False

        Try

            If objRsSrc Is Nothing Then
                objRsSrc = CreateObject("ADODB.Recordset")

                With objRsSrc
                    .CursorLocation = Location
                End With
            End If

            ' State 1 is ADO's open state. An open recordset is closed first so the same object
            ' can be reopened with the new query.
            If objRsSrc.state = 1 Then
                objRsSrc.Close()
            End If



            Err.Clear()

            objRsSrc.open(strQuery, objCnSrc, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)

            blnRetVal = True

        Catch ex As Exception


            ' Inside a Catch block, Err is filled from the caught exception, so its number and
            ' description are logged; the caller gets only False.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetEx_WithLocation")
            blnRetVal = False
        End Try

        OpenRecordsetEx_WithLocation = blnRetVal

    End Function
    ''' <summary>
    ''' These numeric values match ADO's own constants, which lets them be passed straight to the
    ''' late-bound ADODB objects created with CreateObject.
    ''' </summary>
    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum
    ''' <summary>
    ''' Closes an open connection and clears the caller's reference; a Nothing argument is a no-op.
    ''' Resume Next after logging means that a failing Close still lets the reference be cleared.
    ''' </summary>
    Public Sub CloseConnection(ByRef objConnection As Object)

        On Error GoTo ErrHndl

        If objConnection Is Nothing Then Exit Sub

        If objConnection.State = 1 Then objConnection.Close()

        objConnection = Nothing

        Exit Sub
ErrHndl:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseConnection")
        Resume Next

    End Sub

    ' Procedure       :   CloseRecordset
    Public Sub CloseRecordset(ByRef objRecordset As Object, _
                              Optional ByRef blnSetNothing As Boolean = True)

        ' Closes the recordset and, unless blnSetNothing is False, clears the caller's reference.
        On Error GoTo ErrHndl

        If objRecordset Is Nothing Then Exit Sub

        If objRecordset.State = 1 Then
            ' The first Close runs with errors suppressed. If it fails, the error is logged,
            ' CancelUpdate drops any pending edit, and Close is retried under the normal handler,
            ' whose Resume Next lets the routine finish even if the retry fails.
            On Error Resume Next
            objRecordset.Close()
            If Err.Number <> 0 Then
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseRecordset")
                On Error GoTo ErrHndl
                objRecordset.CancelUpdate()
                objRecordset.Close()
            End If
            On Error GoTo ErrHndl
        End If

        ' Passing False keeps the closed object, so it can be reopened later, as
        ' OpenRecordsetEx_WithLocation does with a closed recordset.
        If blnSetNothing = True Then
            objRecordset = Nothing
        End If

        Exit Sub
ErrHndl:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseRecordset")
        Resume Next

    End Sub
    ''' <summary>
    ''' Defaults to a dynamic, pessimistic, server-side recordset. The properties are set before
    ''' Open because ADO reads them when the recordset opens. An existing recordset is reused as it
    ''' is, so it has to be closed first.
    ''' </summary>
    Public Function OpenRecordSet(ByRef objRecordset As Object, ByVal strQuery As String, ByVal objConnection As Object, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockPessimistic, Optional ByVal CurorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer) As Boolean

        On Error GoTo ErrHndl ' enable error-handling routine

        ' Set first so that every normal exit reports success; only the error handler changes it
        ' to False, after logging, and then the function ends.
        OpenRecordSet = True

        ' open a new ADO recordset
        If objRecordset Is Nothing Then
            objRecordset = CreateObject("ADODB.Recordset")
        End If

        With objRecordset
            If Not objRecordset Is Nothing Then

                .LockType = LockType
                .CursorType = CursorType
                .CursorLocation = CurorLocation
                .ActiveConnection = objConnection
                .Open(strQuery)

            End If
        End With

        Exit Function

ErrHndl:    ' error-handling routine
        OpenRecordSet = False
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenRecordset")

    End Function

    ' Procedure       :   OpenConnection
    ' Description     :   Open the connection with the given database.

    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean

        ' Uses the Jet 4.0 OLE DB provider and passes strDatabaseName straight to Open. It returns
        ' True on success and False after logging an error.
        On Error GoTo ErrHndl ' enable error-handling routine

        OpenConnection = False

        If objConnection Is Nothing Then
            objConnection = CreateObject("ADODB.Connection")
        End If

        If Not objConnection Is Nothing Then

            With objConnection
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)

            End With
            ' Returns directly on success, so the Exit Function below is reached only if
            ' CreateObject gave back Nothing, which leaves the result False.
            Return True
        End If


        Exit Function

ErrHndl:    ' error-handling routine
        OpenConnection = False
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenConnection")

    End Function
    ' Procedure       :   OpenDBConnectionEx
    ' Description     :   Open the connection with the given database.


    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, _
                                                  ByVal strDestDBId As String) As Boolean

        Dim result As Boolean = False
        Dim strError As String = String.Empty
        Dim strErrorSrc As String = String.Empty

        Dim strNewMessage As String = ""


        OpenDBConnectionEx = False

        ' Any reference passed in is replaced, not closed, and a new connection object is always
        ' created, so an earlier connection has to be closed with CloseDBConnectionEx before
        ' calling.
        objCnSrc = Nothing

        Try

            objCnSrc = CreateObject("ADODB.Connection")
            ' With server "srv", database "Reports" and Windows mode, the string becomes
            ' "Provider=sqloledb;Data Source=srv;Initial Catalog=Reports;Integrated
            ' Security=SSPI". SQL mode ends with the User ID and Password from the module
            ' properties instead. If the mode is neither value, the string stays empty, Open
            ' fails, and the error is logged and False is returned.
            If CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                With objCnSrc
                    .ConnectionString = "Provider=sqloledb;Data Source=" & strSQLServerName & _
                                             ";Initial Catalog=" & strDestDBId & _
                                             ";User ID=" & strSQLServerUserName & _
                                             ";Password=" & strSQLServerUserPassword

                End With
            ElseIf CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                With objCnSrc
                    .ConnectionString = "Provider=sqloledb;Data Source=" & strSQLServerName & _
                                           ";Initial Catalog=" & strDestDBId & _
                                           ";Integrated Security=SSPI"

                End With
            End If

            With objCnSrc
                .open()
            End With

                ' Reached only if Open succeeded.
                OpenDBConnectionEx = True

        Catch ex As Exception

            OpenDBConnectionEx = False
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenDBConnectionEx")

        End Try

    End Function

    ' Procedure       :   CloseDBConnectionEx
    ' Description     :   Closes the data source connection opened using OpenDBConnectionEx() function.


    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)

        ' Same close-and-release sequence as CloseConnection. Err.Clear resets Err between steps,
        ' and Resume Next after logging still clears the reference when Close fails.
        On Error GoTo ErrHndl

        Err.Clear()

        If objCnSrc Is Nothing Then Exit Sub

        Err.Clear()
        If objCnSrc.state = 1 Then objCnSrc.Close()

        Err.Clear()
        objCnSrc = Nothing

        Exit Sub
ErrHndl:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseDBConnectionEx")
        Resume Next
    End Sub
    ' Procedure       :   ClosesRecordsetEx
    ' Description     :   Close and set the Recordset object to nothing. But all the connection object will be open till the application is closed.

    Public Sub CloseRecordsetEx(ByRef objRsSrc As Object)

        ' Unlike CloseRecordset, this makes a single Close attempt with no CancelUpdate retry, and
        ' it always clears the reference; the connection the recordset used is left open.
        On Error GoTo ErrHndl

        Err.Clear()

        If objRsSrc Is Nothing Then Exit Sub

        Err.Clear()
        If objRsSrc.state = 1 Then objRsSrc.Close()

        Err.Clear()
        objRsSrc = Nothing

        Exit Sub
ErrHndl:
        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CloseRecordsetEx")
        Resume Next

    End Sub

    ''' <summary>
    ''' Declared without a return type, so the Boolean comes back as Object. Only the "Folder Path"
    ''' column is tested. Each list entry must appear in the value as a case-sensitive substring,
    ''' except that the entry "Access is denied" also matches any value containing "is denied". For
    ''' example, "Access to the path is denied." matches even though the full phrase does not appear
    ''' in it.
    ''' </summary>
    Public Function IsListContaningItem(ByVal Input As String, ByVal ItemsList As List(Of String), ByVal columnname As String, ByRef highlightitem As Boolean)

        Dim bln As Boolean = False
        Try

            If String.Equals(columnname, "Folder Path", StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(ItemsList) Then

                    For Each l As String In ItemsList
                        If l = "Access is denied" Then
                            If Input.Contains("is denied") Then
                                bln = True
                                Exit For
                            End If
                        End If
                        If Input.Contains(l) Then
                            bln = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' With a non-empty list, a Nothing Input throws on Contains; the error is logged here
            ' and the result stays False.
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "IsListContaningItem")
        End Try
        ' highlightitem mirrors the return value, so callers can use either one.
        highlightitem = bln
        Return bln
    End Function
    ''' <summary>
    ''' For the "Inherited" and "Security" columns, entries match as case-sensitive substrings, and
    ''' the entry "Blocked Inheritance" stands for any value containing "No". So "No" and "Not
    ''' inherited" match, but "no" does not.
    ''' </summary>
    Public Function IsListContaningPermissioons(ByVal Input As String, ByVal ItemsList As List(Of String), ByVal Columnname As String, ByRef highlightitem As Boolean)

        Dim bln As Boolean = False
        Try

            If String.Equals(Columnname, "Inherited", StringComparison.InvariantCultureIgnoreCase) Or String.Equals(Columnname, "Security", StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(ItemsList) Then

                    For Each l As String In ItemsList
                        If l = "Blocked Inheritance" Then
                            If Input.Contains("No") Then
                                bln = True
                                Exit For
                            End If
                        End If
                        If Input.Contains(l) Then
                            bln = True
                            Exit For
                        End If
                    Next
                End If
            ElseIf String.Equals(Columnname, "Effective Permissions", StringComparison.InvariantCultureIgnoreCase) Then
                ' The "Effective Permissions" branch adds a case-insensitive whole-value
                ' comparison. For example, the value "full control" matches the entry "Full
                ' Control" even though the case-sensitive Contains check before it fails.
                If Not IsNothing(ItemsList) Then
                    For Each l As String In ItemsList
                        If l = "Blocked Inheritance" Then
                            If Input.Contains("No") Then
                                bln = True
                                Exit For
                            End If
                        End If
                        If Input.Contains(l) Then
                            bln = True
                            Exit For
                        End If
                        If String.Equals(Input, l, StringComparison.InvariantCultureIgnoreCase) Then
                            bln = True
                            Exit For
                        End If

                    Next
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "IsListContaningItem")
        End Try
        highlightitem = bln
        Return bln
    End Function

    ''' <summary>
    ''' Select Case True runs the first case whose expression is True, so errors outrank everything
    ''' else. For example, (True, True, False) gives the Errors text, and (False, True, True) gives
    ''' the Permissions-or-Account text. With errors False, each of the four remaining combinations
    ''' has its own case, so a string is always returned.
    ''' </summary>
    Public Function GetHighlightcomments(ByVal IsErrorhighlighted As Boolean, ByVal IsPermissionsHighlighted As Boolean, ByVal IsAccountHighlighted As Boolean) As String
        Dim s As String = Nothing
        Try
            Select Case True
                Case IsErrorhighlighted
                    s = "Highlighted because of Errors"
                Case IsPermissionsHighlighted And IsAccountHighlighted
                    s = "Highlighted because of Permissions or Account status"
                Case IsPermissionsHighlighted = True And IsAccountHighlighted = False
                    s = "Highlighted because of Permissions"
                Case IsPermissionsHighlighted = False And IsAccountHighlighted = True
                    s = "Highlighted because of Accounts"
                Case IsErrorhighlighted = False And IsPermissionsHighlighted = False And IsAccountHighlighted = False
                    s = ""
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "GetHighlightcomments")
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Only the "Account Type" column is tested, and only the four named entries have any effect.
    ''' Each maps to a keyword that must appear in the value, compared case-sensitively. Continue
    ''' For moves on when the keyword is missing: the list ["Expired Accounts", "Disabled Accounts"]
    ''' with the value "Disabled" fails on the first entry and matches on the second. Entries with
    ''' other names never match.
    ''' </summary>
    Public Function IsListContaningselectedAccounts(ByVal Input As String, ByVal ItemsList As List(Of String), ByVal Columnname As String, ByRef highlightitem As Boolean)

        Dim bln As Boolean = False
        Try


            If String.Equals(Columnname, "Account Type", StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(ItemsList) Then

                    For Each l As String In ItemsList
                        If String.Equals(l, "Unknown Accounts", StringComparison.InvariantCultureIgnoreCase) Then
                            If Not Input.Contains("Unknown") Then
                                Continue For
                            Else
                                bln = True
                                Exit For
                            End If
                        End If
                        If String.Equals(l, "Expired Accounts", StringComparison.InvariantCultureIgnoreCase) Then
                            If Not Input.Contains("Expired") Then
                                Continue For
                            Else
                                bln = True
                                Exit For
                            End If
                        End If
                        If String.Equals(l, "Disabled Accounts", StringComparison.InvariantCultureIgnoreCase) Then
                            If Not Input.Contains("Disabled") Then
                                Continue For
                            Else
                                bln = True
                                Exit For
                            End If
                        End If

                        ' The entry "Well Known Sid" matches any value containing "Well".
                        If String.Equals(l, "Well Known Sid", StringComparison.InvariantCultureIgnoreCase) Then
                            If Input.Contains("Well") Then
                                bln = True
                                Exit For
                            End If

                        End If
                    Next
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "IsListContaningItem")
        End Try
        highlightitem = bln
        Return bln
    End Function

    ''' <summary>
    ''' Tests only when columnname equals ColumnKey, ignoring case, and Item is not Nothing. For
    ''' Item "Yes" in the "Color Type" column, the value need only start with Yes, so "Yes
    ''' (partial)" matches. Otherwise the whole value must equal Item, ignoring case.
    ''' </summary>
    Public Function IsListContaningValueForBackColor(ByVal Input As String, ByVal Item As String, ByVal columnname As String, ByVal ColumnKey As String, ByRef highlightitem As Boolean)
        Dim bln As Boolean = False
        Try
            If String.Equals(columnname, ColumnKey, StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(Item) Then
                    If String.Equals(Item, "Yes", StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(ColumnKey, "Color Type", StringComparison.InvariantCultureIgnoreCase) Then
                        If Input.StartsWith(Item, StringComparison.InvariantCultureIgnoreCase) Then
                            bln = True
                        End If

                    ElseIf String.Equals(Input, Item, StringComparison.InvariantCultureIgnoreCase) Then
                        bln = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "CustomHtml export", "IsListContaningValueForBackColor")
        End Try
        highlightitem = bln
        Return bln
    End Function

    ''' <summary>
    ''' Same rules as IsListContaningValueForBackColor, but the prefix case is Item "Modified" in
    ''' the "Change Type" column. So "Modified - rights" matches, while Item "Created" matches only
    ''' a value that is exactly Created, in any case.
    ''' </summary>
    Public Function IsListContaningValue(ByVal Input As String, ByVal Item As String, ByVal columnname As String, ByVal Columnkey As String, ByRef highlightitem As Boolean)
        Dim bln As Boolean = False
        Try
            If String.Equals(columnname, Columnkey, StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(Item) Then
                    If String.Equals(Item, "Modified", StringComparison.InvariantCultureIgnoreCase) AndAlso String.Equals(Columnkey, "Change Type", StringComparison.InvariantCultureIgnoreCase) Then
                        If Input.StartsWith(Item, StringComparison.InvariantCultureIgnoreCase) Then
                            bln = True
                        End If

                    ElseIf String.Equals(Input, Item, StringComparison.InvariantCultureIgnoreCase) Then
                        bln = True
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "IsListContaningValue")
        End Try
        highlightitem = bln
        Return bln
    End Function

    ''' <summary>
    ''' A prefix test for whatever column key is given, ignoring case. For example, Item "Yes"
    ''' matches "yes, inherited".
    ''' </summary>
    Public Function IsListItemStartsWithValue(ByVal Input As String, ByVal Item As String, ByVal columnname As String, ByVal Columnkey As String, ByRef highlightitem As Boolean)
        Dim bln As Boolean = False
        Try
            If String.Equals(columnname, Columnkey, StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(Item) Then

                    ' A Nothing Input throws here; the error is logged and False is returned.
                    If Input.StartsWith(Item, StringComparison.InvariantCultureIgnoreCase) Then
                        bln = True
                    End If

                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "CustomHtml export", "IsListItemStartsWithValue")
        End Try
        highlightitem = bln
        Return bln
    End Function
    ''' <summary>
    ''' Whole-value, case-insensitive equality only. Because the shared String.Equals is used, a
    ''' Nothing Input simply compares unequal instead of throwing.
    ''' </summary>
    Public Function IsValueContainingInListForBackColor(ByVal Input As String, ByVal Item As String, ByVal columnName As String, ByVal Columnkey As String, ByRef highlightitem As Boolean)
        Dim bln As Boolean = False
        Try

            If String.Equals(columnName, Columnkey, StringComparison.InvariantCultureIgnoreCase) Then
                If Not IsNothing(Item) Then
                    If String.Equals(Item, Input, StringComparison.InvariantCultureIgnoreCase) Then
                        bln = True
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "MGlob export", "IsValueContaininginListForBackColor")
        End Try
        highlightitem = bln
        Return bln
    End Function



End Module
