' Caches the computers of an Active Directory domain in the tblADServers table and builds WPF tree
' nodes from that cache. GetADComputersInDomain checks whether rows for a domain already exist
' and, only when none do, calls EnumerateComputersTreeNode to search the directory and
' SaveADComputerListToDB to write one row per host with its type. AddNodesForAD reads the rows for
' a domain back and adds one node per host under a given tree item. Every database step branches
' on ADConnectionManager.BackEndDatabase: MDB uses late-bound ADODB objects on the HyperVMain.lst
' path and the plain helpers, while SQL uses the *Ex helpers and a table name built from
' GetSQLTablesName plus MainDB. Errors are caught and passed to WriteToLog instead of reaching the
' caller.
Imports System.DirectoryServices
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob
    Partial Public Class GetDomainsData
        ''' <summary>
        ''' Replaces the children of ATTree with one node per host row stored for strDomainName.
        ''' Nothing is read from the directory here, so GetADComputersInDomain must have filled the
        ''' table for any node to appear. A failure is logged and leaves the tree as far as it got.
        ''' </summary>
        Public Function AddNodesForAD(ByRef ATTree As System.Windows.Controls.TreeViewItem, ByRef strDomainName As String, Optional ByRef AStr_SelPict As String = "computers", Optional ByRef AB_Forced As Boolean = False)


            Dim BTmpStr As String = String.Empty
            Dim BB_Insert As Boolean = False
            Dim BB_IsDataInDB As Boolean = False
            Dim CnnJetConn As Object = Nothing
            Dim RsRecordSet As Object = Nothing
            Dim TmpTreeItem As System.Windows.Controls.TreeViewItem
            Dim TmpStackPnl As System.Windows.Controls.StackPanel
            Dim TmpTxtBlock As System.Windows.Controls.TextBlock
            Dim TmpImg As System.Windows.Controls.Image

            TmpTreeItem = New System.Windows.Controls.TreeViewItem()

            Dim StrDOMName As String = strDomainName
            Try
                ' Clearing first means a failed open or an empty result leaves ATTree with no
                ' children instead of hosts from an earlier domain.
                ATTree.Items.Clear()
                ' MDB opens a Jet connection on the HyperVMain.lst path and creates both ADODB
                ' objects here; the SQL branch creates no ADODB objects and hands CnnJetConn to
                ' OpenDBConnectionEx.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CnnJetConn = CreateObject("ADODB.Connection")
                    RsRecordSet = CreateObject("ADODB.Recordset")

                    BB_IsDataInDB = OpenConnection(CnnJetConn, CurrentPath("HyperVMain.lst", True))
                Else
                    BB_IsDataInDB = OpenDBConnectionEx(CnnJetConn, ADConnectionManager.GetSQLDBName)
                End If

                If BB_IsDataInDB = True Then
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        ' Single quotes in the domain name are doubled so the literal stays
                        ' closed, e.g. O'Neil is sent as 'O''Neil'. The rows are read once in
                        ' order, so a forward-only, read-only cursor is used.
                        BB_Insert = OpenRecordSet(RsRecordSet, ("Select distinct * from tblADServers where [Domain Name]='" & Replace(StrDOMName, "'", "''")) & "'", CnnJetConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                    Else
                        ' The SQL table is GetSQLTablesName() followed by MainDBtblADServers, the
                        ' same table SaveADComputerListToDB writes to.
                        BB_Insert = OpenRecordsetEx(CnnJetConn, RsRecordSet, ("Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where [Domain Name]='" & Replace(StrDOMName, "'", "''") & "'"))
                    End If

                    If BB_Insert = True Then
                        ' Each row becomes a node whose header is a horizontal panel holding a
                        ' 15-pixel computer icon and the Host Name text.
                        While Not RsRecordSet.EOF
                            TmpStackPnl = New System.Windows.Controls.StackPanel()
                            TmpStackPnl.Orientation = System.Windows.Controls.Orientation.Horizontal

                            TmpTxtBlock = New System.Windows.Controls.TextBlock()

                            If Not ATTree.Items.Contains(RsRecordSet("Host Name").value) Then
                                TmpStackPnl = New System.Windows.Controls.StackPanel()
                                TmpStackPnl.Orientation = System.Windows.Controls.Orientation.Horizontal

                                TmpTxtBlock = New System.Windows.Controls.TextBlock()

                                TmpImg = New System.Windows.Controls.Image()
                                TmpImg.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                                TmpImg.Height = 15

                                TmpStackPnl.Children.Add(TmpImg)
                                TmpTxtBlock.Text = RsRecordSet("Host Name").value

                                TmpStackPnl.Children.Add(TmpTxtBlock)

                                TmpTreeItem = New System.Windows.Controls.TreeViewItem()
                                Dim TmpTreeSubItem As New System.Windows.Controls.TreeViewItem()
                                TmpTreeItem.Header = TmpStackPnl
                                TmpTreeItem.Tag = "HOST"
                                TmpTreeItem.Margin = New System.Windows.Thickness(4)


                                ATTree.Items.Add(TmpTreeItem)
                                ' The empty child item makes WPF show an expander on the host
                                ' node, although no real children are added here.
                                TmpTreeItem.Items.Add(TmpTreeSubItem)

                            End If

                            TmpStackPnl = Nothing
                            ' MoveNext runs on every pass, including rows that add no node, so the
                            ' loop reaches EOF.
                            RsRecordSet.MoveNext()
                        End While
                    End If


                    ' The recordset is closed before its connection, and both closes run only when
                    ' the connection opened.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(RsRecordSet, True)
                    Else
                        CloseRecordsetEx(RsRecordSet)
                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(CnnJetConn)
                    Else
                        CloseDBConnectionEx(CnnJetConn)
                    End If
                End If

            Catch ex As Exception
                ' Err.Number and Err.Description are used because the VB runtime also fills Err
                ' when a Catch block is entered.
                WriteToLog(Err.Number, Err.Description, "mGlob", "AddNodesForAD")
            End Try
        End Function

        ''' <summary>
        ''' Makes sure tblADServers holds the computers of AStr_DomainName. It runs the same domain
        ''' query AddNodesForAD uses, and only when HasData finds no rows does it enumerate the
        ''' directory with the given credentials and binding mode and save the result. A domain that
        ''' already has rows is not refreshed here, so its old host list stays until those rows are
        ''' removed.
        ''' </summary>
        Public Sub GetADComputersInDomain(ByVal UserName As String, ByVal Password As String, ByVal LocalBinding As Boolean, ByRef ATree As System.Windows.Controls.TreeViewItem, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, ByRef AStr_DomainName As String, Optional ByRef ABWithRoot As Boolean = True)
            Dim CnnJETCONN As Object = Nothing
            Dim RsRecordSet As Object = Nothing
            Dim StrDOMName As String = AStr_DomainName

            Dim BStr_DB_Field As String = String.Empty

            Try

                BStr_DB_Field = String.Empty
                ' For SQL the table becomes the prefix plus MainDBtblADServers; for MDB the infix
                ' is empty, so the name is the prefix followed by tblADServers.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    BStr_DB_Field = "MainDB"
                End If
                Dim BStr_SQLQuery As String = ("Select * from [" & ADConnectionManager.GetSQLTablesName() & BStr_DB_Field & "tblADServers] where [Domain Name]='" & Replace(StrDOMName, "'", "''")) & "'"
                Dim BStr_DBPath As String
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    BStr_DBPath = CurrentPath("HyperVMain.lst", True)
                Else
                    BStr_DBPath = ADConnectionManager.GetSQLDBName()
                End If

                'At start check the data present in db. If data present don't add update records 
                If HasData(BStr_SQLQuery, BStr_DBPath) = False Then 'Added to Avoid Duplicate


                    Dim ADComputerMap As Dictionary(Of String, String) = EnumerateComputersTreeNode(StrDOMName, UserName, Password, LocalBinding)
                    ' If ADConnectionManager.isCancelled is set once enumeration returns, the map
                    ' is not saved, so the table stays empty for this domain and the next call
                    ' enumerates again.
                    If ADConnectionManager.isCancelled = False Then
                        Call SaveADComputerListToDB(StrDOMName, ADComputerMap)
                    End If

                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "mGlob", "GetADComputersInDomain")

            End Try

        End Sub

        ''' <summary>
        ''' Appends one tblADServers row per entry of dcComputerItems: the key as Host Name, the
        ''' value as Server Type and strDomainName as Domain Name. Existing rows are not checked, so
        ''' two calls for one domain store each host twice; GetADComputersInDomain saves only when
        ''' the domain has no rows yet.
        ''' </summary>
        Public Sub SaveADComputerListToDB(ByVal strDomainName As String, ByVal dcComputerItems As Dictionary(Of String, String))
            Dim BB As Boolean = False
            Dim BB_Insert As Boolean = False
            Dim conADServers As Object = Nothing
            Dim rsADServers As Object = Nothing
            Try
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    conADServers = CreateObject("ADODB.Connection")
                    rsADServers = CreateObject("ADODB.Recordset")
                    BB = OpenConnection(conADServers, CurrentPath("HyperVMain.lst", True))
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    BB = OpenDBConnectionEx(conADServers, ADConnectionManager.GetSQLDBName())
                End If

                If BB = True Then
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        ' The 1=2 filter returns no rows but gives a recordset with the table's
                        ' columns, which AddNew then fills. The MDB cursor uses optimistic locking
                        ' so Update can write.
                        BB_Insert = OpenRecordSet(rsADServers, "Select * from [tblADServers] where 1=2", conADServers, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        BB_Insert = OpenRecordsetEx(conADServers, rsADServers, "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where 1=2")
                    End If
                    If BB_Insert Then
                        'Now Add the details to DB 
                        Dim BStrHostName As String
                        Dim BStrHostType As String
                        For Each BKeyName As String In dcComputerItems.Keys
                            BStrHostName = BKeyName
                            BStrHostType = String.Empty
                            ' The key comes from the same dictionary, so the lookup finds it. The
                            ' type may be an empty string when the account matched none of the
                            ' type tests in EnumerateComputersTreeNode.
                            dcComputerItems.TryGetValue(BKeyName, BStrHostType)
                            ' An empty key is skipped. Each other key is written and committed by
                            ' its own Update, so an error partway through keeps the rows already
                            ' saved.
                            If Not String.IsNullOrEmpty(BStrHostName) Then
                                rsADServers.Addnew()
                                rsADServers("Domain Name") = strDomainName
                                rsADServers("Host Name") = BStrHostName
                                rsADServers("Server Type") = BStrHostType
                                rsADServers.Update()
                            End If
                        Next
                    End If

                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(rsADServers, True)
                    Else
                        CloseRecordsetEx(rsADServers)
                    End If

                End If
                ' This close runs whenever no exception was raised, even when the open returned
                ' False.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(conADServers)
                Else
                    CloseDBConnectionEx(conADServers)
                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "SaveADComputerListToDB")
            Finally
                ' Only the local references are dropped here; the recordset and connection are
                ' closed inside the Try.
                If Not conADServers Is Nothing Then
                    conADServers = Nothing
                End If
                If Not rsADServers Is Nothing Then
                    rsADServers = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Searches the domain for computer objects and returns a map of computer name to type
        ''' (Member, DC or empty). It keeps those whose useraccountcontrol lacks bit 2, that are
        ''' reachable or typed DC, and that pass IsHostingComputerSystem. It binds to the server
        ''' GetPDCName returns, with the given credentials for remote binding and the current
        ''' identity for local binding. Errors at every level are logged and the map built so far is
        ''' returned, so a failed bind gives an empty map, not an exception.
        ''' </summary>
        Public Function EnumerateComputersTreeNode(ByVal strDomainName As String, ByVal UserName As String, ByVal Password As String, ByVal IsLocalBinding As Boolean) As Dictionary(Of String, String)
            Dim StrComputerName, StrTypeNew As String
            StrTypeNew = String.Empty
            StrComputerName = String.Empty
            Dim dcComputers As Dictionary(Of String, String) = New Dictionary(Of String, String)

            Dim domCtx As System.DirectoryServices.ActiveDirectory.DirectoryContext

            Dim dom As System.DirectoryServices.ActiveDirectory.Domain
            Dim AccountControl As Integer = 0
            Dim DcSearch As System.DirectoryServices.DirectorySearcher
            Dim DtDomain As System.DirectoryServices.DirectoryEntry

            Dim StrPDCName As String = String.Empty
            Dim IntNumComputers, BIntCount As Integer
            IntNumComputers = 0
            BIntCount = 0

            Try
                'Check the Domain scope and if the connection is established successfully then enumerate the computers
                Dim ADProperties() As String
                Dim BB_AddToMap As Boolean = False
                Try
                    StrPDCName = GetPDCName(strDomainName, BB_AddToMap)
                    'In case of Remote Binding create a domain info object with Domain Connection credentials

                    If IsLocalBinding = False Then
                        If String.IsNullOrEmpty(StrPDCName) = False Then

                            If String.IsNullOrEmpty(StrPDCName) = False Then
                                ' Strips a UNC-style double backslash so the server name is bare,
                                ' e.g. \\DC01 becomes DC01.
                                StrPDCName = StrPDCName.Replace("\\", "").Trim()
                            End If
                            ' Remote binding passes UserName and Password to the context; this
                            ' branch assigns domCtx only when GetPDCName returned a name.
                            domCtx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, StrPDCName, UserName, Password)
                        End If
                    Else
                        If String.IsNullOrEmpty(StrPDCName) = False Then
                            StrPDCName = StrPDCName.Replace("\\", "").Trim()
                        End If
                        ' Local binding builds the context without credentials, so the directory
                        ' is read as the current Windows identity.
                        domCtx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(System.DirectoryServices.ActiveDirectory.DirectoryContextType.DirectoryServer, StrPDCName)
                    End If

                    dom = System.DirectoryServices.ActiveDirectory.Domain.GetDomain(domCtx)
                    DtDomain = dom.GetDirectoryEntry()

                    If Not DtDomain Is Nothing AndAlso Not String.IsNullOrEmpty(DtDomain.Path) Then
                        'Find if there are any computers in the domain

                        ADProperties = {"useraccountcontrol", "name", "lastlogon", "pwdlastset"}
                        ' The filter matches objects whose category is computer, and only the four
                        ' listed properties are loaded for each result.
                        DcSearch = New System.DirectoryServices.DirectorySearcher(DtDomain, "(&(objectcategory=computer))", ADProperties)

                        Dim SearchResults As System.DirectoryServices.SearchResultCollection = DcSearch.FindAll()
                        Dim trNodes As System.DirectoryServices.SearchResult
                        IntNumComputers = SearchResults.Count
                        For Each trNodes In SearchResults

                            StrTypeNew = String.Empty
                            StrComputerName = String.Empty
                            Dim ResultProperties As System.DirectoryServices.ResultPropertyCollection = trNodes.Properties()
                            ' When useraccountcontrol has several values the last one is kept.
                            ' AccountControl is not reset per result, so a result with no value
                            ' keeps the previous result's value.
                            For Each BIntAccountControl As Integer In ResultProperties("useraccountcontrol")
                                AccountControl = BIntAccountControl
                            Next

                            ' Accounts with bit 2 set are skipped. The type tests run in order and
                            ' the first match wins: 4096 gives Member before any DC test. A value
                            ' of 8192 fails the 4096 test, fails the 532480 test (8192 And 532480
                            ' = 8192), then matches 8192 as DC. A value with none of these bits
                            ' leaves the type empty.
                            If (AccountControl And 2) <> 2 Then
                                If (AccountControl And 4096) = 4096 Then
                                    StrTypeNew = "Member"
                                ElseIf (AccountControl And 532480) = 532480 Then
                                    StrTypeNew = "DC"
                                ElseIf (AccountControl And 8192) = 8192 Then
                                    StrTypeNew = "DC"
                                ElseIf (AccountControl And 67112960) = 67112960 Then
                                    StrTypeNew = "DC"
                                End If

                                ' The last name value becomes the computer name and the map key.
                                For Each BStrNameValue As String In ResultProperties("name")
                                    StrComputerName = BStrNameValue.ToString
                                Next

                                If String.IsNullOrEmpty(StrComputerName) = False Then

                                    Try
                                        If String.IsNullOrEmpty(StrComputerName) = False Then
                                            ' Or evaluates both sides, so IsComputerAvailable runs
                                            ' even after a successful ping. If either check
                                            ' passes, the host goes on to IsHostingComputerSystem.
                                            If Services.AppServices.ThisComputer.Network.Ping(StrComputerName) = True Or ADConnectionManager.IsComputerAvailable(StrComputerName) Then
                                                If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(StrComputerName, UserName, Password, strDomainName) Then
                                                    ' Add throws on a name already in the map. The Catch
                                                    ' below logs it and the loop goes on to the next
                                                    ' result.
                                                    dcComputers.Add(StrComputerName, StrTypeNew)
                                                End If
                                            Else
                                                ' An unreachable host is still tested when it is
                                                ' typed DC; every other unreachable host is only
                                                ' logged as skipped.
                                                If StrTypeNew = "DC" Then
                                                    If Hyper_V_Suite_Common.mGlob.IsHostingComputerSystem(StrComputerName, UserName, Password, strDomainName) Then
                                                        dcComputers.Add(StrComputerName, StrTypeNew)
                                                    End If
                                                Else
                                                    WriteToLog(0, """" & StrComputerName & """ is skipped because it is currently not availble in network.", "HyperVManagementSuite-mMain", "EnumerateComputersTreeNode for domain=" & strDomainName)
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "EnumerateComputersTreeNode for computer=" & StrComputerName)

                                    End Try

                                End If

                            End If
                            BIntCount = BIntCount + 1
                        Next

                        ADProperties = Nothing

                    End If

                    BB_AddToMap = Nothing
                    StrPDCName = Nothing

                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "EnumerateComputersTreeNode for domain=" & strDomainName)

                End Try

                domCtx = Nothing
                dom = Nothing
                DtDomain = Nothing
                DcSearch = Nothing


            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "EnumerateComputersTreeNode for domain=" & strDomainName)

            End Try
            ' Returned on every path, holding whatever was added before any failure.
            Return dcComputers
        End Function

    End Class

    Public Enum ShowModules
        ShowAllModules
        LicensedModulesonly
    End Enum
    ''' <summary>
    ''' Selects the branch every database step in GetDomainsData takes: MDB for the ADODB file
    ''' connection, SQL for the *Ex helpers.
    ''' </summary>
    Public Enum DatabaseOption
        MDB
        SQL
    End Enum
    ''' <summary>
    ''' The ADODB calls are late-bound and take plain integers, so these enums name the cursor, lock
    ''' and location values passed to OpenRecordSet.
    ''' </summary>
    Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum
    Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum
    Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum
    Enum TaskTypeEnum
        TaskTypeUnknown = -1
        TaskTypeStandard = 0
        TaskTypeBuiltin = 1
    End Enum
    Enum AuthenticationMode
        WindowsAuthentication
        SQLAuthentication
    End Enum
    ''' <summary>
    ''' Where a report takes its hosts from. Only SpecificHosts is kept as a row of
    ''' tblReportHostInputSettings, so a missing row reads back as 0.
    ''' </summary>
    Public Enum ReportHostInputOptionEnum
        DomainLevelScanOption = 0
        ScanProfile = 1
        SpecificHosts = 2
    End Enum
    ''' <summary>
    ''' The domain scan option GetDomainScanOption returns: the whole domain, the hosts chosen, or a
    ''' scan profile.
    ''' </summary>
    Public Enum ScanProfileEnum
        scanEntireDomain = 0
        scanSelectedHosts = 1
        scanSelectedScanProfile = 2
    End Enum

End Module

End Namespace
