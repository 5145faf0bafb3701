' Fills a WPF tree with the domains of the network and, when a domain node is expanded, with that
' domain's host nodes, using cached tables as the source. The cache is either the file returned by
' CurrentPath("HyperVMain.lst", True) or SQL tables named from GetSQLTablesName() plus "MainDB",
' chosen by ADConnectionManager.BackEndDatabase on every call. The list and host methods first
' check whether the cache holds rows and, if it is empty, call a common-library enumerator to fill
' it before reading it back. PopulateDomainNodes is the entry point for a node: it reads the
' domain name from the node header and sends it down the browser-service or the Active Directory
' path according to ADConnectionManager.EnumerationMode. All of these methods share state through
' ADConnectionManager's shared members (back end, IsLocalBinding, ServerEnumUserName/Password) and
' through mGlob.TreeLastRefreshed.
Imports Pelvera.Windows.Application.Classes
Imports Pelvera.Windows.Management
Imports Pelvera.Hyper_V.UI.HyperVManager.DataExtraction
Imports Hyper_V_Suite_Common.Utilities

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob


    Partial Public Class GetDomainsData

        ''' <summary>
        ''' Rebuilds the children of one tree node. It clears the node, takes the domain name from
        ''' the TextBlock in its StackPanel header, then lets the enumeration mode pick which host
        ''' loader runs. Every exception is swallowed, so a failure leaves the node empty or
        ''' unchanged.
        ''' </summary>
        Private Sub PopulateDomainNodes(ByRef AtreeNode As System.Windows.Controls.TreeViewItem, ByVal AstrTextblock As String)

            Dim lObjTextBlock As New System.Windows.Controls.TextBlock
            Dim lObjStackpanel As New System.Windows.Controls.StackPanel
            Dim StrValue As String = ""
            Try
                ' The header is implicitly converted to a StackPanel. If it is anything else, the
                ' conversion throws before Items.Clear runs, and the catch below leaves the node's
                ' old children in place.
                lObjStackpanel = AtreeNode.Header
                AtreeNode.Items.Clear()
                For Each lObjcontrol As Object In lObjStackpanel.Children
                    ' The full type name is compared as a string, so only an exact TextBlock
                    ' matches. If there are several TextBlocks, the last one's text wins. If there
                    ' are none, the domain name passed on stays blank.
                    If lObjcontrol.GetType.ToString = "System.Windows.Controls.TextBlock" Then
                        lObjTextBlock = lObjcontrol
                        StrValue = lObjTextBlock.Text

                    End If
                Next

                ' Only the BrowserService and ActiveDirectory modes load anything. In any other
                ' mode the node is simply left cleared.
                If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    ' These defaults are what GetHostsinDomainForBrowserService receives when the
                    ' domain has no binding options, so in that case enumeration runs with blank
                    ' credentials and local binding off.
                    Dim strUserName As String = String.Empty, strPassword As String = String.Empty, blncred As Boolean = False
                    If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(StrValue, False, Nothing) Then

                        Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(StrValue, strUserName, strPassword, blncred)

                        ' IsLocalBinding is shared state, so it keeps this domain's value after
                        ' the call returns.
                        Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = blncred

                    End If
                    GetHostsinDomainForBrowserService(StrValue, AtreeNode, strUserName, strPassword, blncred)



                ElseIf Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                    ' The Active Directory path looks up its own credentials inside
                    ' GetComputerinDomainAD, so none are fetched here.
                    GetComputerinDomainAD(AtreeNode, StrValue)
                End If


            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Appends the cached Active Directory domain names to Domains, optionally clearing the
        ''' cache first. The function is set to True up front and never set to False, so callers
        ''' cannot use the result to detect failure.
        ''' </summary>
        Public Function GetDomainsAD(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
            ' Every runtime error jumps to L1, which logs it and resumes at L0, so the recordset
            ' and connection are closed on both the normal path and the error path.
            On Error GoTo L1
            Dim lblnConnected As Boolean
            Dim lObjConnection As Object = Nothing
            Dim lObjRecordset As Object = Nothing
            Dim lObjNode As New System.Windows.Forms.TreeNode
            lblnConnected = False
            Dim lblnRecordsetOpened As Boolean = False
            Dim lstrTablePrefix As String = String.Empty
            GetDomainsAD = True
            ' Forcing removes the cached domain and server tables of the active back end. Under
            ' SQL the names are built as "[" + GetSQLTablesName() + "MainDB" + table + "]", so a
            ' tables name of "X_" gives [X_MainDBtblADDomains].
            If AB_Forced Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.Zap("tblADDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                    Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                    Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                End If
            End If
            ' The prefix is only used in the SQL query below. This makes both back ends read the
            ' same logical tblADDomains table.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                lstrTablePrefix = "MainDB"
            End If
            ' Only the "greencomputer" picture stamps the refresh time, so the default "computers"
            ' leaves TreeLastRefreshed untouched. Unlike the browser-service path, here the stamp
            ' happens on every such call, whether or not the cache was empty.
            If AStr_SelPict = "greencomputer" Then
                Hyper_V_Suite_Common.mGlob.TreeLastRefreshed = Now
            End If
            ' LoadADDomainList is called unconditionally before the table is read.
            Hyper_V_Suite_Common.ADConnectionManager.LoadADDomainList()
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                ' For MDB the ADO objects are created here by late-bound COM. For SQL the
                ' connection comes from OpenDBConnectionEx and the recordset from OpenRecordsetEx,
                ' which receive them ByRef.
                lObjConnection = CreateObject("ADODB.Connection")
                lObjRecordset = CreateObject("ADODB.Recordset")
                lblnConnected = Hyper_V_Suite_Common.mGlob.OpenConnection(lObjConnection, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                lblnConnected = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(lObjConnection, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
            End If
            ' If the connection fails, Domains is left as it was and the function still returns
            ' True.
            If lblnConnected Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' DISTINCT applies to whole rows, so two rows that share a domain name but
                    ' differ in another column both produce an entry.
                    lblnRecordsetOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(lObjRecordset, "Select distinct * from tblADDomains", lObjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    lblnRecordsetOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(lObjConnection, lObjRecordset, "Select distinct * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & lstrTablePrefix & "tblADDomains]")
                End If
                If lblnRecordsetOpened Then
                    Do While Not lObjRecordset.EOF
                        ' Names are appended to whatever the caller already put in the list, with
                        ' no duplicate check against those entries.
                        Domains.Add(lObjRecordset("Domain Name").Value)
                        lObjRecordset.MoveNext()
                    Loop
                End If
            End If
' Cleanup picks the close helpers by back end. Any value other than MDB takes the Ex helpers.
L0:
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(lObjRecordset, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(lObjRecordset)
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(lObjConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(lObjConnection)
            End If
            Exit Function
' The error is logged with the module tag "Hyper-V Suite-mGlob" and the procedure name. Control
' then returns to the cleanup at L0.
L1:
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Hyper-V Suite-mGlob", "GetDomainsAD")
            Resume L0
        End Function

        ''' <summary>
        ''' The browser-service counterpart of GetDomainsAD. It reads tblDomains instead of
        ''' tblADDomains and fills the cache through Utilities.GetDomainList only when the cache
        ''' holds no rows. It also always returns True, including after a logged exception.
        ''' </summary>
        Public Function GetDomainsForBrowserService(ByRef Domains As List(Of String), Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Boolean
            Dim lblnConnected As Boolean
            Dim lObjConnection As Object = Nothing
            Dim lObjRecordset As Object = Nothing
            Dim lObjNode, lObjItem As Object
            Dim lblnRecordsetOpened As Boolean
            Dim lstrQuery As String = String.Empty
            lObjNode = Nothing
            lObjItem = Nothing
            lblnConnected = False
            lblnRecordsetOpened = False
            GetDomainsForBrowserService = True
            Try
                ' Zap is called with an empty filter here, whereas GetComputerinDomainAD passes a
                ' [Domain Name] filter. Forcing therefore targets the whole domain and server
                ' tables before the emptiness check below.
                If AB_Forced Then
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        Hyper_V_Suite_Common.mGlob.Zap("tblDomains", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                        Hyper_V_Suite_Common.mGlob.Zap("tblServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "")
                        ' This query is only used for the HasData emptiness check. The rows
                        ' themselves are read later by a separate query.
                        lstrQuery = HYPERV_MDB_DOMAIN_QUERY
                    ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "")
                        lstrQuery = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                    End If
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    lstrQuery = HYPERV_MDB_DOMAIN_QUERY
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    lstrQuery = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                End If
                ' HasData checks the SQL database name under SQL and the file path under MDB. Only
                ' when it finds no rows is the refresh time stamped and the domain list
                ' enumerated.
                If Not Hyper_V_Suite_Common.mGlob.HasData(lstrQuery, CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True)))) Then
                    If AStr_SelPict = "greencomputer" Then
                        Hyper_V_Suite_Common.mGlob.TreeLastRefreshed = Now
                    End If
                    ' GetDomainList receives the file path from CurrentPath even when the back end
                    ' is SQL.
                    Hyper_V_Suite_Common.Utilities.GetDomainList(Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    lObjConnection = CreateObject("ADODB.Connection")
                    lObjRecordset = CreateObject("ADODB.Recordset")
                    ' The rows are read from GObj_DataHandler.DbName("DomainList"), not from the
                    ' path given to HasData.
                    lblnConnected = Hyper_V_Suite_Common.mGlob.OpenConnection(lObjConnection, GObj_DataHandler.DbName("DomainList"))
                    If lblnConnected Then
                        lblnRecordsetOpened = Hyper_V_Suite_Common.mGlob.OpenRecordSet(lObjRecordset, HYPERV_MDB_DOMAIN_QUERY, lObjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                    End If
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    ' Under SQL the database comes from SingleSQLDbName("DomainList"), while the
                    ' table name matches the one used in the emptiness check.
                    lblnConnected = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(lObjConnection, GObj_DataHandler.SingleSQLDbName("DomainList"))
                    If lblnConnected Then
                        lblnRecordsetOpened = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(lObjConnection, lObjRecordset, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]")
                    End If
                End If
                If lblnConnected Then
                    If lblnRecordsetOpened Then
                        Do While Not lObjRecordset.EOF
                            Domains.Add(lObjRecordset("Domain Name").Value)
                            lObjRecordset.MoveNext()
                        Loop
                    End If
                End If
            Catch ex As Exception
                ' The failure is logged under "GetDomains" and not rethrown. The True set before
                ' the Try therefore still stands.
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetDomains")
            Finally
                ' Finally closes the recordset before the connection, whether or not an exception
                ' occurred.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(lObjRecordset, True)
                    Hyper_V_Suite_Common.mGlob.CloseConnection(lObjConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(lObjRecordset)
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(lObjConnection)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Replaces the children of ATreeview with one node per cached host of the domain. If the
        ''' cache has no rows for that domain, it first fills it through GetComputersInDomain using
        ''' the given credentials.
        ''' </summary>
        Public Function GetHostsinDomainForBrowserService(ByRef domainName As String, ByRef ATreeview As System.Windows.Controls.TreeViewItem, ByVal Username As String, ByVal Password As String, ByVal blnLocalCred As Boolean) As Boolean
            Dim lblnConnected As Boolean
            Dim lObjConnection As Object = Nothing
            Dim lObjRecordset As Object = Nothing
            Dim lObjHostNode As System.Windows.Controls.TreeViewItem
            Dim lstrDomain As String
            Dim lstrQuery As String = String.Empty
            lblnConnected = False
            lObjHostNode = New System.Windows.Controls.TreeViewItem
            Dim lObjStackpanel As System.Windows.Controls.StackPanel
            Dim lObjTextBlock As System.Windows.Controls.TextBlock
            Dim lObjImage As System.Windows.Controls.Image
            Dim lObjChildNode As System.Windows.Controls.TreeViewItem
            Try
                ' Clearing happens before the result is set to True, so the result is False only
                ' if this clear throws.
                ATreeview.Items.Clear()
                GetHostsinDomainForBrowserService = True
                lstrDomain = domainName
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    lstrQuery = HYPERV_MDB_COMPUTER_QUERY
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    lstrQuery = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"
                End If
                ' Single quotes in the domain are doubled before being placed in the filter, so
                ' O'Hare becomes 'O''Hare'. HasData gets the file path under MDB and the SQL
                ' database name otherwise.
                If Not Hyper_V_Suite_Common.mGlob.HasData(lstrQuery & " where [Domain Name]='" & Replace(lstrDomain, "'", "''") & "'", CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()))) Then
                    ' The credentials and local-binding flag are used only for this fetch, when no
                    ' rows are cached for the domain.
                    Hyper_V_Suite_Common.Utilities.GetComputersInDomain(lstrDomain, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), Username, Password, blnLocalCred)
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    lObjConnection = CreateObject("ADODB.Connection")
                    lObjRecordset = CreateObject("ADODB.Recordset")
                    Hyper_V_Suite_Common.mGlob.OpenConnection(lObjConnection, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))
                    Hyper_V_Suite_Common.mGlob.OpenRecordSet(lObjRecordset, "Select * from tblServers where [Domain Name]='" & Replace(lstrDomain, "'", "''") & "'", lObjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(lObjConnection, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()) Then
                        Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(lObjConnection, lObjRecordset, "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers] where [Domain Name]='" & Replace(lstrDomain, "'", "''") & "'")
                    End If
                End If
                Do While Not lObjRecordset.EOF
                    lObjStackpanel = New System.Windows.Controls.StackPanel
                    lObjStackpanel.Orientation = System.Windows.Controls.Orientation.Horizontal
                    lObjTextBlock = New System.Windows.Controls.TextBlock
                    If Not ATreeview.Items.Contains(lObjRecordset("Host Name").value) Then
                        lObjStackpanel = New System.Windows.Controls.StackPanel
                        lObjStackpanel.Orientation = System.Windows.Controls.Orientation.Horizontal
                        lObjTextBlock = New System.Windows.Controls.TextBlock
                        lObjImage = New System.Windows.Controls.Image
                        ' Each host header is a horizontal StackPanel holding a 15-pixel-high icon
                        ' followed by a TextBlock with the host name. This is the shape
                        ' PopulateDomainNodes scans for its TextBlock.
                        lObjImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                        lObjImage.Height = 15
                        lObjStackpanel.Children.Add(lObjImage)
                        lObjTextBlock.Text = lObjRecordset("Host Name").Value
                        lObjStackpanel.Children.Add(lObjTextBlock)
                        lObjHostNode = New System.Windows.Controls.TreeViewItem
                        lObjChildNode = New System.Windows.Controls.TreeViewItem
                        lObjHostNode.Header = lObjStackpanel
                        ' The "HOST" tag marks the node's kind for code that inspects Tag.
                        lObjHostNode.Tag = "HOST"
                        ' The empty child TreeViewItem gives the host node an expander before its
                        ' real children exist. Whatever fills the node must clear it first, as
                        ' PopulateDomainNodes does for the node it fills.
                        lObjHostNode.Items.Add(lObjChildNode)
                        lObjHostNode.Margin = New System.Windows.Thickness(4)
                        ATreeview.Items.Add(lObjHostNode)
                    End If
                    lObjRecordset.MoveNext()
                Loop
                ' The recordset is closed before its connection, using the helpers that match the
                ' back end.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(lObjRecordset, True)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(lObjRecordset)
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseConnection(lObjConnection)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(lObjConnection)
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Loads the computers of one domain through Active Directory. If the domain has binding
        ''' options, it fetches that domain's credentials and calls GetADComputersInDomain.
        ''' Otherwise it removes the domain's cached server rows and calls AddNodesForAD. The
        ''' declared Object result is never assigned, so callers always get Nothing.
        ''' </summary>
        Public Function GetComputerinDomainAD(ByRef ATreeView As System.Windows.Controls.TreeViewItem, ByRef domainName As String, Optional ByRef Astr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False) As Object
            Dim lObjNode As System.Windows.Forms.TreeNode
            Dim lstrDomain, lstrTablePrefix As String
            Dim lblnLocalCred As Boolean
            Try
                lObjNode = New System.Windows.Forms.TreeNode
                lstrDomain = String.Empty
                lstrDomain = domainName
                lstrTablePrefix = String.Empty
                ' The prefix is only used when the SQL table name is built in the no-binding
                ' branch.
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    lstrTablePrefix = "MainDB"
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.GetBindingOptions(lstrDomain, False, Nothing) Then
                    ' The shared user name and password are blanked first, so an earlier domain's
                    ' values are not the starting point for this lookup.
                    Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName = String.Empty
                    Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword = String.Empty
                    lblnLocalCred = False
                    ' Passing the shared properties ByRef makes Visual Basic copy them into
                    ' temporaries and write the results back when the call returns. This is how
                    ' the credentials end up in ServerEnumUserName and ServerEnumPassword.
                    Hyper_V_Suite_Common.ADConnectionManager.GetBindingCredentials(lstrDomain, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, lblnLocalCred)
                    Hyper_V_Suite_Common.ADConnectionManager.IsLocalBinding = lblnLocalCred
                    ' A new, unattached WinForms TreeNode and a literal True are passed here.
                    ' AB_Forced is not used on this branch.
                    Me.GetADComputersInDomain(Hyper_V_Suite_Common.ADConnectionManager.ServerEnumUserName, Hyper_V_Suite_Common.ADConnectionManager.ServerEnumPassword, lblnLocalCred, ATreeView, lObjNode, False, Astr_SelPict, domainName, True)
                Else
                    If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        ' Without binding options, only the rows of this domain are removed from
                        ' tblADServers, through a [Domain Name] filter built with Quotes.
                        ' AddNodesForAD then runs and receives AB_Forced.
                        Hyper_V_Suite_Common.mGlob.Zap("tblADServers", Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), "[Domain Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(lstrDomain))
                    Else
                        Hyper_V_Suite_Common.mGlob.ZapSQLTable("[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & lstrTablePrefix & "tblADServers]", Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName(), "[Domain Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(lstrDomain))
                    End If
                    AddNodesForAD(ATreeView, domainName, Astr_SelPict, AB_Forced)
                End If
            Catch ex As Exception

            End Try
        End Function

    End Class
   
End Module
End Namespace
