' Builds per-domain server lists, resolves the stored credentials for a domain connection, and
' dispatches background work started through ProcessUpdater. The two enumeration methods first ask
' GetBindingOptions whether the domain binds. When it does, they read host names from cached
' tblADServers rows (in an Access file or SQL Server) or, if none exist, enumerate the directory
' live; when it does not, they delete the domain's cached rows. User name, logon-context flag and
' DC name come from the shared ConnectionTable keyed by domain name, while passwords come from
' saved profiles or TempProfileTable. ProcessUpdater_ProcessStart selects an operation by process
' name and reads its inputs from shared members such as UserName, Password and BuiltDomainName, so
' these must be set before the process starts.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Pelvera.Windows.Management
Imports ZalvaVik
Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.UI
Imports System.Net.Sockets
Imports Pelvera.Common.Utility

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Holds the dictionary produced by the most recent successful EnumerateADComputersForDomain
    ''' call, and is also the target the "AllDomains" process case fills.
    ''' </summary>
    Private Shared lastServerList As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Returns the domain's host names, each mapped to the domain name. If binding options are
    ''' found, cached tblADServers rows are used when any exist; otherwise the directory is
    ''' enumerated live. If binding fails, the domain's cached rows are deleted and an empty
    ''' dictionary is returned. On any exception dctServerItems and lastServerList keep their previous values.
    ''' </summary>
    Public Shared Sub EnumerateADComputersForDomain(ByVal strDomainName As String,
                                                    ByRef dctServerItems As Generic.Dictionary(Of String,
                                                                                                 String))


        Dim blnIsLocal As Boolean = False
        ' Starts empty, so a failed binding, or a backend that is neither MDB nor SQL, hands the
        ' caller an empty dictionary rather than Nothing.
        Dim lstServers As New Generic.Dictionary(Of String, String)
        Dim cnt As Object = Nothing
        Dim RS As Object = Nothing
        ' Assigning Nothing to a Boolean gives False, so the close-and-read steps below are
        ' skipped unless an open call succeeds.
        Dim blnIsConnectionOpen As Boolean = Nothing
        Dim blnIsRSOpen As Boolean = Nothing
        Dim blnHasData As Boolean = Nothing
        Dim strPath As String = String.Empty

        Try

            ProcessUpdater.OnProcessStatusUpdate("Enumerating servers...")

            ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)

            Dim strTablePrefix As String = String.Empty
            ' Only SQL Server tables carry the prefix. For Access, strTablePrefix stays empty and the
            ' query reads plain [tblADServers].
            If BackEndDatabase = DatabaseOption.SQL Then
                strTablePrefix = GetSQLTablesName() & "MainDB"
            End If

            'Checking Domain
            If GetBindingOptions(strDomainName, blnIsLocal, ProcessUpdater.UpdaterUI) Then
                ' Used only for the HasData check; apostrophes are doubled, so a domain name of
                ' corp'x becomes 'corp''x' inside the literal. The rows themselves are read later
                ' with a second, separately built query.
                Dim strQuery As String = "Select * from [" & strTablePrefix & "tblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"

                ' IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called
                ' whichever backend is active; only the selected value reaches HasData.
                If Not HasData(strQuery, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName)) Then

                    ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                    ' No cached rows for this domain, so the directory is enumerated live with the
                    ' server-enumeration credentials and the local flag that GetBindingOptions
                    ' set.
                    lstServers = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName,
                                                           ServerEnumPassword, blnIsLocal)


                Else


                    If BackEndDatabase = DatabaseOption.MDB Then
                        ' For Access, the ADODB objects are created late-bound through COM here;
                        ' for SQL Server, cnt and RS stay Nothing until OpenDBConnectionEx and
                        ' OpenRecordsetEx are called with them.
                        cnt = CreateObject("ADODB.Connection")
                        RS = CreateObject("ADODB.Recordset")
                        blnIsConnectionOpen = OpenConnection(cnt, CurrentPath("HyperVMain.lst", True))
                    ElseIf BackEndDatabase = DatabaseOption.SQL Then
                        blnIsConnectionOpen = OpenDBConnectionEx(cnt, GetSQLDBName)
                    End If

                    If blnIsConnectionOpen Then
                        If BackEndDatabase = DatabaseOption.MDB Then
                            ' A forward-only, read-only cursor is enough because the loop makes
                            ' one pass and never edits rows.
                            blnIsRSOpen = OpenRecordSet(RS, "Select * from tblADServers" & _
                                                    " where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'", _
                                                         cnt, CursorTypeEnum.adOpenForwardOnly, _
                                                         LockTypeEnum.adLockReadOnly, _
                                                         CursorLocationEnum.adUseClient)
                        ElseIf BackEndDatabase = DatabaseOption.SQL Then
                            Dim strSQLQuery = "Select * from [" & GetSQLTablesName & "MainDBtblADServers]" & _
                             " where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"

                            blnIsRSOpen = OpenRecordsetEx(cnt, RS, strSQLQuery)

                        End If


                        If blnIsRSOpen Then
                            Do Until RS.EOF
                                ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                ' Host name is the key and the domain name the value. A host name
                                ' that repeats in the cached rows makes Dictionary.Add throw,
                                ' which jumps to the Catch: the caller's dictionary is not
                                ' replaced and the close calls below are skipped.
                                lstServers.Add(RS("Host Name").value, strDomainName)
                                RS.MoveNext()
                            Loop
                        End If

                        ' Runs whenever the connection opened, whether or not the recordset did.
                        If BackEndDatabase = DatabaseOption.MDB Then
                            CloseRecordset(RS, True)
                        Else
                            CloseRecordsetEx(RS)
                        End If


                    End If


                    ' Runs even when the connection failed to open, so the close helpers receive
                    ' whatever object the open step left.
                    If BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(cnt)
                    Else
                        CloseDBConnectionEx(cnt)
                    End If

                End If

            Else
                ' Clearing the cached rows means that, once the domain binds again, HasData finds
                ' nothing and the list is rebuilt from the directory.
                If BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "[Domain Name]=" & Quotes(strDomainName))

                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName,
                                "[Domain Name]=" & Quotes(strDomainName))
                End If
            End If
            ' lastServerList and the caller's dictionary refer to the same instance.
            lastServerList = lstServers
            dctServerItems = lstServers

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateADComputersForDomain")
        End Try

    End Sub

    ''' <summary>
    ''' Resolves credentials in two steps: user name and local flag come from ConnectionTable, then
    ''' the password comes from a saved profile named after that user or, for a non-local
    ''' connection, from TempProfileTable. If the domain is not in ConnectionTable, strUserName
    ''' keeps the caller's value and the profile check uses it. A local connection with no profile
    ''' leaves strPassword unchanged.
    ''' </summary>
    Public Shared Sub GetBindingCredentials(ByVal StrDomainName As String,
                                            ByRef strUserName As String,
                                            ByRef strPassword As String,
                                            ByRef blnLocalConnect As Boolean)
        Dim blnIsLocaL As Boolean = False

        Try

            FindUserNameFromConnectionTable(StrDomainName, strUserName, blnIsLocaL)
            blnLocalConnect = blnIsLocaL
            If ProfileManagment.IsProfileExists(strUserName) Then

                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)

            ElseIf Not blnIsLocaL Then

                ' Rows.Contains and Rows.Find look rows up by primary key, so TempProfileTable
                ' must be keyed by domain name; column index 2 of the matching row holds the
                ' password.
                If TempProfileTable.Rows.Count > 0 Then
                    If TempProfileTable.Rows.Contains(StrDomainName) Then

                        Dim dr As DataRow = TempProfileTable.Rows.Find(StrDomainName)

                        If dr IsNot Nothing Then
                            strPassword = dr(2).ToString()
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetBindingCredentials")
        End Try

    End Sub


    ''' <summary>
    ''' Leaves both outputs unchanged when the domain name is empty, the table is empty or no row
    ''' matches. Find returns Nothing for a missing key, and IndexOf(Nothing) gives -1, which the
    ''' index check rejects.
    ''' </summary>
    Public Shared Sub FindUserNameFromConnectionTable(ByVal strDomainName As String,
                                                      ByRef strUsername As String,
                                                      ByRef blnIsLocal As Boolean)

        Try

            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then

                    Dim index As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))

                    If index > -1 Then
                        ' Assigned before the flag, so if reading "Is LogonContext" throws, the
                        ' caller still gets the new user name and the Catch only logs.
                        strUsername = ConnectionTable.Rows(index)("User Name")
                        blnIsLocal = ConnectionTable.Rows(index)("Is LogonContext")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindUserNameFromConnectionTable")
        End Try
    End Sub


    ''' <summary>
    ''' Same primary-key lookup as FindUserNameFromConnectionTable, but sets only the logon-context
    ''' flag; a missing row leaves blnIsLocal as the caller passed it.
    ''' </summary>
    Public Shared Sub FindLogonContextFromConnectionTable(ByVal strDomainName As String, ByRef blnIsLocal As Boolean)

        Try

            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then

                    Dim index As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))

                    If index > -1 Then
                        blnIsLocal = ConnectionTable.Rows(index)("Is LogonContext")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextFromConnectionTable")
        End Try
    End Sub


    ''' <summary>
    ''' Same lookup again, returning the row's "DCName"; strDCName is untouched when the domain is
    ''' empty or not found.
    ''' </summary>
    Public Shared Sub FindDCNameFromConnectionTable(ByVal strDomainName As String, ByRef strDCName As String)
        Try

            If Not String.IsNullOrEmpty(strDomainName) Then
                If ConnectionTable.Rows.Count > 0 Then

                    Dim index As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))

                    If index > -1 Then
                        strDCName = ConnectionTable.Rows(index)("DCName")
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindDCNameFromConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid with one row per stored connection. It is called from the ProcessStart
    ''' handler, and each row is added through dgStore.Invoke so that AddRow runs on the thread that
    ''' owns the grid.
    ''' </summary>
    Public Shared Sub LoadPresentConnections(ByRef dgStore As DataGridView)
        Dim connectionRows() As DataRow
        Try

            ProcessUpdater.OnProcessStatusUpdate("Collecting existing connections...")

            ' With no connections, the method returns before Clear, so rows already in the grid
            ' remain.
            If ConnectionTable.Rows.Count <= 0 Then Exit Sub

            dgStore.Rows.Clear()

            connectionRows = ConnectionTable.Select("[Domain Name]<>" & Quotes(""))
            Dim i As Integer = 0

            For Each R As DataRow In connectionRows
                If dgStore IsNot Nothing Then


                    Dim strPassword = String.Empty
                    ' strPassword starts empty and is handed to SetPassWordChar with the row's
                    ' user and domain names; the value it holds afterward becomes the grid's
                    ' password cell.
                    SetPassWordChar(R("User Name").ToString(), strPassword, R("Domain Name").ToString())
                    ' Cell order is domain, user, password, status, and AddRow receives it in that
                    ' order.
                    Dim ItemParams() = New Object() {R("Domain Name").ToString(), R("User Name").ToString(), strPassword, R("Connection Status").ToString()}


                    ' Invoke blocks until AddRow has run, so rows appear in the order Select
                    ' returned them, and the status update follows each added row.
                    dgStore.Invoke(New AddGridViewRowCallBack(AddressOf AddRow), dgStore, ItemParams)
                    ProcessUpdater.OnProcessStatusUpdate(R("Domain Name").ToString())
                End If
            Next R


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadPresentConnections")
        Finally
            connectionRows = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' This follows the same cache-or-directory rules as EnumerateADComputersForDomain but does not
    ''' update lastServerList. The Finally only drops the references; closing happens inside the Try.
    ''' </summary>
    Public Shared Sub StoredADComputersForDomain(ByVal strDomainName As String, ByRef dctServerItems As Generic.Dictionary(Of String, String))


        Dim blnIsLocal As Boolean = False
        Dim lstServers As New Generic.Dictionary(Of String, String)
        Dim cnt As Object = Nothing
        Dim RS As Object = Nothing
        Dim blnIsConnectionOpen As Boolean = Nothing
        Dim blnIsRSOpen As Boolean = Nothing
        Dim blnHasData As Boolean = Nothing
        Dim strTablePrefix As String = String.Empty
        Dim strPath As String = String.Empty


        Try

            ProcessUpdater.OnProcessStatusUpdate("Enumerating servers...")

            ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)

            'Checking Domain
            If GetBindingOptions(strDomainName, blnIsLocal, ProcessUpdater.UpdaterUI) Then
                ' Unlike EnumerateADComputersForDomain, the table prefix is built only after
                ' binding succeeds, since the delete branch forms its own table name.
                If BackEndDatabase = DatabaseOption.SQL Then
                    strTablePrefix = GetSQLTablesName() & "MainDB"
                End If

                Dim strQuery As String = "Select * from [" & strTablePrefix & "tblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"

                If Not HasData(strQuery, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName)) Then

                    ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                    lstServers = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName, _
                                                           ServerEnumPassword, blnIsLocal)


                Else


                    If BackEndDatabase = DatabaseOption.MDB Then
                        cnt = CreateObject("ADODB.Connection")
                        RS = CreateObject("ADODB.Recordset")
                        blnIsConnectionOpen = OpenConnection(cnt, CurrentPath("HyperVMain.lst", True))
                    ElseIf BackEndDatabase = DatabaseOption.SQL Then
                        blnIsConnectionOpen = OpenDBConnectionEx(cnt, GetSQLDBName)
                    End If

                    If blnIsConnectionOpen Then
                        If BackEndDatabase = DatabaseOption.MDB Then
                            blnIsRSOpen = OpenRecordSet(RS, "Select * from tblADServers" & _
                                                    " where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'", _
                                                         cnt, CursorTypeEnum.adOpenForwardOnly, _
                                                         LockTypeEnum.adLockReadOnly, _
                                                         CursorLocationEnum.adUseClient)
                        ElseIf BackEndDatabase = DatabaseOption.SQL Then
                            Dim strSQLQuery = "Select * from [" & GetSQLTablesName & "MainDBtblADServers]" & _
                             " where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'"

                            blnIsRSOpen = OpenRecordsetEx(cnt, RS, strSQLQuery)

                        End If


                        If blnIsRSOpen Then
                            Do Until RS.EOF
                                ProcessUpdater.OnProcessStatusUpdate("Enumerating servers for:" & Space(1) & strDomainName)
                                lstServers.Add(RS("Host Name").value, strDomainName)
                                RS.MoveNext()
                            Loop
                        End If

                        If BackEndDatabase = DatabaseOption.MDB Then
                            CloseRecordset(RS, True)
                        Else
                            CloseRecordsetEx(RS)
                        End If
                    End If


                    If BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(cnt)
                    Else
                        CloseDBConnectionEx(cnt)
                    End If

                End If

            Else
                If BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "[Domain Name]=" & Quotes(strDomainName))

                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName,
                                "[Domain Name]=" & Quotes(strDomainName))
                End If
            End If
            ' The caller gets its own dictionary instance; lastServerList keeps whatever the last
            ' EnumerateADComputersForDomain call stored.
            dctServerItems = lstServers

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "StoredADComputersForDomain")
        Finally
            If cnt IsNot Nothing Then
                cnt = Nothing
            End If
            If RS IsNot Nothing Then
                RS = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' The cancel event is passed straight to ProcessUpdater.CancelProcess; any stopping has to be
    ''' done by the running operation itself.
    ''' </summary>
    Private Shared Sub ProcessUpdater_ProcessCancel(sender As Object, e As ProcessCancelEventArgs) Handles _
        ProcessUpdater.ProcessCancel

        ProcessUpdater.CancelProcess()
    End Sub

    ''' <summary>
    ''' Marquee style and cancel are switched on before any work starts, then the process name
    ''' chosen by the caller picks the operation; a name matching no Case does nothing.
    ''' </summary>
    Private Shared Sub ProcessUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) _
        Handles ProcessUpdater.ProcessStart

        ProcessUpdater.MarqueeStyle = True
        ProcessUpdater.CanCancel = True

        Try
            Select Case e.ProcessName

                Case "LoadExistingConnections"
                    ' CommonGrid must be assigned before "LoadExistingConnections" is started,
                    ' because LoadPresentConnections invokes onto it.
                    LoadPresentConnections(CommonGrid)

                Case "enumerate"

                    ' The credentials, tree, node and picture arguments are shared members read at
                    ' this moment, so they must be populated before the process is started.
                    GetADComputersInDomain(UserName, Password, LocalBinding, ATree, ANodeDomain, _
                                           ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                Case "enumerateCombo"

                    GetADComputersInDomainForCombo(UserName, Password, LocalBinding, ANodeDomainName, _
                                                   ABWithSelectedPicture, AStr_SelPict, AStr_DomainName,
                                                   ABWithRoot, True)

                Case "enumerateex"

                    ' Takes the same arguments as the "enumerate" case but calls the Ex variant.
                    GetADComputersInDomainsEx(UserName, Password, LocalBinding, ATree, ANodeDomain, _
                                           ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                Case "AllDomains"
                    ' lastServerList is passed ByRef, so the enumerated list is stored back into lastServerList.
                    EnumerateADComputersForDomain(BuiltDomainName, lastServerList)

                Case "LDAPCONNECTION"
                    EstablishLDAPConnection(CommonGrid)


                Case "LDAPCONNECTIONFORWPFUI"

                    ' SelectedDomain, SelectedUser and IsConnected are handed over as they stand
                    ' when the process starts.
                    EstablishLDAPConnectionForWPF(SelectedDomain, SelectedUser, IsConnected)

                Case "BIND"


                    ' The binding call passes False and Nothing for its last flag and final
                    ' argument, and reports progress to the updater's UI.
                    MakeBinding(BuiltDomainName, UserName, Password, False, ProcessUpdater.UpdaterUI, Nothing)

                Case "LDAPFORESTCONNECTION"

                    EstablishLDAPForestConnection(CommonGrid)

                Case "FORESTBIND"
                    ' "FORESTBIND" makes exactly the same MakeBinding call as "BIND"; the two
                    ' names differ only in which process requested them.
                    MakeBinding(BuiltDomainName, UserName, Password, False, ProcessUpdater.UpdaterUI, Nothing)

                Case "IVMODE"
                    ' "IVMODE" and "DOMENUM" take no arguments here; whatever state they need must
                    ' already be in place before the process starts.
                    MakeBackGroundConnections()
                Case "DOMENUM"
                    MakeDomainEnumeration()

            End Select
        Catch ex As Exception
            ' Errors from any case are logged here under one method name, so the log does not show
            ' which process name was running.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "processupdater_ProcessStart")
        End Try

    End Sub
End Class
