' Connects the application to Active Directory domains and keeps the shared ConnectionTable and
' the shared ServerEnumUserName and ServerEnumPassword fields in step with the outcome.
' MakeBinding finds the domain's PDC, binds to it over LDAP and reads the forest name.
' EstablishLDAPConnection and its WPF variant take credentials from a saved profile, a
' TempProfileTable row or a password dialog, then call MakeBinding or ConnectToServer.
' GetBindingOptions reuses a connected row, tries a silent bind, or falls back to the
' frmConnectionManager dialog. CollectADComputersInDomain uses GetBindingOptions to fill those
' shared credentials before it enumerates computers, and SaveADComputersInDomainToDB writes them
' through late-bound ADO recordsets, which Option Strict Off allows.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing
Imports System
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports ZalvaVik
Imports System.Management
Imports System.DirectoryServices.AccountManagement

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Binds to the domain's PDC over LDAP and returns the forest name through
    ''' strCurrentForestName. Every failure shows a message box, parented when ParentWindow is
    ''' given, and returns False.
    ''' </summary>
    Public Shared Function MakeBinding(ByRef strDomainName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing, Optional ByRef strCurrentForestName As String = Nothing) As Boolean
        '
        ' Purpose :  This code binds to the PDC of the specified domain over LDAP.
        '            Will return true; if the binding
        '              is successfully established.

        Dim blnResult As Boolean = False
        ' obj starts as an unbound DirectoryEntry so the Finally block always has something to
        ' dispose; it is replaced by a bound entry only once a PDC name is known.
        Dim obj As System.DirectoryServices.DirectoryEntry
        obj = New System.DirectoryServices.DirectoryEntry
        Dim strPDCName As String

        ' ----------------------------------------------------------------------------
        strPDCName = String.Empty
        Dim blnTemp As Boolean = False

        Try
            'Determine PDC name
            If String.IsNullOrEmpty(strPDCName) Then
                strPDCName = GetPDCName(strDomainName, blnTemp)
                If (Not String.IsNullOrEmpty(strPDCName)) Then
                    strPDCName = strPDCName.Replace("\\", "").Trim()
                End If
            End If

            ' An empty name means the domain could not be resolved. The function exits with
            ' blnResult still False, and the Finally block still runs on Exit Function and
            ' disposes the placeholder entry.
            If String.IsNullOrEmpty(strPDCName) Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Function
            Else
                ' IsLocal selects the current Windows logon instead of the explicit Username and
                ' Password. The same choice is repeated for the DirectoryContext below, so the
                ' forest lookup runs under the same identity as the bind.
                If (IsLocal = False) Then
                    If Not (String.IsNullOrEmpty(strPDCName)) Then
                        obj = New System.DirectoryServices.DirectoryEntry("LDAP://" & strPDCName, Username, Password)
                    End If
                Else
                    If Not (String.IsNullOrEmpty(strPDCName)) Then
                        obj = New System.DirectoryServices.DirectoryEntry("LDAP://" & strPDCName)
                    End If
                End If

                If Not obj Is Nothing Then
                    ' DirectoryEntry binds lazily, and reading Name forces the bind. Bad
                    ' credentials or an unreachable server therefore throw here and are handled by
                    ' the catch.
                    If obj.Name IsNot Nothing Then
                        If Not String.IsNullOrEmpty(obj.Name) Then
                            Dim ctx As DirectoryContext
                            If Not (IsLocal) Then
                                ctx = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName, Username, Password)
                            Else
                                ctx = New DirectoryContext(DirectoryContextType.DirectoryServer, strPDCName)
                            End If
                            ' Forest.GetForest contacts the server named in ctx.
                            ' strCurrentForestName is written only on this success path, so on any
                            ' failure the caller's variable keeps the value it had.
                            Dim CurrentForest As Forest = Forest.GetForest(ctx)
                            strCurrentForestName = CurrentForest.Name

                            '-----------
                            'set the connected logon context
                            blnResult = True
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

            ' Err.Number carries the code of the caught exception. One code is reported as a
            ' missing domain and the other as a logon failure; any other error shows the
            ' exception's own message. Every path then logs and returns False.
            If Err.Number = -2147467259 Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, "The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The specified domain does not exist. Specify a valid domain name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            ElseIf Err.Number = -2147023677 Then
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, "Logon failure : unknown username or bad password", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Logon failure : unknown username or bad password", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                If Not String.IsNullOrEmpty(strPDCName) Then
                    ' On a logon failure, any network connection to the PDC is cancelled,
                    ' forced even if files are open. blnResult is reset to False below whatever this
                    ' returns.
                    blnResult = CBool(WNetCancelConnection2("\\" + strPDCName, 0, True))

                End If
            Else
                If (ParentWindow IsNot Nothing) Then
                    MessageBox.Show(ParentWindow, ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(ex.Message, GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
            ' The domain name is added to the log text so failures for different domains can be
            ' told apart.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBinding for domain=" & strDomainName)
            blnResult = False

        Finally
            ' This runs on every exit, so the entry is disposed whether it is the unbound
            ' placeholder or the bound LDAP entry.
            If Not obj Is Nothing Then obj.Dispose()
        End Try
        MakeBinding = blnResult
    End Function

    ''' <summary>
    ''' Binds to a domain through Domain.GetDomain and hands back the domain's DirectoryEntry
    ''' through objEntry. The shared IsLocalBinding flag chooses between the current logon and the
    ''' given credentials. objEntry is assigned only on success, so after False the caller's
    ''' reference is unchanged. The returned entry is not disposed here, which leaves its disposal
    ''' to the caller.
    ''' </summary>
    Public Shared Function OpenLDAPBinding(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String, ByRef objEntry As System.DirectoryServices.DirectoryEntry) As Boolean

        Dim DomainContext As DirectoryContext
        Dim objDomain As Domain
        Dim oEntry As System.DirectoryServices.DirectoryEntry
        Dim blnStatus As Boolean = False
        Try
            If Not (IsLocalBinding) Then
                DomainContext = New DirectoryContext(DirectoryContextType.Domain, DomainName, UserName, Password)
            Else
                DomainContext = New DirectoryContext(DirectoryContextType.Domain, DomainName)
            End If

            objDomain = Domain.GetDomain(DomainContext)
            oEntry = objDomain.GetDirectoryEntry()

            If Not (oEntry Is Nothing) Then
                ' The entry counts as valid only when its Path is non-empty; an entry without a
                ' path leaves the result False.
                If Not (String.IsNullOrEmpty(oEntry.Path)) Then
                    blnStatus = True
                    objEntry = oEntry
                End If
            End If

        Catch ex As Exception
            blnStatus = False
            ' Any failure, such as an unknown domain or rejected credentials from GetDomain, is
            ' logged and turns into a False result rather than an exception.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OpenLDAPBinding")
        Finally
            DomainContext = Nothing
            objDomain = Nothing
            oEntry = Nothing
        End Try
        OpenLDAPBinding = blnStatus
    End Function

    ''' <summary>
    ''' Returns True when usable credentials for the domain exist, and reports through blnIsLocal
    ''' whether the domain uses the current logon. blnEstabLdap means "still needs a connection". It
    ''' is cleared by a connected ConnectionTable row, then by a silent bind, and only if both fail
    ''' is the connection dialog shown. The shared ServerEnumUserName and ServerEnumPassword are
    ''' what callers use afterwards.
    ''' </summary>
    Public Shared Function GetBindingOptions(ByVal strDomainName As String, Optional ByRef blnIsLocal As Boolean = False, Optional ByVal parent As IWin32Window = Nothing) As Boolean
        Dim blnEstabLdap As Boolean = True
        Dim blnRetVal As Boolean
        Dim blnPresence As Boolean = False

        Dim strConState As String = String.Empty
        Dim blnIsLocalLoacal As Boolean = False

        Dim frmConObj As frmConnectionManager

        frmConObj = New frmConnectionManager
        Dim CurRow As DataRow

        Try
            ' Rows.Contains and Rows.Find need a primary key on ConnectionTable, taken here to be
            ' the domain name. Without one they throw, and the exception is logged and the result
            ' stays False.
            If ConnectionTable.Rows.Count > 0 Then
                If ConnectionTable.Rows.Contains(strDomainName) Then
                    CurRow = ConnectionTable.Rows.Find(strDomainName)
                    If CurRow IsNot Nothing Then

                        ' Columns are read by position: 3 holds the user name, 5 the status and 2
                        ' the local flag. Under Option Strict Off the local flag text is converted
                        ' to Boolean, so "True" or "False" work, and any other text throws into
                        ' the catch.
                        ServerEnumUserName = CurRow.Item(3).ToString()
                        strConState = CurRow.Item(5).ToString()
                        blnIsLocalLoacal = CurRow.Item(2).ToString()

                        ' The shared password is cleared so that only a password found for this
                        ' domain can count, not one left over from an earlier domain.
                        ServerEnumPassword = String.Empty
                        ' Only the exact, case-sensitive status "Connected" lets the bind be
                        ' skipped. A non-local row also needs both a user name and a password to
                        ' be found.
                        If (String.Equals(strConState, "Connected")) Then

                            If Not (blnIsLocalLoacal) Then
                                ' The user name is passed ByVal, so this call can change only
                                ' ServerEnumPassword.
                                FindCredentailsOfConnectionManager(strDomainName, ServerEnumUserName, ServerEnumPassword)

                                If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then
                                    blnEstabLdap = False
                                End If
                            Else
                                blnEstabLdap = False
                            End If
                        Else
                            blnEstabLdap = True
                        End If
                    End If
                Else
                    blnEstabLdap = True
                End If
            Else
                blnEstabLdap = True
            End If

            ' The local flag is refreshed from the table before binding. Local domains bind
            ' silently with the current logon. Others need a saved profile for ServerEnumUserName,
            ' and only that profile branch marks the row Connected.
            If (blnEstabLdap) Then
                FindLogonContextFromConnectionTable(strDomainName, blnIsLocalLoacal)

                If (blnIsLocalLoacal) Then

                    blnRetVal = MakeBindingInvisibleMode(strDomainName, ServerEnumUserName, ServerEnumPassword, True, processupdater.UpdaterUI)

                    If (blnRetVal) Then
                        blnEstabLdap = False
                    End If
                Else
                    Dim ProfileName As String = String.Empty
                    If (ProfileManagment.IsProfileExists(ServerEnumUserName)) Then
                        ServerEnumPassword = ProfileManagment.GetPasswordForProfile(ServerEnumUserName)
                        blnRetVal = MakeBindingInvisibleMode(strDomainName, ServerEnumUserName, ServerEnumPassword, False, processupdater.UpdaterUI)
                        If (blnRetVal) Then
                            UpdateConnectionTable(strDomainName, "Connected")
                            blnEstabLdap = False
                        End If
                    End If
                End If
            End If

            ' The dialog is told which domain to process. Both OK and Retry count as credentials
            ' being present; any other result leaves the return value False.
            If (blnEstabLdap) Then
                frmConObj.DomainToProcess = strDomainName
                Dim dlgResult As DialogResult

                If (parent IsNot Nothing) Then
                    dlgResult = frmConObj.ShowDialog(parent)
                    If dlgResult = Windows.Forms.DialogResult.OK Then
                        blnPresence = True
                    ElseIf dlgResult = Windows.Forms.DialogResult.Retry Then
                        blnPresence = True
                    End If
                Else
                    dlgResult = frmConObj.ShowDialog(parent)
                    If dlgResult = Windows.Forms.DialogResult.OK Then
                        blnPresence = True
                    ElseIf dlgResult = Windows.Forms.DialogResult.Retry Then
                        blnPresence = True
                    End If
                End If

                ' The local flag is read again after the dialog closes, so blnIsLocal reflects the
                ' table as it stands now.
                FindLogonContextFromConnectionTable(strDomainName, blnIsLocalLoacal)
            Else
                ' When no dialog was needed, a non-local domain still requires both shared
                ' credentials to be non-empty, while a local one always counts as present.
                If Not (blnIsLocalLoacal) Then
                    If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then
                        blnPresence = True
                    End If
                Else
                    blnPresence = True
                End If
            End If
            ' This is skipped when an exception occurs, so on failure the caller's blnIsLocal is
            ' untouched and the function returns False.
            blnIsLocal = blnIsLocalLoacal
        Catch ex As Exception
            WriteToLog(Err.Number, "Domain=" & strDomainName & Space(1) & Err.Description, MODULE_NAME, "GetBindingOptions")
        End Try
        GetBindingOptions = blnPresence
    End Function

    ''' <summary>
    ''' Looks up a password in two places: first a saved profile for the user name, then a
    ''' TempProfileTable row keyed by domain, reading column 2. If neither has one, strPassword is
    ''' left as passed, which is why callers clear it beforehand. TempProfileTable needs a primary
    ''' key for Contains and Find.
    ''' </summary>
    Public Shared Sub FindCredentailsOfConnectionManager(ByVal strDomainName As String, ByVal strUserName As String, ByRef strPassword As String)
        Try
            If (ProfileManagment.IsProfileExists(strUserName)) Then
                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
            Else
                If TempProfileTable.Rows.Count > 0 Then
                    If TempProfileTable.Rows.Contains(strDomainName) Then
                        Dim CurRow As DataRow = Nothing
                        CurRow = TempProfileTable.Rows.Find(strDomainName)
                        If CurRow IsNot Nothing Then
                            strPassword = CurRow.Item(2).ToString()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindCredentailsOfConnectionManager")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Connection Status cell of the domain's row. For a domain not in the table, Find
    ''' returns Nothing and IndexOf gives -1, so Rows(-1) throws; the error is logged and nothing
    ''' changes. AcceptChanges commits every pending change in ConnectionTable, not only this row.
    ''' </summary>
    Public Shared Sub UpdateConnectionTable(ByVal strDomainName As String, ByVal ConnectionState As String)
        '
        ' Purpose :  This codes will Update the Connection table
        ' 


        Try
            If (Not String.IsNullOrEmpty(strDomainName) AndAlso ConnectionTable.Rows.Count > 0) Then
                Dim iIndex As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
                ConnectionTable.Rows(iIndex).Item("Connection Status") = ConnectionState
                ConnectionTable.AcceptChanges()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateConnectionTable")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from ConnectionTable, one grid row per selected table row, with i tracking
    ''' the grid row just added. The filter compares Domain Name with Quotes(""), so only rows whose
    ''' name differs from that value are shown. The inner Try logs errors, and the outer Finally
    ''' also runs after the Exit Sub.
    ''' </summary>
    Public Shared Sub LoadExistingConnection(ByRef dgStore As DataGridView)
        '
        ' Purpose :  This codes will list out existing connection
        ' 

        Dim CurRows() As DataRow
        Try
            Dim i As Integer
            Dim CurRow As DataRow
            Dim strPwd As String

            Try

                If (ConnectionTable.Rows.Count() <= 0) Then
                    dgStore.Rows.Clear()
                    Exit Sub
                Else
                    dgStore.Rows.Clear()
                    CurRows = ConnectionTable.Select("[Domain Name]" & "<>" & Quotes(""))
                    i = 0

                    For Each CurRow In CurRows
                        dgStore.Rows.Add()
                        dgStore.Rows(i).Cells("DomainName").Value = CurRow.Item("Domain Name").ToString()
                        dgStore.Rows(i).Cells("UserName").Value = CurRow.Item("User Name").ToString()
                        ' strPwd is reset for each row before SetPassWordChar supplies the text
                        ' shown in the Password cell, so one row's text is not carried into the
                        ' next.
                        strPwd = String.Empty
                        SetPassWordChar(CurRow.Item("User Name").ToString(), strPwd, CurRow.Item("Domain Name").ToString())
                        dgStore.Rows(i).Cells("Password").Value = strPwd
                        dgStore.Rows(i).Cells("ConnectionStatus").Value = CurRow.Item("Connection Status").ToString()
                        ' The status text is coloured green only for an exact "Connected"; any
                        ' other status, including an empty one, is red.
                        If (String.Equals(CurRow.Item("Connection Status").ToString(), "Connected")) Then
                            dgStore.Rows(i).Cells("ConnectionStatus").Style.ForeColor = Color.Green
                        Else
                            dgStore.Rows(i).Cells("ConnectionStatus").Style.ForeColor = Color.Red
                        End If
                        dgStore.Rows(i).Cells("ForestName").Value = CurRow.Item("Forest Name").ToString()
                        i = i + 1
                    Next
                    dgStore.Refresh()
                End If

            Catch ex As Exception

                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadExistingConnection")

            End Try

        Finally
            CurRows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a Yes/No confirmation, with no owner window, and then removes every ConnectionTable
    ''' row whose Domain Name equals DomainName. Select returns an array, so removing rows inside
    ''' the loop does not disturb the iteration. Rows.Remove takes the rows out at once, with no
    ''' separate AcceptChanges step.
    ''' </summary>
    Public Shared Sub DeleteConnectionEntry(ByVal DomainName As String)
        '
        ' Purpose :  This codes will delete existing connection entry
        ' 

        Dim CurRows() As DataRow
        Try
            Dim CurRow As DataRow

            Try
                If (ConnectionTable.Rows.Count() <= 0) Then
                    Exit Sub
                Else

                    If (MessageBox.Show("Do you want to delete '" & DomainName & "' from the list?", GStr_MsgCap, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes) Then
                        CurRows = ConnectionTable.Select("[Domain Name]" & "=" & Quotes(DomainName))
                        For Each CurRow In CurRows
                            ConnectionTable.Rows.Remove(CurRow)
                        Next
                    End If

                End If

            Catch ex As Exception

                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteConnectionEntry")

            End Try

        Finally
            CurRows = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Shows frmEnumeration in the mode for picking domains of the selected forest. The grid is
    ''' reloaded from ConnectionTable only when the dialog returns OK; otherwise the grid is left as
    ''' it was.
    ''' </summary>
    Public Shared Sub MakeNewConnection(ByVal dgGrid As DataGridView)
        '
        ' Purpose :  This codes will add a new domain and reload the connection list
        '

        Try
            Dim fmEnumeration As New frmEnumeration
            fmEnumeration.Text = "Add domain"
            fmEnumeration.OperationMode = SystemResourceTypes.DomainsInSelectedForest

            If (fmEnumeration.ShowDialog() = DialogResult.OK) Then
                LoadExistingConnection(dgGrid)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeNewConnection")
        End Try
    End Sub


    ''' <summary>
    ''' Connects the domain in the first selected grid row. With a saved profile it binds through
    ''' MakeBinding and, on success, updates the cell, the shared credentials and ConnectionTable,
    ''' and returns True. Without a profile the outcome is left to ConnectToServer, which receives
    ''' the grid, and the return value stays False whatever happens there.
    ''' </summary>
    Public Shared Function EstablishLDAPConnection(ByVal dgConnectEntries As DataGridView) As Boolean
        '
        ' Purpose :  This will estabilsh LDAP connection by taking data from frmConnectionManager
        ' Modified to Check already connected logiccontext if user sepcify password wrong

        Dim strLoopServer As String
        Dim strLoopUName As String
        Dim strLoopPassword As String
        Dim selRow As DataRow
        Dim blnLastStatus As Boolean = False
        Dim blnRetVal As Boolean = False

        Try
            processupdater.OnProcessStatusUpdate("Connecting...")
            processupdater.OnProcessStatusUpdate("Initializing connection....")
            ' The shared credentials are cleared first, so a failed attempt leaves none from an
            ' earlier connection.
            ServerEnumUserName = String.Empty
            ServerEnumPassword = String.Empty
            ' With no rows or no selection nothing is attempted, and the function returns False.
            If ((dgConnectEntries.Rows.Count > 0) AndAlso dgConnectEntries.SelectedRows.Count > 0) Then

                ' An empty cell has a Nothing Value, so ToString throws; the catch logs it and the
                ' function returns False.
                strLoopServer = dgConnectEntries.SelectedRows(0).Cells("DomainName").Value.ToString()
                strLoopUName = dgConnectEntries.SelectedRows(0).Cells("UserName").Value.ToString()
                strLoopPassword = String.Empty

                If ProfileManagment.IsProfileExists(strLoopUName) Then

                    strLoopPassword = ProfileManagment.GetPasswordForProfile(strLoopUName)

                    If MakeBinding(strLoopServer, strLoopUName, strLoopPassword, False, processupdater.UpdaterUI) Then
                        processupdater.OnProcessStatusUpdate("Binding to domain:" & Space(1) & strLoopServer)

                        dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Connected"
                        dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.BackColor = Color.Green

                        ServerEnumUserName = strLoopUName
                        ServerEnumPassword = strLoopPassword

                        processupdater.OnProcessStatusUpdate("Updating connection information....")
                        UpdateConnectionTable(strLoopServer, "Connected")
                        blnRetVal = True
                    Else
                        dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Value = "Not Connected"
                        dgConnectEntries.SelectedRows(0).Cells("ConnectionStatus").Style.ForeColor = Color.Red
                    End If

                Else
                    'Finding already connected logoncontext if user specify wrong passwords
                    FindLogonContextFromConnectionTable(strLoopServer, blnLastStatus)

                    ServerEnumUserName = strLoopUName
                    If (TempProfileTable IsNot Nothing) Then

                        If (TempProfileTable.Rows.Count > 0) Then
                            selRow = TempProfileTable.Rows.Find(strLoopServer)
                            If (selRow IsNot Nothing) Then
                                ServerEnumUserName = selRow.Item(1).ToString()
                                ServerEnumPassword = selRow.Item(2).ToString()
                                If (String.Equals(selRow.Item(3).ToString(), "TRUE", StringComparison.InvariantCultureIgnoreCase)) Then
                                    blnLastStatus = True
                                End If
                            End If
                        End If
                    Else
                        FindLogonContextFromConnectionTable(strLoopServer, blnLastStatus)
                    End If

                    '--- If current log on context is exists means that no need to open popup to get the password, if still not connected, then open the popup
                    If Not blnLastStatus AndAlso String.IsNullOrEmpty(ServerEnumPassword) Then
                        Dim objPasswordForm As New frmPasswordConnect(strLoopServer, strLoopUName)
                        Select Case objPasswordForm.ShowDialog(processupdater.UpdaterUI)
                            Case Windows.Forms.DialogResult.OK
                                ServerEnumUserName = strLoopUName
                                ServerEnumPassword = objPasswordForm.txtPassword.Text.Trim()
                        End Select
                    End If

                    ' With an existing context ConnectToServer is called even with empty
                    ' credentials. For example, a TempProfileTable row holding "true" in column 3
                    ' and no password skips the dialog and still connects.
                    If Not blnLastStatus Then
                        If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then
                            ConnectToServer(strLoopServer, blnLastStatus, processupdater.UpdaterUI, dgConnectEntries)
                        End If
                    Else
                        ConnectToServer(strLoopServer, blnLastStatus, processupdater.UpdaterUI, dgConnectEntries)
                    End If

                End If 'End If ProfileManagment.IsProfileExists(strLoopUName)

            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EstablishLDAPConnection")
        End Try
        EstablishLDAPConnection = blnRetVal
    End Function

    ''' <summary>
    ''' Same flow as EstablishLDAPConnection, but for an explicit domain and user. Progress is
    ''' reported through SetReportDescription and the result through IsConnected. The password
    ''' prompt is still a Windows Forms dialog owned by processupdater.UpdaterUI.
    ''' </summary>
    Public Shared Function EstablishLDAPConnectionForWPF(ByVal DomainName As String, ByVal Username As String, ByRef IsConnected As Boolean) As Boolean
        '
        ' Purpose :  This will estabilsh LDAP connection for the specified domain and user
        ' Modified to Check already connected logiccontext if user sepcify password wrong
        ' Modified for WPF

        Dim strLoopServer As String
        ' The flow matches EstablishLDAPConnection, but IsConnected is set directly on the profile
        ' path. On the other path only ConnectToServerForWPF can set it, so if that is never
        ' called the caller's value is kept.
        Dim strLoopUName As String
        Dim strLoopPassword As String
        Dim selRow As DataRow
        Dim blnLastStatus As Boolean = False
        Dim blnRetVal As Boolean = False

        Try
            ' Progress goes to objProcessingDlg here, where the grid-based version uses
            ' processupdater.
            objProcessingDlg.SetReportDescription("Connecting...")
            objProcessingDlg.SetReportDescription("Initializing connection...")
            ServerEnumUserName = String.Empty
            ServerEnumPassword = String.Empty

            strLoopServer = DomainName
            strLoopUName = Username
            strLoopPassword = String.Empty

            ' Only this saved-profile path can return True; the return value does not reflect what
            ' happens on the ConnectToServerForWPF path.
            If ProfileManagment.IsProfileExists(strLoopUName) Then

                'changed to decrypt the ini file value
                strLoopPassword = ProfileManagment.GetPasswordForProfile(strLoopUName)

                If MakeBinding(strLoopServer, strLoopUName, strLoopPassword, False, processupdater.UpdaterUI) Then
                    objProcessingDlg.SetReportDescription("Binding to domain:" & Space(1) & strLoopServer)

                    IsConnected = True

                    ServerEnumUserName = strLoopUName
                    ServerEnumPassword = strLoopPassword

                    objProcessingDlg.SetReportDescription("Updating connection information....")
                    UpdateConnectionTable(strLoopServer, "Connected")
                    blnRetVal = True
                Else
                    IsConnected = False
                End If

            Else
                'Finding already connected logoncontext if user specify wrong passwords
                FindLogonContextFromConnectionTable(strLoopServer, blnLastStatus)

                ServerEnumUserName = strLoopUName
                If (TempProfileTable IsNot Nothing) Then

                    If (TempProfileTable.Rows.Count > 0) Then
                        selRow = TempProfileTable.Rows.Find(strLoopServer)
                        If (selRow IsNot Nothing) Then
                            ServerEnumUserName = selRow.Item(1).ToString()
                            ServerEnumPassword = selRow.Item(2).ToString()
                            If (String.Equals(selRow.Item(3).ToString(), "TRUE", StringComparison.InvariantCultureIgnoreCase)) Then
                                blnLastStatus = True
                            End If
                        End If
                    End If
                Else
                    FindLogonContextFromConnectionTable(strLoopServer, blnLastStatus)
                End If

                '--- If current log on context is exists means that no need to open popup to get the password, if still not connected, then open the popup
                If Not blnLastStatus AndAlso String.IsNullOrEmpty(ServerEnumPassword) Then
                    Dim objPasswordForm As New frmPasswordConnect(strLoopServer, strLoopUName)
                    Select Case objPasswordForm.ShowDialog(processupdater.UpdaterUI)
                        Case DialogResult.OK
                            ServerEnumUserName = strLoopUName
                            ServerEnumPassword = objPasswordForm.txtPassword.Text.Trim()
                    End Select
                End If

                If Not blnLastStatus Then
                    If (Not String.IsNullOrEmpty(ServerEnumUserName) AndAlso Not String.IsNullOrEmpty(ServerEnumPassword)) Then
                        ConnectToServerForWPF(strLoopServer, blnLastStatus, processupdater.UpdaterUI, IsConnected)
                    End If
                Else
                    ConnectToServerForWPF(strLoopServer, blnLastStatus, processupdater.UpdaterUI, IsConnected)
                End If

            End If 'End If ProfileManagment.IsProfileExists(strLoopUName)

        Catch ex As Exception
            ' This is logged under the same method name as EstablishLDAPConnection, so log entries
            ' from both look alike.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EstablishLDAPConnection")
        End Try
        EstablishLDAPConnectionForWPF = blnRetVal
    End Function

    ''' <summary>
    ''' Fills tblADServers for a domain only when the query finds no rows for it yet. A domain name
    ''' such as O'Neil.local has its quote doubled to O''Neil.local in the query. blnValidConnection
    ''' receives the local flag from GetBindingOptions and is passed on to the enumeration. Returns
    ''' True only when enumeration and saving ran; errors inside the save are logged there and do
    ''' not change the result.
    ''' </summary>
    Public Shared Function CollectADComputersInDomain(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSqlResName As String) As Boolean
        Dim blnValidConnection, blnStatus As Boolean
        Dim blnRetVal As Boolean = False
        blnValidConnection = False
        Dim dcComputerItems As New Dictionary(Of String, String)

        Try
            If Not HasData("Select * from [" & strSqlResName & "tblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'", strDatabaseName) Then
                ' The shared ServerEnumUserName and ServerEnumPassword read below are filled by
                ' this call, so it must come before the enumeration.
                If GetBindingOptions(strDomainName, blnValidConnection) Then
                    ' The table is checked again after binding, which may have waited on a dialog,
                    ' so rows that appeared in the meantime are not written twice.
                    If Not HasData("Select * from [" & strSqlResName & "tblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'", strDatabaseName) Then
                        dcComputerItems = EnumerateComputersTreeNode(strDomainName, ServerEnumUserName, ServerEnumPassword, blnValidConnection)
                        SaveADComputersInDomainToDB(strDomainName, strDatabaseName, strSqlResName, dcComputerItems)
                        blnRetVal = True
                    End If
                Else
                    ' When no credentials were obtained, any rows for the domain are deleted. On
                    ' MDB the table name has no prefix; on SQL it is prefixed with strSqlResName.
                    If Not (BackEndDatabase = DatabaseOption.SQL) Then
                        Zap("tblADServers", strDatabaseName, "[Domain Name]=" & Quotes(strDomainName))
                    Else
                        ZapSQLTable("[" & strSqlResName & "tblADServers]", strDatabaseName, "[Domain Name]=" & Quotes(strDomainName))
                    End If

                    blnRetVal = False
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CollectADComputersInDomain")
        End Try
        blnStatus = blnRetVal
        Return blnStatus
    End Function

    ''' <summary>
    ''' Writes one tblADServers row per dictionary entry: the key becomes Host Name, the value
    ''' becomes Server Type, and entries with an empty key are skipped. Only the MDB branch creates
    ''' ADODB objects here; on SQL both variables start as Nothing and are passed to
    ''' OpenDBConnectionEx and OpenRecordsetEx.
    ''' </summary>
    Public Shared Sub SaveADComputersInDomainToDB(ByVal strDomainName As String, ByVal strDatabaseName As String, ByVal strSQLResName As String, ByVal dcComputerItems As Dictionary(Of String, String))
        Dim objDBCon As Object = Nothing
        Dim objRsAD As Object = Nothing
        Dim blnStatus As Boolean = False
        Dim blnRetVal As Boolean = False
        Dim strComputerName As String
        Dim strKey As String
        Try
            If BackEndDatabase = DatabaseOption.MDB Then
                objDBCon = CreateObject("ADODB.Connection")
                objRsAD = CreateObject("ADODB.Recordset")
                blnStatus = OpenConnection(objDBCon, strDatabaseName)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                blnStatus = OpenDBConnectionEx(objDBCon, strDatabaseName)
            End If

            If blnStatus Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    ' The condition 1=2 matches no rows, so the recordset opens empty but carries
                    ' the table's columns for AddNew.
                    blnRetVal = OpenRecordSet(objRsAD, "Select * from [tblADServers] where 1=2", objDBCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnRetVal = OpenRecordsetEx(objDBCon, objRsAD, "Select * from [" & strSQLResName & "tblADServers] where 1=2")
                End If

                If blnRetVal Then
                    ' Keys come from the dictionary itself, so TryGetValue always finds the value;
                    ' each Update writes its row at once, and an error partway leaves the earlier
                    ' rows saved.
                    For Each strKey In dcComputerItems.Keys
                        strComputerName = String.Empty
                        dcComputerItems.TryGetValue(strKey, strComputerName)
                        If Not String.IsNullOrEmpty(strKey) Then
                            objRsAD.Addnew()
                            objRsAD("Domain Name") = strDomainName
                            objRsAD("Host Name") = strKey
                            objRsAD("Server Type") = strComputerName
                            objRsAD.Update()
                        End If
                    Next
                End If

                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRsAD, True)
                Else
                    CloseRecordsetEx(objRsAD)
                End If
            End If

            ' The close helpers for the chosen backend run even when opening failed, so they can
            ' receive an unopened connection or Nothing.
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objDBCon)
            Else
                CloseDBConnectionEx(objDBCon)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveADComputersInDomainToDB")
        Finally
            If objDBCon IsNot Nothing Then
                objDBCon = Nothing
            End If
            If objRsAD IsNot Nothing Then
                objRsAD = Nothing
            End If
        End Try
    End Sub


End Class
