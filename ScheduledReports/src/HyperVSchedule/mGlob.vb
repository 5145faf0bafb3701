' Keeps the Schedule module's database settings in shared properties: back-end type, SQL server
' name, user name, password, authentication mode and export path. It also supplies ADO helpers
' that read those properties on every call, so the properties must be set before any connection or
' query is made. FindDatabase reads a saved profile from an XML file and hands the values back
' through ByRef parameters without touching the shared properties. Each Get routine follows the
' same path: it builds a table name that gains an "Info" infix on SQL, builds a filter with "?"
' markers, and opens a connection suited to the back end. It then binds values through
' OpenParameterizedRecordset, copies rows into ByRef outputs, and closes the recordset and
' connection. Failures are written through WriteToLogFile, which uses InitializeLogFile to create
' the log with a header the first time.
Imports System.Runtime.InteropServices
Imports Hyper_V_Suite_Common.ADConnectionManager
Imports Hyper_V_Suite_Common.mGlob
Namespace HyperVSchedule
Public Class mGlob
    ''' <summary>
    ''' Every WriteToLogFile call in this class passes this value as the module part of the log
    ''' line, for example "Schedule-FindDatabase".
    ''' </summary>
    Public Const MODULE_NAME = "Schedule"
    ''' <summary>
    ''' Mirrors the ADO ExecuteOptionEnum flag of the same name.
    ''' </summary>
    Public Const adExecuteNoRecords As Short = 128
    Private Shared _ReportExportPath As String
    ''' <summary>
    ''' A value of 0 equals DatabaseOption.MDB, the first enum member, so until a caller assigns SQL
    ''' every helper takes the MDB branch or does nothing.
    ''' </summary>
    Private Shared _BackEndDatabase As Integer = 0
    Private Shared _SQLServerName As String = String.Empty
    Private Shared _SQLServerUserName As String = String.Empty
    ''' <summary>
    ''' A value of 0 equals AuthenticationMode.WindowsAuthentication, so a connection uses
    ''' integrated security unless SQL authentication is set explicitly.
    ''' </summary>
    Private Shared _CurrentAuthMode As Integer = 0
    Private Shared _SQLServerUserPassword As String = String.Empty

    ''' <summary>
    ''' Every open, close and query helper below checks this value first, so changing it while a
    ''' connection is open changes which close routine later runs.
    ''' </summary>
    Public Shared Property BackEndDatabase() As Integer
        Get
            BackEndDatabase = _BackEndDatabase
        End Get
        Set(ByVal value As Integer)
            _BackEndDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' Used as the Data Source of the connection string that OpenDBConnectionEx builds; it is used
    ''' for both authentication modes.
    ''' </summary>
    Public Shared Property SQLServerName() As String
        Get
            SQLServerName = _SQLServerName
        End Get
        Set(ByVal value As String)
            _SQLServerName = value
        End Set
    End Property

    ''' <summary>
    ''' Read only when CurrentAuthMode is SQLAuthentication, where it is placed verbatim after
    ''' "Password=" in the connection string.
    ''' </summary>
    Public Shared Property SQLServerUserPassword() As String
        Get
            SQLServerUserPassword = _SQLServerUserPassword
        End Get
        Set(ByVal value As String)
            _SQLServerUserPassword = value
        End Set
    End Property

    Public Shared Property SQLServerUserName() As String
        Get
            SQLServerUserName = _SQLServerUserName
        End Get
        Set(ByVal value As String)
            _SQLServerUserName = value
        End Set
    End Property

    ''' <summary>
    ''' OpenDBConnectionEx compares this value against the two AuthenticationMode members; any other
    ''' value leaves the connection string unset, so the open fails and returns False.
    ''' </summary>
    Public Shared Property CurrentAuthMode() As Integer
        Get
            CurrentAuthMode = _CurrentAuthMode
        End Get
        Set(ByVal value As Integer)
            _CurrentAuthMode = value
        End Set
    End Property

    ''' <summary>
    ''' Combined with a file name by ReportExportFolderPath, which adds a separating backslash only
    ''' when this path lacks one.
    ''' </summary>
    Public Shared Property ReportExportPath() As String
        Get
            ReportExportPath = _ReportExportPath
        End Get
        Set(ByVal value As String)
            _ReportExportPath = value
        End Set
    End Property

    Private Shared _SQLExportTimeStamp As String
    Public Shared Property SQLExportTimeStamp() As String
        Get
            SQLExportTimeStamp = _SQLExportTimeStamp
        End Get
        Set(ByVal value As String)
            _SQLExportTimeStamp = value
        End Set
    End Property


    ''' <summary>
    ''' Builds one line per call: the date as MM-DD-YYYY, a space, the time as hh:mm:ss, three
    ''' spaces, then "module-function", host, error number and message separated by tabs.
    ''' </summary>
    Public Shared Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, ByVal strHostName As String)
        ' ===============================================================================
        ' Description   :   This procedure creates a log file if one doesn't exist, and
        '                   writes the specified error message to the file.
        '
        ' Inputs        :   strLogFilePathName: log file with path
        '                   lngErrorNumber: error number
        '                   strErrorMessage: error message text
        '                   strModuleName: module where the error occurs
        '                   strFunctionName: function where the error occurs
        '                   strHostName: host associated with the error
        '
        ' Returns       :   none
        '
        ' Assumes       :   none
        ' ===============================================================================
        Dim intLogFile As Short

        ' Any failure while opening or writing jumps to the label below, which resumes at the
        ' close step, so logging never raises an error back to the code that called it.
        On Error GoTo WriteToLogFile_Error

        ' only proceed if we have a filename     
        If Not ISEmpty(strLogFilePathName) Then
            ' make sure our log file is there
            Call InitializeLogFile(strLogFilePathName)

            ' just in case...
            intLogFile = FreeFile()

            ' open the log file
            FileOpen(intLogFile, strLogFilePathName, OpenMode.Append)

            ' date and time, followed by module, function, host and error on the same line
            Print(intLogFile, Format(Month(Now()), "0#") & _
                              "-" & Format(Day(Now()), "0#") & _
                              "-" & Format(Year(Now()), "####"))
            ' Print writes without ending the line, so the date and the time share a line with the
            ' PrintLine text that follows.
            Print(intLogFile, " " & Format(Hour(Now()), "0#") & _
                              ":" & Format(Minute(Now()), "0#") & _
                              ":" & Format(Second(Now()), "0#"))
            PrintLine(intLogFile, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & CStr(lngErrorNumber) & vbTab & strErrorMessage)

        End If
' intLogFile stays 0 when the path was empty; 0 converts to False, so FileClose runs only when a
' file number was actually taken.
WriteToLogFile_Resume:
        ' done with the log file
        If intLogFile Then
            FileClose(intLogFile)
        End If

        Exit Sub

WriteToLogFile_Error:
        ' if something unexpected goes wrong, get out 
        ' without raising another error
        Resume WriteToLogFile_Resume

    End Sub
    ''' <summary>
    ''' strLogFilePathName is passed ByRef but is only read, never assigned.
    ''' </summary>
    Public Shared Sub InitializeLogFile(ByRef strLogFilePathName As String)
        ' ===============================================================================
        ' Description   :   This procedure creates a log file if it doesn't already 
        '                   exist, and initializes with header info
        '
        ' Inputs        :   strLogFilePathName: full/path/logfilename
        '
        ' Outputs       :   none
        '
        ' Returns       :   none
        '
        ' Assumes       :   none
        ' ================================================================================
        Dim bNewFile As Boolean
        ' Each call takes its own file number and closes it before returning, so WriteToLogFile
        ' can open the same file afterwards.
        Dim intLogFile As Short

        ' A failure at any step, such as an inaccessible folder, is skipped silently; even the
        ' FileClose on a file number that never opened raises nothing.
        On Error Resume Next

        ' get a free filenumber
        intLogFile = FreeFile()

        ' don't assume file already exists,
        ' see if we have to fill in header info
        bNewFile = (Len(Dir(strLogFilePathName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Normal)) = 0)

        ' bNewFile must be worked out before this call, because opening in Append mode creates a
        ' missing file and a later check would always find it present.
        FileOpen(intLogFile, strLogFilePathName, OpenMode.Append)

        If bNewFile Then
            ' The header is written only when the file was just created, so an existing log keeps
            ' growing below its original header.
            PrintLine(intLogFile, Space(24) & "Hyper-V Management Suite " & Space(1) & "v1.0" & Space(1))

            PrintLine(intLogFile, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(intLogFile, "Copyright © 2015 Pelvera Software Systems Private Limited. All Rights Reserved.")
            PrintLine(intLogFile, "-----------------------------------------------------------------------------------------------------------")

            ' The machine name comes from the COMPUTERNAME environment variable and the OS name
            ' from My.Computer.Info, both read at the moment the file is created.
            PrintLine(intLogFile, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(intLogFile, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(intLogFile, "-----------------------------------------------------------------------------------------------------------")
            ' The empty line separates the header block from the first error entry.
            PrintLine(intLogFile)
        End If

        FileClose(intLogFile)


    End Sub
    ''' <summary>
    ''' Loads the XML file into a DataSet and takes the first row of "Database Details" whose
    ''' DATABASE column passes the Quotes-built filter. It returns that database name and fills the
    ''' three ByRef outputs from the same row. If the file is missing, has no tables or has no
    ''' matching row, it returns an empty string and leaves the outputs as they were.
    ''' </summary>
    Public Shared Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String) As String
        Dim dSet As DataSet
        Dim drRow() As DataRow
        FindDatabase = String.Empty
        dSet = New DataSet("DATABASEPROFILE")
        Try
            If System.IO.File.Exists(FilePath) Then
                dSet.ReadXml(FilePath)
                If dSet.Tables.Count > 0 Then
                    ' If the file has tables but none named "Database Details", the indexer yields
                    ' Nothing and Select throws; the Catch below logs that and the function
                    ' returns an empty string.
                    drRow = dSet.Tables("Database Details").Select("[DATABASE]<>" & Quotes(""))
                    For Each row As DataRow In drRow
                        ' The return value is set before the other columns are read, so a failure
                        ' on a later column still returns this name with only some outputs filled.
                        FindDatabase = row("DATABASE").ToString()
                        ' The text is converted to Boolean implicitly; "True" and "False" convert,
                        ' while any other text throws and goes to the Catch.
                        blnIsWindows = row("Iswindows").ToString()
                        strSQLServerName = row("SQLServerName").ToString()
                        strSQlServerUserName = row("SQLServerUserName").ToString()
                        ' Only the first matching row is used, even if the profile holds several.
                        Exit For
                    Next
                End If
            End If
        Catch ex As Exception
            ' Inside a Catch block, Visual Basic fills Err from the caught exception, so
            ' Err.Number and Err.Description describe that exception here.
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "FindDatabase", "")
        End Try
    End Function


    ''' <summary>
    ''' Only BackEndDatabase = SQL opens anything. For any other value the function returns False and
    ''' objCnSrc stays Nothing.
    ''' </summary>
    Public Shared Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String) As Boolean
        ' ===============================================================================
        ' Description   :   This function opens a connection to the specified database.
        '
        ' Inputs        :   strDestDBId: the database to which to connect
        '                   
        ' Outputs       :   objCnSrc: the connection object for the database
        '
        ' Returns       :   OpenDBConnectionEx: true if successful, false otherwise
        '                   
        ' Assumes       :   none
        ' ===============================================================================
        Dim strSQL As String
        Dim eventNumber As Integer
        Dim eventDescription As String
        Dim UserName As String
        Dim UserPassword As String


        UserName = String.Empty
        UserPassword = String.Empty
        strSQL = ""

        ' Both outputs are reset first, so a caller that reuses a variable never gets back a
        ' connection from an earlier call.
        OpenDBConnectionEx = False
        objCnSrc = Nothing

        Try

            ' what kind of DB are we working with?
            If BackEndDatabase = DatabaseOption.SQL Then
                ' From here on objCnSrc holds the object, so if Open fails the caller gets an
                ' unopened connection rather than Nothing; CloseDBConnectionEx handles that
                ' because it checks State before closing.
                objCnSrc = CreateObject("ADODB.Connection")
                If CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                    ' For example, server SRV, catalog Reports, user u and password p give
                    ' "Provider=sqloledb;Data Source=SRV;Initial Catalog=Reports;User
                    ' ID=u;Password=p".
                    objCnSrc.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & _
                                             "Initial Catalog=" & strDestDBId & ";" & _
                                             "User ID=" & SQLServerUserName & ";" & _
                                             "Password=" & SQLServerUserPassword
                ElseIf CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;" & "Data Source=" & SQLServerName & ";" & _
                                             "Initial Catalog=" & strDestDBId & ";" & _
                                             "Integrated Security=SSPI"
                End If

                ' If CurrentAuthMode matched neither branch, ConnectionString is still empty, Open
                ' throws, and the Catch returns False after logging.
                objCnSrc.open()

                ' True is set only after Open returns without error, so True always means a live
                ' connection.
                OpenDBConnectionEx = True

            End If
        Catch ex As Exception
            eventNumber = Err.Number
            eventDescription = Err.Description
            OpenDBConnectionEx = False
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenDBConnectionEx", "")

        End Try


    End Function
    ''' <summary>
    ''' This does nothing unless BackEndDatabase = SQL. Errors are logged, and execution then
    ''' continues at the next statement through Resume Next.
    ''' </summary>
    Public Shared Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        ' ===============================================================================
        ' Description   :   This function closes the passed connection object.
        '
        ' Inputs        :   objCnSrc: the connection object to be closed.
        '                   
        '                   
        ' Returns       :   none
        '
        ' Assumes       :   none
        ' ===============================================================================


        On Error GoTo ErrorHandler

        ' what kind of DB are we working with?

        If BackEndDatabase = DatabaseOption.SQL Then

            Err.Clear()

            ' Objects that are already Nothing are skipped, so a second call on the same variable
            ' does nothing; the Get routines rely on this when their CleanUp block closes again.
            If objCnSrc Is Nothing = False Then

                Err.Clear()

                ' 1 = adStateOpen
                If objCnSrc.state = 1 Then
                    ' If Close raises an error, the handler logs it and Resume Next continues with
                    ' the following statements, so the variable is still set to Nothing below.
                    objCnSrc.Close()
                End If

                Err.Clear()

                ' Because the parameter is ByRef, this clears the caller's own variable, not just
                ' a local copy.
                objCnSrc = Nothing

            End If

        End If

        'just quit

        GoTo CleanUp

        ' handle any rpc errors that might pop up
