' Loads and saves the application's configuration. On startup it makes the Export and Settings
' folders and ensures SQLServerDetails.xml exists. It reads that file to choose the MDB or SQL
' back end, single or multiple SQL databases, and Windows or SQL authentication, then rebuilds the
' domain list through a late-bound COM reader and reloads saved connection profiles. All results
' go into shared globals (BackEndDatabase, SQLServerName, CurrentAuthMode, GObj_DataHandler,
' IsFirstTimeLoad), which the other methods read. Email settings are kept in EmailSettings.xml
' through XmlSerializer.
Option Explicit On
Option Strict Off

Imports System.IO
Imports System.Xml.Serialization
Imports Pelvera.Hyper_V.Framework
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.ADConnectionManager

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

#Region "Generali"
    Public Sub InitializeForAppChanges()
        ' Any statement that raises an error is skipped and the next one runs, so a failing step
        ' (folder, COM object, table check) does not stop later steps, and nothing is logged here.
        On Error Resume Next

        Dim Obj_ADOConnection As Object = Nothing
        Dim Obj_Rs As Object = Nothing
        Dim IsSQLDatabaseCreation As Boolean = False
        Dim IsWinAuth As Boolean = False

        If System.IO.Directory.Exists(CurrentPath("Export", True)) = False Then
            MkDir(CurrentPath("Export", True))
        End If

        If System.IO.Directory.Exists(CurrentPath("Settings", True)) = False Then
            MkDir(CurrentPath("Settings", True))
        End If

        ' With no settings file, a default is written: MDB back end, no Windows authentication,
        ' empty server and user names. The run is then flagged as a first-time load.
        If System.IO.File.Exists(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) = False Then
            CheckandCreateDatabaseSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", EnumerationMode, False, IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = MoudlesShowOption.ShowAll, "ShowAll", "LicensedOnly"))
            IsFirstTimeLoad = True
        End If

        ' After this call the code reads IsWinAuth, SQLServerName, SQLServerUserName and
        ' IsSQLDatabaseCreation as values taken from the file. Any result other than "MDB",
        ' including an empty string, selects the SQL back end.
        Dim db As String = FindDatabase(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), IsWinAuth, SQLServerName, SQLServerUserName, IsSQLDatabaseCreation)
        Select Case db
            Case "MDB"
                BackEndDatabase = DatabaseOption.MDB
            Case Else
                BackEndDatabase = DatabaseOption.SQL
        End Select
        If IsSQLDatabaseCreation = True Then
            ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB
        Else
            ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB
        End If

        ' With SQL authentication the password is looked up under the stored user name. With
        ' Windows authentication no password is fetched.
        If IsWinAuth = False Then
            Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication
            SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(SQLServerUserName)
        Else
            Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication
        End If

        If BackEndDatabase = DatabaseOption.SQL Then

            ' Only SQL authentication with an empty server name, user name or password marks a
            ' first-time load. Under Windows authentication an empty server name does not set the
            ' flag.
            If IsWinAuth = False Then
                If String.IsNullOrEmpty(SQLServerName) = True Or String.IsNullOrEmpty(SQLServerUserName) = True Or String.IsNullOrEmpty(SQLServerUserPassword) = True Then
                    IsFirstTimeLoad = True
                End If
            End If
        End If
        CreateScanProfileFromFavorites()

        ' A new handler replaces any earlier one each time this runs. CheckSQLDBTables, CheckDb
        ' and SetStartupWizardVisibleSetting all go through it.
        GObj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler()

        ' Zap is run on the four domain and server tables of HyperVMain.lst before the domain list
        ' is filled again below.
        Zap("tblDomains", CurrentPath("HyperVMain.lst", True))
        Zap("tblServers", CurrentPath("HyperVMain.lst", True))
        Zap("tblADDomains", CurrentPath("HyperVMain.lst", True))
        Zap("tblADServers", CurrentPath("HyperVMain.lst", True))


        If BackEndDatabase = DatabaseOption.SQL Then

            ' IIf returns Object, so CType turns it back into the Boolean that IsValidDBInputs
            ' takes. The SQL tables are checked only when the connection inputs pass.
            If IsValidDBInputs(SQLServerName, CType(IIf(CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerUserName, SQLServerUserPassword) Then
                GObj_DataHandler.CheckSQLDBTables("DomainList")
                GObj_DataHandler.CheckSQLDBTables("Filter")
                GObj_DataHandler.CheckSQLDBTables("Schedule")
                GObj_DataHandler.CheckSQLDBTables("EvalSettings")
            End If
        End If

        TreeLastRefreshed = Now()

        Dim reader As Object = Nothing


        ' The reader is created by COM ProgID and called late-bound, which Option Strict Off
        ' permits. If creation fails, the error is skipped and reader stays Nothing.
        reader = CreateObject("HyperVSuiteSupport.ARKInfo")

        With reader
            .ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)
            ' For MDB the reader fills HyperVMain.lst by itself. For SQL it is given an open
            ' recordset first.
            If BackEndDatabase = DatabaseOption.MDB Then
                .IsMDB = True
                .GetDomainList(CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                If IsValidDBInputs(SQLServerName, CType(IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerUserName, SQLServerUserPassword) Then
                    .IsMDB = False
                    GObj_DataHandler.CheckSQLDBTables("DomainList")
                    ' The query uses "where 1=2", so it returns no rows, only the table's columns.
                    ' If the recordset cannot be opened, the Exit Sub skips every later step,
                    ' including the CheckDb calls and ReadExistingConnection.
                    If (GetSQLRecordSet(Obj_ADOConnection, Obj_Rs, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "MainDBtblDomains] where 1=2") = False) Then
                        Exit Sub
                    End If
                    .rsSQLConnct = Obj_Rs
                    .GetDomainList(CurrentPath("HyperVMain.lst", True))
                End If
            End If
        End With


        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordsetEx(Obj_Rs)
            CloseDBConnectionEx(Obj_ADOConnection)
        End If


        ' Drops the COM reader reference once the domain list has been read.
        reader = Nothing

        With GObj_DataHandler
            ' The handler's path is set to the application folder before the CheckDb calls below.
            .GStr_Path = CurrentPath("", True)
        End With

        GObj_DataHandler.CheckDb("Filter")
        GObj_DataHandler.CheckDb("DomainList")
        GObj_DataHandler.CheckDb("Schedule")
        GObj_DataHandler.CheckDb("Enumerator")
        GObj_DataHandler.CheckDb("Schedule")
        GObj_DataHandler.CheckDb("Reports")

        If BackEndDatabase = DatabaseOption.SQL Then

            If IsValidDBInputs(SQLServerName, CType(IIf(CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerUserName, SQLServerUserPassword) Then
                ' SQL table names join the GetSQLTablesName prefix with "MainDB" and the base
                ' name, in brackets. For example, prefix "X" gives [XMainDBtblDomains].
                ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "MainDBtblDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)
                ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "MainDBtblServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)
                ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "MainDBtblADDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)
                ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "MainDBtblADServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName)

            End If
        End If
        ' Saved connection profiles load last, so they are in place once the back end and domain
        ' data are ready.
        ReadExistingConnection(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))

    End Sub
    ''' <summary>
    ''' Writes only over a file that already exists. If the path has no file, nothing is written and
    ''' no error is logged.
    ''' </summary>
    Public Sub WriteExistingConnection(ByVal strFilePath As String)
        Try
            If (IO.File.Exists(strFilePath) = False) Then Exit Sub
            ADConnectionManager.ConnectionTable.WriteXml(strFilePath)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "WriteExistingConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces ADConnectionManager.ConnectionTable with the "Profile Details" table from the XML
    ''' file, then resets each profile's connection status.
    ''' </summary>
    Public Sub ReadExistingConnection(ByVal strFilePath As String)
        Dim ConnectionDataSet As New DataSet("CONNECTIONPROFILE")
        Dim ConnectionTable() As DataRow
        Dim Connection As DataRow
        Dim IsLoggedContext, IsCredsSaved As Boolean

        Try
            If File.Exists(strFilePath) = False Then Exit Sub
            ConnectionDataSet.ReadXml(strFilePath)
            ' If the file holds no "Profile Details" table, Tables() returns Nothing. The next
            ' member access then throws, and the Catch logs it.
            If ConnectionDataSet.Tables.Count <= 0 Then Exit Sub
            If ConnectionDataSet.Tables.Count > 0 Then
                ADConnectionManager.ConnectionTable = ConnectionDataSet.Tables("Profile Details")
                If ADConnectionManager.ConnectionTable.Columns.Contains("Domain Name") Then
                    ' Keying on "Domain Name" lets rows be found by domain. If the file holds
                    ' duplicate domain names, setting the key throws, and the statuses below are
                    ' left as read.
                    ADConnectionManager.ConnectionTable.PrimaryKey = New DataColumn() {ADConnectionManager.ConnectionTable.Columns("Domain Name")}
                End If
                For Each Connection In ADConnectionManager.ConnectionTable.Rows
                    ' The column values are converted to Boolean implicitly. A DBNull value
                    ' throws, and the exception is logged.
                    IsLoggedContext = Connection("Is LogonContext")
                    IsCredsSaved = Connection("Is Credential Saved")
                    ' A profile keeps its stored status only when both flags are True. For
                    ' example, logon context True with credentials not saved becomes "Not
                    ' Connected".
                    If IsLoggedContext = False Or IsCredsSaved = False Then
                        Connection("Connection Status") = "Not Connected"
                    End If
                Next
            End If
            If ADConnectionManager.ConnectionTable.Rows.Count <= 0 Then
            Else
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "LoadExistingConnection")
        Finally
            ConnectionTable = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Stores the startup wizard flag as 'Y' or 'N' in the Startup row of tblCustomPropertySettings
    ''' in the Filter database. The ByRef argument is only read, never changed.
    ''' </summary>
    Public Sub SetStartupWizardVisibleSetting(ByRef blnActionPaneAlertSetting As Boolean)
        Dim objADOConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objADOConnection = CreateObject("ADODB.Connection")
                objRecordSet = CreateObject("ADODB.Recordset")

                ' The MDB path opens the Filter database file by name. The SQL path opens the
                ' single SQL database and prefixes the table with GetSQLTablesName and the Filter
                ' resource name.
                If OpenConnection(objADOConnection, GObj_DataHandler.DbName("Filter")) = True Then
                    objADOConnection.Execute("Update tblCustomPropertySettings set [Property Value] = '" & IIf(blnActionPaneAlertSetting = True, "Y", "N") & "' WHERE [Property Name] = 'Startup'", , Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)
                    CloseConnection(objADOConnection)
                End If
            Else
                If OpenDBConnectionEx(objADOConnection, GObj_DataHandler.SingleSQLDbName("Filter")) = True Then
                    objADOConnection.Execute("Update [" & ADConnectionManager.GetSQLTablesName & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings] set [Property Value] = '" & IIf(blnActionPaneAlertSetting = True, "Y", "N") & "' WHERE [Property Name] = 'Startup'", , Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)
                    CloseDBConnectionEx(objADOConnection)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "SetStartupWizardVisibleSetting")
        Finally
            ' The Finally block closes the objects again whether or not the update ran or threw.
            CloseRecordset(objRecordSet, True)
            CloseConnection(objADOConnection)
        End Try
    End Sub
    ''' <summary>
    ''' Reloads the back end, database creation mode and authentication mode from
    ''' SQLServerDetails.xml, as the startup routine does, but without touching tables or folders.
    ''' </summary>
    Public Sub GetConfigOptions()

        Dim db As String
        Dim IsWinAuth As Boolean
        Dim IsSQLDatabaseCreation As Boolean
        Try


            If System.IO.File.Exists(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) = False Then
                ' A missing file is created with the MDB back end and the current in-memory
                ' server, user, authentication and creation settings. It does not get the empty
                ' defaults used at startup.
                CheckandCreateDatabaseSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", CType(IIf(ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerName, SQLServerUserName, ADConnectionManager.EnumerationMode, CBool(ADConnectionManager.SQLDatabaseCreation), CType(IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = MoudlesShowOption.ShowAll, "ShowAll", "LicensedOnly"), String))
            End If

            IsWinAuth = False
            IsSQLDatabaseCreation = False
            db = FindDatabase(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), IsWinAuth, SQLServerName, SQLServerUserName, IsSQLDatabaseCreation)
            Select Case db
                Case "MDB"
                    BackEndDatabase = DatabaseOption.MDB
                Case Else
                    BackEndDatabase = DatabaseOption.SQL
            End Select
            If IsSQLDatabaseCreation = True Then
                ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB
            End If
            If IsWinAuth = False Then
                Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication
                SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(SQLServerUserName)
            Else
                Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetConfigOptions")
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the SMTP server and sender address to EmailSettings.xml. A False append argument
    ''' makes each call overwrite the whole file.
    ''' </summary>
    Public Sub StoreConfigSettings(ByVal SmtpServerName As String, ByVal emailaddress As String)
        Dim objEmail As New Hyper_V_Suite_Common.EmailSettings
        Dim strEmailPath As String
        Dim writer As XmlSerializer
        Dim fileWriter As StreamWriter = Nothing
        strEmailPath = System.IO.Path.Combine(CurrentPath("Settings", True), "EmailSettings.xml")
        Try
            writer = New XmlSerializer(GetType(Hyper_V_Suite_Common.EmailSettings))
            objEmail.SMTPServer = SmtpServerName
            objEmail.FromAddress = emailaddress
            fileWriter = New StreamWriter(strEmailPath, False)
            writer.Serialize(fileWriter, objEmail)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "StoreConfigSettings")
        Finally
            If fileWriter IsNot Nothing Then fileWriter.Close()
            writer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored SMTP server and sender address through the ByRef arguments. If reading
    ''' fails, the caller's values stay unchanged and the error is logged.
    ''' </summary>
    Public Sub GetPreviousSettings(ByRef SmtpServerName As String, ByRef emailaddress As String)

        Dim objEmail As New Hyper_V_Suite_Common.EmailSettings
        Dim strEmailPath As String
        Dim writer As XmlSerializer
        Dim reader As StreamReader = Nothing
        strEmailPath = System.IO.Path.Combine(CurrentPath("Settings", True), "EmailSettings.xml")
        Try
            ' A missing file is first written with empty strings, so a first call returns two
            ' empty strings instead of failing.
            If System.IO.File.Exists(strEmailPath) = False Then
                StoreConfigSettings(String.Empty, String.Empty)
            End If
            writer = New XmlSerializer(GetType(Hyper_V_Suite_Common.EmailSettings))
            reader = New System.IO.StreamReader(strEmailPath)
            ' Deserialize returns Object, and the assignment converts it to EmailSettings
            ' late-bound.
            objEmail = writer.Deserialize(reader)
            SmtpServerName = objEmail.SMTPServer
            emailaddress = objEmail.FromAddress
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetPreviousSettings")
        Finally
            objEmail = Nothing
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes the chosen back end to SQLServerDetails.xml along with the current authentication,
    ''' server, user, enumeration, creation and module display settings.
    ''' </summary>
    Public Sub SetConfigOptions(ByVal strdatabase As String)
        Try


            If System.IO.File.Exists(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) = False Then
                CheckandCreateDatabaseSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", CType(IIf(ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerName, SQLServerUserName, ADConnectionManager.EnumerationMode, CBool(ADConnectionManager.SQLDatabaseCreation), CType(IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = MoudlesShowOption.ShowAll, "ShowAll", "LicensedOnly"), String))
                ' With no settings file the requested back end is ignored and MDB is written and
                ' applied. For example, asking for "SQL" on a first run still ends with MDB.
                strdatabase = "MDB"
            Else
                CheckandCreateDatabaseSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), strdatabase, CType(IIf(ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication, True, False), Boolean), SQLServerName, SQLServerUserName, ADConnectionManager.EnumerationMode, CBool(ADConnectionManager.SQLDatabaseCreation), CType(IIf(Hyper_V_Suite_Common.ADConnectionManager.DisplayModules = MoudlesShowOption.ShowAll, "ShowAll", "LicensedOnly"), String))
            End If

            ' Only "MDB" and "SQL" change BackEndDatabase. Any other string is still written to
            ' the file but leaves the in-memory back end as it was.
            If strdatabase = "MDB" Then
                ADConnectionManager.BackEndDatabase = DatabaseOption.MDB
            ElseIf strdatabase = "SQL" Then
                ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "SetConfigOptions")
        End Try
    End Sub

#End Region

End Module

End Namespace
