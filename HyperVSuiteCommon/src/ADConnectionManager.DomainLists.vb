' Fills the back-end domain and server tables from Active Directory and drives the
' forest-connection grid. Each domain loader opens an ADODB connection to the MDB file or the SQL
' database, picked by BackEndDatabase. It then opens an empty recordset on the domains table to
' append into, walks the forest's domains, and turns each DNS name into a NetBIOS name through
' GetNetBiosDomainName before inserting it. The computer loader queries Active Directory only when
' the servers table has no rows for the domain. MakeNewForestConnection shows the forest dialog
' and then redraws the grid through LoadExistingForestConnection, while MakeForestBinding tests
' whether an LDAP bind to a DC succeeds.
Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Makes sure the servers table holds the computers of one domain, enumerating Active Directory
    ''' only when no cached rows exist. The result turns True as soon as the domain name is chosen,
    ''' so an exception after that point is logged but the caller still gets True. An exception
    ''' before it leaves the default False.
    ''' </summary>
    Public Shared Function GetADComputersInDomainForCombo(ByVal strDCName As String, ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, ByRef ANodeDomain As String, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        Dim blnRetValue As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim oChildNode As New TreeNode

        Dim strDomainName As String
        Dim strSQLTable As String
        Dim strDatabase As String
        Dim strServerQuery As String
        Dim objDict As Dictionary(Of String, String)

        Try
            ' The tree-node domain wins only when ABWithRoot is True and ANodeDomain is set.
            ' Otherwise the optional AStr_DomainName is used, which defaults to an empty string.
            If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                strDomainName = ANodeDomain
            Else
                strDomainName = AStr_DomainName
            End If
            blnRetValue = True
            processupdater.OnProcessStatusUpdate("Enumerating servers....")
            processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strDomainName)

            strSQLTable = ""
            ' For SQL the physical table name is the shared prefix plus "MainDB" plus the logical
            ' name, so the query reads [prefixMainDBtblADServers]. For MDB the prefix stays empty
            ' and it reads [tblADServers].
            If BackEndDatabase = DatabaseOption.SQL Then
                strSQLTable = GetSQLTablesName() & "MainDB"
            End If

            ' Single quotes are doubled so a name such as O'Neil becomes 'O''Neil' and stays
            ' inside the string literal.
            strServerQuery = "Select * from [" & strSQLTable & "tblADServers] where [Domain Name]=" & "'" & Replace(strDomainName, "'", "''") & "'"

            strDatabase = IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())

            ' Any existing row for the domain counts as a complete cache, so a domain whose
            ' servers were saved once is not enumerated again here.
            If Not HasData(strServerQuery, strDatabase) Then
                'Enumerate servers in a domain
                objDict = EnumerateComputersTreeNode(strDomainName, UserName, Password, LocalBinding)
                ' A cancelled enumeration may have stopped part-way, so its partial result is not
                ' written and the next call will enumerate again.
                If isCancelled = False Then
                    SaveADComputerListToDB(strDomainName, objDict)
                End If
            End If
            processupdater.OnProcessStatusUpdate("Loading computers...")
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADComputersInDomainForCombo")
        End Try
        Return blnRetValue
    End Function

    ''' <summary>
    ''' Adds every NetBIOS domain name of the current forest to the domains table if it is not
    ''' already there, and registers each one in ConnectionTable as "Not Connected". It then also
    ''' copies into the table any non-empty domain names already held in ConnectionTable. Errors are
    ''' logged, not rethrown.
    ''' </summary>
    Public Shared Sub LoadADDomainList()
        Dim objDomainEntry As DirectoryEntry = New DirectoryEntry
        Dim blnRecordSetOpened As Boolean
        Dim blnConnectionOpened As Boolean
        Dim strNetBiosName As String
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnHasData As Boolean
        Dim strSearchQuery As String = String.Empty
        Dim strDatabase As String
        Dim strXmlPath As String = String.Empty

        Try
            strXmlPath = Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml")

            ' The MDB path creates the ADODB objects here, while the SQL helper OpenDBConnectionEx
            ' is handed the empty reference to fill in.
            If BackEndDatabase = DatabaseOption.MDB Then
                'manipulation code to the back-end database
                objCn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                blnConnectionOpened = OpenConnection(objCn, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objCn, GetSQLDBName())
            End If
            If blnConnectionOpened = True Then
                'Load a list of managed objects...
                If BackEndDatabase = DatabaseOption.MDB Then
                    ' The always-false "where 1=2" returns no rows, so the recordset only supplies
                    ' the table's columns for AddNew/Update appends without loading existing data.
                    blnRecordSetOpened = OpenRecordSet(objRs, "select * from [tblADDomains] where 1=2", objCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordSetOpened = OpenRecordsetEx(objCn, objRs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordSetOpened = True Then
                    ' Domains come from the forest of the machine's own logon context, not from
                    ' any saved connection.
                    Dim objForest As Forest = Forest.GetCurrentForest
                    Dim objDomains As DomainCollection = objForest.Domains
                    Dim objDomain As Domain

                    For Each objDomain In objDomains
                        strNetBiosName = String.Empty
                        ' No forest name is passed, so the lookup binds to the default RootDSE. On
                        ' failure it returns an empty string, and the empty check below then skips
                        ' the insert.
                        strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString, String.Empty, String.Empty, String.Empty, Nothing)

                        ' The lookup compares against the upper-cased NetBIOS name, while the
                        ' insert below stores the name in the case the lookup returned.
                        strSearchQuery = If(BackEndDatabase = DatabaseOption.MDB, "Select * from [tblADDomains] where [Domain Name]=" & Quotes(strNetBiosName.ToUpper), "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strNetBiosName.ToUpper))

                        strDatabase = IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())

                        blnHasData = HasData(strSearchQuery, strDatabase)
                        If blnHasData = False Then
                            If Not String.IsNullOrEmpty(strNetBiosName) Then
                                objRs.Addnew()
                                objRs("Domain Name") = strNetBiosName
                                objRs.Update()
                            End If
                        End If
                        ' This runs for every domain, inserted or not, so each domain of the
                        ' forest gets an entry in the shared connection table marked "Not
                        ' Connected".
                        SaveInConnectionTableForEnumDomains(strNetBiosName, objForest.Name.ToString, 0, True, "", True, "Not Connected", "", False)
                    Next

                    'Check the data in the connection table at tree enumeration level  
                    If ConnectionTable.Rows.Count > 0 Then
                        If ConnectionTable.Columns.Contains("Domain Name") Then
                            ' The primary key on Domain Name is only set when that column exists.
                            ' Rows whose Domain Name is an empty string are filtered out by the
                            ' Select below.
                            ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                        End If
                        Dim SelectedRows() As DataRow
                        Dim currentRow As DataRow
                        Dim strKey As String
                        SelectedRows = ConnectionTable.Select("[Domain Name]" & "<>''")

                        For Each currentRow In SelectedRows
                            strKey = currentRow.Item("Domain Name")
                            strSearchQuery = If(BackEndDatabase = DatabaseOption.MDB, "Select * from [tblADDomains] where [Domain Name]=" & Quotes(strKey.ToUpper), "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strKey.ToUpper))
                            strDatabase = IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName())
                            blnHasData = HasData(strSearchQuery, strDatabase)
                            If blnHasData = False Then
                                If Not String.IsNullOrEmpty(strKey) Then
                                    objRs.Addnew()
                                    ' Names taken from ConnectionTable are stored upper-cased,
                                    ' e.g. "corp" is saved as "CORP".
                                    objRs("Domain Name") = strKey.ToUpper
                                    objRs.Update()
                                End If
                            End If
                        Next
                    End If
                End If

                ' The recordset is closed whether or not it opened, and the connection whether or
                ' not it opened, on this success path.
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
            ' The Finally block still runs after Exit Sub. It only drops the references; closing
            ' the recordset and connection happens on this success path, or in Catch on error.
            Exit Sub
        Catch ex As Exception
            ' The open flags decide what to close here, so a failure while opening does not try to
            ' close an object that never opened.
            If blnRecordSetOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If blnConnectionOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(objCn)
                Else
                    CloseDBConnectionEx(objCn)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainList")
        Finally
            If Not objCn Is Nothing Then
                objCn = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Like LoadADDomainList, but also stores the forest's DNS name as Forest Name. Instead of merging
    ''' ConnectionTable, it calls GetConnectedForestEntries.
    ''' </summary>
    Public Shared Sub LoadADDomainList_te()
        ' Unlike LoadADDomainList, the existence check below uses the NetBIOS name exactly as
        ' returned, without upper-casing it.
        Dim objDomainEntry As DirectoryEntry = New DirectoryEntry
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnConnectionOpened As Boolean
        Dim strNetBiosName As String
        Dim blnRecordSetOpened As Boolean
        Dim blnSuccess As Boolean
        Dim strSearchQuery As String = String.Empty
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        Dim MyForest As System.DirectoryServices.ActiveDirectory.Forest
        Dim objDomains As System.DirectoryServices.ActiveDirectory.DomainCollection


        Try
            If BackEndDatabase = DatabaseOption.MDB Then
                'manipulation code to the back-end database
                objCn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                blnConnectionOpened = OpenConnection(objCn, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objCn, GetSQLDBName())
            End If
            If blnConnectionOpened = True Then
                'Load a list of managed objects...
                If BackEndDatabase = DatabaseOption.MDB Then
                    blnRecordSetOpened = OpenRecordSet(objRs, "select * from [tblADDomains] where 1=2", objCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordSetOpened = OpenRecordsetEx(objCn, objRs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordSetOpened = True Then
                    MyForest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest
                    objDomains = MyForest.Domains
                    For Each objDomain In objDomains
                        strNetBiosName = String.Empty
                        strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString, String.Empty, String.Empty, String.Empty, Nothing)
                        strSearchQuery = If(BackEndDatabase = DatabaseOption.MDB, "Select * from [tblADDomains] where [Domain Name]=" & Quotes(strNetBiosName), "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strNetBiosName))
                        blnSuccess = HasData(strSearchQuery, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName()))
                        If blnSuccess = False Then
                            If Not String.IsNullOrEmpty(strNetBiosName) Then
                                objRs.Addnew()
                                objRs("Domain Name") = strNetBiosName
                                ' Forest Name is filled from the current forest's DNS name, so
                                ' every row added in this loop carries the same forest value.
                                objRs("Forest Name") = MyForest.Name.ToString
                                objRs.Update()
                            End If
                        End If
                    Next
                    ' Runs only when the recordset opened, after all of the forest's domains have
                    ' been processed.
                    GetConnectedForestEntries()
                End If

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
            Exit Sub
        Catch ex As Exception
            If blnRecordSetOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If blnConnectionOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(objCn)
                Else
                    CloseDBConnectionEx(objCn)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainList")
        Finally
            If Not objCn Is Nothing Then
                objCn = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds or extends the domains table from a forest reached through a given DC, or from the
    ''' current forest when no DC is given. When blnCleanUp is True the table is emptied first. No
    ''' existence check is made, so each non-empty NetBIOS name is appended as a new row.
    ''' </summary>
    Public Shared Sub GetADDomainListUsingContext(ByVal blnCleanUp As Boolean, ByVal blnIsCurrentDomain As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String)
        Dim objDomainEntry As DirectoryEntry = New DirectoryEntry
        Dim blnConnectionOpened As Boolean
        Dim objCn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim strNetBiosName As String
        Dim blnRecordSetOpened As Boolean
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        Dim ADContext As System.DirectoryServices.ActiveDirectory.DirectoryContext
        Dim objForest As System.DirectoryServices.ActiveDirectory.Forest
        Dim objDomains As System.DirectoryServices.ActiveDirectory.DomainCollection

        Try
            If Not String.IsNullOrEmpty(strDcName) Then
                ' Credentials are used only when both user name and password are non-empty.
                ' Otherwise the context binds to the DC with the caller's own identity.
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    ADContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                Else
                    ADContext = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, strDcName)
                End If
                ' The forest is resolved before any cleanup, so if the DC cannot be reached the
                ' exception skips the table wipe and existing rows survive.
                objForest = System.DirectoryServices.ActiveDirectory.Forest.GetForest(ADContext)
            Else
                objForest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest
            End If
            objDomains = objForest.Domains
            ' The MDB file and the SQL table are emptied through different helpers, and the SQL
            ' table name is built with the same prefix scheme as the other loaders.
            If blnCleanUp = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Else
                    'Delete data from the domains table
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                objCn = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                blnConnectionOpened = OpenConnection(objCn, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnConnectionOpened = OpenDBConnectionEx(objCn, GetSQLDBName())
            End If
            If blnConnectionOpened = True Then
                'Load a list of managed objects...
                If BackEndDatabase = DatabaseOption.MDB Then
                    blnRecordSetOpened = OpenRecordSet(objRs, "select * from [tblADDomains] where 1=2", objCn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRecordSetOpened = OpenRecordsetEx(objCn, objRs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If
                If blnRecordSetOpened = True Then
                    For Each objDomain In objDomains
                        strNetBiosName = String.Empty
                        ' The DC name is passed as the forest argument, so GetNetBiosDomainName
                        ' resolves a PDC from it and binds there with the same credentials.
                        strNetBiosName = GetNetBiosDomainName(objDomain.Name.ToString, strDcName, UserName, Password, Nothing)
                        If Not String.IsNullOrEmpty(strNetBiosName) Then
                            objRs.Addnew()
                            objRs("Domain Name") = strNetBiosName
                            ' The forest's DNS name comes from the forest object resolved above,
                            ' so rows loaded through a remote DC record that DC's forest.
                            objRs("Forest Name") = objForest.Name.ToString
                            objRs.Update()
                        End If
                    Next
                End If

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCn)
            Else
                CloseDBConnectionEx(objCn)
            End If
            Exit Sub
        Catch ex As Exception
            If blnRecordSetOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If blnConnectionOpened Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(objCn)
                Else
                    CloseDBConnectionEx(objCn)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingContext")
        Finally
            If Not objCn Is Nothing Then
                objCn = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps a DNS domain name to its NetBIOS name by finding the domain's crossRef object under the
    ''' Partitions container of the configuration partition. When no matching crossRef exists, the
    ''' DNS name itself is returned. When any step throws, a message box is shown, the error is
    ''' logged and an empty string is returned.
    ''' </summary>
    Public Shared Function GetNetBiosDomainName(ByVal dnsDomainName As String, ByVal strForestName As String, ByVal UserName As String, ByVal Password As String, Optional ByVal ParentWindow As IWin32Window = Nothing) As String
        Dim searcher As DirectorySearcher = Nothing
        Dim rootDSE As DirectoryEntry = Nothing
        Dim result As SearchResult
        Dim strResult As String = String.Empty
        Dim partitionsDE As DirectoryEntry = Nothing
        Dim strDomainDCName As String = String.Empty
        Dim configurationNamingContext As String = String.Empty

        Try
            If Not String.IsNullOrEmpty(strForestName) Then
                ' With a forest name a specific DC is targeted. Without one, strDomainDCName stays
                ' empty and every bind below falls back to serverless LDAP paths.
                strDomainDCName = GetPDCName(strForestName, False)
                If Not String.IsNullOrEmpty(strDomainDCName) Then
                    strDomainDCName = strDomainDCName.Replace("\\", "").Trim
                End If
            End If

            If Not String.IsNullOrEmpty(strDomainDCName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    ' ServerBind tells ADSI the path names a specific server, matching the
                    ' explicit DC in the path.
                    rootDSE = New DirectoryEntry("LDAP://" & strDomainDCName & "/RootDSE", UserName, Password, AuthenticationTypes.ServerBind)
                Else
                    rootDSE = New DirectoryEntry("LDAP://" & strDomainDCName & "/RootDSE")
                End If
            Else
                rootDSE = New DirectoryEntry("LDAP://RootDSE")
            End If

            ' Throws if RootDSE cannot be bound or lacks the attribute, which goes to the Catch
            ' and yields an empty result.
            configurationNamingContext = rootDSE.Properties.Item("configurationNamingContext")(0).ToString()

            If Not String.IsNullOrEmpty(strDomainDCName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    partitionsDE = New DirectoryEntry("LDAP://" & strDomainDCName & "/" + "cn=Partitions," + configurationNamingContext, UserName, Password)
                Else
                    partitionsDE = New DirectoryEntry("LDAP://" & strDomainDCName & "/" + "cn=Partitions," + configurationNamingContext)
                End If
            Else
                partitionsDE = New DirectoryEntry("LDAP://" + "cn=Partitions," + configurationNamingContext)
            End If

            searcher = New DirectorySearcher(partitionsDE)
            ' crossRef objects sit directly under Partitions, so a one-level search is enough, and
            ' only netbiosname is fetched.
            searcher.SearchScope = SearchScope.OneLevel
            searcher.PropertiesToLoad.Add("netbiosname")
            ' Matches the crossRef whose dnsRoot equals the DNS name and that has a NetBIOS name
            ' set. The name is placed into the filter as given.
            searcher.Filter = "(&(objectcategory=Crossref)(dnsRoot=" & dnsDomainName & ")(netBIOSName=*))"

            result = searcher.FindOne()

            If Not result Is Nothing Then
                strResult = result.Properties("netbiosname")(0).ToString()
            Else
                ' No matching crossRef: the DNS name itself is used, e.g. "ad.example.org" stays
                ' "ad.example.org" rather than becoming empty.
                strResult = dnsDomainName
            End If
        Catch ex As Exception
            ' The message is shown modal to ParentWindow when one is supplied, otherwise as an
            ' ownerless message box.
            If Not ParentWindow Is Nothing Then
                MessageBox.Show(ParentWindow, ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetNetbiosDomainName")
        Finally
            ' The searcher and both directory entries are disposed on every path, including the
            ' early exception after RootDSE was created.
            If Not searcher Is Nothing Then searcher.Dispose()
            If Not partitionsDE Is Nothing Then partitionsDE.Dispose()
            If Not rootDSE Is Nothing Then rootDSE.Dispose()
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Opens the forest dialog in add mode and refreshes the grid only when the dialog returns OK.
    ''' Cancel leaves the grid unchanged.
    ''' </summary>
    Public Shared Sub MakeNewForestConnection(ByVal dgGrid As DataGridView)
        Try
            Dim FRMConnect As New frmForestEnumeration
            FRMConnect.OperationMode = ModeOfOperation.AddMode
            Dim dlgResult As DialogResult = FRMConnect.ShowDialog()
            If dlgResult = Windows.Forms.DialogResult.OK Then
                LoadExistingForestConnection(dgGrid)
                Exit Sub
            End If
        Catch objException As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeNewForestConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the grid from ForestConnectionTable, one row per entry with a non-empty DC Name,
    ''' showing DC, user, the password text built by SetPassWordChar, and a coloured connection
    ''' status.
    ''' </summary>
    Public Shared Sub LoadExistingForestConnection(ByRef dgStore As DataGridView)
        Dim drAllConnection() As DataRow
        Try
            Dim rowRow As Integer
            Dim drConnectionRow As DataRow
            Dim strPwWord As String

            Try
                ' Clearing happens in both branches, so an empty table yields an empty grid. The
                ' Exit Sub still passes through the outer Finally.
                If ForestConnectionTable.Rows.Count <= 0 Then
                    dgStore.Rows.Clear()
                    Exit Sub
                Else
                    dgStore.Rows.Clear()
                    ' Rows whose DC Name is an empty string are skipped and get no grid line.
                    drAllConnection = ForestConnectionTable.Select("[DC Name]" & "<>" & Quotes(""))
                    rowRow = 0
                End If

                'add entries into the datagrid by making options enabled
                For Each drConnectionRow In drAllConnection
                    ' Because the grid was just cleared, the row added here sits at index rowRow,
                    ' which keeps the counter and the Rows(rowRow) writes aligned.
                    dgStore.Rows.Add()
                    dgStore.Rows(rowRow).Cells("forestDCName").Value = drConnectionRow.Item("DC Name").ToString
                    dgStore.Rows(rowRow).Cells("forestUserName").Value = drConnectionRow.Item("User Name").ToString
                    strPwWord = String.Empty
                    ' strPwWord starts empty and is filled by SetPassWordChar for this user and DC
                    ' before being shown in the password cell.
                    SetPassWordChar(drConnectionRow.Item("User Name").ToString, strPwWord, drConnectionRow.Item("DC Name").ToString)
                    dgStore.Rows(rowRow).Cells("forestPassword").Value = strPwWord
                    dgStore.Rows(rowRow).Cells("forestConnectionStatus").Value = drConnectionRow.Item("Connection Status").ToString

                    ' Only the exact, case-sensitive text "Connected" is shown in green. Any other
                    ' status, such as "Not Connected" or "connected", is shown in red.
                    If String.Equals(drConnectionRow.Item("Connection Status").ToString, "Connected") Then
                        dgStore.Rows(rowRow).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                    Else
                        dgStore.Rows(rowRow).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
                    End If
                    rowRow = rowRow + 1
                Next
                dgStore.Refresh()
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingForestConnection")
            End Try
        Finally
            drAllConnection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the constructed RootDSE entry binds and reports a non-empty name.
    ''' Every failure shows a message, is logged, and returns False.
    ''' </summary>
    Public Shared Function MakeForestBinding(ByVal strDCName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing) As Boolean
        Dim blnSuccess As Boolean = False
        Dim objDe As DirectoryEntry
        Try
            ' In non-local mode the path and credentials follow what is supplied: DC with both
            ' credentials uses ServerBind, DC alone binds as the caller, and no DC binds to the
            ' default RootDSE.
            If Not IsLocal Then
                If Not String.IsNullOrEmpty(strDCName) Then
                    If Not String.IsNullOrEmpty(Username) AndAlso Not String.IsNullOrEmpty(Password) Then
                        objDe = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE", Username, Password, AuthenticationTypes.ServerBind)
                    Else
                        objDe = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
                    End If
                Else
                    objDe = New DirectoryEntry("LDAP://RootDSE")
                End If
            Else
                ' Local mode always uses the DC path without credentials, ignoring any user name
                ' and password passed in.
                objDe = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
            End If

            If Not objDe Is Nothing Then
                ' Reading Name is what makes the bind happen, because the DirectoryEntry
                ' constructor does not contact the server. A failed bind throws here and goes to
                ' the catch. A bound entry always has a name, so a True result just means the
                ' bind did not throw.
                If Not objDe.Name Is Nothing Then
                    If Not String.IsNullOrEmpty(objDe.Name) Then
                        blnSuccess = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Err.Number carries the exception's error code. Two specific codes get fixed
            ' messages, and any other shows the exception's own text.
            If Err.Number = -2147467259 Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ElseIf Err.Number = -2147023677 Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "Logon failure : unknown username or bad password", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Logon failure : unknown username or bad password", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeForestBinding for DC=" & strDCName)
            ' Explicitly reset so a failure is reported as False even though the flag could only
            ' have been set after a successful bind.
            blnSuccess = False
        End Try
        Return blnSuccess
    End Function

End Class