ErrorHandler:

        WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseDBConnectionEx", "")
        ' Execution returns to the statement after the one that failed, so a single failure does
        ' not skip the rest of the cleanup.
        Resume Next

CleanUp:
        ' and return

    End Sub
    ''' <summary>
    ''' This follows the same rules as CloseDBConnectionEx. It acts only when BackEndDatabase = SQL,
    ''' logs errors and continues, and leaves the variable set to Nothing.
    ''' </summary>
    Public Shared Sub CloseRecordsetEx(ByRef objRsSrc As Object)
        ' ===============================================================================
        ' Description   :   This function closes the passed recordset object.
        '
        ' Inputs        :   objRsSrc: the recordset object to be closed.
        '                   
        '                   
        ' Returns       :   none
        '
        ' Assumes       :   none
        ' ===============================================================================


        On Error GoTo ErrorHandler

        ' what kind of DB are we working with?
        If BackEndDatabase = DatabaseOption.SQL Then
            Err.Clear()

            ' As in CloseDBConnectionEx, a Nothing recordset is ignored, which makes repeated
            ' calls harmless once the first call has cleared the variable.
            If objRsSrc Is Nothing = False Then
                Err.Clear()

                ' 1 = adStateOpen
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                ' Clearing the ByRef argument lets the caller's later CleanUp call see Nothing and
                ' skip the work.
                objRsSrc = Nothing

            End If
        End If

        'just quit
        GoTo CleanUp

        ' handle any rpc errors that might pop up
