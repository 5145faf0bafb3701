' Declares interop structures and enums shared across the module, plus routines for a task
' configuration log, an XML task settings file and dropping database tables. WriteToTaskConfigLog
' first calls InitTaskConfigLog, which writes a header only when the log file does not yet exist,
' and then appends one timestamped line. CheckandCreateTaskSettings makes sure the settings file
' exists and then hands off to CreateTaskXMLFile, which reads the file, inserts or updates the row
' keyed by task name, and writes it back. RemoveFromTaskXML deletes a row the same way. ZapTable
' and ZapTableSQL drop a table through an ADO connection and report success as a Boolean.
Imports System.Runtime.InteropServices
Imports System.IO

Partial Public Module mGlob

#Region "Variable and Constant Definitions"

#End Region

#Region "Pelvera Win32 API"

    ''' <summary>
    ''' Sequential layout with Unicode strings: each string field is marshaled as a pointer to a
    ''' wide string and each enum as a 4-byte unsigned value, so field order and types must match
    ''' the native structure exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DOMAIN_CONTROLLER_INFO

        <MarshalAs(UnmanagedType.LPWStr)>
        Public DomainControllerName As String

        <MarshalAs(UnmanagedType.LPWStr)>
        Public DomainControllerAddress As String

        <MarshalAs(UnmanagedType.U4)>
        Public DomainControllerAddressType As DS_INET

        Public DomainGuid As Guid

        <MarshalAs(UnmanagedType.LPWStr)>
        Public DomainName As String

        <MarshalAs(UnmanagedType.LPWStr)>
        Public DnsForestName As String

        <MarshalAs(UnmanagedType.U4)>
        Public Flags As DS_FLAG

        <MarshalAs(UnmanagedType.LPWStr)>
        Public DcSiteName As String

        <MarshalAs(UnmanagedType.LPWStr)>
        Public ClientSiteName As String

    End Structure

    ''' <summary>
    ''' Tells how DomainControllerAddress is to be read, as an IP-style address or as a NetBIOS
    ''' name.
    ''' </summary>
    Private Enum DS_INET As UInteger
        DS_INET_ADDRESS = 1
        DS_NETBIOS_ADDRESS = 2
    End Enum

    ''' <summary>
    ''' Bit flags meant to be combined with Or. Because the underlying type is Integer,
    ''' &amp;H80000000 sets the sign bit and becomes a negative value.
    ''' </summary>
    Private Enum DS_FLAG
        DS_FLAGS_NONE = &H0
        DS_FORCE_REDISCOVERY = &H1
        DS_DIRECTORY_SERVICE_REQUIRED = &H10
        DS_DIRECTORY_SERVICE_PREFERRED = &H20
        DS_GC_SERVER_REQUIRED = &H40
        DS_PDC_REQUIRED = &H80
        DS_BACKGROUND_ONLY = &H100
        DS_IP_REQUIRED = &H200
        DS_KDC_REQUIRED = &H400
        DS_TIMESERV_REQUIRED = &H800
        DS_WRITABLE_REQUIRED = &H1000
        DS_GOOD_TIMESERV_PREFERRED = &H2000
        DS_AVOID_SELF = &H4000
        DS_ONLY_LDAP_NEEDED = &H8000
        DS_IS_FLAT_NAME = &H10000
        DS_IS_DNS_NAME = &H20000
        DS_RETURN_DNS_NAME = &H40000000
        DS_RETURN_FLAT_NAME = &H80000000
    End Enum

    ''' <summary>
    ''' Every field is declared as a 32-bit Integer in sequential order, so the marshaled layout
    ''' follows this declaration exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure BrowseInfo
        Public hWndOwner As Integer
        Public pIDLRoot As Integer
        Public pszDisplayName As Integer
        Public lpszTitle As Integer
        Public ulFlags As Integer
        Public lpfnCallback As Integer
        Public lParam As Integer
        Public iImage As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' cbSize is meant to hold the size of this structure, and rc is embedded inline rather than
    ''' referenced.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure APPBARDATA
        Public cbSize As Integer
        Public hwnd As Integer
        Public uCallbackMessage As Integer
        Public uEdge As Integer
        Public rc As RECT
        Public lParam As Integer
    End Structure

#End Region

