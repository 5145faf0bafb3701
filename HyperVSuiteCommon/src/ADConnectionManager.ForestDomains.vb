' Shared helpers of ADConnectionManager for working with Active Directory and the suite's domain
' cache. The two forest methods open a forest, ask GetNetBiosDomainName for each domain's NetBIOS
' name, and return a map from that name to the forest name. Other members filter stored logons by
' domain, test an LDAP bind against a domain's PDC, fill a TreeView from the tblADDomains table,
' build SQL database and table names, and check whether a host answers a WMI ping. The
' BackEndDatabase and SQLDatabaseCreation settings decide between the MDB file and SQL Server and
' which names are used. Failures are logged through WriteToLog with MODULE_NAME, and some methods
' also show a MessageBox captioned with mVariables.GStr_MsgCap.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.AccountManagement
Imports Pelvera.Windows.Management
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Pelvera.Security.Licensing
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports System.Security.AccessControl

Partial Public Class ADConnectionManager
    '
    ''=========================================================================
    '' This function assumes that there is only one level of domains ?
    ''=========================================================================
#Region "GetADDomainListFromForest"
    ''' <summary>
    ''' Returns a dictionary keyed by each domain's NetBIOS name, with the forest's DNS name as the
    ''' value. The forest is reached through the given domain controller, or the current forest is
    ''' used when strDcName is empty.
    ''' </summary>
    Public Shared Function GetADDomainListFromForest(ByVal blnIsCurrentDomain As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String, Optional ByVal ParentWindow As IWin32Window = Nothing) As Dictionary(Of String, String)

        ' Variable declarations
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        Dim objForest As System.DirectoryServices.ActiveDirectory.Forest
        Dim objFunDomainCollection As System.DirectoryServices.ActiveDirectory.DomainCollection
        Dim de As New System.DirectoryServices.DirectoryEntry
        Dim enumerator As Object = Nothing
        Dim enumerator1 As Object = Nothing
        Dim functionReturnValue As Boolean = False
        Dim objDirectoryContext As DirectoryContext
        Dim bFound As Boolean = False
        Dim objDomainList As New Dictionary(Of String, String)()

        Try

            If Not String.IsNullOrEmpty(strDcName) Then ' one of the server (usually the PDC)
                ' Credentials are used only when both the user name and the password are
                ' non-empty. Otherwise the context binds with the identity of the running process.
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    objDirectoryContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                Else
                    objDirectoryContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                End If
                objForest = Forest.GetForest(objDirectoryContext)
            Else
                objForest = Forest.GetCurrentForest()
            End If


            objFunDomainCollection = objForest.Domains()
            For Each objDomain In objFunDomainCollection
                Dim strFlatName As String = String.Empty
                ' The domain controller name, not the domain, is passed as the server for the name
                ' lookup, and no parent window is passed, so that lookup has no window to attach
                ' any dialog to.
                strFlatName = GetNetBiosDomainName(objDomain.Name.ToString(), strDcName, UserName, Password, Nothing)
                ' Empty names are skipped, and a repeated NetBIOS name keeps its first entry. If
                ' two domains both map to "CORP", only the first one enumerated is stored.
                If Not String.IsNullOrEmpty(strFlatName) Then
                    If Not objDomainList.ContainsKey(strFlatName) Then
                        objDomainList.Add(strFlatName, objForest.Name)
                    End If
                End If

            Next
        Catch ex As Exception
            ' Any failure, including one partway through the loop, shows the error and logs it,
            ' and the function still returns the entries gathered before the failure.
            If Not ParentWindow Is Nothing Then
                MessageBox.Show(ParentWindow, Err.Description, mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Err.Description, mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListFromForest")
        Finally
            If Not enumerator Is Nothing Then
                enumerator = Nothing
            End If
            If Not enumerator1 Is Nothing Then
                enumerator1 = Nothing
            End If
        End Try

        Return objDomainList

    End Function

#End Region
'
#Region "EnumerateDomainUsingForestName"

    Public Shared Function EnumerateDomainUsingForestName() As Boolean

        Dim WasEnumOK As Boolean = False


        Try

            WasEnumOK = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsUsingForestName")
        End Try

        Return WasEnumOK
    End Function

#End Region
'
#Region "GetStoredPasswordsForDomain"

    Public Shared Function GetStoredPasswordsForDomain(ByVal strDomainName As String) As List(Of String)
        Dim StoredLogonsForTheSpecifiedDOmainList As New List(Of String)
        Dim AllStoredLogonsList As New List(Of String)
        Dim chSplitChar As String = "\"
        Dim strLogonEntry As String
        Dim arrStoredLogon() As String
        Dim strDomainEntry As String
        Try

            'Get all stored credentails
            AllStoredLogonsList = ProfileManagment.GetProfiles()
            'Go through the lit and seapretae entries form different domains
            For Each strLogonEntry In AllStoredLogonsList
                ' Entries with no backslash can never match and are passed over.
                If strLogonEntry.Contains(chSplitChar) Then
                    ' The limit of two parts splits only at the first backslash. "CONTOSO\svc\x"
                    ' gives "CONTOSO" and "svc\x".
                    arrStoredLogon = strLogonEntry.Split(chSplitChar, 2, StringSplitOptions.RemoveEmptyEntries)
                    If Not arrStoredLogon Is Nothing And arrStoredLogon.Length > 0 Then
                        strDomainEntry = arrStoredLogon(0).ToString()
                        ' With strDomainName "contoso", the entry "CONTOSO\admin" matches because
                        ' the comparison uses the invariant culture and ignores case.
                        If String.Equals(strDomainEntry, strDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                            StoredLogonsForTheSpecifiedDOmainList.Add(strLogonEntry)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' An exception is only logged, so the caller gets the matches found before it.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetStoredPasswordsForDomain")
        End Try
        Return StoredLogonsForTheSpecifiedDOmainList
    End Function


#End Region
'
#Region "GetADDomainListUsingForestName"

    ''' <summary>
    ''' Same result shape as GetADDomainListFromForest, but the forest is opened by its DNS name
    ''' rather than through a domain controller. An empty strForestName falls back to the current
    ''' forest.
    ''' </summary>
    Public Shared Function GetADDomainListUsingForestName(ByVal strDCName As String, ByVal blnIsCurrentDomain As Boolean, ByVal strForestName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLogonContext As Boolean, Optional ByVal ParentWindow As IWin32Window = Nothing) As Dictionary(Of String, String)


        ' Variable declarations
        Dim objDomain As System.DirectoryServices.ActiveDirectory.Domain
        Dim objForest As System.DirectoryServices.ActiveDirectory.Forest
        Dim objFunDomainCollection As System.DirectoryServices.ActiveDirectory.DomainCollection
        Dim de As New System.DirectoryServices.DirectoryEntry
        Dim enumerator As Object = Nothing
        Dim enumerator1 As Object = Nothing
        Dim functionReturnValue As Boolean = False
        Dim objDirectoryContext As DirectoryContext
        Dim bFound As Boolean = False
        Dim objDomainList As New Dictionary(Of String, String)()

        Try

            ' A Forest-type context lets the directory locate a server for the named forest
            ' itself. Credentials are applied only when both are supplied.
            If Not String.IsNullOrEmpty(strForestName) Then
                If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                    objDirectoryContext = New DirectoryContext(DirectoryContextType.Forest, strForestName, UserName, Password)
                Else
                    objDirectoryContext = New DirectoryContext(DirectoryContextType.Forest, strForestName)
                End If

                objForest = Forest.GetForest(objDirectoryContext)
            Else
                objForest = Forest.GetCurrentForest()
            End If

            objFunDomainCollection = objForest.Domains()

            For Each objDomain In objFunDomainCollection
                Dim strFlatName As String = String.Empty
                Dim objCurrentDomain As System.DirectoryServices.ActiveDirectory.Domain = objDomain

                ' Here the forest name is handed to the NetBIOS lookup as its server argument, and
                ' the caller's window is passed through.
                strFlatName = GetNetBiosDomainName(objDomain.Name.ToString(), strForestName, UserName, Password, ParentWindow)
                If Not String.IsNullOrEmpty(strFlatName) Then
                    If Not objDomainList.ContainsKey(strFlatName) Then
                        objDomainList.Add(strFlatName, objForest.Name)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Unlike GetADDomainListFromForest, errors are only logged and never shown. The
            ' partial dictionary is still returned.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListUsingForestName")
        Finally
            If Not enumerator Is Nothing Then
                enumerator = Nothing
            End If
            If Not enumerator1 Is Nothing Then
                enumerator1 = Nothing
            End If
        End Try

        Return objDomainList

    End Function