ErrorHandler:

        WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CloseRecordsetEx", "")
        Resume Next

CleanUp:
        ' and return

    End Sub
    ''' <summary>
    ''' An existing recordset is reused: it is closed first if it is open. The recordset is always
    ''' opened keyset and optimistic, and only when BackEndDatabase = SQL.
    ''' </summary>
    Public Shared Function OpenRecordsetEx(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String) As Boolean
        ' ===============================================================================
        ' Description   :   This function opens the specified recordset.
        '
        ' Inputs        :   objCnSrc: the connection object to be used.
        '                   objRsSrc: the recordset object to be opened.
        '                   strQuery: the query/table to be opened.
        '
        ' Returns       :   OpenRecordsetEx: true if successful, false otherwise.
        '
        ' Assumes       :   none
        ' ===============================================================================


        Dim eventNumber As Integer
        Dim eventDescription As String


        ' False is the default for every path that does not reach a successful Open, including any
        ' non-SQL back end.
        OpenRecordsetEx = False

        Try
            ' what kind of DB are we working with?
            If BackEndDatabase = DatabaseOption.SQL Then
                ' create the new recordset object if necessary
                If objRsSrc Is Nothing Then
                    ' A recordset created here stays in objRsSrc even if the Open below fails, so
                    ' the caller still owns it and should pass it to CloseRecordsetEx.
                    objRsSrc = CreateObject("ADODB.Recordset")
                End If

                ' 1 = adStateOpen
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                ' The unqualified mGlob.CursorTypeEnum here is the enum nested in this class
                ' (keyset = 1), while the lock type comes from the common library's enum.
                objRsSrc.open(strQuery, objCnSrc, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic)

                OpenRecordsetEx = True

            End If



        Catch ex As Exception
            eventNumber = Err.Number
            eventDescription = Err.Description
            OpenRecordsetEx = False
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetEx", "")
        End Try
    End Function

    ''' <summary>
    ''' Works like OpenRecordsetEx, except that a recordset created here first gets the requested
    ''' cursor location.
    ''' </summary>
    Public Shared Function OpenRecordsetEx_WithLocation(ByRef objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal Location As Hyper_V_Suite_Common.mGlob.CursorLocationEnum) As Boolean

        Dim eventNumber As Integer
        Dim eventDescription As String

        OpenRecordsetEx_WithLocation = False

        Try
            ' what kind of DB are we working with?
            If BackEndDatabase = DatabaseOption.SQL Then
                ' create the new recordset object if necessary
                If objRsSrc Is Nothing Then
                    objRsSrc = CreateObject("ADODB.Recordset")
                    ' The location is applied only to a newly created recordset; a recordset
                    ' passed in keeps whatever location it already has.
                    objRsSrc.CursorLocation = Location
                End If

                ' 1 = adStateOpen
                If objRsSrc.state = 1 Then
                    objRsSrc.Close()
                End If

                Err.Clear()

                objRsSrc.open(strQuery, objCnSrc, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic)

                OpenRecordsetEx_WithLocation = True

            End If

        Catch ex As Exception
            eventNumber = Err.Number
            eventDescription = Err.Description
            OpenRecordsetEx_WithLocation = False
            ' The logged function name omits the underscore, so a search of the log for the method
            ' name must use "OpenRecordsetExWithLocation".
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenRecordsetExWithLocation", "")

        End Try
    End Function

    ''' <summary>
    ''' Unlike the public helpers, this function does not check BackEndDatabase, so both the MDB and
    ''' SQL branches of the Get routines use it with their own cursor and lock types.
    ''' </summary>
    Private Shared Function OpenParameterizedRecordset(ByVal objCnSrc As Object, ByRef objRsSrc As Object, ByVal strQuery As String, ByVal intCursorType As Integer, ByVal intLockType As Integer, ByVal ParamArray arrValues() As String) As Boolean
        ' opens objRsSrc for strQuery, binding each "?" marker to the matching value
        Dim objCmd As Object
        Dim strValue As String

        OpenParameterizedRecordset = False

        Try
            ' Parameters are appended in array order and ADO binds "?" markers by position, so
            ' callers must add values in the same order the markers appear in the query text.
            objCmd = CreateObject("ADODB.Command")
            objCmd.ActiveConnection = objCnSrc
            objCmd.CommandText = strQuery
            ' 1 = adCmdText
            objCmd.CommandType = 1

            ' The declared parameter size is the value's length but never below 1: "abc" is
            ' declared with size 3 and "" with size 1.
            For Each strItem As String In arrValues
                ' A Nothing entry is bound as an empty string, so it matches empty column values
                ' rather than NULL.
                strValue = IIf(strItem Is Nothing, String.Empty, strItem)
                ' 202 = adVarWChar, 1 = adParamInput
                objCmd.Parameters.Append(objCmd.CreateParameter("", 202, 1, Math.Max(1, strValue.Length), strValue))
            Next

            ' Callers on the SQL path pass Nothing here and receive the recordset created on the
            ' next line; callers on the MDB path pass one they created themselves.
            If objRsSrc Is Nothing Then
                objRsSrc = CreateObject("ADODB.Recordset")
            End If

            ' 1 = adStateOpen
            If objRsSrc.state = 1 Then
                objRsSrc.Close()
            End If

            ' The connection argument is left as Missing because the connection comes from the
            ' command's ActiveConnection.
            objRsSrc.open(objCmd, System.Reflection.Missing.Value, intCursorType, intLockType)

            OpenParameterizedRecordset = True

        Catch ex As Exception
            OpenParameterizedRecordset = False
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "OpenParameterizedRecordset", "")
        End Try
    End Function

    ''' <summary>
    ''' If the settings file is missing, an empty DATABASEPROFILE dataset is written first so that
    ''' the file exists. The file is then always passed to the common library's
    ''' CreateDatabaseXMLFile with the given values, a Nothing password slot, 0 and "ShowAll".
    ''' </summary>
    Public Shared Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "")
        Dim dSet As DataSet
        dSet = New DataSet("DATABASEPROFILE")
        Try
            If System.IO.File.Exists(SettingsFileName) = False Then
                dSet.WriteXml(SettingsFileName)
            End If
            Hyper_V_Suite_Common.mGlob.CreateDatabaseXMLFile(SettingsFileName, Database, IsWindows, SQLServerName, SQLServerUserName, Nothing, 0, "ShowAll")
        Catch ex As Exception
            WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CheckandCreateDatabaseSettings", "")
        Finally
            ' Releasing the reference in Finally runs on both the success path and the error path.
            dSet = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' MkDir raises an error when the folder already exists or its parent is missing; both cases
    ''' are logged and return False, so False does not tell them apart.
    ''' </summary>
    Public Shared Function CreateFolder(ByVal strFolderPathName As String) As Boolean
        ' ===============================================================================
        ' Description   : Create a new folder in the given path
        '
        ' Inputs        : strFolderPathName- Folder name with path
        '
        ' Outputs       : none.
        '
        ' Returns       : CreateFolder- TRUE if new folder is created
        '
        ' Assumes       : none
        ' ===============================================================================
        On Error GoTo ErrorHandler
        ' MkDir creates a single folder level, so for "C:\A\B" the folder "C:\A" must already
        ' exist.
        MkDir(strFolderPathName)
        CreateFolder = True

CreateFolder_Exit:
        Exit Function

ErrorHandler:

        WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "CreateFolder", Nothing)

        CreateFolder = False
        Resume CreateFolder_Exit

    End Function

    ''' <summary>
    ''' Unlike the other helpers, this function does not log failures; it only returns False.
    ''' </summary>
    Public Shared Function DeleteFile(ByVal strPathName As String) As Boolean
        ' ===============================================================================
        ' Description   :   This procedure deletes the passed file, or all files that
        '                   match a wildcard.
        '
        ' Inputs        :   strPathName: path and file name to be deleted
        '
        ' Outputs       :   none
        '
        ' Returns       :   DeleteFile: True if successful, False otherwise
        ' ================================================================================

        On Error GoTo ErrorHandler

        Dim bIsWildCard As Boolean

        DeleteFile = True


        ' Only "*" marks a wildcard; any other pattern goes down the single-file path below.
        If InStr(1, strPathName, "*") > 0 Then
            bIsWildCard = True
        Else
            bIsWildCard = False
        End If

        If Not bIsWildCard Then
            ' Dir returns the matching file name, and its non-zero length counts as True. A
            ' missing single file is therefore never passed to Kill and still counts as success.
            If Len(Dir(strPathName, FileAttribute.ReadOnly Or _
                                       FileAttribute.Hidden Or _
                                       FileAttribute.System Or _
                                       FileAttribute.Archive)) Then

                Kill(strPathName)

            End If
        Else
            ' For a wildcard, Kill runs without a prior check; if nothing matches it raises an
            ' error and the function returns False.
            Kill(strPathName)
        End If

