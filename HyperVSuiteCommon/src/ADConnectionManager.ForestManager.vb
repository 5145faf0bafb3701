' Keeps two in-memory tables in step: ForestConnectionTable holds one row per domain controller
' (logon option, user name, whether credentials were saved, connection status), and
' ForestTempProfileTable holds user name and password for controllers whose credentials were not
' saved as a profile. Both tables are keyed on "DC Name", so each save removes any existing row
' for that controller before adding the new one. GetConnectedForestEntries reads the connection
' table, looks up a password through FindCredentialsofForestConnectionManager, and passes it to
' GetADDomainListForConnectedEntries. That method binds to the forest and adds each domain's
' NetBIOS name to the tblADDomains table in the MDB or SQL back end. Errors are logged through
' WriteToLog and not rethrown, so callers see a default or partial result.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Partial Public Class ADConnectionManager

#Region " ForestManager Functions "

#Region "RemoveEntryFromForestTempTable"

    ''' <summary>
    ''' Removes the temp credential row for one controller. If the table is Nothing or empty,
    ''' nothing happens. Unlike the save methods, it does not call AcceptChanges afterwards.
    ''' </summary>
    Public Shared Sub RemoveEntryFromForestTempTable(ByVal DomainName As String)
        Try
            Dim DRToRemove As DataRow
            Dim DRs() As DataRow
            Dim blnDeleted As Boolean = True

            If Not ForestTempProfileTable Is Nothing AndAlso ForestTempProfileTable.Rows.Count > 0 Then
                With ForestTempProfileTable
                    ' Rows.Contains needs a primary key and throws without one, so the key is set
                    ' again here before the lookup.
                    .PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}
                End With
                If ForestTempProfileTable.Rows.Contains(DomainName) Then
                    DRs = Nothing
                    ' The key makes DC Name unique, so this Select returns at most one row.
                    ' Removing it from the array rather than while looping over Rows keeps the
                    ' loop from changing the collection it walks.
                    DRs = ForestTempProfileTable.Select("[DC Name]=" & Quotes(DomainName))
                    For Each DRToRemove In DRs
                        ForestTempProfileTable.Rows.Remove(DRToRemove)
                    Next
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "RemoveEntryFromForestTempTable")
        End Try
    End Sub

#End Region 'RemoveEntryFromForestTempTable Function ends