#End Region
'
''=========================================================================
''Make a LDAP binding to the specified endoint without specifying the hostName 
''=========================================================================
#Region "MakeBindingWithoutDCName"

    ''' <summary>
    ''' Returns True only when an LDAP bind to the domain's PDC succeeds and the forest can be
    ''' opened through that server. On success the forest name is written to strCurrentForestName,
    ''' which is left untouched on any failure.
    ''' </summary>
    Public Shared Function MakeBindingWithoutDCName(ByVal strDomainName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing, Optional ByRef strCurrentForestName As String = Nothing) As Boolean


        Dim bRetVal As Boolean = False

        Dim objEntry As New System.DirectoryServices.DirectoryEntry()
        Dim strDCName As String = String.Empty

        Try

            ' strDCName starts empty, so the PDC lookup always runs and no caller-chosen server is
            ' used.
            If String.IsNullOrEmpty(strDCName) Then
                strDCName = GetPDCName(strDomainName, False)
                If Not String.IsNullOrEmpty(strDCName) Then
                    ' The leading UNC backslashes are removed so the name can be used in an LDAP
                    ' path. For example, "\\DC01" becomes "DC01".
                    strDCName = strDCName.Replace("\\", "").Trim()
                End If
            End If

            ' When no PDC is found, a message is shown and the function exits with False. The
            ' Finally block still disposes objEntry.
            If String.IsNullOrEmpty(strDCName) Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Exit Function
            Else
                ' With IsLocal the entry binds as the current process identity. Otherwise the
                ' supplied user name and password are used.
                If Not IsLocal Then
                    If Not String.IsNullOrEmpty(strDCName) Then

                        objEntry = New System.DirectoryServices.DirectoryEntry("LDAP://" & strDCName, Username, Password)

                    End If
                Else
                    If Not String.IsNullOrEmpty(strDCName) Then

                        objEntry = New System.DirectoryServices.DirectoryEntry("LDAP://" & strDCName)

                    End If
                End If
            End If

            If Not objEntry Is Nothing Then
                ' Reading Name forces the DirectoryEntry to bind, because binding is deferred
                ' until first use. An unreachable server or bad credentials throw here and land in
                ' the Catch.
                If Not objEntry.Name Is Nothing Then
                    If Not String.IsNullOrEmpty(objEntry.Name) Then
                        Dim objConTest As DirectoryContext
                        If Not IsLocal Then
                            objConTest = New DirectoryContext(DirectoryContextType.DirectoryServer, strDCName, Username, Password)
                        Else
                            objConTest = New DirectoryContext(DirectoryContextType.DirectoryServer, strDCName)

                        End If
                        ' Opening the forest through the same DC supplies the forest name returned
                        ' through strCurrentForestName. bRetVal is set only after this succeeds.
                        Dim objTestForest As Forest = Forest.GetForest(objConTest)
                        strCurrentForestName = objTestForest.Name
                        bRetVal = True
                    End If
                End If
            End If


        Catch e As Exception

            ' Err.Number holds the HRESULT of the directory exception. Two known codes get fixed
            ' messages, and any other error shows the exception text.
            If Err.Number = &H80004005 Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ElseIf Err.Number = &H800704C3 Then
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, "Logon failure : unknown username or bad password", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Logon failure : unknown username or bad password", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If String.IsNullOrEmpty(strDCName) Then
                    If Not String.IsNullOrEmpty(strDCName) Then
                        bRetVal = WNetCancelConnection2("\\" & strDCName, 0, True)

                    End If
                End If
            Else
                If Not ParentWindow Is Nothing Then
                    MessageBox.Show(ParentWindow, e.Message, mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(e.Message, mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If

            End If
            ' The domain name is appended to the log's method label so failures can be told apart
            ' per domain. The result is forced to False whatever happened in the branches above.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBindingWithoutDCName for domain=" & strDomainName)


            bRetVal = False
        Finally
            ' The entry is disposed on every path, including the early exit when no PDC is found.
            If Not objEntry Is Nothing Then objEntry.Dispose()
        End Try

        Return bRetVal
    End Function
#End Region
'
   Public Shared Sub GetUserNamePasswordForDomain(ByVal strDomainName As String, ByRef strUserName As String, ByRef strPassword As String)

        Dim bRetVal As Boolean = False

        Try


            ' The connection-table lookup runs before the connection-manager lookup, and both
            ' receive the same ByRef outputs. An exception is only logged, leaving strUserName and
            ' strPassword as they stood when it was raised.
            FindUserNameFromConnectionTable(strDomainName, strUserName, bRetVal)
            FindCredentailsOfConnectionManager(strDomainName, strUserName, strPassword)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetUserNamePasswordForDomain")
        End Try

    End Sub
'
#Region "GetADDomainsEXWithSeperator"

    Public Shared Function GetADDomainsEXWithSeperator(ByRef ATree As TreeView, ByRef ABOnlyDomains As Boolean, ByRef ABWithRoot As Boolean, ByRef AStr_SelPict As String, ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        ' The failure value set here is replaced by True at L0. L0 is reached both after the loop
        ' and, through Resume, after a logged error.
        GetADDomainsEXWithSeperator = False

        Dim BObj_DBConn As Object = Nothing
        Dim BObj_RecSet As Object = Nothing
        Dim blnConnectionOpened As Boolean
        Dim blnRecordsetOpened As Boolean = False
        Dim domainsGroupNode As New System.Windows.Forms.TreeNode
        Dim domainNode As New System.Windows.Forms.TreeNode
        blnConnectionOpened = False
        Dim strTablePrefix As String
        ' A forced refresh empties both cached tables, tblADDomains and tblADServers, in whichever
        ' back end is active before the list is reloaded.
        If ABForced Then
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.Zap("tblADDomains", mGlob.CurrentPath("HyperVMain.lst", True), "")
                mGlob.Zap("tblADServers", mGlob.CurrentPath("HyperVMain.lst", True), "")

            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains" & "]", GetSQLDBName(), "")
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers" & "]", GetSQLDBName(), "")

            End If
        End If
        strTablePrefix = String.Empty

        ' With SQL in single-database mode on computer HOST1, the prefix is "HOST1MainDB" and the
        ' query reads [HOST1MainDBtblADDomains]. In per-computer mode the prefix is just "MainDB".
        If BackEndDatabase = DatabaseOption.SQL Then strTablePrefix = GetSQLTablesName() & "MainDB"

        ' LoadADDomainList is called after any clearing and before the table is opened, so the
        ' read below sees whatever it stores.
        LoadADDomainList()
        If BackEndDatabase = DatabaseOption.MDB Then
            BObj_DBConn = CreateObject("ADODB.Connection")
            BObj_RecSet = CreateObject("ADODB.Recordset")

            blnConnectionOpened = OpenConnection(BObj_DBConn, CurrentPath("HyperVMain.lst", True))

        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            blnConnectionOpened = OpenDBConnectionEx(BObj_DBConn, GetSQLDBName())

        End If
        ' If the connection did not open, no rows are read and control falls through to the
        ' cleanup at L0.
        If blnConnectionOpened Then
            If BackEndDatabase = DatabaseOption.MDB Then
                blnRecordsetOpened = OpenRecordSet(BObj_RecSet, "Select distinct * from tblADDomains", BObj_DBConn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)

            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnRecordsetOpened = OpenRecordsetEx(BObj_DBConn, BObj_RecSet, "Select distinct * from [" & strTablePrefix & "tblADDomains" & "]")
            End If
            If blnRecordsetOpened Then
                While Not BObj_RecSet.EOF
                    Dim strNodeKey As String = BObj_RecSet("Domain Name").Value
                    ' Domain nodes are matched by this key. In frmChooseComputers, unless only
                    ' domains are wanted, the key carries a "D" prefix to match the renaming done
                    ' further down.
                    If Not ABOnlyDomains AndAlso ATree.FindForm().Name = "frmChooseComputers" Then strNodeKey = "D" & strNodeKey

                    ' ABWithRoot places the "Domains" group under the tree's first root node,
                    ' which must already exist. Otherwise the group sits at the top level.
                    If ABWithRoot Then

                        ' The bold "Domains" group node, keyed "Slash", is created once and reused
                        ' for every later row.
                        If Not ATree.Nodes(0).Nodes.ContainsKey("Slash") Then
                            domainsGroupNode = ATree.Nodes(0).Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            domainsGroupNode.ImageKey = "dots"
                            domainsGroupNode.SelectedImageKey = "dots"
                            domainsGroupNode.NodeFont = New System.Drawing.Font("Tahoma", 8, Drawing.FontStyle.Bold)

                            domainsGroupNode.Text &= String.Empty
                        End If

                        ' Domain nodes are keyed by domain name, or "D" plus it in
                        ' frmChooseComputers, so a domain already in the tree is not added again.
                        If Not ATree.Nodes(0).Nodes("Slash").Nodes.ContainsKey(strNodeKey) Then
                            domainNode = ATree.Nodes(0).Nodes("Slash").Nodes.Add(BObj_RecSet("Domain Name").Value, BObj_RecSet("Domain Name").Value, AStr_SelPict, AStr_SelPict)

                        End If
                    Else

                        If Not ATree.Nodes.ContainsKey("Slash") Then
                            domainsGroupNode = ATree.Nodes.Add("Slash", "Domains", AStr_SelPict, AStr_SelPict)
                            domainsGroupNode.ImageKey = "dots"
                            domainsGroupNode.SelectedImageKey = "dots"
                            domainsGroupNode.NodeFont = New System.Drawing.Font("Tahoma", 8, Drawing.FontStyle.Bold)

                            domainsGroupNode.Text &= String.Empty
                        End If

                        If Not ATree.Nodes("Slash").Nodes.ContainsKey(strNodeKey) Then
                            domainNode = ATree.Nodes("Slash").Nodes.Add(BObj_RecSet("Domain Name").Value, BObj_RecSet("Domain Name").Value, AStr_SelPict, AStr_SelPict)
                        End If
                    End If
                    ' When computers are wanted, each domain gets a single "Searching
                    ' computers..." placeholder child, keyed by its own text so it is not added
                    ' twice.
                    If Not ABOnlyDomains Then
                        If Not domainNode.Nodes.ContainsKey("Searching computers...") Then domainNode.Nodes.Add("Searching computers...", "Searching computers...", "torch", "torch")

                        ' The node is added keyed by the plain domain name and renamed here to "D"
                        ' plus its text. That renamed key is the one the ContainsKey test above
                        ' looks for on later calls.
                        If ATree.FindForm().Name = "frmChooseComputers" Then
                            domainNode.Name = "D" & domainNode.Text

                        End If
                    Else
                        ' In domains-only mode the node's key is reset to its plain display text.
                        domainNode.Name = domainNode.Text

                    End If

                    BObj_RecSet.MoveNext()

                End While

            End If

        End If
' Cleanup closes the recordset and then the connection with the helpers that match the back end.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(BObj_RecSet, True)
        Else
            CloseRecordsetEx(BObj_RecSet)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(BObj_DBConn)
        Else
            CloseDBConnectionEx(BObj_DBConn)
        End If

        GetADDomainsEXWithSeperator = True

        Exit Function
' The error is logged under "mGlob"/"GetDomainex", and Resume L0 continues at the cleanup, so the
' connection is still closed.
L1:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomainex")
        Resume L0
    End Function

#End Region
'
    Public Shared Function GetSQLTablesName() As String
        ' A table-name prefix is produced only for SQL in single-database mode, where the computer
        ' name keeps each machine's tables apart. In every other case it returns an empty string.
        Dim strTablesName As String = String.Empty
        Try
            If BackEndDatabase = DatabaseOption.SQL Then
                If SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB Then
                    strTablesName = My.Computer.Name
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLTablesName")
        End Try

        Return strTablesName
    End Function
'
    Public Shared Function GetSQLDBName() As String
        ' For SQL this gives "HyperVManagementSuite" in single-database mode, or
        ' "HyperVManagementSuite-HOST1" per computer on HOST1. For the MDB back end it is empty.
        Dim strDBName As String = String.Empty
        Dim strTemp As String
        Try
            If BackEndDatabase = DatabaseOption.SQL Then
                If SQLDatabaseCreation = mGlob.SQLDatabaseCreation.SingleDB Then
                    strDBName = "HyperVManagementSuite"
                Else
                    strDBName = "HyperVManagementSuite" & "-" & My.Computer.Name
                End If

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLDBName")
        End Try
        strTemp = strDBName
        Return strTemp
    End Function

#Region "Public Function IsHostAvailable (...)"

    '========================================================================================
    ' This function checks the avalibilty of the speecified remote host given a hostname or IP
    ' address.
    '
    ' The function returns a status code from the ICMP (ping) response. A status code
    ' of 0 indicates a rsponse repsone from the remote host.
    '
    '     strTargetHostName as the host name or IP address to test
    '     lngStatusCode to return the numeric status code
    '     varErrorInfo receives the error number and description on unsuccessful exit.


    Public Shared Function IsHostAvailable(ByVal strTargetHostName As String, ByRef lngStatusCode As Integer, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo L1

        Dim objWMIService As Object = Nothing
        Dim objTempAvailabilityCheck As Object = Nothing 'array
        Dim objSingleAvailabilityCheck As Object = Nothing

        Dim sInfo As String
        Dim AIntOK As Integer

        ' -1 is the value left when no ping result is read, and IsHostAvailable then stays False.
        lngStatusCode = -1 ' If WMI call succeeded but an error occured


        ' A WMI connection to root\cimv2 on the local machine is opened, and the ping is sent from
        ' this machine.
        If WMIOpenObjectEx(Nothing, "root\cimv2", Nothing, Nothing, objWMIService, varErrorInfo) Then

            'Query the WMI Service
            ' ICMP Status codes: 0 = Pass, >0 = Fail
            objTempAvailabilityCheck = objWMIService.ExecQuery("SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName))

            ' Each returned row overwrites lngStatusCode, so the last row's status is the one
            ' reported. A null status is replaced by 11003.
            For Each objSingleAvailabilityCheck In objTempAvailabilityCheck
                If (Not IsDBNull(objSingleAvailabilityCheck.StatusCode)) Then
                    lngStatusCode = objSingleAvailabilityCheck.StatusCode
                Else
                    lngStatusCode = 11003
                End If

            Next

            ' True means a ping result was obtained, not that the host replied. A reply is shown
            ' only by lngStatusCode being 0, so callers must check that code.
            If lngStatusCode >= 0 Then
                IsHostAvailable = True
            End If
        End If

L0:
        objWMIService = Nothing
        objTempAvailabilityCheck = Nothing

        Exit Function

' On a runtime error, the number and description are logged and returned as a two-element array in
' varErrorInfo. The function returns False after the cleanup at L0.
L1:
        AIntOK = Err.Number
        sInfo = Err.Description

        WriteToLog(AIntOK, sInfo, MODULE_NAME, "IsHostAvailable")

        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = AIntOK
        varErrorInfo(1) = sInfo

        IsHostAvailable = False
        Resume L0
    End Function


#End Region

End Class
