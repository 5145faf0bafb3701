' Loads Active Directory domains and their computers into a TreeView and a backing database, and
' keeps per-domain connection and credential profiles in two shared DataTables. GetADDomainsEX
' reads the cached domain table and adds one tree node per domain. The cache can be an MDB file or
' a SQL database, as BackEndDatabase selects. The ADComputers functions first check whether the
' server table already holds rows for a domain; only if not do they call
' EnumerateComputersTreeNode to query the directory and SaveADComputerListToDB to cache the
' result. SaveInConnectionTable writes one row per domain to ConnectionTable and, when credentials
' are not flagged as saved, mirrors them into TempProfileTable through SaveInTempTable.
Imports Pelvera.Management
Imports System.IO
Imports System.DirectoryServices
Imports System.Windows.Forms
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Cryptography

Partial Public Class ADConnectionManager

#Region "Get Domains "

    ''' <summary>
    ''' Reads the cached domain list and adds one node per domain, under ATree's first node when
    ''' ABWithRoot is set or at the tree's top level otherwise. The result is set True up front and
    ''' never changed, so it reports no failure. Errors are logged by the handler at L1, which
    ''' resumes at L0 to close the recordset and connection.
    ''' </summary>
    Public Shared Function GetADDomainsEX(ByRef ATree As TreeView, _
                                 ByRef ABOnlyDomains As Boolean, _
                                 ByRef ABWithRoot As Boolean, _
                                 ByRef AStr_SelPict As String, _
                                 ByRef ABForced As Boolean) As Boolean

        On Error GoTo L1
        Dim blnOpenConnection As Boolean
        Dim blnOpenRecordset As Boolean
        Dim AdoCn As Object = Nothing
        Dim adors As Object = Nothing
        Dim ANode As TreeNode = New TreeNode

        blnOpenConnection = False
        blnOpenRecordset = False
        GetADDomainsEX = True

        ' ABForced empties both the domain and the server table of the active back end. Because
        ' tblADServers is emptied too, the cache test in the ADComputers functions finds no rows,
        ' so every domain's computers get enumerated again.
        If ABForced = True Then
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.Zap("tblADDomains", mGlob.CurrentPath("HyperVMain.lst"))
                mGlob.Zap("tblADServers", mGlob.CurrentPath("HyperVMain.lst"))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName())
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName())
            End If
        End If

        Dim strSQLDBPrefix As String = String.Empty

        ' Only SQL table names carry the "MainDB" part, giving the GetSQLTablesName() prefix
        ' followed by MainDBtblADDomains; the MDB query below uses the bare table name.
        If BackEndDatabase = DatabaseOption.SQL Then
            strSQLDBPrefix = "MainDB"
        End If

        ' Runs after any forced clear and before the domain table is read below.
        LoadADDomainList()

        ' For MDB the ADODB objects are created here, while the SQL helper is handed AdoCn by
        ' reference to set it up. If the connection does not open, control falls through to the
        ' cleanup at L0.
        If BackEndDatabase = DatabaseOption.MDB Then
            AdoCn = CreateObject("ADODB.Connection")
            adors = CreateObject("ADODB.Recordset")

            blnOpenConnection = OpenConnection(AdoCn, CurrentPath("HyperVMain.lst"))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            blnOpenConnection = OpenDBConnectionEx(AdoCn, GetSQLDBName())
        End If

        If blnOpenConnection Then

            If BackEndDatabase = DatabaseOption.MDB Then
                blnOpenRecordset = OpenRecordSet(adors, "Select distinct * from tblADDomains", AdoCn)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnOpenRecordset = OpenRecordsetEx(AdoCn, adors, "Select distinct * from [" & GetSQLTablesName() & strSQLDBPrefix & "tblADDomains]")
            End If

            If blnOpenRecordset Then
                ' Each row is one domain; its "Domain Name" field supplies both the key and the
                ' text of its node.
                Do While Not adors.EOF
                    Dim strNodeKey As String = adors.Fields("Domain Name").Value
                    If Not ABOnlyDomains AndAlso ATree.FindForm.Name = "frmChooseComputers" Then strNodeKey = "D" & strNodeKey

                    If ABWithRoot = True Then
                        ' The node key is the domain name, or "D" plus it in frmChooseComputers, so a
                        ' domain already in the tree is not added twice.
                        If Not ATree.Nodes(0).Nodes.ContainsKey(strNodeKey) Then
                            ANode = ATree.Nodes(0).Nodes.Add(adors.Fields("Domain Name").Value, _
                                                      adors.Fields("Domain Name").Value, _
                                                      AStr_SelPict, AStr_SelPict)
                        End If
                    Else
                        If Not ATree.Nodes.ContainsKey(strNodeKey) Then
                            ANode = ATree.Nodes.Add(adors.Fields("Domain Name").Value, _
                                                  adors.Fields("Domain Name").Value, _
                                                  AStr_SelPict, AStr_SelPict)
                        End If
                    End If

                    If ABOnlyDomains = False Then
                        'looking for computers
                        If Not ANode.Nodes.ContainsKey("Searching computers...") Then
                            ' The placeholder, shown with the "torch" image, gives the domain node
                            ' a child, so the tree draws it as expandable before any computer is
                            ' known. The key check stops a second placeholder from being added on
                            ' a reload.
                            ANode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")
                        End If

                        ' On frmChooseComputers the node key is rewritten to "D" plus the domain
                        ' name, so CONTOSO becomes DCONTOSO, which is the key the ContainsKey test
                        ' above looks for on the next load.
                        If ATree.FindForm.Name = "frmChooseComputers" Then
                            ANode.Name = "D" & ANode.Text
                        End If
                    Else
                        ' With only domains shown, the key is set back to the plain domain text.
                        ANode.Name = ANode.Text
                    End If

                    ' MoveNext runs on every pass, including rows whose node already existed;
                    ' otherwise the loop would never reach EOF.
                    adors.MoveNext()

                Loop

            End If

        End If