DeleteFile_Exit:
        Exit Function

ErrorHandler:

        DeleteFile = False
        Resume DeleteFile_Exit

    End Function

    ''' <summary>
    ''' Appends to lstVMs the [VM Name] of every row in the schedule task table that matches the
    ''' report and, when a task is given, the task and host. The caller must supply an existing
    ''' list; it is not cleared, and duplicate names are added again.
    ''' </summary>
    Public Shared Sub GetSelectedHostVMS(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef lstVMs As List(Of String))
        ' Any runtime error jumps to the label that resumes at CleanUp, so the caller gets
        ' whatever VMs were added before the failure, and nothing is logged.
        On Error GoTo ErrorHandler
        Dim cnSrc As Object
        Dim rsSrc As Object
        Dim bIsOpen As Boolean
        Dim bIsClose As Boolean
        Dim strFilter As String
        Dim strInfo As String

        strInfo = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strInfo = "Info"
        End If

        ' With BackEndDatabase = SQL, "Info" is inserted between the GetSQLTablesName() prefix and
        ' the table name. The whole name is bracketed as one identifier.
        Dim ReportQuery As String = "[" & GetSQLTablesName() & strInfo & "tblScheduleTaskDetails]"
        ' Values are added in marker order: report name, then task name, then host name.
        Dim lstParams As New List(Of String)
        strFilter = " WHERE [Report Name] = ?"
        lstParams.Add(strReportName)
        ' With an empty task name the host name is ignored too. For example, ("R1", "", "H1")
        ' yields " WHERE [Report Name] = ?" bound to "R1", which returns the VMs of every host in
        ' that report.
        If ISEmpty(strTaskName) = False Then
            strFilter = strFilter & " And [TaskName] = ? And [Host Name] = ?"
            lstParams.Add(strTaskName)
            lstParams.Add(strHostName)
        End If

        ' The MDB branch uses OpenConnection from the imported common module, and SQL uses
        ' OpenDBConnectionEx, which reads the shared server settings.
        If BackEndDatabase = DatabaseOption.MDB Then
            cnSrc = CreateObject("ADODB.Connection")
            bIsOpen = OpenConnection(cnSrc, strDatabaseName)
        Else
            bIsOpen = OpenDBConnectionEx(cnSrc, strDatabaseName)
        End If

        If bIsOpen Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsSrc = CreateObject("ADODB.Recordset")
                ' MDB reads use a forward-only, read-only cursor, while SQL uses keyset and
                ' optimistic; either one supports the single pass made below.
                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [VM Name] FROM " & ReportQuery & strFilter, CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, lstParams.ToArray())
            Else

                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [VM Name] FROM " & ReportQuery & strFilter, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, lstParams.ToArray())
            End If

            If bIsOpen = True Then
                Do Until rsSrc.EOF
                    ' Each row is added through the recordset's Value, so a NULL VM name in the
                    ' table would be passed to Add as a database null.
                    lstVMs.Add(rsSrc("VM Name").Value)
                    rsSrc.MoveNext()
                Loop
                If BackEndDatabase = DatabaseOption.MDB Then
                    bIsClose = True
                    CloseRecordset(rsSrc, bIsClose)
                Else

                    CloseRecordsetEx(rsSrc)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cnSrc)
            Else

                CloseDBConnectionEx(cnSrc)
            End If

        End If


' Execution also reaches this block on the success path, because nothing exits before it. The SQL
' close helpers skip the Nothing variables that the earlier calls left behind.
CleanUp:

        If BackEndDatabase = DatabaseOption.MDB Then
            bIsClose = True
            CloseRecordset(rsSrc, bIsClose)
        Else

            CloseRecordsetEx(rsSrc)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If

        Exit Sub

ErrorHandler:
        Resume CleanUp
    End Sub
    ''' <summary>
    ''' Fills lstHosts with host name mapped to IsHostResource for each row matching the report and,
    ''' when a task is given, the task. The caller's dictionary must already exist, and its current
    ''' entries are kept.
    ''' </summary>
    Public Shared Sub GetSelectedHosts(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef lstHosts As Dictionary(Of String, String))
        On Error GoTo ErrorHandler
        Dim cnSrc As Object
        Dim rsSrc As Object
        Dim bIsOpen As Boolean
        Dim bIsClose As Boolean
        Dim strFilter As String
        Dim strInfo As String

        strInfo = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strInfo = "Info"
        End If

        Dim ReportQuery As String = "[" & GetSQLTablesName() & strInfo & "tblScheduleTaskDetails]"
        Dim lstParams As New List(Of String)
        strFilter = " WHERE [Report Name] = ?"
        lstParams.Add(strReportName)
        If ISEmpty(strTaskName) = False Then
            ' Unlike GetSelectedHostVMS, the filter never includes the host name, so every host
            ' listed under the report or task is returned.
            strFilter = strFilter & " And [TaskName] = ?"
            lstParams.Add(strTaskName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            cnSrc = CreateObject("ADODB.Connection")
            bIsOpen = OpenConnection(cnSrc, strDatabaseName)
        Else
            bIsOpen = OpenDBConnectionEx(cnSrc, strDatabaseName)
        End If

        If bIsOpen Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsSrc = CreateObject("ADODB.Recordset")
                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [Host Name], [IsHostResource] FROM " & ReportQuery & strFilter, CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, lstParams.ToArray())
            Else

                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [Host Name], [IsHostResource] FROM " & ReportQuery & strFilter, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, lstParams.ToArray())
            End If

            If bIsOpen = True Then
                Do Until rsSrc.EOF
                    ' When a host appears in several rows, only the first row's IsHostResource is
                    ' stored, and a host already in the caller's dictionary keeps its existing
                    ' value.
                    If lstHosts.ContainsKey(rsSrc("Host Name").Value) = False Then
                        lstHosts.Add(rsSrc("Host Name").Value, rsSrc("IsHostResource").Value)
                    End If
                    rsSrc.MoveNext()
                Loop
                If BackEndDatabase = DatabaseOption.MDB Then
                    bIsClose = True
                    CloseRecordset(rsSrc, bIsClose)
                Else

                    CloseRecordsetEx(rsSrc)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cnSrc)
            Else

                CloseDBConnectionEx(cnSrc)
            End If

        End If