#Region "SaveInForestConnectionTable"

    ''' <summary>
    ''' Adds or replaces the connection row for DomainName and returns True when a row was written.
    ''' It returns False when the user declines the update prompt, and also on an exception, because
    ''' the function then ends with no Return and Boolean defaults to False. When IsSaveAplet is
    ''' False, the password goes to ForestTempProfileTable through SaveInForestTempTable. IsEditMode
    ''' True replaces an existing row without asking.
    ''' </summary>
    Public Shared Function SaveInForestConnectionTable(ByVal parent As IWin32Window, ByVal DomainName As String, ByVal OptionSelected As Integer, ByVal IsLogonContext As Boolean, ByVal Username As String, ByVal IsSaveAplet As Boolean, ByVal Status As String, ByVal password As String, Optional ByVal IsEditMode As Boolean = False) As Boolean
        Dim DRConnect As DataRow
        Dim DRs() As DataRow
        Dim DRToRemove As DataRow
        Dim blnReturn As Boolean = True
        '//To check whether there is any credential saved for 
        '//specified domain controlller
        '//If present then credential of that user is displayed on UI
        '//If not present then "Logon Credential" string is displayed is UI
        Try
            ' An empty table takes the first-row path. Its columns are built only once, on the
            ' first call, because the Columns.Count check stops a second build after all rows have
            ' been removed.
            If ForestConnectionTable.Rows.Count <= 0 Then

                Dim SBaseTypeStr As String
                If ForestConnectionTable.Columns.Count = 0 Then

                    Dim Column1 As DataColumn
                    Dim Column2 As DataColumn
                    Dim Column3 As DataColumn
                    Dim Column4 As DataColumn
                    Dim Column5 As DataColumn
                    Dim Column6 As DataColumn

                    ' //DC Name
                    SBaseTypeStr = "System.String"
                    Column1 = New DataColumn("DC Name", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column1)

                    With ForestConnectionTable
                        ' The key is set right after "DC Name" is added, before the other columns.
                        ' FindLogonContextFromForestConnectionTable and IsDomainControlerConnected
                        ' call Rows.Find without setting a key themselves, so they depend on this
                        ' key being in place.
                        .PrimaryKey = New DataColumn() {ForestConnectionTable.Columns("DC Name")}
                    End With

                    ' //Option Selected
                    SBaseTypeStr = "System.Int32"
                    ' Column order matters. GetConnectedForestEntries reads these columns by
                    ' position: 0 DC Name, 2 Is LogonContext, 3 User Name, 5 Connection Status.
                    Column2 = New DataColumn("Option Selected", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column2)

                    ' //Is LogonConext
                    SBaseTypeStr = "System.Boolean"
                    Column3 = New DataColumn("Is LogonContext", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column3)

                    '//UserName
                    SBaseTypeStr = "System.String"
                    Column4 = New DataColumn("User Name", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column4)

                    ' Is Credential Saved 
                    SBaseTypeStr = "System.Boolean"
                    Column5 = New DataColumn("Is Credential Saved", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column5)

                    ' this column is used if user wants not to save the profile
                    ' and wants to access the domain with creds
                    SBaseTypeStr = "System.String"
                    Column6 = New DataColumn("Connection Status", System.Type.GetType(SBaseTypeStr))
                    ForestConnectionTable.Columns.Add(Column6)

                End If 'columns which are added to ForestConnectionTable

                DRConnect = ForestConnectionTable.NewRow
                DRConnect("DC Name") = DomainName
                DRConnect("Option Selected") = OptionSelected
                DRConnect("Is LogonContext") = IsLogonContext
                DRConnect("User Name") = Username
                DRConnect("Is Credential Saved") = IsSaveAplet
                DRConnect("Connection Status") = Status
                ForestConnectionTable.Rows.Add(DRConnect)
                DRConnect = Nothing
                ' Credentials that are not saved as a profile are kept only in the temp table,
                ' which is where FindCredentialsofForestConnectionManager looks when no profile
                ' exists for the user.
                If Not IsSaveAplet Then
                    SaveInForestTempTable(DomainName, Username, password, IsLogonContext)
                End If

            Else

                With ForestConnectionTable
                    ' The key is reset here because Rows.Contains below requires it.
                    .PrimaryKey = New DataColumn() {ForestConnectionTable.Columns("DC Name")}
                End With
                If ForestConnectionTable.Rows.Contains(DomainName) Then
                    ' In edit mode the old row is always dropped. Adding a second row with the
                    ' same DC Name would break the primary-key constraint and throw.
                    If IsEditMode Then
                        DRs = Nothing
                        DRs = ForestConnectionTable.Select("[DC Name]=" & Quotes(DomainName))
                        For Each DRToRemove In DRs
                            ForestConnectionTable.Rows.Remove(DRToRemove)
                        Next
                    Else
                        ' Choosing No sets blnReturn to False. The block at the next If is then
                        ' skipped, so the existing row stays as it was and the temp table is not
                        ' touched.
                        If MessageBox.Show(parent, "The profile already exist. Do you want to update it?", GStr_MsgCap, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.No Then
                            blnReturn = False
                        Else
                            '//IsEditMode is false here which means Update Credential Button is
                            'clicked
                            'So remove the corresponding row for the given DCName from
                            'ForestConnectiontable and add a new row for same DcNAme 
                            DRs = Nothing
                            DRs = ForestConnectionTable.Select("[DC Name]=" & Quotes(DomainName))
                            For Each DRToRemove In DRs
                                ForestConnectionTable.Rows.Remove(DRToRemove)
                            Next
                        End If
                    End If
                End If
                ' This is reached when the domain was not present yet, after an edit-mode removal,
                ' or after the user chose Yes. In each case no row with this DC Name exists, so
                ' Rows.Add cannot violate the key.
                If blnReturn Then
                    DRConnect = ForestConnectionTable.NewRow
                    DRConnect("DC Name") = DomainName
                    DRConnect("Option Selected") = OptionSelected
                    DRConnect("Is LogonContext") = IsLogonContext
                    DRConnect("User Name") = Username
                    DRConnect("Is Credential Saved") = IsSaveAplet
                    DRConnect("Connection Status") = Status
                    ForestConnectionTable.Rows.Add(DRConnect)
                    DRConnect = Nothing

                    If Not IsSaveAplet Then
                        SaveInForestTempTable(DomainName, Username, password, IsLogonContext)
                    End If
                End If
            End If

            ' AcceptChanges marks the added rows as Unchanged. It also runs after the user chose
            ' No, which leaves the table's contents the same.
            ForestConnectionTable.AcceptChanges()
            Return blnReturn

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInForestConnectionTable")
        End Try
    End Function

#End Region 'SaveInForestConnectionTable Function ends

#Region "SaveInForestTempTable"

    ''' <summary>
    ''' Adds or replaces the temp credential row for DcName. It has the same two paths as
    ''' SaveInForestConnectionTable, but with no prompt, so an existing row is always overwritten.
    ''' </summary>
    Public Shared Sub SaveInForestTempTable(ByVal DcName As String, ByVal Username As String, ByVal strpassword As String, ByVal IsLocal As Boolean)
        Dim DRtempforest As DataRow
        Dim blnDeleted As Boolean
        Dim DRs() As DataRow
        Dim DRToRemove As DataRow

        Try
            If ForestTempProfileTable.Rows.Count <= 0 Then
                Dim SBaseTypeStr As String
                If ForestTempProfileTable.Columns.Count <= 0 Then
                    Dim Column1 As DataColumn
                    Dim Column2 As DataColumn
                    Dim Column3 As DataColumn
                    Dim Column4 As DataColumn

                    SBaseTypeStr = "System.String"
                    ' Column order here is DC Name, User Name, Password, IsLocal.
                    ' FindCredentialsofForestConnectionManager reads the password by index 2 and
                    ' depends on this order.
                    Column1 = New DataColumn("DC Name", System.Type.GetType(SBaseTypeStr))
                    ForestTempProfileTable.Columns.Add(Column1)

                    With ForestTempProfileTable
                        .PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}
                    End With

                    SBaseTypeStr = "System.String"
                    Column2 = New DataColumn("User Name", System.Type.GetType(SBaseTypeStr))
                    ForestTempProfileTable.Columns.Add(Column2)

                    SBaseTypeStr = "System.String"
                    Column3 = New DataColumn("Password", System.Type.GetType(SBaseTypeStr))
                    ForestTempProfileTable.Columns.Add(Column3)

                    SBaseTypeStr = "System.String"
                    ' IsLocal is a String column. The Boolean passed in is stored as its text,
                    ' "True" or "False".
                    Column4 = New DataColumn("IsLocal", System.Type.GetType(SBaseTypeStr))
                    ForestTempProfileTable.Columns.Add(Column4)
                End If 'if Coloumns are not present in the table

                DRtempforest = ForestTempProfileTable.NewRow
                DRtempforest("DC Name") = DcName
                DRtempforest("User Name") = Username
                DRtempforest("Password") = strpassword
                DRtempforest("IsLocal") = IsLocal
                ForestTempProfileTable.Rows.Add(DRtempforest)
                DRtempforest = Nothing

            Else

                ' blnDeleted is set to True and never changed, so the row below is always added.
                blnDeleted = True
                With ForestTempProfileTable
                    .PrimaryKey = New DataColumn() {ForestTempProfileTable.Columns("DC Name")}
                End With
                ' The primary key set just above lets Contains find the controller. Removing any
                ' existing row first keeps the next Rows.Add from failing on a duplicate key.
                If ForestTempProfileTable.Rows.Contains(DcName) Then
                    DRs = Nothing
                    DRs = ForestTempProfileTable.Select("[DC Name]=" & Quotes(DcName))
                    For Each DRToRemove In DRs
                        ForestTempProfileTable.Rows.Remove(DRToRemove)
                    Next
                End If
                If blnDeleted Then
                    DRtempforest = ForestTempProfileTable.NewRow
                    DRtempforest("DC Name") = DcName
                    DRtempforest("User Name") = Username
                    DRtempforest("Password") = strpassword
                    DRtempforest("IsLocal") = IsLocal
                    ForestTempProfileTable.Rows.Add(DRtempforest)
                    DRtempforest = Nothing

                End If
            End If
            ForestTempProfileTable.AcceptChanges()
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveInForestTempTable")
        End Try
    End Sub

#End Region 'SaveInForestTempTable Function ends

#Region "FindLogonContextFromForestConnectionTable"

    ''' <summary>
    ''' Sets blnIsLocal from the connection row's "Is LogonContext" value. When the name is empty,
    ''' the table is empty, or the controller is not found, blnIsLocal keeps the caller's value.
    ''' </summary>
    Public Shared Sub FindLogonContextFromForestConnectionTable(ByVal strDcName As String, ByRef blnIsLocal As Boolean)
        Try
            If Not String.IsNullOrEmpty(strDcName) AndAlso ForestConnectionTable.Rows.Count > 0 Then
                ' Rows.Find returns Nothing for an unknown key, and IndexOf(Nothing) gives -1,
                ' which the next check treats as not found. Find needs the primary key that
                ' SaveInForestConnectionTable set.
                Dim indexofDom As Integer = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDcName))
                If indexofDom > -1 Then
                    blnIsLocal = CBool(ForestConnectionTable.Rows(indexofDom)("Is LogonContext"))
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindLogonContextFromForestConnectionTable")
        End Try
    End Sub

#End Region 'FindLogonContextFromForestConnectionTable Function ends

#Region "FindCredentialsofForestConnectionManager"

    ''' <summary>
    ''' Fills strPassword for a user and controller. A saved profile for strUserName takes priority
    ''' over the temp table. If neither source has a value, strPassword keeps whatever the caller
    ''' passed in, which GetConnectedForestEntries sets to an empty string first.
    ''' </summary>
    Public Shared Sub FindCredentialsofForestConnectionManager(ByVal strDcName As String, ByVal strUserName As String, ByRef strPassword As String)
        Dim DRtemp As DataRow
        Try
            If ProfileManagment.IsProfileExists(strUserName) Then
                strPassword = ProfileManagment.GetPasswordForProfile(strUserName)
            Else
                If ForestTempProfileTable.Rows.Count > 0 Then
                    If ForestTempProfileTable.Rows.Contains(strDcName) Then
                        DRtemp = ForestTempProfileTable.Rows.Find(strDcName)
                        If Not DRtemp Is Nothing Then
                            ' Index 2 is the "Password" column, given the column order built in
                            ' SaveInForestTempTable.
                            strPassword = DRtemp(2).ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "FindCredentialsofForestConnectionManager")
        End Try
    End Sub