' This cleanup is shared by the normal path and the error path, so the close helpers are called
' even when opening did not succeed.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(adors)
        Else
            CloseRecordsetEx(adors)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(AdoCn)
        Else
            CloseDBConnectionEx(AdoCn)
        End If

        Exit Function

' Logs under "mGlob"/"GetDomainex"; Resume L0 clears the error and runs the cleanup, so the caller
' still receives True.
L1:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainex")
        Resume L0

    End Function

#End Region

#Region "Get ADComputers In Domain"

    ''' <summary>
    ''' Ensures the server table holds the computers of one domain, enumerating the directory only
    ''' when no row exists for it yet. The result becomes True once the domain is chosen, and an
    ''' exception caught below is logged without changing it.
    ''' </summary>
    Public Shared Function GetADComputersInDomain(ByVal UserName As String, _
                                                 ByVal Password As String, _
                                                 ByVal LocalBinding As Boolean, _
                                                 ByRef ATree As TreeView, _
                                                 ByRef ANodeDomain As TreeNode, _
                                                 ByRef ABWithSelectedPicture As Boolean, _
                                                 ByRef AStr_SelPict As String, _
                                                 Optional ByRef AStr_DomainName As String = "", _
                                                 Optional ByRef ABWithRoot As Boolean = True) As Boolean


        Dim ANode As TreeNode
        Dim collComputers As Object = Nothing

        ANode = New TreeNode
        Dim dcComputers As Dictionary(Of String, String)

        Dim strSelectedDomain As String

        Try

            ' And evaluates both sides. The domain comes from the node text only when ABWithRoot
            ' is set and a node is given; otherwise AStr_DomainName is used, even if a node was
            ' passed.
            If ABWithRoot And ANodeDomain IsNot Nothing Then
                strSelectedDomain = ANodeDomain.Text
            Else
                strSelectedDomain = AStr_DomainName
            End If

            GetADComputersInDomain = True

            processupdater.OnProcessStatusUpdate("Enumerating servers....")
            processupdater.OnProcessStatusUpdate("Enumerating servers in domain" & Space(1) & strSelectedDomain)

            Dim strSQLDBPrefix As String = String.Empty

            If BackEndDatabase = DatabaseOption.SQL Then
                strSQLDBPrefix = "MainDB"
            End If

            ' This is the cache test. Single quotes in the domain name are doubled, so a domain
            ' A'B is written as A''B in the WHERE clause. IIf passes HasData the MDB file path or
            ' the SQL database name, by back end. Any existing row for the domain skips
            ' enumeration.
            If Not HasData("Select * from [" & GetSQLTablesName() & strSQLDBPrefix & "tblADServers] where [Domain Name]='" & Replace(strSelectedDomain, "'", "''") & "'", _
                    IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst"), GetSQLDBName())) Then

                dcComputers = EnumerateComputersTreeNode(strSelectedDomain, UserName, Password, LocalBinding)

                ' A cancelled run is not saved, so the domain still has no rows and the next call
                ' enumerates it again.
                If Not isCancelled Then
                    SaveADComputerListToDB(strSelectedDomain, dcComputers)
                End If

            End If

            processupdater.OnProcessStatusUpdate("Loading computers...")

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomain")
        End Try

    End Function

    ''' <summary>
    ''' Queries one domain's directory for computer accounts and returns the enabled, reachable ones
    ''' as a dictionary from computer name to type. The type is "DC", "Member", or empty when no
    ''' trust bit matches. Binding goes through the domain's PDC, found by mGlob.GetPDCName. The
    ''' inner Try logs domain-level failures and still returns whatever was collected, and the outer
    ''' Finally disposes the directory objects.
    ''' </summary>
    Public Shared Function EnumerateComputersTreeNode(ByVal strDomainName As String, _
                                                 ByVal UserName As String, _
                                                 ByVal Password As String, _
                                                 ByVal IsLocalBinding As Boolean) As Dictionary(Of String, String)

        Dim ds_Context As System.DirectoryServices.ActiveDirectory.DirectoryContext
        Dim ADSystem As System.DirectoryServices.ActiveDirectory.Domain
        Dim ADEntry As System.DirectoryServices.DirectoryEntry
        Dim ADSearcher As System.DirectoryServices.DirectorySearcher
        Dim ADSearchResults As System.DirectoryServices.SearchResultCollection

        Dim lngUACFlags As Integer = 0

        Dim strComputerName As String = String.Empty
        Dim strComputertype As String = String.Empty
        Dim dcComputerItems As Dictionary(Of String, String)
        Dim strPDCName As String = String.Empty

        dcComputerItems = New Dictionary(Of String, String)

        Dim arrAttributes() As String

        Try
            Try

                processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strDomainName)
                ' GetPDCName may return a UNC-style name; the backslash pair is stripped and the
                ' rest trimmed, so "\\DC01 " becomes "DC01" for the DirectoryServer context.
                strPDCName = mGlob.GetPDCName(strDomainName, False)

                ' Remote binding passes UserName and Password to the context. Local binding omits
                ' them, so the directory is accessed as the account running this process. Without
                ' a PDC name the remote branch builds no context.
                If Not IsLocalBinding Then
                    If Not String.IsNullOrEmpty(strPDCName) Then
                        If Not String.IsNullOrEmpty(strPDCName) Then
                            strPDCName = strPDCName.Replace("\\", "").Trim
                        End If
                        ds_Context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName, UserName, Password)
                    End If
                Else
                    If Not String.IsNullOrEmpty(strPDCName) Then
                        strPDCName = strPDCName.Replace("\\", "").Trim
                    End If
                    ds_Context = New System.DirectoryServices.ActiveDirectory.DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName)
                End If

                ' Cancellation is checked once, before the search; the loop below does not test
                ' it, and the callers check isCancelled again afterwards.
                If Not isCancelled Then
                    'Getting  AD Entry for computers  
                    ADSystem = Domain.GetDomain(ds_Context)
                    ' GetDomain against the PDC yields that server's domain, and GetDirectoryEntry
                    ' gives the domain's root, so the search below starts at the top of the
                    ' domain.
                    ADEntry = ADSystem.GetDirectoryEntry
                    If ADEntry IsNot Nothing Then
                        If Not String.IsNullOrEmpty(ADEntry.Path) Then

                            ' Only these four attributes are loaded per result; only
                            ' "useraccountcontrol" and "name" are read below.
                            arrAttributes = New String() {"useraccountcontrol", "name", "lastlogon", "pwdlastset"}

                            ' objectcategory=computer matches computer accounts, domain
                            ' controllers included.
                            ADSearcher = New DirectorySearcher(ADEntry, "(&(objectcategory=computer))", arrAttributes)
                            ADSearchResults = ADSearcher.FindAll()

                            For Each oSearchResult As SearchResult In ADSearchResults

                                strComputertype = String.Empty
                                strComputerName = String.Empty

                                With oSearchResult.Properties
                                    ' The loop leaves the last value of the attribute in
                                    ' lngUACFlags; for a single-valued attribute that is simply
                                    ' its value.
                                    For Each cn As Object In .Item("useraccountcontrol")
                                        lngUACFlags = CInt(cn)
                                    Next

                                    ' Accounts with the disable bit set are dropped here, before
                                    ' their name or type is read.
                                    If (lngUACFlags And UserFlagEnum.ADS_UF_ACCOUNTDISABLE) <> UserFlagEnum.ADS_UF_ACCOUNTDISABLE Then
                                        ' The tests run in this order because a read-only DC
                                        ' carries both the partial-secrets and the
                                        ' workstation-trust bits; tested later, it would land in
                                        ' the Member branch. For example, the workstation-trust
                                        ' bit alone gives "Member", and the server-trust bit, with
                                        ' or without trusted-for-delegation, gives "DC".
                                        If ((lngUACFlags And (UserFlagEnum.ADS_UF_PARTIAL_SECRETS_ACCOUNT Or UserFlagEnum.ADS_UF_WORKSTATION_TRUST_ACCOUNT)) = (UserFlagEnum.ADS_UF_PARTIAL_SECRETS_ACCOUNT Or UserFlagEnum.ADS_UF_WORKSTATION_TRUST_ACCOUNT)) Then
                                            strComputertype = "DC"
                                        ElseIf ((lngUACFlags And UserFlagEnum.ADS_UF_WORKSTATION_TRUST_ACCOUNT) = UserFlagEnum.ADS_UF_WORKSTATION_TRUST_ACCOUNT) Then
                                            strComputertype = "Member"
                                        ElseIf ((lngUACFlags And (UserFlagEnum.ADS_UF_TRUSTED_FOR_DELEGATION Or UserFlagEnum.ADS_UF_SERVER_TRUST_ACCOUNT)) = (UserFlagEnum.ADS_UF_TRUSTED_FOR_DELEGATION Or UserFlagEnum.ADS_UF_SERVER_TRUST_ACCOUNT)) Then
                                            strComputertype = "DC"
                                        ElseIf ((lngUACFlags And UserFlagEnum.ADS_UF_SERVER_TRUST_ACCOUNT) = UserFlagEnum.ADS_UF_SERVER_TRUST_ACCOUNT) Then
                                            strComputertype = "DC"
                                        End If

                                        ' The last value of "name" is kept; it becomes the key in
                                        ' the result.
                                        For Each cn As String In .Item("name")
                                            strComputerName = cn.ToString
                                        Next

                                        If Not String.IsNullOrEmpty(strComputerName) Then
                                            ' Each computer is probed over WMI with a synchronous
                                            ' call, which makes the enumeration slow. So each
                                            ' computer is pinged first, and one that does not
                                            ' respond is skipped unless it is a domain controller.
                                            Try
                                                If Not String.IsNullOrEmpty(strComputerName) Then
                                                    ' Or evaluates both tests, so IsComputerAvailable
                                                    ' runs even when the ping succeeds. Either one
                                                    ' passing sends the computer on to the hosting
                                                    ' check.
                                                    If My.Computer.Network.Ping(strComputerName) Or IsComputerAvailable(strComputerName) Then
                                                        ' Only computers that IsHostingComputerSystem
                                                        ' accepts with the supplied credentials are added. A
                                                        ' name already in the dictionary makes Add throw,
                                                        ' and the catch below logs that for the computer.
                                                        If mGlob.IsHostingComputerSystem(strComputerName, UserName, Password, strDomainName) Then
                                                            dcComputerItems.Add(strComputerName, strComputertype)
                                                        End If
                                                    ElseIf strComputertype = "DC" Then
                                                        ' Splitting of located computers
                                                        'my.Computer.Network.Ping is used to improve performance(DC is any way pingable) 
                                                        If mGlob.IsHostingComputerSystem(strComputerName, UserName, Password, strDomainName) Then
                                                            dcComputerItems.Add(strComputerName, strComputertype)
                                                        End If
                                                    Else
                                                        ' Unreachable computers that are not DCs are logged,
                                                        ' not returned.
                                                        WriteToLog(0, """" & strComputerName & """" & " is skipped because it is currently not availble in network.", MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' A failure on one computer is logged with its name,
                                                ' and the loop continues with the next search
                                                ' result.
                                                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateComputersTreeNode for computer=" & strComputerName)
                                            End Try
                                        End If
                                    End If

                                End With
                            Next

                        End If
                    End If
                End If

            Catch ex As Exception
                ' A binding or search failure ends enumeration for the domain, but the dictionary
                ' built so far is still returned.
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateComputersTreeNode for domain=" & strDomainName)
            End Try

        Finally
            ' Objects are disposed in reverse order of creation; each guard covers an object left
            ' Nothing because an earlier step failed.
            If ADSearchResults IsNot Nothing Then ADSearchResults.Dispose()
            If ADSearcher IsNot Nothing Then ADSearcher.Dispose()
            If ADEntry IsNot Nothing Then ADEntry.Dispose()
            If ADSystem IsNot Nothing Then ADSystem.Dispose()
            ds_Context = Nothing
            ADSearchResults = Nothing
            ADSystem = Nothing
            ADEntry = Nothing
            ADSearcher = Nothing
        End Try

        Return dcComputerItems

    End Function

    ''' <summary>
    ''' Appends one tblADServers row per dictionary entry, holding the domain, host name and type.
    ''' It never deletes rows, so both callers run it only after the cache test found no rows for
    ''' the domain. On error it logs and closes whatever is still marked open.
    ''' </summary>
    Public Shared Sub SaveADComputerListToDB(ByVal strDomainName As String, ByVal dcComputerItems As Dictionary(Of String, String))

        Dim adoCN As Object = Nothing
        Dim adoRS As Object = Nothing
        Dim blnOpenConnection As Boolean = False
        Dim blnOpenRecordset As Boolean = False

        Dim strComputerName As String
        Dim strComputerType As String

        Try
            If BackEndDatabase = DatabaseOption.MDB Then
                adoCN = CreateObject("ADODB.Connection")
                adoRS = CreateObject("ADODB.Recordset")

                blnOpenConnection = OpenConnection(adoCN, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnOpenConnection = OpenDBConnectionEx(adoCN, GetSQLDBName())
            End If

            If blnOpenConnection Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    ' "where 1=2" returns no rows but all of the table's columns, giving an empty
                    ' recordset for AddNew. The MDB open asks for a client cursor with optimistic
                    ' locking so new rows can be written.
                    blnOpenRecordset = OpenRecordSet(adoRS, "Select * from [tblADServers] where 1=2", adoCN, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnOpenRecordset = OpenRecordsetEx(adoCN, adoRS, "Select * from [" & GetSQLTablesName() & "MainDBtblADServers] where 1=2")
                End If

                If blnOpenRecordset Then

                    For Each strComputerName In dcComputerItems.Keys
                        processupdater.OnProcessStatusUpdate("Loading computers...")

                        strComputerType = String.Empty
                        ' Keys come from the dictionary itself, so TryGetValue finds each one and
                        ' yields its stored type, which may be empty.
                        dcComputerItems.TryGetValue(strComputerName, strComputerType)

                        If Not String.IsNullOrEmpty(strComputerName) Then

                            adoRS.Addnew()
                            adoRS("Domain Name") = strDomainName
                            adoRS("Host Name") = strComputerName
                            adoRS("Server Type") = strComputerType

                            adoRS.Update()
                        End If
                    Next
                End If
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(adoRS, True)
                Else
                    CloseRecordsetEx(adoRS)
                End If
                ' Clearing the flag after each close stops the catch block from closing the same
                ' object a second time.
                blnOpenRecordset = False

            End If

            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(adoCN)
            Else
                CloseDBConnectionEx(adoCN)
            End If
            blnOpenConnection = False

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputerListToDB")
            If blnOpenRecordset Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(adoRS, True)
                Else
                    CloseRecordsetEx(adoRS)
                End If
            End If
            If blnOpenConnection Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(adoCN)
                Else
                    CloseDBConnectionEx(adoCN)
                End If
            End If
        Finally
            ' Only the local references are dropped here; closing was done above.
            If adoCN IsNot Nothing Then
                adoCN = Nothing
            End If

            If adoRS IsNot Nothing Then
                adoRS = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same steps as GetADComputersInDomain, using On Error instead of Try. The domain
    ''' comes from the node text or AStr_DomainName, and enumeration and saving run only when the
    ''' server table has no row for it. A cancelled run is not saved. An error is logged at L0 and
    ''' the function then ends, returning True if the error came after the result was set.
    ''' </summary>
    Public Shared Function GetADComputersInDomainsEx(ByVal UserName As String, _
                                                 ByVal Password As String, _
                                                 ByVal LocalBinding As Boolean, _
                                                 ByRef ATree As TreeView, _
                                                 ByRef ANodeDomain As TreeNode, _
                                                 ByRef ABWithSelectedPicture As Boolean, _
                                                 ByRef AStr_SelPict As String, _
                                                 Optional ByRef AStr_DomainName As String = "", _
                                                 Optional ByRef ABWithRoot As Boolean = True) As Boolean

        Dim dcComputers As Dictionary(Of String, String)

        On Error GoTo L0

        Dim strSelectedDomain As String

        If ABWithRoot And ANodeDomain IsNot Nothing Then
            strSelectedDomain = ANodeDomain.Text
        Else
            strSelectedDomain = AStr_DomainName
        End If

        GetADComputersInDomainsEx = True

        processupdater.OnProcessStatusUpdate("Enumerating servers....")
        processupdater.OnProcessStatusUpdate("Enumerating servers in" & Space(1) & strSelectedDomain)

        Dim strSQLDBPrefix As String = String.Empty

        If BackEndDatabase = DatabaseOption.SQL Then
            strSQLDBPrefix = "MainDB"
        End If

        If Not HasData("Select * from [" & GetSQLTablesName() & strSQLDBPrefix & "tblADServers] where [Domain Name]='" & Replace(strSelectedDomain, "'", "''") & "'", _
            IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst"), GetSQLDBName())) Then

            dcComputers = EnumerateComputersTreeNode(strSelectedDomain, UserName, Password, LocalBinding)

            If Not isCancelled Then
                SaveADComputerListToDB(strSelectedDomain, dcComputers)
            End If
        End If

        Exit Function

L0:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomainEx")

    End Function

#End Region

#Region "Credential Save in DB"

    ''' <summary>
    ''' Upserts the credentials for one domain into the shared TempProfileTable, keyed by "Domain
    ''' Name". Columns are created on first use. An existing row for the domain is removed and a new
    ''' one added, so a domain keeps a single row.
    ''' </summary>
    Public Shared Sub SaveInTempTable(ByVal DomainName As String, ByVal Username As String, ByVal strpassword As String, ByVal IsLocal As Boolean)
        Dim drnew As DataRow
        Dim IsUpdate As Boolean
        Dim drupdate As DataRow
        Dim drexist() As DataRow
        Dim drdel As DataRow

        Try

            ' The schema is built only when the table has no columns; a table emptied of rows but
            ' already shaped goes straight to adding the row.
            If TempProfileTable.Rows.Count <= 0 Then

                If TempProfileTable.Columns.Count <= 0 Then
                    TempProfileTable.Columns.Add("Domain Name", Type.GetType("System.String"))
                    TempProfileTable.PrimaryKey = New DataColumn() {TempProfileTable.Columns("Domain Name")}
                    TempProfileTable.Columns.Add("User Name", Type.GetType("System.String"))
                    TempProfileTable.Columns.Add("Password", Type.GetType("System.String"))
                    ' IsLocal is a string column, so the Boolean is stored as its text, "True" or
                    ' "False".
                    TempProfileTable.Columns.Add("IsLocal", Type.GetType("System.String"))
                End If

                drnew = TempProfileTable.NewRow
                drnew("Domain Name") = DomainName
                drnew("User Name") = Username
                drnew("Password") = strpassword
                drnew("IsLocal") = IsLocal
                TempProfileTable.Rows.Add(drnew)
                drnew = Nothing

            Else
                IsUpdate = True
                ' The primary key is set again before Rows.Contains, which needs a key to look up
                ' a row by domain name.
                TempProfileTable.PrimaryKey = New DataColumn() {TempProfileTable.Columns("Domain Name")}
                ' Matching rows are removed outright, not marked deleted, before the new row is
                ' added, so an update acts as delete-then-insert.
                If TempProfileTable.Rows.Contains(DomainName) Then
                    drexist = Nothing
                    drexist = TempProfileTable.Select("[Domain Name]=" & Quotes(DomainName))
                    For Each drdel In drexist
                        TempProfileTable.Rows.Remove(drdel)
                    Next
                End If
                If IsUpdate Then
                    drupdate = TempProfileTable.NewRow
                    drupdate("Domain Name") = DomainName
                    drupdate("User Name") = Username
                    drupdate("Password") = strpassword
                    drupdate("IsLocal") = IsLocal
                    TempProfileTable.Rows.Add(drupdate)
                    drupdate = Nothing
                End If
            End If

            ' AcceptChanges marks every row unchanged, so the table keeps no pending edits.
            TempProfileTable.AcceptChanges()

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInTempTable")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one ConnectionTable row per domain and returns whether it did. A new domain is added.
    ''' An existing one is replaced silently in edit mode, or after the user answers Yes; No keeps
    ''' the old row and returns False. When IsSaveAplet is False the credentials also go to
    ''' SaveInTempTable; ConnectionTable itself has no password column. An exception is logged and
    ''' the result stays False.
    ''' </summary>
    Public Shared Function SaveInConnectionTable(ByVal parent As IWin32Window, ByVal DomainName As String, ByVal ForestName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional ByVal IsEditMode As Boolean = False) As Boolean

        Dim IsUpdate As Boolean = True
        Dim drnew As DataRow
        Dim drupdate As DataRow
        Dim drexist() As DataRow
        Dim dr() As DataRow
        Dim drdel As DataRow

        Try
            'saving in connection table
            If ConnectionTable.Rows.Count <= 0 Then
                If ConnectionTable.Columns.Count = 0 Then
                    ConnectionTable.Columns.Add("Domain Name", Type.GetType("System.String"))
                    ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                    ConnectionTable.Columns.Add("Option Selected", Type.GetType("System.Int32"))
                    ConnectionTable.Columns.Add("Is LogonContext", Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("User Name", Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Is Credential Saved", Type.GetType("System.Boolean"))
                    ConnectionTable.Columns.Add("Connection Status", Type.GetType("System.String"))
                    ConnectionTable.Columns.Add("Forest Name", Type.GetType("System.String"))
                End If
                drnew = ConnectionTable.NewRow
                drnew("Domain Name") = DomainName
                drnew("Option Selected") = OptionSelected
                drnew("Is LogonContext") = IsLogonContext
                drnew("User Name") = Username
                drnew("Is Credential Saved") = IsSaveAplet
                drnew("Connection Status") = Status
                drnew("Forest Name") = ForestName
                ConnectionTable.Rows.Add(drnew)
                drnew = Nothing
                If IsSaveAplet = False Then
                    SaveInTempTable(DomainName, Username, password, IsLogonContext)
                End If

            Else
                ' Contains needs the primary key. The existing row must be removed before the new
                ' one is added, because a second row with the same "Domain Name" would break the
                ' key constraint.
                ConnectionTable.PrimaryKey = New DataColumn() {ConnectionTable.Columns("Domain Name")}
                If ConnectionTable.Rows.Contains(DomainName) Then
                    If IsEditMode Then
                        drexist = Nothing
                        drexist = ConnectionTable.Select("[Domain Name]=" & Quotes(DomainName))
                        For Each drdel In drexist
                            ConnectionTable.Rows.Remove(drdel)
                        Next
                    Else
                        ' The dialog is modal to parent. No leaves the table as it was and also
                        ' skips the temp-table write.
                        If MessageBox.Show(parent, "The profile already exist. Do you want to update it?", mVariables.GStr_MsgCap, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.No Then
                            IsUpdate = False
                        Else
                            dr = Nothing
                            dr = ConnectionTable.Select("[Domain Name]=" & Quotes(DomainName))
                            For Each drdel In dr
                                ConnectionTable.Rows.Remove(drdel)
                            Next
                        End If
                    End If
                End If
                If IsUpdate Then
                    drupdate = ConnectionTable.NewRow
                    drupdate("Domain Name") = DomainName
                    drupdate("Option Selected") = OptionSelected
                    drupdate("Is LogonContext") = IsLogonContext
                    drupdate("User Name") = Username
                    drupdate("Is Credential Saved") = IsSaveAplet
                    drupdate("Connection Status") = Status
                    drupdate("Forest Name") = ForestName
                    ConnectionTable.Rows.Add(drupdate)
                    drupdate = Nothing
                    ' Credentials flagged as saved are not cached in TempProfileTable.
                    If IsSaveAplet = False Then
                        SaveInTempTable(DomainName, Username, password, IsLogonContext)
                    End If
                End If
            End If
            ConnectionTable.AcceptChanges()

            ' True for new and replaced rows, False when the user declined the update.
            SaveInConnectionTable = IsUpdate
            Exit Function

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInConnectionTable")
        End Try

    End Function

#End Region

End Class