' On the success path this second close pass repeats the close calls above, and the SQL helpers
' treat the already cleared variables as no-ops.
CleanUp:

        If BackEndDatabase = DatabaseOption.MDB Then
            bIsClose = True
            CloseRecordset(rsSrc, bIsClose)
        Else

            CloseRecordsetEx(rsSrc)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If

        Exit Sub

ErrorHandler:
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Sets strDomainName to the [Domain Name] of the matching schedule task rows. If there are no
    ''' rows or an error occurs, the caller's value stays as it was.
    ''' </summary>
    Public Shared Sub GetHostDomain(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByVal strHostName As String, ByRef strDomainName As String)
        On Error GoTo ErrorHandler
        Dim cnSrc As Object
        Dim rsSrc As Object
        Dim bIsOpen As Boolean
        Dim bIsClose As Boolean
        Dim strFilter As String
        Dim strInfo As String

        strInfo = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strInfo = "Info"
        End If

        Dim ReportQuery As String = "[" & GetSQLTablesName() & strInfo & "tblScheduleTaskDetails]"
        Dim lstParams As New List(Of String)
        strFilter = " WHERE [Report Name] = ?"
        lstParams.Add(strReportName)
        If ISEmpty(strTaskName) = False Then
            strFilter = strFilter & " And [TaskName] = ? And [Host Name] = ?"
            lstParams.Add(strTaskName)
            lstParams.Add(strHostName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            cnSrc = CreateObject("ADODB.Connection")
            bIsOpen = OpenConnection(cnSrc, strDatabaseName)
        Else
            bIsOpen = OpenDBConnectionEx(cnSrc, strDatabaseName)
        End If

        If bIsOpen Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsSrc = CreateObject("ADODB.Recordset")
                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [Domain Name] FROM " & ReportQuery & strFilter, CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, lstParams.ToArray())
            Else

                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [Domain Name] FROM " & ReportQuery & strFilter, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, lstParams.ToArray())
            End If

            If bIsOpen = True Then
                Do Until rsSrc.EOF
                    ' Each row overwrites the output, so with several matches the last row read
                    ' wins.
                    strDomainName = rsSrc("Domain Name").Value
                    rsSrc.MoveNext()
                Loop

            End If

            ' The recordset is closed whether or not the query opened, and the connection close
            ' below runs in every case, before the CleanUp pass repeats both closes.
            If BackEndDatabase = DatabaseOption.MDB Then
                bIsClose = True
                CloseRecordset(rsSrc, bIsClose)
            Else

                CloseRecordsetEx(rsSrc)
            End If

        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If
CleanUp:

        If BackEndDatabase = DatabaseOption.MDB Then
            bIsClose = True
            CloseRecordset(rsSrc, bIsClose)
        Else

            CloseRecordsetEx(rsSrc)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If

        Exit Sub

ErrorHandler:
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Reads [User Name] and [Password] from the hosts credential table for a task and, when the
    ''' task name is not empty, for a domain as well. The last matching row decides the output
    ''' values.
    ''' </summary>
    Public Shared Sub GetDomainCredential(ByVal strDatabaseName As String, ByVal strTaskName As String, ByVal strDomainName As String, ByRef strUserName As String, ByRef strPassword As String)
        On Error GoTo ErrorHandler
        Dim cnSrc As Object
        Dim rsSrc As Object
        Dim bIsOpen As Boolean
        Dim bIsClose As Boolean
        Dim strFilter As String
        Dim strInfo As String

        strInfo = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strInfo = "Info"
        End If

        ' The table name follows the same rule as the schedule task queries: the
        ' GetSQLTablesName() prefix, then "Info" only on SQL, all bracketed as one identifier.
        Dim ReportQuery As String = "[" & GetSQLTablesName() & strInfo & "tblHostsCredential]"
        Dim lstParams As New List(Of String)
        strFilter = " WHERE [TaskName] = ?"
        lstParams.Add(strTaskName)
        ' The task filter is always applied; the domain filter is added only for a non-empty task.
        ' An empty task gives " WHERE [TaskName] = ?" bound to "", which matches only rows whose
        ' task name is empty.
        If ISEmpty(strTaskName) = False Then
            strFilter = strFilter & " And [Domain Name] = ?"
            lstParams.Add(strDomainName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            cnSrc = CreateObject("ADODB.Connection")
            bIsOpen = OpenConnection(cnSrc, strDatabaseName)
        Else
            bIsOpen = OpenDBConnectionEx(cnSrc, strDatabaseName)
        End If

        If bIsOpen Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsSrc = CreateObject("ADODB.Recordset")
                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [User Name],[Password], [IsLocal] FROM " & ReportQuery & strFilter, CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, lstParams.ToArray())
            Else

                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [User Name],[Password], [IsLocal] FROM " & ReportQuery & strFilter, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, lstParams.ToArray())
            End If

            If bIsOpen = True Then
                Do Until rsSrc.EOF
                    ' Rows are read in the order the query returns them and each overwrites both
                    ' outputs, so the user name and password always come from the same row.
                    strUserName = rsSrc("User Name").Value
                    strPassword = rsSrc("Password").Value
                    rsSrc.MoveNext()
                Loop
                If BackEndDatabase = DatabaseOption.MDB Then
                    bIsClose = True
                    CloseRecordset(rsSrc, bIsClose)
                Else

                    CloseRecordsetEx(rsSrc)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cnSrc)
            Else

                CloseDBConnectionEx(cnSrc)
            End If

        End If
CleanUp:

        If BackEndDatabase = DatabaseOption.MDB Then
            bIsClose = True
            CloseRecordset(rsSrc, bIsClose)
        Else

            CloseRecordsetEx(rsSrc)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If

        Exit Sub

' This is the only Get routine that logs its errors. It also blanks both outputs, so a failure
' never returns a credential from a partly read result.
ErrorHandler:
        WriteToLogFile(CurrentPath("HyperVSuiteErrorLog.Log", True), Err.Number, Err.Description, MODULE_NAME, "GetDomainCredential", "")
        strUserName = String.Empty
        strPassword = String.Empty
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Sets strProfileName from the first matching scan profile row; without a match it leaves the
    ''' caller's value unchanged.
    ''' </summary>
    Public Shared Sub GetSelectedScanProfile(ByVal strDatabaseName As String, ByVal strReportName As String, ByVal strTaskName As String, ByRef strProfileName As String)
        On Error GoTo ErrorHandler
        Dim cnSrc As Object
        Dim rsSrc As Object
        Dim bIsOpen As Boolean
        Dim bIsClose As Boolean
        Dim strFilter As String
        Dim strInfo As String

        strInfo = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strInfo = "Info"
        End If

        Dim ReportQuery As String = "[" & GetSQLTablesName() & strInfo & "tblScanProfile]"
        Dim lstParams As New List(Of String)
        strFilter = " WHERE [Report Name] = ?"
        lstParams.Add(strReportName)
        If ISEmpty(strTaskName) = False Then
            strFilter = strFilter & " And [TaskName] = ?"
            lstParams.Add(strTaskName)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            cnSrc = CreateObject("ADODB.Connection")
            bIsOpen = OpenConnection(cnSrc, strDatabaseName)
        Else
            bIsOpen = OpenDBConnectionEx(cnSrc, strDatabaseName)
        End If

        If bIsOpen Then
            If BackEndDatabase = DatabaseOption.MDB Then
                rsSrc = CreateObject("ADODB.Recordset")
                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [ScanProfileName] FROM " & ReportQuery & strFilter, CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, lstParams.ToArray())
            Else

                bIsOpen = OpenParameterizedRecordset(cnSrc, rsSrc, "SELECT [ScanProfileName] FROM " & ReportQuery & strFilter, mGlob.CursorTypeEnum.adOpenKeyset, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockOptimistic, lstParams.ToArray())
            End If

            If bIsOpen = True Then
                ' Only the first row is read, unlike the loops in the other Get routines, which
                ' end on the last row.
                If Not rsSrc.EOF Then
                    strProfileName = rsSrc("ScanProfileName").Value
                End If
                If BackEndDatabase = DatabaseOption.MDB Then
                    bIsClose = True
                    CloseRecordset(rsSrc, bIsClose)
                Else

                    CloseRecordsetEx(rsSrc)
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(cnSrc)
            Else

                CloseDBConnectionEx(cnSrc)
            End If

        End If
' The recordset and connection were already closed above on the normal path; this pass matters
' after an error, and the SQL close helpers ignore the cleared variables.
CleanUp:

        If BackEndDatabase = DatabaseOption.MDB Then
            bIsClose = True
            CloseRecordset(rsSrc, bIsClose)
        Else

            CloseRecordsetEx(rsSrc)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(cnSrc)
        Else

            CloseDBConnectionEx(cnSrc)
        End If

        Exit Sub

ErrorHandler:
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' For example, "C:\Exports" with "a.pdf" gives "C:\Exports\a.pdf", and "C:\Exports\" with
    ''' "a.pdf" gives the same result with no doubled backslash.
    ''' </summary>
    Public Shared Function ReportExportFolderPath(ByRef strFileName As String) As String
        ReportExportFolderPath = ReportExportPath & IIf(Not Right(ReportExportPath, 1) = "\", "\", "") & strFileName
    End Function
#Region "ENUMS"


    ' this enum is used to identify the ProfileType
    Public Enum ProfileTypeEnum
        ''' <summary>
        ''' Later members take the next integers: 1, 2 and 3.
        ''' </summary>
        spUnknownProfile = 0
        spExternalDataSourceProfile
        spBrowsedComputerListProfile
        spOSVersionProfile
    End Enum
    ''' <summary>
    ''' MDB is 0 and SQL is 1; the helpers compare BackEndDatabase against these values, and 0 is
    ''' the starting value.
    ''' </summary>
    Public Enum DatabaseOption
        MDB
        SQL
    End Enum
    ''' <summary>
    ''' WindowsAuthentication is 0 and SQLAuthentication is 1, matching the starting value of
    ''' _CurrentAuthMode.
    ''' </summary>
    Public Enum AuthenticationMode
        WindowsAuthentication    'Trusted connection (integrated security) will be used
        SQLAuthentication        'Specify username and password for making the connection
    End Enum
    ''' <summary>
    ''' Its numbers match ADO's CursorTypeEnum values of the same names. Inside this class the
    ''' unqualified name refers to this enum rather than the one from the imported common module.
    ''' </summary>
    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

#End Region
End Class
End Namespace
