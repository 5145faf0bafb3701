' Keeps a table of Active Directory domains and forests in the application's backing store (a
' local ADODB file or SQL Server, chosen by BackEndDatabase) and uses it to fill forest and domain
' combo boxes. The loaders walk a forest's domains, resolve each domain's NetBIOS name and append
' a row per domain through an empty recordset opened on that table.
' GetADDomainListUsingContextFromForest also records each domain in the shared ConnectionTable
' through SaveInConnectionTableForEnumDomains. ReadExistingDomainConnections sets up
' ConnectionTable from an XML profile file. Every routine opens and closes its own connection, and
' each catches errors and writes them to the log instead of passing them on.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Windows.Forms
Imports System.Management
Imports Microsoft.Win32

Imports ZalvaVik
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common.mGlob


Imports Pelvera.Management.Hyper_V
Imports Hyper_V_Suite_Common.DBHandler
Imports Hyper_V_Suite_Common.HVCustomView
Imports Hyper_V_Suite_Common.SSEx

Partial Public Class ADConnectionManager

#Region " Declarations "
#Region " Constants "
#End Region
#End Region

#Region "Sub routines to Read existing domain connections in a dataset and Save /Check Domain Connections for Enum Domains"

#Region "Search and update Iterator Methods"
    ''' <summary>
    ''' Adds any domain of the current forest that is not yet in the domains table, then calls
    ''' GetConnectedForestEntries. Existing rows are never removed or changed here.
    ''' </summary>
    Public Shared Sub LoadADDomainListWithUpdater()
        Dim blnConnectionOpened As Boolean
        Dim objother As Object
        Dim objOtherRS As Object
        Dim objDE As New DirectoryEntry
        objother = Nothing
        objOtherRS = Nothing
        blnConnectionOpened = False
        Dim blnRecordsetOpened As Boolean = False
        Dim strSelect As String = String.Empty
        Try
            ' BackEndDatabase 0 uses the local HyperVMain.lst file through ADODB, 1 uses the SQL
            ' Server database; any other value opens nothing and blnConnectionOpened stays False.
            If BackEndDatabase = DatabaseOption.MDB Then
                ' The ADODB objects are created late-bound by ProgID. In the SQL branch
                ' OpenDBConnectionEx receives objother still set to Nothing.
                objother = CreateObject("ADODB.Connection")
                objOtherRS = CreateObject("ADODB.Recordset")
                'originally open
                blnConnectionOpened = OpenConnection(objother, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objother, GetSQLDBName())
            End If
            If blnConnectionOpened = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    ' The "where 1=2" filter returns no rows but gives a recordset with the
                    ' table's columns, which is enough for AddNew and Update. An optimistic lock
                    ' is used so the recordset can be written.
                    blnRecordsetOpened = OpenRecordSet(objOtherRS, "select * from [tblADDomains] where 1=2", objother, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordsetOpened = OpenRecordsetEx(objother, objOtherRS, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordsetOpened = True Then
                    ' Only the forest of the machine's current context is walked, with the
                    ' caller's own credentials.
                    Dim objForest As Forest = Forest.GetCurrentForest()
                    Dim objDomains As DomainCollection = objForest.Domains
                    For Each d As Domain In objDomains
                        Dim strNetBiosName As String = String.Empty
                        ' Empty strings for server, user and password ask for the NetBIOS name in
                        ' the current context.
                        strNetBiosName = GetNetBiosDomainName(d.Name.ToString, String.Empty, String.Empty, String.Empty, Nothing)

                        If BackEndDatabase = DatabaseOption.MDB Then
                            strSelect = "Select * from [tblADDomains] where [Domain Name]=" & Quotes(strNetBiosName)
                        Else
                            strSelect = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strNetBiosName)
                        End If
                        ' HasData runs a separate query for each domain, so a NetBIOS name already
                        ' stored is skipped and not inserted twice. IIf evaluates both arguments,
                        ' so CurrentPath and GetSQLDBName both run whatever the backend is.
                        If HasData(strSelect, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())) = False Then
                            If String.IsNullOrEmpty(strNetBiosName) = False Then
                                ' A domain whose NetBIOS name comes back empty is skipped even
                                ' when HasData found nothing.
                                objOtherRS.Addnew()
                                objOtherRS("Domain Name") = strNetBiosName
                                ' Forest Name is the forest's name, which
                                ' GetDomainsForSelectedForestComboAD filters on.
                                objOtherRS("Forest Name") = objForest.Name.ToString
                                objOtherRS.Update()
                            End If

                        End If
                    Next d
                    ' Runs only after every domain has been looked at, and only when the empty
                    ' recordset opened.
                    Call GetConnectedForestEntries()
                End If

                ' The recordset is closed before the connection that owns it. This happens whether
                ' or not the recordset opened.
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objOtherRS, True)
                Else
                    CloseRecordsetEx(objOtherRS)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objother)
            Else
                CloseDBConnectionEx(objother)
            End If


        Catch ex As Exception
            ' Err.Number and Err.Description are set from the caught exception, so the log shows
            ' the .NET error. Both objects are closed here as well, because the normal close steps
            ' in the Try were skipped.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainListWithUpdater")
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objOtherRS, True)
                CloseConnection(objother)
            Else
                CloseRecordsetEx(objOtherRS)
                CloseDBConnectionEx(objother)
            End If
        Finally
            ' Only the local references are dropped. Closing has already been done in the Try or
            ' in the Catch.
            If objother IsNot Nothing Then objother = Nothing
            If objOtherRS IsNot Nothing Then objOtherRS = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' For each forest in ForestConnectionTable marked "Connected", looks up stored credentials and
    ''' lists that forest's domains with them. ForestEnumUserName and ForestEnumPassword are shared
    ''' fields and keep the values of the last row processed.
    ''' </summary>
    Public Shared Sub GetConnectedForestEntriesWithUpdater()

        Dim strForestStatus As String = String.Empty
        Dim blnIsLogonContext As Boolean = False
        Dim strForestName As String = String.Empty
        Try
            If ForestConnectionTable.Rows.Count > 0 Then
                For Each objDataRow As DataRow In ForestConnectionTable.Rows
                    If objDataRow IsNot Nothing Then
                        ' Columns are read by position: 0 forest name, 2 logon-context flag, 3
                        ' user name, 5 status. Reordering the table's columns would break this.
                        ForestEnumUserName = objDataRow(3).ToString
                        strForestStatus = objDataRow(5).ToString
                        ' The column text is converted to Boolean on assignment, so a value other
                        ' than "True" or "False" throws and ends the loop through the Catch.
                        blnIsLogonContext = objDataRow(2).ToString
                        strForestName = objDataRow(0).ToString
                        ' The password is cleared for each row so a value found for an earlier
                        ' forest cannot be used for this one.
                        ForestEnumPassword = String.Empty
                        ' String.Equals is ordinal and case-sensitive, so "connected" or
                        ' "Connected " does not match.
                        If String.Equals(strForestStatus, "Connected") Then
                            FindCredentialsofForestConnectionManager(strForestName, ForestEnumUserName, ForestEnumPassword)
                            ' The domain listing runs only when both user name and password are
                            ' non-empty after the lookup. A forest with no stored password is
                            ' skipped without any log entry.
                            If String.IsNullOrEmpty(ForestEnumUserName) = False AndAlso String.IsNullOrEmpty(ForestEnumPassword) = False Then
                                Call GetADDomainListForConnectedEntries(False, blnIsLogonContext, strForestName, ForestEnumUserName, ForestEnumPassword)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetConnectedForestEntriesWithUpdater")
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' This will only select the current domain and its forest.  If a user selects a forest that is not
    ''' the current forest then there is no easy way to get the domain names in that forest (unless by using
    ''' powershell).  For this reason, we are currently only selecting the current domain and its forest.
    ''' </summary>
    ''' <param name="cboForest"></param>
    ''' <param name="ABOnlyDomains"></param>
    ''' <param name="ABWithRoot"></param>
    ''' <param name="AStr_SelPict"></param>
    ''' <param name="ABForced"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDomainsandForestComboAD(ByRef cboForest As ComboBox, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        ' With this handler, any runtime error jumps to L1, which logs it and resumes at L0, where
        ' the recordset and connection are closed.
        On Error GoTo L1
        Dim blnConnectionOpened, blnRecordsetOpened As Boolean
        Dim objother As Object = Nothing
        Dim objOtherRS As Object = Nothing
        blnConnectionOpened = False
        blnRecordsetOpened = False
        Dim strTblName As String = String.Empty
        ' The result is set to True here and is not changed afterward, including on the error
        ' path.
        GetDomainsandForestComboAD = True

        ' A forced refresh empties both the domains and servers tables. HasData then finds nothing
        ' and LoadADDomainList fills the domains table again.
        If ABForced Then
            If BackEndDatabase = DatabaseOption.MDB Then
                Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If

        ' In MDB mode strTblName stays empty and the table is plain tblADDomains. In SQL mode,
        ' with a prefix "P" from GetSQLTablesName, it becomes [PMainDBtblADDomains].
        If BackEndDatabase = DatabaseOption.SQL Then strTblName = GetSQLTablesName() & "MainDB"
        Dim strSelect As String = "Select * from [" & strTblName & "tblADDomains]"

        If HasData(strSelect, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())) = False Then
            Call LoadADDomainList()
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objother = CreateObject("ADODB.Connection")
            objOtherRS = CreateObject("ADODB.Recordset")
            'originally open
            blnConnectionOpened = OpenConnection(objother, CurrentPath("HyperVMain.lst", True))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            blnConnectionOpened = OpenDBConnectionEx(objother, GetSQLDBName())
        End If

        If blnConnectionOpened = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                ' A read-only forward-only cursor is enough, because rows are only read once in
                ' order.
                blnRecordsetOpened = OpenRecordSet(objOtherRS, "Select distinct * from tblADDomains", objother, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnRecordsetOpened = OpenRecordsetEx(objother, objOtherRS, "Select distinct * from [" & strTblName & "tblADDomains]")
            End If
            If blnRecordsetOpened = True Then
                While Not objOtherRS.EOF
                    ' "distinct *" still returns one row per domain, so a forest with three
                    ' domains comes back three times. The Contains check adds it to the combo only
                    ' once, and entries already in the combo are kept.
                    If cboForest.Items.Contains(objOtherRS("Forest Name").Value) = False Then
                        cboForest.Items.Add(objOtherRS("Forest Name").Value)
                    End If
                    objOtherRS.MoveNext()
                End While
            End If
        End If
' L0 is reached both after a normal run and after an error resumed from L1, so cleanup always runs
' before the function exits.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objOtherRS, True)
        Else
            CloseRecordsetEx(objOtherRS)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objother)
        Else
            CloseDBConnectionEx(objother)
        End If
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsandForestComboAD")
        Resume L0
    End Function

    ''' <summary>
    ''' Works like GetDomainsandForestComboAD but lists the domain names stored for one forest. The
    ''' same ABForced clearing and repopulation happen first.
    ''' </summary>
    Public Shared Function GetDomainsForSelectedForestComboAD(ByVal strForestName As String, ByRef cbodomain As ComboBox, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim blnConnectionOpened, blnRecordsetOpened As Boolean
        Dim objother As Object = Nothing
        Dim objOtherRS As Object = Nothing
        blnConnectionOpened = False
        blnRecordsetOpened = False
        Dim strTblName As String = String.Empty
        GetDomainsForSelectedForestComboAD = True

        If ABForced Then
            If BackEndDatabase = DatabaseOption.MDB Then
                Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "")
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName(), "")
            End If
        End If

        If BackEndDatabase = DatabaseOption.SQL Then strTblName = GetSQLTablesName() & "MainDB"
        Dim strSelect As String = "Select * from [" & strTblName & "tblADDomains]"

        If HasData(strSelect, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())) = False Then
            Call LoadADDomainList()
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            objother = CreateObject("ADODB.Connection")
            objOtherRS = CreateObject("ADODB.Recordset")
            'originally open
            blnConnectionOpened = OpenConnection(objother, CurrentPath("HyperVMain.lst", True))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            blnConnectionOpened = OpenDBConnectionEx(objother, GetSQLDBName())
        End If

        If blnConnectionOpened = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                ' The forest name is compared exactly as passed, after Quotes, so it must match
                ' the stored Forest Name value. An unknown forest gives an empty recordset and
                ' leaves the combo unchanged.
                blnRecordsetOpened = OpenRecordSet(objOtherRS, "Select distinct * from tblADDomains where [Forest Name]=" & Quotes(strForestName), objother, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnRecordsetOpened = OpenRecordsetEx(objother, objOtherRS, "Select distinct * from [" & strTblName & "tblADDomains] where [Forest Name]=" & Quotes(strForestName))
            End If
            If blnRecordsetOpened = True Then
                While Not objOtherRS.EOF
                    ' Names already in the combo are not added again. Nothing is removed from it,
                    ' so items from an earlier forest remain unless the caller clears them.
                    If cbodomain.Items.Contains(objOtherRS("Domain Name").Value) = False Then
                        cbodomain.Items.Add(objOtherRS("Domain Name").Value)
                    End If
                    objOtherRS.MoveNext()
                End While
            End If
        End If
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objOtherRS, True)
        Else
            CloseRecordsetEx(objOtherRS)
        End If
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objother)
        Else
            CloseDBConnectionEx(objother)
        End If
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsForSelectedForestComboAD")
        Resume L0
    End Function

    ''' <summary>
    ''' Loads the saved connection profiles from an XML file into the shared ConnectionTable. A
    ''' missing file or a file with no tables leaves ConnectionTable as it was.
    ''' </summary>
    Public Shared Sub ReadExistingDomainConnections(ByVal strFilePath As String)
        Dim dtstUserProfile As New DataSet("CONNECTIONPROFILE")
        Dim rows() As DataRow
        Try
            If System.IO.File.Exists(strFilePath) = False Then Exit Sub
            dtstUserProfile.ReadXml(strFilePath)

            If dtstUserProfile.Tables.Count <= 0 Then Exit Sub

            If dtstUserProfile.Tables.Count > 0 Then
                ' If the file has no table named "Profile Details", ConnectionTable becomes
                ' Nothing, and the next member access goes to the Catch, which logs it.
                ConnectionTable = dtstUserProfile.Tables("Profile Details")
                If ConnectionTable.Columns.Contains("Domain Name") Then
                    ' The key on Domain Name is what lets SaveInConnectionTableForEnumDomains use
                    ' Rows.Contains. If the file holds the same domain twice, setting the key
                    ' throws and is logged.
                    ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                End If
                rows = ConnectionTable.Select("[Domain Name]<>''")
                For Each row As DataRow In rows

                Next

            End If

            If ConnectionTable.Rows.Count <= 0 Then Exit Sub

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ReadExistingDomainConnections")
        Finally
            rows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds or replaces one domain entry in ConnectionTable and returns whether it was stored. The
    ''' password is not kept in ConnectionTable. It goes to SaveInTempTable, and only when
    ''' credentials are not marked as saved.
    ''' </summary>
    Public Shared Function SaveInConnectionTableForEnumDomains(ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, _
    ByVal IsLogonContext As Boolean, ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional ByVal IsEditMode As Boolean = False) As Boolean

        Dim rowNew As DataRow
        Dim rowModify As DataRow
        Dim rows() As DataRow
        Dim row As DataRow
        Dim bRet As Boolean = True

        Try

            ' When the table has no rows and no columns, the seven-column schema is built here
            ' with Domain Name as key. A table that already has columns but no rows gets the new
            ' row without that key being set again.
            If ConnectionTable.Rows.Count <= 0 Then
                If ConnectionTable.Columns.Count = 0 Then
                    ConnectionTable.Columns.Add("Domain Name", System.Type.GetType("System.String"))
                    ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                    ConnectionTable.Columns.Add("Option Selected", System.Type.GetType("System.Int32"))
                    ConnectionTable.Columns.Add("Is LogonContext", System.Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("User Name", System.Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Is Credential Saved", System.Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("Connection Status", System.Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Forest Name", System.Type.GetType("System.String"))
                End If
                rowNew = ConnectionTable.NewRow()
                rowNew.Item("Domain Name") = DomainName

                rowNew.Item("Option Selected") = OptionSelected
                rowNew.Item("Is LogonContext") = IsLogonContext
                rowNew.Item("User Name") = Username
                rowNew.Item("Is Credential Saved") = IsSaveAplet
                rowNew.Item("Connection Status") = Status
                rowNew.Item("Forest Name") = ForestName
                ConnectionTable.Rows.Add(rowNew)
                rowNew = Nothing
                ' IsSaveAplet True means the credentials are flagged as saved, and SaveInTempTable
                ' is not called. False sends the user name and password to SaveInTempTable.
                If IsSaveAplet = False Then
                    SaveInTempTable(DomainName, Username, password, IsLogonContext)
                End If
            Else
                ' The key is set again before each lookup because ConnectionTable may have been
                ' replaced elsewhere, for example by ReadExistingDomainConnections.
                ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                If ConnectionTable.Rows.Contains(DomainName) Then
                    ' In edit mode the old row is removed and a new one is added, so every column
                    ' takes the new values.
                    If IsEditMode Then
                        rows = Nothing
                        rows = ConnectionTable.Select("[Domain Name]=" & Quotes(DomainName))
                        For Each row In rows
                            ConnectionTable.Rows.Remove(row)
                        Next row
                    Else
                        ' Outside edit mode a duplicate is refused. If DOM1 exists and IsEditMode
                        ' is False, no row is added, SaveInTempTable is not called and the
                        ' function returns False.
                        bRet = False
                    End If
                End If
                If bRet Then
                    rowModify = ConnectionTable.NewRow()
                    rowModify.Item("Domain Name") = DomainName

                    rowModify.Item("Option Selected") = OptionSelected
                    rowModify.Item("Is LogonContext") = IsLogonContext
                    rowModify.Item("User Name") = Username
                    rowModify.Item("Is Credential Saved") = IsSaveAplet
                    rowModify.Item("Connection Status") = Status
                    rowModify.Item("Forest Name") = ForestName
                    ConnectionTable.Rows.Add(rowModify)
                    rowModify = Nothing
                    If IsSaveAplet = False Then
                        SaveInTempTable(DomainName, Username, password, IsLogonContext)
                    End If
                End If
            End If
            ' AcceptChanges marks all added and removed rows as committed, so the table keeps no
            ' pending row states.
            ConnectionTable.AcceptChanges()
            SaveInConnectionTableForEnumDomains = bRet

        Catch ex As Exception
            ' When an exception is thrown, the function name is never assigned, so the function
            ' returns False.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInConnectionTableForEnumDomains")
        End Try

    End Function

    ''' <summary>
    ''' Lists the domains of a forest into tblADDomains and ConnectionTable. The forest is found
    ''' through a named domain controller when strDcName is given, and otherwise is the current
    ''' forest.
    ''' </summary>
    Public Shared Sub GetADDomainListUsingContextFromForest(blnCleanUp As Boolean, blnIsCurrentDomain As Boolean, strDcName As String, _
                                                           UserName As String, Password As String, IsLogonContext As Boolean)
        Dim blnConnectionOpened As Boolean
        Dim objDomains As DomainCollection
        Dim objDomain As Domain
        Dim objOther As Object
        Dim objOtherRS As Object
        Dim objDE As New DirectoryEntry
        objOther = Nothing
        objOtherRS = Nothing
        blnConnectionOpened = False
        Dim objforest As Forest
        Dim blnRecordsetOpened As Boolean = False
        Dim dccontext As DirectoryContext
        Dim strNetBiosName As String
        Try
            'It clears tblADDomains, because the Connection Settings window always calls this function.
            If blnCleanUp Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Else
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                End If
            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                objOther = CreateObject("ADODB.Connection")
                objOtherRS = CreateObject("ADODB.Recordset")
                'originally open
                blnConnectionOpened = OpenConnection(objOther, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objOther, GetSQLDBName())
            End If
            If blnConnectionOpened = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    blnRecordsetOpened = OpenRecordSet(objOtherRS, "select * from [tblADDomains] where 1=2", objOther, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordsetOpened = OpenRecordsetEx(objOther, objOtherRS, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordsetOpened = True Then
                    ' With a domain controller name, the forest is found through that server. The
                    ' explicit user name and password are used only when both are non-empty;
                    ' otherwise the current credentials are used.
                    If String.IsNullOrEmpty(strDcName) = False Then
                        If String.IsNullOrEmpty(UserName) = False AndAlso String.IsNullOrEmpty(Password) = False Then
                            dccontext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                        Else
                            dccontext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                        End If
                        ' Forest.GetForest throws if the server cannot be reached or the
                        ' credentials are refused. The Catch then logs the error and closes the
                        ' connection.
                        objforest = Forest.GetForest(dccontext)
                    Else
                        objforest = Forest.GetCurrentForest()
                    End If

                    objDomains = objforest.Domains
                    For Each objDomain In objDomains
                        strNetBiosName = String.Empty
                        ' The same server and credentials are passed on, so the NetBIOS name is
                        ' resolved in the same context as the forest.
                        strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString, strDcName, UserName, Password, Nothing)

                        If String.IsNullOrEmpty(strNetBiosName) = False Then
                            ' No HasData check is made here, unlike LoadADDomainListWithUpdater.
                            ' Without blnCleanUp, a domain already in the table is added again.
                            objOtherRS.Addnew()
                            objOtherRS("Domain Name") = strNetBiosName
                            objOtherRS("Forest Name") = objforest.Name.ToString
                            objOtherRS.Update()
                            ' Each domain is recorded as "Not Connected", with option 0 and logon
                            ' context True. Credentials are marked saved, so no password is
                            ' stored. Because IsEditMode is False, an existing entry for the
                            ' domain is kept and the False result is ignored.
                            Call SaveInConnectionTableForEnumDomains(strNetBiosName, objforest.Name.ToString, 0, True, "", True, "Not Connected", "", False)

                        End If
                    Next objDomain
                End If
                ' The recordset is closed whether or not it opened, and before its connection.
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objOtherRS, True)
                Else
                    CloseRecordsetEx(objOtherRS)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objOther)
            Else
                CloseDBConnectionEx(objOther)
            End If
        Catch ex As Exception
            ' Errors are logged and the database objects are closed. Domains added before the
            ' failure stay in both the table and ConnectionTable.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingContextFromForest")
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objOtherRS, True)
                CloseConnection(objOther)
            Else
                CloseRecordsetEx(objOtherRS)
                CloseDBConnectionEx(objOther)
            End If
        Finally
            If objOther IsNot Nothing Then objOther = Nothing
            If objOtherRS IsNot Nothing Then objOtherRS = Nothing
        End Try
    End Sub

#End Region

End Class
