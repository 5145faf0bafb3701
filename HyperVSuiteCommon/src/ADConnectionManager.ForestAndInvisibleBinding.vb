' Connects the application to Active Directory domains and forest domain controllers over LDAP
' through DirectoryEntry binds, and records the outcome in a DataGridView and in the shared
' ConnectionTable and ForestConnectionTable. The interactive path starts from the selected grid
' row and takes its password from a saved profile, the temporary profile table or a prompt. The
' invisible-mode loops walk every row of a table and bind silently. Rows they bind with saved
' credentials are marked "Connected" when the bind succeeds. The bind helpers force the bind by
' reading Name, dispose the entry and return a Boolean. The remaining methods edit or delete
' forest entries, look up row flags and fill a domain list from an MDB or SQL backend, logging
' failures through WriteToLog instead of throwing.
#Region "Imports"

Imports Pelvera.Common.Security
Imports System.Management
Imports System.DirectoryServices
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Data
Imports System.Windows.Forms
Imports Pelvera.Common.Logging
Imports Pelvera.Common.CredentialsManagement
Imports Pelvera.Win32.Processes
Imports System.Runtime.InteropServices
#End Region

Partial Public Class ADConnectionManager

    ''' <summary>
    ''' Password handed to the invisible-mode binders whenever a row is bound in logon-context mode;
    ''' one value is shared by every row and every call.
    ''' </summary>
    Private Shared logonContextPassword As String

    ''' <summary>
    ''' Connects to the forest DC in the selected grid row. A saved profile for the row's user goes
    ''' straight to MakeForestBinding. Otherwise the credentials come from the temporary profile
    ''' table or a password prompt, and the connection is handed to ConnectToForest. The result is
    ''' True only when the saved-profile bind succeeds.
    ''' </summary>
    Public Shared Function EstablishLDAPForestConnection(ByVal dgConnectEntries As System.Windows.Forms.DataGridView) As Boolean

        Dim bIsConnected As Boolean = False
        Dim IsLogonContext As Boolean = False
        ' Sets the return value up front so that any Exit Function below reports False.
        EstablishLDAPForestConnection = bIsConnected

        Try
            Call processupdater.OnProcessStatusUpdate("Connecting...")

            Call processupdater.OnProcessStatusUpdate("Initializing connection....")

            ' Clears the shared forest credentials first so that a failed attempt cannot leave the
            ' previous entry's user and password in place.
            ForestEnumUserName = String.Empty
            ForestEnumPassword = String.Empty
            ' With no rows or no selection, nothing is touched and False is returned.
            If dgConnectEntries.Rows.Count > 0 AndAlso dgConnectEntries.SelectedRows.Count > 0 Then
                Dim strDomainName As String = dgConnectEntries.SelectedRows(0).Cells("forestDCName").Value.ToString()
                Dim strUserName As String = dgConnectEntries.SelectedRows(0).Cells("forestUserName").Value.ToString()

                Dim strPassword As String = String.Empty

                'Credentials are associated with Username
                If ProfileManagment.IsProfileExists(strUserName) = True Then
                    strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
                    ' The password read from the profile is passed with IsLocal False, so the bind
                    ' uses these explicit credentials.
                    If MakeForestBinding(strDomainName, strUserName, strPassword, False, processupdater.UpdaterUI) Then
                        Call processupdater.OnProcessStatusUpdate("Binding to domain controller:" & Strings.Space(1) & strDomainName)
                        dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                        dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.BackColor = System.Drawing.Color.Green
                        ' Keeps the working credentials in the shared fields so that later forest
                        ' enumeration can reuse them.
                        ForestEnumUserName = strUserName
                        ForestEnumPassword = strPassword
                        Call processupdater.OnProcessStatusUpdate("Updating connection information....")
                        ' Mirrors the grid's status into ForestConnectionTable so that the
                        ' in-memory table and the grid agree.
                        UpdateForestConnectionTable(strDomainName, "Connected")
                        bIsConnected = True
                    Else
                        dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                        dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = System.Drawing.Color.Red
                    End If
                Else
                    ' Looks up whether this DC is marked as logon context; the flag comes back
                    ' through the ByRef argument.
                    FindLogonContextFromForestConnectionTable(strDomainName, IsLogonContext)
                    ForestEnumUserName = strUserName
                    If ForestTempProfileTable IsNot Nothing Then
                        If ForestTempProfileTable.Rows.Count > 0 Then
                            ' Rows.Find searches on the table's primary key, which here holds the
                            ' DC name; in a matching row, columns 1 to 3 hold the user, the
                            ' password and the logon-context flag.
                            Dim drDomain As DataRow = ForestTempProfileTable.Rows.Find(strDomainName)
                            If drDomain IsNot Nothing Then
                                ForestEnumUserName = drDomain(1).ToString()
                                ForestEnumPassword = drDomain(2).ToString()
                                ' The flag is stored as text, so it is compared
                                ' case-insensitively: "true" and "TRUE" both set logon context.
                                If String.Equals(drDomain(3).ToString(), "TRUE", StringComparison.InvariantCultureIgnoreCase) Then
                                    IsLogonContext = True
                                End If
                            End If
                        End If
                    Else
                        FindLogonContextFromForestConnectionTable(strDomainName, IsLogonContext)
                    End If
                    ' Only non-logon-context entries without a password prompt the user;
                    ' logon-context entries bind without one.
                    If IsLogonContext = False AndAlso String.IsNullOrEmpty(ForestEnumPassword) Then
                        Dim ofrmPassword As New frmPasswordConnect(strDomainName, strUserName)
                        ofrmPassword.IsForestEnum = True
                        ' If the dialog is cancelled, the password stays empty and the check below
                        ' exits.
                        If ofrmPassword.ShowDialog(processupdater.UpdaterUI) = System.Windows.Forms.DialogResult.OK Then
                            ForestEnumUserName = strUserName
                            ForestEnumPassword = ofrmPassword.txtPassword.Text.Trim()
                        End If
                    End If
                    If IsLogonContext = False Then
                        ' Both a user and a password are required for an explicit-credential
                        ' connect; a missing one ends the call with False.
                        If String.IsNullOrEmpty(ForestEnumUserName) Then Exit Function
                        If String.IsNullOrEmpty(ForestEnumPassword) Then Exit Function
                        ConnectToForest(strDomainName, IsLogonContext, processupdater.UpdaterUI, dgConnectEntries)
                    Else
                        ConnectToForest(strDomainName, IsLogonContext, processupdater.UpdaterUI, dgConnectEntries)
                    End If
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EstablishLDAPForestConnection")
        End Try
        ' Any path that does not pass through the saved-profile success branch still returns False
        ' here, including one that ends in an exception.
        EstablishLDAPForestConnection = bIsConnected
    End Function
    ''' <summary>
    ''' Removes every ForestConnectionTable row whose DC Name matches after a Yes confirmation, then
    ''' rebuilds the grid from the table.
    ''' </summary>
    Public Shared Sub DeleteForestConnectionEntry(ByVal DCName As String, ByVal dgGrid As DataGridView)
        Dim drCollectionState() As DataRow = Nothing

        Try

            ' An empty table exits before the prompt and before the grid reload.
            If ForestConnectionTable.Rows.Count <= 0 Then Exit Sub
            If MessageBox.Show("Do you want to delete '" & DCName & "' from the list?", mVariables.GStr_MsgCap, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then

                Dim drRowState As DataRow
                ' Select returns all matching rows, so duplicate entries for one DC are all
                ' removed.
                drCollectionState = ForestConnectionTable.Select("[DC Name]=" & mGlob.Quotes(DCName))
                For Each drRowState In drCollectionState
                    ForestConnectionTable.Rows.Remove(drRowState)
                Next
            End If
            ' Runs whether the user answered Yes or No, so the grid is refreshed either way.
            LoadExistingForestConnection(dgGrid) 'For the total update '
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "DeleteForestConnectionEntry")
        Finally
            drCollectionState = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Loads the first forest entry matching the DC name into a ForestConnectSelInfo in Edit mode,
    ''' shows the modal edit form, then reloads the grid.
    ''' </summary>
    Public Shared Sub EditExistingForestConnection(ByVal strDCName As String, ByVal dgConnectEntries As DataGridView)
        Dim drCollectionState() As DataRow = Nothing
        Dim ConnectInfo As New ForestConnectSelInfo
        Dim frmForestEnum As New frmForestEnumeration

        Try


            If ForestConnectionTable.Rows.Count <= 0 Then Exit Sub
            processupdater.OnProcessStatusUpdate("Collecting existing connection information...")
            ' If no row matches, the form is never shown, but the grid is still reloaded.
            drCollectionState = ForestConnectionTable.Select("[DC Name]=" & mGlob.Quotes(strDCName))

            Dim drRowState As DataRow
            For Each drRowState In drCollectionState
                processupdater.OnProcessStatusUpdate("Loading connection information...")
                ConnectInfo.OperationMode = frmEnumeration.Mode.Edit
                ' A column 1 value of "1" leaves DCName unset on the edit info; any other value
                ' copies the DC name.
                If Not String.Equals(drRowState(1).ToString(), "1", StringComparison.InvariantCultureIgnoreCase) Then
                    ConnectInfo.DCName = drRowState(0).ToString()
                End If
                If String.Equals(drRowState(2).ToString(), "True", StringComparison.InvariantCultureIgnoreCase) Then
                    ConnectInfo.Connect = True
                Else
                    ConnectInfo.Connect = False
                End If
                ' Columns 2 and 4 hold "True"/"False" text, so any other value turns the flag off.
                If String.Equals(drRowState(4), "True", StringComparison.InvariantCultureIgnoreCase) Then
                    ConnectInfo.StoreApplet = True
                Else
                    ConnectInfo.StoreApplet = False
                End If
                ConnectInfo.UserName = drRowState(3).ToString()
                frmForestEnum.ConnectInfo = ConnectInfo
                frmForestEnum.ShowDialog()
                frmForestEnum = Nothing
                ' Only the first matching row is edited; later duplicates are ignored.
                Exit For
            Next
            LoadExistingForestConnection(dgConnectEntries) 'For the total update
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EditExistingForestConnection")
        Finally
            frmForestEnum = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' At startup after the first load, binds silently to every domain in ConnectionTable.
    ''' Logon-context rows bind with the current security context and are not marked in the table.
    ''' Rows with saved credentials bind with the profile password and are marked "Connected" on
    ''' success. All other rows are skipped.
    ''' </summary>
    Public Shared Sub ConnectUsingInVisibleMode()
        Dim blnOverRideMode As Boolean = True
        Dim bIsLocal As Boolean = False
        Dim strProfileUserName As String = String.Empty
        Dim strDomainName As String = String.Empty
        Dim strUserName As String = String.Empty
        Dim bIsCredentialsSaved As Boolean = False
        Dim dr As DataRow
        Dim strPassword As String = String.Empty

        Try
            ' Nothing is attempted on the first-time load.
            If Not mGlob.IsFirstTimeLoad Then
                If ConnectionTable.Rows.Count > 0 Then
                    For Each dr In ConnectionTable.Rows
                        strDomainName = dr(0).ToString()
                        strUserName = dr(0).ToString()
                        ' CBool on text accepts only values such as "True" or "False"; any other
                        ' text throws, and because the Try surrounds the whole loop, the remaining
                        ' rows are skipped.
                        bIsLocal = CBool(dr(2).ToString())
                        strProfileUserName = dr(3).ToString()
                        bIsCredentialsSaved = CBool(dr(4).ToString())
                        If bIsLocal Then
                            MakeBindingInvisibleMode(strDomainName, strProfileUserName, logonContextPassword, True, processupdater.UpdaterUI)
                        Else
                            ' A saved-credential row whose profile no longer exists is skipped
                            ' without any log entry.
                            If bIsCredentialsSaved Then
                                strPassword = String.Empty
                                If ProfileManagment.IsProfileExists(strProfileUserName) = True Then
                                    strPassword = ProfileManagment.GetPasswordForProfile(strProfileUserName)
                                    If MakeBindingInvisibleMode(strDomainName, strProfileUserName, strPassword, False, processupdater.UpdaterUI) Then
                                        UpdateConnectionTable(strDomainName, "Connected")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectUsingInVisible")
        End Try
    End Sub
    ''' <summary>
    ''' Reads the logon-context and saved-credential flags for a domain from ConnectionTable into
    ''' the ByRef arguments.
    ''' </summary>
    Public Shared Sub FindLogonContextAndAppletStatus(ByVal strDomainName As String, ByRef blnIsLocal As Boolean, ByRef blnIsSavedApplet As Boolean)

        Try
            If String.IsNullOrEmpty(strDomainName) Then Exit Sub
            If ConnectionTable.Rows.Count <= 0 Then Exit Sub
            ' Find returns Nothing for an unknown domain, and IndexOf then gives -1, so the
            ' outputs keep whatever values the caller passed in.
            Dim Row As Integer = ConnectionTable.Rows.IndexOf(ConnectionTable.Rows.Find(strDomainName))
            If Row > -1 Then
                ' The cell values are converted to Boolean implicitly; a DBNull cell throws, and
                ' the error is logged with the outputs unchanged.
                blnIsLocal = ConnectionTable.Rows(Row)("Is LogonContext")
                blnIsSavedApplet = ConnectionTable.Rows(Row)("Is Credential Saved")
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextAndAppletStatus")
        End Try

    End Sub
    ''' <summary>
    ''' Same silent connect as the domain loop, but over ForestConnectionTable. The Connect column
    ''' picks the logon-context bind, and saved profiles supply passwords for the other rows.
    ''' </summary>
    Public Shared Sub ConnectUsingInVisibleModeForDomains()
        Dim blnOverRideMode As Boolean = True
        Dim Connect As Boolean = False
        Dim strProfileUserName As String = String.Empty
        Dim strDCName As String = String.Empty
        Dim bIsCredentialsSaved As Boolean = False
        Dim dr As DataRow
        Dim strPassword As String = String.Empty

        Try
            If Not mGlob.IsFirstTimeLoad Then
                If ForestConnectionTable.Rows.Count > 0 Then
                    For Each dr In ForestConnectionTable.Rows
                        ' The per-row values are reset at the top of each pass so that one row's
                        ' values never carry into the next.
                        strDCName = String.Empty
                        Connect = False
                        bIsCredentialsSaved = False
                        strProfileUserName = String.Empty
                        strDCName = dr(0).ToString()
                        Connect = CBool(dr(2).ToString())
                        strProfileUserName = dr(3).ToString()
                        bIsCredentialsSaved = CBool(dr(4).ToString())
                        If Connect Then
                            MakeForestBindingInvisibleMode(strDCName, strProfileUserName, logonContextPassword, True, processupdater.UpdaterUI)
                        Else
                            If bIsCredentialsSaved Then
                                strPassword = String.Empty
                                If ProfileManagment.IsProfileExists(strProfileUserName) = True Then
                                    strPassword = ProfileManagment.GetPasswordForProfile(strProfileUserName)
                                    ' Only binds made with a saved password update the row's
                                    ' status; logon-context binds leave it unchanged.
                                    If MakeForestBindingInvisibleMode(strDCName, strProfileUserName, strPassword, False, processupdater.UpdaterUI) Then
                                        UpdateForestConnectionTable(strDCName, "Connected")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectUsingInVisibleModeForDomains")
        End Try
    End Sub
    Public Shared Sub MakeBackGroundConnections()
        Try

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBackGroundConnections")
        End Try

    End Sub
    ''' <summary>
    ''' Forest counterpart of FindLogonContextAndAppletStatus: the DC name is looked up on
    ''' ForestConnectionTable's primary key, and the outputs are left unchanged when no row matches.
    ''' </summary>
    Public Shared Sub FindLogonContextAndAppletStatusForForest(ByVal strDCName As String, ByRef blnIsLocal As Boolean, ByRef blnIsSavedApplet As Boolean)

        Try
            If String.IsNullOrEmpty(strDCName) Then Exit Sub
            If ForestConnectionTable.Rows.Count <= 0 Then Exit Sub
            Dim Row As Integer = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDCName))
            If Row > -1 Then
                blnIsLocal = ForestConnectionTable.Rows(Row)("Is LogonContext")
                blnIsSavedApplet = ForestConnectionTable.Rows(Row)("Is Credential Saved")
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextAndAppletStatusForForest")
        End Try

    End Sub
    ''' <summary>
    ''' Writes the connection status text into the matching forest row.
    ''' </summary>
    Public Shared Sub UpdateForestConnectionTable(ByVal strDCName As String, ByVal ConnectionState As String)

        Try
            If String.IsNullOrEmpty(strDCName) Then Exit Sub
            If ForestConnectionTable.Rows.Count <= 0 Then Exit Sub
            ' An unknown DC gives index -1, so the indexer throws and the Catch logs it; no status
            ' is written.
            Dim Row As Integer = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDCName))
            ForestConnectionTable.Rows(Row)("Connection Status") = ConnectionState
            ' AcceptChanges marks every row as unchanged, so this status change will not appear as
            ' a pending change later.
            ForestConnectionTable.AcceptChanges()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateForestConnectionTable")
        End Try

    End Sub
    ''' <summary>
    ''' Adds each distinct Domain Name from the tblADDomains table to DomainList, skipping names the
    ''' list already holds. The table is filled first when it is empty, and ABForced wipes it and
    ''' the servers table beforehand.
    ''' </summary>
    Public Shared Function GetDomainsADForScanProfile(ByRef DomainList As List(Of String), ByRef ABForced As Boolean) As Boolean
        On Error GoTo L1
        Dim CN As Object = Nothing
        Dim RS As Object = Nothing
        Dim b_success As Boolean = False
        Dim blnIsNTLM As Boolean = False
        Dim tname As String = String.Empty
        ' The return value is set to True here and never changed, so callers learn the outcome
        ' from DomainList, not from the result.
        GetDomainsADForScanProfile = True

        ' A forced refresh clears both the domain table and the server table on whichever backend
        ' is active.
        If ABForced Then
            If BackEndDatabase = DatabaseOption.MDB Then
                mGlob.Zap("tblADDomains", mGlob.CurrentPath("HyperVMain.lst"))
                mGlob.Zap("tblADServers", mGlob.CurrentPath("HyperVMain.lst"))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName())
                mGlob.ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADServers]", GetSQLDBName())
            End If
        End If
        ' The SQL tables carry the GetSQLTablesName() prefix plus "MainDB", while the MDB file
        ' uses the bare table names.
        If BackEndDatabase = DatabaseOption.SQL Then
            tname = GetSQLTablesName() & "MainDB"
        End If
        ' An empty domain table triggers LoadADDomainList, so the read below sees freshly
        ' enumerated domains.
        If Not mGlob.HasData("Select * from [" & tname & "tblADDomains]", IIf(BackEndDatabase = DatabaseOption.MDB, mGlob.CurrentPath("HyperVMain.lst"), GetSQLDBName())) Then Call LoadADDomainList()

        ' MDB opens late-bound ADODB objects on the list file, while SQL goes through mGlob's
        ' extended helpers.
        If BackEndDatabase = DatabaseOption.MDB Then
            CN = CreateObject("ADODB.Connection")
            RS = CreateObject("ADODB.Recordset")
            b_success = mGlob.OpenConnection(CN, mGlob.CurrentPath("HyperVMain.lst"))
        ElseIf BackEndDatabase = DatabaseOption.SQL Then
            b_success = mGlob.OpenDBConnectionEx(CN, GetSQLDBName())
        End If

        If b_success Then
            If BackEndDatabase = DatabaseOption.MDB Then
                b_success = mGlob.OpenRecordSet(RS, "Select distinct * from tblADDomains", CN, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockReadOnly, mGlob.CursorLocationEnum.adUseClient)
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                b_success = mGlob.OpenRecordsetEx(CN, RS, "Select distinct * from [" & tname & "tblADDomains]")
            End If
            'check b_success 
            If b_success Then
                Dim rCount As Long = 0
                While Not RS.EOF
                    ' Contains uses an ordinal, case-sensitive string match, so "corp" and "CORP"
                    ' would both be added.
                    If Not DomainList.Contains(RS("Domain Name").Value) Then DomainList.Add(RS("Domain Name").Value)
                    Call RS.MoveNext()

                End While
            End If
        End If