#End Region 'FindCredentialsofForestConnectionManager Function ends

    ''' <summary>
    ''' Adds the domains of the forest this process runs in to tblADDomains, skipping names already
    ''' stored. Unlike GetADDomainListForConnectedEntries, it never clears the table and always
    ''' binds with the current identity, so empty strings go to GetNetBiosDomainName.
    ''' </summary>
    Public Sub LoadADDomainListFromConnectedEntries()

        Dim objADConnect As New DirectoryEntry
        Dim objCon = Nothing
        Dim objRs = Nothing
        Dim blnIsOpen As Boolean = False
        Dim bIsConnectionSuccess As Boolean = False
        Dim objDomain As Domain
        Dim objDomains As DomainCollection
        Dim objForest As System.DirectoryServices.ActiveDirectory.Forest
        Try
            If BackEndDatabase = DatabaseOption.MDB Then
                objCon = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                ' The MDB path is opened from the HyperVMain.lst location, and the SQL path from
                ' GetSQLDBName. Any other BackEndDatabase value leaves bIsConnectionSuccess False,
                ' and nothing is read or written.
                bIsConnectionSuccess = OpenConnection(objCon, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                bIsConnectionSuccess = OpenDBConnectionEx(objCon, GetSQLDBName())
            End If

            If bIsConnectionSuccess Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    ' "where 1=2" matches no rows. The recordset opens empty and is used only as a
                    ' target for AddNew.
                    blnIsOpen = OpenRecordSet(objRs, "select * from [tblADDomains] where 1=2", objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnIsOpen = OpenRecordsetEx(objCon, objRs, "select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If

                If blnIsOpen Then

                    objForest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest
                    objDomains = objForest.Domains

                    For Each objDomain In objDomains
                        Dim strDomainNetbios As String = String.Empty
                        Dim strFetchDetails As String = String.Empty
                        Dim bExists As Boolean

                        strDomainNetbios = GetNetBiosDomainName(objDomain.Name.ToString(), String.Empty, String.Empty, String.Empty, Nothing)
                        If BackEndDatabase = DatabaseOption.MDB Then
                            strFetchDetails = "Select * from [tblADDomains] where [Domain Name]=" & Quotes(strDomainNetbios)
                        Else
                            strFetchDetails = "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strDomainNetbios)
                        End If
                        ' Duplicates are checked with a separate query against the same database,
                        ' one query per domain, because the open recordset holds no rows to
                        ' search.
                        bExists = HasData(strFetchDetails, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName()))

                        ' A domain whose NetBIOS name comes back empty is skipped rather than
                        ' stored as a blank row.
                        If Not bExists AndAlso Not String.IsNullOrEmpty(strDomainNetbios) Then
                            objRs.Addnew()
                            objRs("Domain Name") = strDomainNetbios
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
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadADDomainListFromConnectedEntries")
            ' The recordset is closed only if the connection had opened. The connection close
            ' below runs either way, and the Finally block then clears both references.
            If bIsConnectionSuccess Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        Finally
            If Not objCon Is Nothing Then
                objCon = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' For each connection row whose status is exactly "Connected", this finds its password and
    ''' loads that forest's domains. ForestEnumUserName and ForestEnumPassword are shared fields, so
    ''' after the loop they hold the values of the last row read.
    ''' </summary>
    Public Shared Sub GetConnectedForestEntries()
        Dim StrStatus As String = String.Empty
        Dim IsLogonContext As Boolean = False
        Dim strDcName As String = String.Empty
        Try
            '//To fill in the ForestEnumUserName and ForestEnumPassword
            'with default or saved credential based on which
            'TreeList is populated
            If ForestConnectionTable.Rows.Count > 0 Then
                For Each row As DataRow In ForestConnectionTable.Rows
                    If Not row Is Nothing Then
                        ' Positions follow the column order in SaveInForestConnectionTable: 3 User
                        ' Name, 5 Connection Status, 2 Is LogonContext, 0 DC Name.
                        ForestEnumUserName = row(3).ToString
                        StrStatus = row(5).ToString
                        IsLogonContext = CBool(row(2).ToString)
                        strDcName = row(0).ToString
                        ' The password is cleared for each row so a previous row's password is
                        ' never reused for this controller.
                        ForestEnumPassword = String.Empty
                        ' This comparison is ordinal and case-sensitive, so "connected" would not
                        ' match. IsDomainControlerConnected, by contrast, ignores case.
                        If String.Equals(StrStatus, "Connected") Then
                            FindCredentialsofForestConnectionManager(strDcName, ForestEnumUserName, ForestEnumPassword)
                            ' A row is skipped when either value is empty, even if Is LogonContext
                            ' is True. blnCleanUp is False, so domains already stored are kept.
                            If Not String.IsNullOrEmpty(ForestEnumUserName) AndAlso Not String.IsNullOrEmpty(ForestEnumPassword) Then
                                GetADDomainListForConnectedEntries(False, IsLogonContext, strDcName, ForestEnumUserName, ForestEnumPassword)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetConnectedForestEntries")
        End Try
    End Sub


    ''' <summary>
    ''' Binds to a forest and adds each of its domains' NetBIOS names to tblADDomains if not already
    ''' there. blnCleanUp True first passes the table to Zap (MDB) or ZapSQLTable (SQL). An empty
    ''' strDcName uses the current forest, and a non-empty one binds through that controller.
    ''' </summary>
    Public Shared Sub GetADDomainListForConnectedEntries(ByVal blnCleanUp As Boolean, ByVal blnIsLocalConnection As Boolean, ByVal strDcName As String, ByVal UserName As String, ByVal Password As String)
        Dim objADConnect As New DirectoryEntry
        Dim objCon = Nothing
        Dim objRs = Nothing
        Dim bIsConnectionSuccess As Boolean = False
        Dim objDomain As Domain
        Dim objDomains As DomainCollection
        Dim objForest As System.DirectoryServices.ActiveDirectory.Forest
        Dim blnIsOpen As Boolean = False
        Dim strExistsQuery As String = String.Empty
        Dim ObjContext As DirectoryContext
        Try

            If blnCleanUp = True Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADDomains", CurrentPath("HyperVMain.lst", True), "")
                Else
                    ZapSQLTable("[" & GetSQLTablesName() & "MainDBtblADDomains]", GetSQLDBName(), "")
                End If
            End If


            If BackEndDatabase = DatabaseOption.MDB Then
                objCon = CreateObject("ADODB.Connection")
                objRs = CreateObject("ADODB.Recordset")
                bIsConnectionSuccess = OpenConnection(objCon, CurrentPath("HyperVMain.lst", True))
            ElseIf BackEndDatabase = DatabaseOption.SQL Then
                bIsConnectionSuccess = OpenDBConnectionEx(objCon, GetSQLDBName())
            End If

            If bIsConnectionSuccess Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    blnIsOpen = OpenRecordSet(objRs, "Select * from [tblADDomains] where 1=2", objCon, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                ElseIf BackEndDatabase = DatabaseOption.SQL Then
                    blnIsOpen = OpenRecordsetEx(objCon, objRs, "Select * from [" & GetSQLTablesName() & "MainDBtblADDomains] where 1=2")
                End If

                If blnIsOpen Then
                    If Not String.IsNullOrEmpty(strDcName) Then
                        ' Explicit credentials are used only for a non-local connection that has
                        ' both a user name and a password. Otherwise the context runs as the
                        ' current Windows identity.
                        If blnIsLocalConnection = False AndAlso Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                            ObjContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName, UserName, Password)
                        Else
                            ObjContext = New DirectoryContext(DirectoryContextType.DirectoryServer, strDcName)
                        End If
                        objForest = System.DirectoryServices.ActiveDirectory.Forest.GetForest(ObjContext)
                    Else
                        objForest = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest
                    End If

                    objDomains = objForest.Domains

                    For Each objDomain In objDomains
                        Dim strDomainNetbios As String = String.Empty
                        Dim bExists As Boolean

                        ' The controller and credentials are passed through so the NetBIOS lookup
                        ' can reach the same forest that was bound above.
                        strDomainNetbios = GetNetBiosDomainName(objDomain.Name.ToString(), strDcName, UserName, Password, Nothing)
                        If BackEndDatabase = DatabaseOption.MDB Then
                            strExistsQuery = "Select distinct [Domain Name] from [tblADDomains] where [Domain Name]=" & Quotes(strDomainNetbios.ToUpper)
                        Else
                            strExistsQuery = "Select distinct [Domain Name] from [" & GetSQLTablesName() & "MainDBtblADDomains] where [Domain Name]=" & Quotes(strDomainNetbios.ToUpper)
                        End If
                        bExists = HasData(strExistsQuery, IIf(BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), GetSQLDBName()))

                        ' Names already present in the table are not inserted again, so repeated
                        ' calls from GetConnectedForestEntries do not create duplicate rows.
                        If Not bExists AndAlso Not String.IsNullOrEmpty(strDomainNetbios) Then

                            objRs.Addnew()
                            objRs("Domain Name") = strDomainNetbios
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
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetADDomainListForConnectedEntries")
            If bIsConnectionSuccess Then
                If BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If
            End If
            If BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objCon)
            Else
                CloseDBConnectionEx(objCon)
            End If
        Finally
            If Not objCon Is Nothing Then
                objCon = Nothing
            End If
            If Not objRs Is Nothing Then
                objRs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True and sets strUserName when the controller's row has a "Connection Status" of
    ''' "Connected" in any letter case. Otherwise it returns False and leaves strUserName unchanged,
    ''' including after a logged exception, since Boolean then defaults to False.
    ''' </summary>
    Public Shared Function IsDomainControlerConnected(ByVal strDCName As String, ByRef strUserName As String) As Boolean
        Dim blnconnect As Boolean = False
        Try
            If Not String.IsNullOrEmpty(strDCName) AndAlso ForestConnectionTable.Rows.Count > 0 Then
                Dim indexofDom As Integer = ForestConnectionTable.Rows.IndexOf(ForestConnectionTable.Rows.Find(strDCName))
                If indexofDom > -1 Then
                    If String.Equals(CStr(ForestConnectionTable.Rows(indexofDom)("Connection Status")), "Connected", StringComparison.InvariantCultureIgnoreCase) Then
                        blnconnect = True
                        strUserName = CStr(ForestConnectionTable.Rows(indexofDom)("User Name"))
                    End If
                End If
            End If
            Return blnconnect
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsDomainControlerConnected")
        End Try
    End Function

