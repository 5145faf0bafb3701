' Runs the startup checks behind a splash form and reports each stage through a shared status
' label. CheckMDAC clears old Access files from the application folder, then tests the data access
' stack by creating, writing and deleting a scratch Jet database through late-bound ADOX and ADODB
' objects. Any failure there shows a message and ends the process. Initialize prepares folders and
' the global connection manager and data handler, reloads the domain list through a late-bound
' ARKInfo component into either the MDB or the SQL backend, and makes sure the default databases
' exist. UpdateEvalStatus builds a license text from global license fields.
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common.mVariables
Imports Pelvera.Hyper_V.UI.mGlob
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.SqlClient
Namespace App.Scheduling.UI
Friend Class frmSplash

    ''' <summary>
    ''' Builds up across UpdateEvalStatus calls, one license entry per call with line breaks between
    ''' entries; it starts empty so the first entry gets no leading break.
    ''' </summary>
    Private mStrEvalStatus As String = ""

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        ' This shared setting turns off the cross-thread access exception for every control in the
        ' process, not only this form.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shared, so callers can report progress without a form instance; the label is brought to the
    ''' front first so no overlapping control hides the text.
    ''' </summary>
    Public Shared Sub UpdateProcess(ByVal strStatus As String)
        Lbldbcheck.BringToFront()
        Lbldbcheck.Text = strStatus
    End Sub

    Sub CheckMDAC()
        ' Err keeps the last error until it is cleared, so each stage below tests Err.Number right
        ' after its own step; fatal stages show a message and End the whole process.
        On Error Resume Next

        Call UpdateProcess("Removing old information")

        ' Kill raises an error when no file matches the wildcard; Err.Clear below discards that so
        ' it cannot trip the ADOX check.
        Kill(CurrentPath("*.ldb", True))
        Kill(CurrentPath("*.ark", True))
        Kill(CurrentPath("*.mdb", True))
        Err.Clear()

        'Check presence of data access components.
        Call UpdateProcess("Checking data access components...")

        Dim lObj_Catalog As Object

        ' Failure here means the ADOX COM class could not be created at all.
        lObj_Catalog = CreateObject("ADOX.Catalog")

        If Err.Number <> 0 Then
            MsgBox("Unable to create MDAC component." + vbCrLf + vbCrLf + Err.Description, MsgBoxStyle.Critical)
            End
        End If

        ' Creating an empty Test.mdb with the Jet 4.0 provider proves ADOX and the Jet provider
        ' both work before any real database is touched.
        lObj_Catalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source =" & CurrentPath("Test.mdb", True))

        If Err.Number <> 0 Then
            MsgBox("Unable to create test database." + vbCrLf + vbCrLf + Err.Description, MsgBoxStyle.Critical)
            ' test.mdb and Test.mdb name the same file, because Windows file names are not case
            ' sensitive.
            Kill(CurrentPath("test.mdb", True))
            lObj_Catalog = Nothing
            End
        End If

        lObj_Catalog = Nothing

        Dim lObj_Connection As Object
        lObj_Connection = CreateObject("ADODB.Connection")

        If Err.Number <> 0 Then
            MsgBox("Unable to create MDAC component." + vbCrLf + vbCrLf + Err.Description, MsgBoxStyle.Critical)
            End
        End If

        System.Windows.Forms.Application.DoEvents()

        If OpenConnection(lObj_Connection, CurrentPath("Test.mdb", True)) = False Then
            MsgBox("Unable to open the test database." + vbCrLf + vbCrLf + Err.Description, MsgBoxStyle.Critical)
            Call CloseConnection(lObj_Connection)
            Kill(CurrentPath("test.mdb", True))
            End
        End If

        System.Windows.Forms.Application.DoEvents()

        ' The four columns use the Jet types text, integer, logical and memo, so DDL is exercised
        ' through the ADODB connection.
        lObj_Connection.Execute("Create table [test table] ([field one] text(12), [field two] integer, [field three] logical, [field four] Memo)")

        If Err.Number <> 0 Then
            MsgBox("Unable to create table." + vbCrLf + vbCrLf + Err.Description, MsgBoxStyle.Critical)
            Call CloseConnection(lObj_Connection)
            Kill(CurrentPath("test.mdb", True))
            End
        End If

        System.Windows.Forms.Application.DoEvents()

        ' The values follow the column order of the table created above, so a single row tests the
        ' write path.
        lObj_Connection.Execute("insert into [test table] values ('one', 2, true,'Test')")

        If Err.Number <> 0 Then
            MsgBox("Unable to insert data.", MsgBoxStyle.Critical)
            Call CloseConnection(lObj_Connection)
            Kill(CurrentPath("test.mdb", True))
            End
        End If

        Call CloseConnection(lObj_Connection)
        Kill(CurrentPath("test.mdb", True))
        ' Errors raised while closing or deleting the scratch file are discarded here so they
        ' cannot affect later checks.
        Err.Clear()

        Call UpdateProcess("Checking default databases....")
        ' Cleared again right before the New, so the test below reflects only the creation of the
        ' data handler.
        Err.Clear()
        Dim lObj_DataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        If Err.Number <> 0 Then
            MsgBox("The dependency file, HyperVAnalyzer.dll is missing", MsgBoxStyle.Critical, GStr_MsgCap)
            End
        End If

        ' The base path is set to the application folder before any CheckDb call.
        lObj_DataHandler.GStr_Path = CurrentPath("", True)

        Call lObj_DataHandler.CheckDb("DomainList")
        Call lObj_DataHandler.CheckDb("Filter")
        Call lObj_DataHandler.CheckDb("Schedule")
        Call lObj_DataHandler.CheckDb("EvalSettings")

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            ' SQL tables are checked only for a SQL backend whose inputs pass IsValidDBInputs. The
            ' flag is True for Windows authentication; otherwise the stored user name and password
            ' are used. Initialize repeats this same test.
            If IsValidDBInputs(Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, CBool(IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication, True, False)), Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword) Then

                Call lObj_DataHandler.CheckSQLDBTables("DomainList")
                Call lObj_DataHandler.CheckSQLDBTables("Filter")
                Call lObj_DataHandler.CheckSQLDBTables("Schedule")
                Call lObj_DataHandler.CheckSQLDBTables("EvalSettings")

            End If 'connection muset be valid.

        End If

        lObj_DataHandler = Nothing

    End Sub

    Sub Initialize()
        On Error Resume Next

        Dim lObj_ARK As Object
        Dim lCon_BackEndConnection As Object
        Dim lrs_BackEndrecordSet As Object

        ' Both start as Nothing. On the MDB path they are never filled, so Nothing is what reaches
        ' the close helpers below.
        lCon_BackEndConnection = Nothing
        lrs_BackEndrecordSet = Nothing

        If Not System.IO.Directory.Exists(CurrentPath("Export", True)) Then
            MkDir(CurrentPath("Export", True))
        End If

        If Not System.IO.Directory.Exists(CurrentPath("Settings", True)) Then
            MkDir(CurrentPath("Settings", True))
        End If

        ' Each call to Initialize replaces both globals with fresh instances.
        gobjConnectionMGR = New Hyper_V_Suite_Common.ConnectionManager
        GObj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler

        ' The four domain and server tables of HyperVMain.lst are passed to Zap before the domain
        ' list is reloaded below.
        Call Zap("tblDomains", CurrentPath("HyperVMain.lst", True), "")
        Call Zap("tblServers", CurrentPath("HyperVMain.lst", True), "")
        Call Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
        Call Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            If IsValidDBInputs(Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, CBool(IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication, True, False)), Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword) Then
                Call UpdateProcess("Creating SQL databases...")
                Call GObj_DataHandler.CheckSQLDBTables("DomainList")
                Call GObj_DataHandler.CheckSQLDBTables("Filter")
                Call GObj_DataHandler.CheckSQLDBTables("Schedule")
                Call GObj_DataHandler.CheckSQLDBTables("EvalSettings")
                ' Unlike CheckMDAC, this pass also covers SavedProfiles.
                Call GObj_DataHandler.CheckSQLDBTables("SavedProfiles")
            End If
        End If

        TreeLastRefreshed = Now

        lObj_ARK = CreateObject("HyperVSuiteSupport.ARKInfo")
        ' Under Resume Next, a failed CreateObject leaves this member and later calls on lObj_ARK
        ' failing without any message.
        lObj_ARK.ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then

            lObj_ARK.IsMDB = True
            ' For MDB, ARKInfo is told the backend type and reads the domain list into the list
            ' file.
            lObj_ARK.GetDomainList(CurrentPath("HyperVMain.lst", True))

        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then 'SQL db.

            If IsValidDBInputs(Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, CBool(IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication, True, False)), Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword) Then
                lObj_ARK.IsMDB = False
                GObj_DataHandler.CheckSQLDBTables("DomainList")

                ' The condition 1=2 matches no rows, so the recordset opens empty and holds only
                ' the column layout of the prefixed MainDBtblDomains table. If it cannot be
                ' opened, Exit Sub skips all remaining steps, including the CheckDb calls.
                If Not GetSQLRecordSet(lCon_BackEndConnection, lrs_BackEndrecordSet, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2") Then
                    Exit Sub
                End If

                ' The empty recordset is handed to ARKInfo before GetDomainList runs.
                lObj_ARK.rsSQLConnct = lrs_BackEndrecordSet
                lObj_ARK.GetDomainList(CurrentPath("HyperVMain.lst", True))
            End If

        End If

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Call CloseRecordsetEx(lrs_BackEndrecordSet)
            Call CloseDBConnectionEx(lCon_BackEndConnection)
        End If

        lObj_ARK = Nothing

        GObj_DataHandler.GStr_Path = CurrentPath("", True)

        ' Filter is checked before the status text changes; the other databases are checked after
        ' it.
        Call GObj_DataHandler.CheckDb("Filter")

        'Check presence of default databases...
        Call UpdateProcess("Creating databases...")

        Call GObj_DataHandler.CheckDb("DomainList")
        Call GObj_DataHandler.CheckDb("SavedProfiles")
        Call GObj_DataHandler.CheckDb("HyperVMonitor")
        Call GObj_DataHandler.CheckDb("Schedule")

        'ZAp SQL DB...
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            If IsValidDBInputs(Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, CBool(IIf(Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication, True, False)), Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword) Then

                ' Each table name is built as the configured prefix plus a fixed suffix, wrapped
                ' in brackets, and cleared in the database named by GetSQLDBName.
                Call ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                Call ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                Call ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                Call ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Does no work; the checks run only when CheckMDAC and Initialize are called.
    ''' </summary>
    Private Sub frmSplash_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub UpdateEvalStatus(ByVal strLicenseName As String, ByVal strActivationKey As String)

        ' Called first, before any of the global license fields below are read.
        Call CheckEval(False)

        If Not mStrEvalStatus = "" Then
            mStrEvalStatus = mStrEvalStatus & vbCrLf
        End If

        ' For example, with an Eval license on a second call the text becomes the previous entry,
        ' a line break, then "Name: " plus the description, a line break and the display name in
        ' parentheses.
        mStrEvalStatus = mStrEvalStatus & strLicenseName & ": "

        ' Replace is case sensitive and rewrites the global itself, so repeating it on later calls
        ' changes nothing more.
        gstrLicenseDescription = gstrLicenseDescription.Replace("software", "module")

        If gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeEval Then
            ' With an empty display name, an Eval entry ends right after the license name and
            ' colon.
            If Not ISEmpty(gstrLicenseDisplayName) Then
                mStrEvalStatus = mStrEvalStatus & gstrLicenseDescription & vbCrLf & "(" & gstrLicenseDisplayName & ")"
            End If
        ElseIf (gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeCorporate Or gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeFull) Then
            mStrEvalStatus = mStrEvalStatus & "This Module is licensed to: " & vbCrLf & gstrCustomerName & vbCrLf & "(" & gstrLicenseDisplayName & ")" & vbCrLf & gstrLicenseDescription
        ElseIf gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeFullFeature Then
            mStrEvalStatus = mStrEvalStatus & gstrLicenseDescription & vbCrLf & "This NFR version is licensed to: " & vbCrLf & gstrCustomerName & vbCrLf & "(" & gstrLicenseDisplayName & ")"
        ElseIf gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeEval Then
            mStrEvalStatus = mStrEvalStatus & gstrLicenseDescription & vbCrLf & "(" & gstrLicenseDisplayName & ")"
        ElseIf gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeConsulting Then
            mStrEvalStatus = mStrEvalStatus & gstrLicenseDescription & vbCrLf & "This consulting version is licensed to: " & vbCrLf & gstrCustomerName & vbCrLf & "(" & gstrLicenseDisplayName & ")"
        End If

    End Sub

    Private Sub CloseSplash()
        Me.Close()
    End Sub
End Class
End Namespace