#Region "Enums"
    Public Enum SQLDatabaseCreation
        SingleDB = 0
        MultipleDB = 1
    End Enum

    Public Enum DatabaseOption
        MDB = 0
        SQL = 1
    End Enum

    Public Enum AuthenticationMode
        WindowsAuthentication = 0
        SQLAuthentication = 1
    End Enum

    Public Enum MoudlesShowOption
        ShowAll = 0
        LicensedModules = 1
    End Enum

    ''' <summary>
    ''' These numeric values match ADO's constants of the same names, so changing them would change
    ''' what ADO receives.
    ''' </summary>
    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    ''' <summary>
    ''' -1 marks a task whose type could not be determined, which keeps it apart from the real types
    ''' starting at 0.
    ''' </summary>
    Public Enum TaskTypeEnum
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1
    End Enum

    ''' <summary>
    ''' The values are not in declaration order; BrowserService is 0, so it is what an uninitialized
    ''' variable of this type holds.
    ''' </summary>
    Public Enum ServerEnumeration
        ActiveDirectory = 1
        BrowserService = 0
    End Enum

    Public Enum ObjectType
        User = 1
        Group = 2
        WellKnownSid = 3
    End Enum

    ''' <summary>
    ''' Single-bit values, so flags are combined with Or and tested with And, for example (flags And
    ''' ADS_UF_ACCOUNTDISABLE) &lt;&gt; 0.
    ''' </summary>
    Public Enum UserFlagEnum
        ADS_UF_SCRIPT = 1
        ADS_UF_ACCOUNTDISABLE = 2
        ADS_UF_HOMEDIR_REQUIRED = 8
        ADS_UF_LOCKOUT = 16
        ADS_UF_PASSWD_NOTREQD = 32
        ADS_UF_PASSWD_CANT_CHANGE = 64
        ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = 128
        ADS_UF_TEMP_DUPLICATE_ACCOUNT = 256
        ADS_UF_NORMAL_ACCOUNT = 512
        ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = 2048
        ADS_UF_WORKSTATION_TRUST_ACCOUNT = 4096
        ADS_UF_SERVER_TRUST_ACCOUNT = 8192
        ADS_UF_DONT_EXPIRE_PASSWD = 65536
        ADS_UF_MNS_LOGON_ACCOUNT = 131072
        ADS_UF_SMARTCARD_REQUIRED = 262144
        ADS_UF_TRUSTED_FOR_DELEGATION = 524288
        ADS_UF_NOT_DELEGATED = 1048576
        ADS_UF_USE_DES_KEY_ONLY = 2097152
        ADS_UF_DONT_REQUIRE_PREAUTH = 4194304
        ADS_UF_PASSWORD_EXPIRED = 8388608
        ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 16777216
        ADS_UF_PARTIAL_SECRETS_ACCOUNT = 67108864
    End Enum

    ''' <summary>
    ''' Expired is 0, so an uninitialized value reads as expired.
    ''' </summary>
    Public Enum EvalTypeEnum
        Expired = 0
        Eval = 1
        Full = 2
        NFR = 3
        Corporate = 4
        Consulting = 5
    End Enum

    ''' <summary>
    ''' Numbered in parallel with EvalTypeEnum, with 0 again meaning expired.
    ''' </summary>
    Public Enum VSSEvalType
        VSSEvalTypeExpired = 0
        VssEvalTypeEval = 1
        VssEvalTypeFull = 2
        VssEvalTypeFullFeature = 3
        VssEvalTypeCorporate = 4
        VssEvalTypeConsulting = 5
    End Enum

    Public Enum SystemResourceTypes
        DomainsInSelectedForest = 0
    End Enum

    Public Enum ModeOfOperation
        AddMode = 0
    End Enum

    Public Enum ConversionEnum
        TOLowerCase = 0
        ToUpperCase = 1
        ToUnicode = 2
        FromUniCode = 3
    End Enum

#End Region

#Region "Core Functions"


    ''' <summary>
    ''' Failures anywhere jump to ErrorHandler, which resumes at Bye so the file is still closed.
    ''' Errors are never reported to the caller.
    ''' </summary>
    Public Sub WriteToTaskConfigLog(aErrorNumber As Integer, ByVal aErrorMessage As String, ByVal aObjectName As String, ByVal aFunctionName As String)
        On Error GoTo ErrorHandler

        ' InitTaskConfigLog opens and closes its own file number before returning, so the FreeFile
        ' call below gets a number that is free again.
        InitTaskConfigLog()

        Dim ff As Short = FreeFile()
        FileOpen(ff, CurrentPath("HyperVSuiteTaskConfigLog.Log", True), OpenMode.Append)

        Dim pos As Short
        pos = 90 - Len(aObjectName & "-" & aFunctionName)
        ' Print adds no line break, so the date, the time and the PrintLine text end up on one
        ' line. "0#" pads to two digits, so 7 becomes "07".
        Print(ff, DateAndTime.Month(Now).ToString("0#") & "-" & DateAndTime.Day(Now).ToString("0#") & "-" & DateAndTime.Year(Now).ToString("####"))

        Print(ff, " " & DateAndTime.Hour(Now).ToString("0#") & ":" & DateAndTime.Minute(Now).ToString("0#") & ":" & DateAndTime.Second(Now).ToString("0#"))

        ' Produces lines such as "MM-DD-YYYY HH:MM:SS   Obj-Func<tab>5<tab>message", where the
        ' three spaces come from Space(3).
        PrintLine(ff, Space(3) & aObjectName & "-" & aFunctionName & vbTab & aErrorNumber & vbTab & aErrorMessage)
Bye:
        If ff Then
            FileClose(ff)
        End If
        Exit Sub
ErrorHandler:
        Resume Bye
    End Sub


    ''' <summary>
    ''' On Error Resume Next skips any failing step, so a failed open or write leaves the log
    ''' without its header and raises no error.
    ''' </summary>
    Public Sub InitTaskConfigLog()
        On Error Resume Next
        Dim b_LogCreated As Boolean

        Dim ff As Short

        ff = FreeFile()

        ' The existence check has to come before FileOpen, because opening in Append mode creates
        ' the file. Checking afterwards would never see it as new.
        b_LogCreated = (Len(Dir(CurrentPath("HyperVSuiteTaskConfigLog.Log", True))) = 0)
        FileOpen(ff, CurrentPath("HyperVSuiteTaskConfigLog.Log", True), OpenMode.Append)

        If b_LogCreated = True Then
            ' The header is written only once, when the file is first created.
            PrintLine(ff, Space(24) & DefaultCaption & Space(1))
            PrintLine(ff, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ff, CopyRight)
            PrintLine(ff, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(ff, "Current Server   : " & Environ("COMPUTERNAME"))
            PrintLine(ff, "Operating System : " & My.Computer.Info.OSFullName)
            PrintLine(ff, "-----------------------------------------------------------------------------------------------------------")
        End If

        FileClose(ff)

    End Sub

    ''' <summary>
    ''' IsSingleDB and EnumMode are passed through unchanged to CreateTaskXMLFile.
    ''' </summary>
    Public Sub CheckandCreateTaskSettings(ByVal SettingsFileName As String, ByVal TaskName As String, ByVal BackEnd As String, ByVal IsSingleDB As Boolean, ByVal EnumMode As Int16)

        Dim ds As New DataSet(SCHEDULE_PROFILE)
        Try
            ' A new file holds only the empty DataSet element, so the later ReadXml has something
            ' to read and finds no tables.
            If Not File.Exists(SettingsFileName) Then
                ds.WriteXml(SettingsFileName)
            End If
            CreateTaskXMLFile(SettingsFileName, TaskName, BackEnd, IsSingleDB, EnumMode)
        Catch ex As Exception
            ' Errors go to the general log through WriteToLog, not to the task configuration log.
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CheckandCreateTaskSettings")
        Finally
            ds = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Performs an insert-or-update keyed by TaskName on the first table in the file. Values are
    ''' written by column position, so the column order must stay TaskName, BackEnd,
    ''' IsSingleDatabaseSupported, EnumMode.
    ''' </summary>
    Public Sub CreateTaskXMLFile(ByVal FilePath As String, ByVal TaskName As String, ByVal BackEnd As String, ByVal IsSingleDb As Boolean, ByVal EnumMode As Int16)

        Dim oDataSet As New DataSet(SCHEDULE_PROFILE)
        Try
            oDataSet.ReadXml(FilePath)
            'Created the table only if there is no table 
            Dim dtDetails As DataTable
            Dim drNew As DataRow
            Dim dataUpDateRow As DataRow
            ' Happens for a file just created by CheckandCreateTaskSettings, since ReadXml found
            ' no table elements in it.
            If oDataSet.Tables.Count <= 0 Then
                dtDetails = New DataTable("Database Details")


                ' Columns added by name only are String columns, so the Boolean and Int16 values
                ' are stored as text, such as "True" and "2".
                dtDetails.Columns.Add("TaskName")
                dtDetails.Columns.Add("BackEnd")
                dtDetails.Columns.Add("IsSingleDatabaseSupported")
                dtDetails.Columns.Add("EnumMode")

                dtDetails.PrimaryKey = New DataColumn() {dtDetails.Columns("TaskName")}
                drNew = dtDetails.NewRow


                drNew(0) = TaskName
                drNew(1) = BackEnd
                drNew(2) = IsSingleDb
                drNew(3) = EnumMode
                dtDetails.Rows.Add(drNew)
                drNew = Nothing
                If Not oDataSet.Tables.Contains(dtDetails.TableName) Then
                    oDataSet.Tables.Add(dtDetails)
                End If
                dtDetails = Nothing
            Else
                ' WriteXml stores no schema here, so the primary key is lost on reload and must be
                ' set again before Rows.Find can work. If the file holds duplicate task names,
                ' this line throws, the error is logged and the file is left unchanged.
                oDataSet.Tables(0).PrimaryKey = New DataColumn() {oDataSet.Tables(0).Columns("TaskName")}
                dataUpDateRow = oDataSet.Tables(0).Rows.Find(TaskName)
                If Not dataUpDateRow Is Nothing Then

                    dataUpDateRow(0) = TaskName
                    dataUpDateRow(1) = BackEnd
                    dataUpDateRow(2) = IsSingleDb
                    dataUpDateRow(3) = EnumMode

                Else
                    dataUpDateRow = oDataSet.Tables(0).NewRow

                    dataUpDateRow(0) = TaskName
                    dataUpDateRow(1) = BackEnd
                    dataUpDateRow(2) = IsSingleDb
                    dataUpDateRow(3) = EnumMode

                    oDataSet.Tables(0).Rows.Add(dataUpDateRow)

                End If
                dataUpDateRow = Nothing

            End If

            oDataSet.AcceptChanges()
            ' The whole file is rewritten with the current rows.
            oDataSet.WriteXml(FilePath)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CreateTaskXMLFile")
        Finally
            oDataSet = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Rows.Find returns Nothing for an unknown task name, and IndexOf(Nothing) returns -1, so
    ''' nothing is removed but the file is still rewritten. A file with no tables is not touched.
    ''' </summary>
    Public Sub RemoveFromTaskXML(ByVal FilePath As String, ByVal TaskName As String)
        Dim oDataSet As New DataSet(SCHEDULE_PROFILE)
        Try
            oDataSet.ReadXml(FilePath)
            Dim index As Integer
            If oDataSet.Tables.Count > 0 Then
                ' The key has to be set again after loading, for the same reason as in
                ' CreateTaskXMLFile.
                oDataSet.Tables(0).PrimaryKey = New DataColumn() {oDataSet.Tables(0).Columns("TaskName")}
                index = 0
                index = oDataSet.Tables(0).Rows.IndexOf(oDataSet.Tables(0).Rows.Find(TaskName))
                If index > -1 Then
                    oDataSet.Tables(0).Rows.RemoveAt(index)
                End If
                oDataSet.Tables(0).AcceptChanges()
                oDataSet.WriteXml(FilePath)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "RemoveFromTaskXML")
        End Try
    End Sub

    Public Function ZapTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        ' Any failure in creating, opening or dropping jumps to CleanUp, which closes the
        ' connection, and the function returns False.
        On Error GoTo CleanUp

        Dim lobj_DB As Object

        lobj_DB = CreateObject("ADODB.Connection", "")
        OpenConnection(lobj_DB, Astr_DbName)

        ' The name is bracketed and every "]" inside it is doubled, so a table named a]b is sent
        ' as [a]]b]. adExecuteNoRecords tells ADO that no rowset is expected.
        lobj_DB.Execute("DROP TABLE[" & Replace(Astr_TableName, "]", "]]") & "]", , adExecuteNoRecords)

        CloseConnection(lobj_DB)

        ' Returning here keeps the success path from running into CleanUp and closing the
        ' connection a second time.
        Return True
CleanUp:
        CloseConnection(lobj_DB)
        Return False

    End Function

    Public Function ZapTableSQL(ByVal Astr_TableName As String, ByVal Astr_DbName As String) As Boolean
        Dim _qry As String = String.Empty
        Dim _Result As Boolean
        Dim lObjdbcon As Object = Nothing
        Try
            If InStr(Astr_TableName, ";") = 0 AndAlso InStr(Astr_TableName, "'") = 0 AndAlso InStr(Astr_TableName, "--") = 0 AndAlso InStr(Astr_TableName, "/*") = 0 Then
                If OpenDBConnectionEx(lObjdbcon, Astr_DbName) Then
                    lObjdbcon.Execute("DROP TABLE " & Astr_TableName, , adExecuteNoRecords)
                    _Result = True
                End If
            End If
            ' Runs whether or not the open succeeded, so the connection variable is always passed
            ' to CloseDBConnectionEx.
            CloseDBConnectionEx(lObjdbcon)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "ZapSQLTable")
            CloseDBConnectionEx(lObjdbcon)
        End Try
        Return _Result
    End Function
#End Region

    ''' <summary>
    ''' Any parameterless Sub can be assigned to this delegate type.
    ''' </summary>
    Public Delegate Sub testEventHandler()

End Module