' The normal exit and the error path both end here, so the recordset and the connection are closed
' in either case.
L0:
        If BackEndDatabase = DatabaseOption.MDB Then
            Call mGlob.CloseRecordset(RS)
        Else
            Call mGlob.CloseRecordsetEx(RS)
        End If

        If BackEndDatabase = DatabaseOption.MDB Then
            Call mGlob.CloseConnection(CN)
        Else
            Call mGlob.CloseDBConnectionEx(CN)
        End If
        Exit Function
L1:
        'write function name only.
        Call WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsADForScanProfile")
        ' After the error is logged, control resumes at the cleanup label instead of leaving the
        ' function.
        Resume L0

    End Function
    ''' <summary>
    ''' Binds to the domain's primary DC over LDAP and returns True when the entry reports a
    ''' non-empty Name. IsLocal True binds with the caller's own security context, and IsLocal False
    ''' uses the supplied user and password.
    ''' </summary>
    Public Shared Function MakeBindingInvisibleMode(ByVal strDomainName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing) As Boolean

        Dim blnIsConnected As Boolean = False
        Dim DomainController As New DirectoryEntry
        Dim PrimaryDCName As String = String.Empty
        Try

            PrimaryDCName = mGlob.GetPDCName(strDomainName, False)
            If Not String.IsNullOrEmpty(PrimaryDCName) Then PrimaryDCName = PrimaryDCName.Replace("\\", "").Trim()

            ' An unresolvable domain is logged and returns False; the Finally still disposes the
            ' entry.
            If String.IsNullOrEmpty(PrimaryDCName) Then
                mGlob.WriteToLog(0, "The specified domain does not exist or cannot be contacted.", MODULE_NAME, "MakeBindingInVisibleMode for domain=" & strDomainName)
                Exit Function
            End If

            If IsLocal = False Then
                If Not String.IsNullOrEmpty(PrimaryDCName) Then DomainController = New DirectoryEntry("LDAP://" & PrimaryDCName, Username, Password)
            Else
                If Not String.IsNullOrEmpty(PrimaryDCName) Then DomainController = New DirectoryEntry("LDAP://" & PrimaryDCName)
            End If

            If DomainController IsNot Nothing Then
                ' DirectoryEntry binds lazily, so reading Name is what forces the bind. A failed
                ' bind throws a COMException that the Catch handles.
                If DomainController.Name IsNot Nothing Then
                    If Not String.IsNullOrEmpty(DomainController.Name) Then blnIsConnected = True
                End If
            End If
        Catch ex As Exception
            If Err.Number = -2147467259 Then
            ElseIf Err.Number = -2147023677 Then
                If String.IsNullOrEmpty(PrimaryDCName) Then
                    If Not String.IsNullOrEmpty(PrimaryDCName) Then
                        blnIsConnected = WNetCancelConnection2("\\" & PrimaryDCName, 0, True)
                    End If
                End If
            End If
            ' Every caught failure is logged and reported as False, whatever its error number.
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeBindingInvisibleMode for domain=" & strDomainName)
            blnIsConnected = False
        Finally
            ' The entry is disposed on every path, including the early exit.
            If Not DomainController Is Nothing Then DomainController.Dispose()
        End Try
        MakeBindingInvisibleMode = blnIsConnected
    End Function
    ''' <summary>
    ''' Checks that a forest DC is reachable by binding to its RootDSE and reading Name; the result
    ''' is True only when that bind yields a non-empty name.
    ''' </summary>
    Public Shared Function MakeForestBindingInvisibleMode(ByVal strDCName As String, ByVal Username As String, ByVal Password As String, Optional ByVal IsLocal As Boolean = False, Optional ByVal ParentWindow As IWin32Window = Nothing) As Boolean

        Dim blnIsConnected As Boolean = False
        Dim RootDSE As DirectoryEntry = Nothing
        Try
            ' With IsLocal False and a DC name, a user and a password together give a ServerBind
            ' with those credentials; if either is missing, the bind falls back to the current
            ' security context.
            If IsLocal = False Then
                If (Not String.IsNullOrEmpty(strDCName)) Then
                    If (Not String.IsNullOrEmpty(Username)) AndAlso (Not String.IsNullOrEmpty(Password)) Then
                        RootDSE = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE", Username, Password, AuthenticationTypes.ServerBind)
                    Else
                        RootDSE = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
                    End If
                Else
                    ' Without a DC name, the serverless RootDSE path is used, which binds to a DC
                    ' chosen for the current context.
                    RootDSE = New DirectoryEntry("LDAP://RootDSE")
                End If
            Else
                ' In logon-context mode, the supplied credentials are ignored and the DC is bound
                ' as the current user.
                RootDSE = New DirectoryEntry("LDAP://" & strDCName & "/RootDSE")
            End If

            If RootDSE IsNot Nothing Then
                ' DirectoryEntry binds lazily, so reading Name is what triggers the bind, and a
                ' failure lands in the Catch.
                If RootDSE.Name IsNot Nothing Then
                    If Not String.IsNullOrEmpty(RootDSE.Name) Then blnIsConnected = True
                End If
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeForestBindingInvisibleMode for DC=" & strDCName)
            blnIsConnected = False
        Finally
            If Not RootDSE Is Nothing Then RootDSE.Dispose()
        End Try
        MakeForestBindingInvisibleMode = blnIsConnected
    End Function
    ''' <summary>
    ''' Passes only the "IVMODE" key to the process updater; the other arguments are left as
    ''' Nothing.
    ''' </summary>
    Public Shared Sub ShowStatusForExistingBindings()
        Try
            ' Show process status form
            Call processupdater.StartProcess(Nothing, "IVMODE", Nothing)

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusForExistingBindings")
        End Try

    End Sub
    ''' <summary>
    ''' Same as the bindings status call, but with the "DOMENUM" key.
    ''' </summary>
    Public Shared Sub ShowStatusForDomainEnumeration()
        Try
            ' Show process status form
            Call processupdater.StartProcess(Nothing, "DOMENUM", Nothing)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowStatusForDomainEnumeration")
        End Try

    End Sub
    ''' <summary>
    ''' Wraps LoadADDomainList in status messages so that the progress UI shows the start and end of
    ''' the enumeration.
    ''' </summary>
    Public Shared Sub MakeDomainEnumeration()
        Try
            Call processupdater.OnProcessStatusUpdate("Initializing domain enumeration....")
            LoadADDomainList()
            Call processupdater.OnProcessStatusUpdate("Finishing domain enumeration....")
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDomainEnumeration")
        End Try

    End Sub

End Class