#End Region

#Region "ShowForestTopology"

    ''' <summary>
    ''' Shows frmForestManager modally, then calls GetConnectedForestEntries, so domains for
    ''' connections made in the dialog are loaded once it closes. It returns True whenever no
    ''' exception occurs, whatever the dialog result.
    ''' </summary>
    Public Shared Function EnumerateDomainsInForest_temp() As Boolean
        Dim blnStatus As Boolean = False
        Dim frm As frmForestManager
        Try
            frm = New frmForestManager()
            frm.ShowDialog()
            GetConnectedForestEntries()
            frm = Nothing
            blnStatus = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsInForest")
        End Try
        Return blnStatus
    End Function

    ''' <summary>
    ''' Returns True only when frmAddDomainsFromForest closes with DialogResult.OK. Cancel, close,
    ''' or an exception returns False.
    ''' </summary>
    Public Shared Function EnumerateDomainsInForest() As Boolean
        Dim blnStatus As Boolean = False
        Dim frm As frmAddDomainsFromForest
        Try
            frm = New frmAddDomainsFromForest()
            Application.EnableVisualStyles()

            If frm.ShowDialog() = DialogResult.OK Then
                blnStatus = True
            End If

            frm = Nothing
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EnumerateDomainsInForest")
        End Try
        Return blnStatus
    End Function

#End Region 'ShowForestTopology Function ends

#Region "ConnectToForest"

    ''' <summary>
    ''' Binds to strDCName using the shared ForestEnumUserName and ForestEnumPassword. It updates
    ''' the status cell of the grid's first selected row. With no row selected, SelectedRows(0)
    ''' throws, and the error is logged.
    ''' </summary>
    Public Shared Sub ConnectToForest(ByVal strDCName As String, ByVal IsLocal As Boolean, ByVal parent As IWin32Window, ByVal dgConnectEntries As DataGridView)
        Try
            If MakeForestBinding(strDCName, ForestEnumUserName, ForestEnumPassword, IsLocal, parent) Then
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Green
                ' Only a successful binding stores the credentials in the temp table and marks the
                ' connection row as "Connected". A failed binding changes the grid cell and leaves
                ' both tables as they were.
                SaveInForestTempTable(strDCName, ForestEnumUserName, ForestEnumPassword, IsLocal)
                UpdateForestConnectionTable(strDCName, "Connected")
            Else
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Value = "Not Connected"
                dgConnectEntries.SelectedRows(0).Cells("forestConnectionStatus").Style.ForeColor = Color.Red
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToForest")
        End Try
    End Sub

#End Region 'ConnectToForest Function ends

End Class
