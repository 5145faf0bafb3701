' Fills a Windows Forms tree view with the computers stored for one domain, and also provides a
' helper that opens a Jet OLE DB connection. GetComputersInDomain first checks the back-end store
' for rows belonging to the domain. The store is an Access list file or a SQL Server table, chosen
' by ADConnectionManager.BackEndDatabase. When there are no rows, it has the shared utilities
' enumerate the domain, using stored binding credentials if there are any, and then reads the rows
' back. Each row becomes a node: grouped under domain controllers or servers/workstations when a
' domain node is given, or placed at the tree root otherwise. Database objects are released in a
' clean-up block that runs both on the normal path and after an error.
Imports Hyper_V_Suite_Common


Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

    Public Function GetComputersInDomain(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True) As Boolean
        ''---------------------------------------------------------
        ''Desc: This function is used to enumerate and load domain controllers
        ''      and other computers in the selected domain. If there are no computers
        ''      found in the database, then add a node "No Servers/Workstations found"
        ''      so that the user knows that there are no computers found. The database is 
        ''      loaded if it is empty.
        ''Vars: ANodeDomain(I,O,O)  - TreeNode to which the computers will
        ''                            be added.
        ''      AStr_SelPict(I,I,I)  - Image/Index to load when a computer is
        ''                            selected in the treeview.
        ''      AStr_DomainName(IO,I,I) - Name of the Domain (opt). If ANodeDomain is Nothing,
        ''                            ATree is loaded directly with the list of computers
        ''                            in the domain.
        ''      ABWithRoot(IO,O,I) - If the node extends to child nodes. (Optional, Default true)
        ''Rets: True      - Computers found or not, function returns true
        ''Date Created: 17-Jun, 2006
        ''-----------------------------------------------------------

        On Error GoTo ErrorHandler
        ' The ADO connection and recordset are late-bound Objects because the Access path builds
        ' them with CreateObject, while the SQL path receives them from OpenDBConnectionEx and
        ' OpenRecordsetEx.
        Dim dbConnection As Object = Nothing
        Dim rs As Object = Nothing
        Dim nodeNew As TreeNode
        Dim nodeNew1 As TreeNode
        Dim bResult As Boolean = False
        Dim bAddRoot As Boolean = False
        Dim str As String
        Dim strSQL As String = String.Empty
        Dim domainnames As Object = Nothing
        Dim domainnames1 As Object = Nothing
        Dim StrServerType As String

        ' Picks the domain name used in every query. In root mode with a node, the node text wins
        ' (node "CORP" gives "CORP"); otherwise the AStr_DomainName argument is used.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            str = ANodeDomain.Text
        Else
            str = AStr_DomainName
        End If

        ' Set before any database work, so an error logged by the handler still returns True;
        ' callers cannot use the result to tell success from failure.
        GetComputersInDomain = True

        'Load computers
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strSQL = HYPERV_MDB_COMPUTER_QUERY
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers]"
        End If

        ' Runs the domain-filtered query only to see whether any row exists. Replace doubles
        ' single quotes so a name such as O'Brien stays inside the SQL string literal.
        If Not Hyper_V_Suite_Common.mGlob.HasData(strSQL & " where [Domain Name]='" & Replace(str, "'", "''") & "'", IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)) Then
            Dim Username1 As String = String.Empty
            Dim Password1 As String = String.Empty
            Dim buserCred1 As Boolean = False

            ' When binding options are stored for the domain, its saved user name, password and
            ' credential flag are loaded. Otherwise the enumeration below runs with empty
            ' credentials and a False flag.
            If ADConnectionManager.GetBindingOptions(str, False, Nothing) Then
                ADConnectionManager.GetBindingCredentials(str, Username1, Password1, buserCred1)
                ADConnectionManager.IsLocalBinding = buserCred1
            End If

            ' Enumerates the domain and writes its computers to the HyperVMain.lst path, so the
            ' queries that follow find rows.
            Hyper_V_Suite_Common.Utilities.GetComputersInDomain(str, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True), Username1, Password1, buserCred1)
        End If
        ' The Access path reads tblServers with a forward-only, read-only, client-side cursor. The
        ' SQL path opens a recordset only if the connection opened; if it did not, rs stays
        ' Nothing and the EOF test below raises an error that goes to the handler.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            dbConnection = CreateObject("ADODB.Connection")
            rs = CreateObject("ADODB.Recordset")

            Hyper_V_Suite_Common.mGlob.OpenConnection(dbConnection, Hyper_V_Suite_Common.mGlob.CurrentPath("HyperVMain.lst", True))

            Hyper_V_Suite_Common.mGlob.OpenRecordSet(rs, "Select * from tblServers where [Domain Name]='" & Replace(str, "'", "''") & "'", dbConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)

        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(dbConnection, ADConnectionManager.GetSQLDBName) Then
                Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(dbConnection, rs, "Select * from [" & ADConnectionManager.GetSQLTablesName & "MainDBtblServers] where [Domain Name]='" & Replace(str, "'", "''") & "'")
            End If
        End If

        Dim iCount As Int16 = 0
        ' Root mode adds the computers beneath ANodeDomain. The other branch clears the whole tree
        ' and rebuilds it from the root.
        If ABWithRoot And Not ANodeDomain Is Nothing Then
            If rs.EOF Then
                ' Precondition: ANodeDomain already has at least one child. With no rows, that
                ' first child is relabelled and both nodes switch to the error images.
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"
            Else

                ' Removes the existing first child before the group nodes are added, so it does
                ' not stay beside them.
                ANodeDomain.Nodes(0).Remove()

                While Not rs.EOF
                    ' Only the exact value "DC" counts as a domain controller. Any other value,
                    ' including an empty one, puts the row into the servers/workstations group.
                    StrServerType = rs("Server Type").value.ToString
                    If StrServerType = "DC" Then
                        If Not ANodeDomain Is Nothing Then
                            ' Group nodes are created lazily with fixed keys "DC" and "WKC", so
                            ' each group appears at most once and only when a row needs it.
                            If Not ANodeDomain.Nodes.ContainsKey("DC") Then
                                nodeNew = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                nodeNew.Tag = "DC"
                            End If

                            ' Child keys are "D" + domain + "\" + host, e.g. "DCORP\HV01". The
                            ' ContainsKey check skips a host already present, so repeated rows or
                            ' repeated calls add no duplicates.
                            If Not ANodeDomain.Nodes("DC").Nodes.ContainsKey("D" + ANodeDomain.Text + "\" & rs("Host Name").value) Then
                                nodeNew1 = ANodeDomain.Nodes("DC").Nodes.Add("D" + ANodeDomain.Text + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                nodeNew1.Tag = "DC"
                                ' Icon keys come from AStr_SelPict. The green selected icon
                                ' replaces the selected image only when ABWithSelectedPicture is
                                ' True.
                                If ABWithSelectedPicture Then
                                    nodeNew1.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" + str + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes("D" + str + "\" & rs("Host Name").value).Tag = "server"
                        End If
                    Else
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey("WKC") Then
                                nodeNew = ANodeDomain.Nodes.Add("WKC", "Servers/Workstations")
                                nodeNew.Tag = "WKC"
                            End If
                            If Not ANodeDomain.Nodes("WKC").Nodes.ContainsKey("D" + ANodeDomain.Text + "\" & rs("Host Name").value) Then
                                nodeNew1 = ANodeDomain.Nodes("WKC").Nodes.Add("D" + ANodeDomain.Text + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                nodeNew1.Tag = "server"
                                If ABWithSelectedPicture Then
                                    nodeNew1.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ATree.Nodes.Add("D" + str + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes("D" + str + "\" & rs("Host Name").value).Tag = "server"
                        End If
                    End If
                    ' Advancing the forward-only cursor is what ends the loop at EOF; without it
                    ' the loop repeats the same row forever.
                    rs.MoveNext()
                End While
            End If

        Else
            'Load all the computers in the selected domain
            'starting from the root of the treeview
            ATree.Nodes.Clear()
            ' An empty result adds a single root node with an empty key and the "domainerror"
            ' image.
            If rs.EOF Then
                ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
            Else
                While Not rs.EOF
                    StrServerType = rs("Server Type").value.ToString
                    If StrServerType = "DC" Then
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey("DC") Then
                                nodeNew = ANodeDomain.Nodes.Add("DC", "Domain Controllers")
                                nodeNew.Tag = "DC"
                            End If
                            ' Unlike root mode, this branch tags domain-controller children
                            ' "server" rather than "DC". It also labels the workstation group
                            ' "Workstation(s)", so code reading tags or texts must expect both
                            ' forms.
                            If Not ANodeDomain.Nodes("DC").Nodes.ContainsKey("D" + ANodeDomain.Text + "\" & rs("Host Name").value) Then
                                nodeNew1 = ANodeDomain.Nodes("DC").Nodes.Add("D" + ANodeDomain.Text + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                nodeNew1.Tag = "server"
                                If ABWithSelectedPicture Then
                                    nodeNew1.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            ' The node is fetched again by its key to set the tag. The key is
                            ' built from str, which matches the domain used in the query.
                            nodeNew1 = ATree.Nodes.Add("D" + str + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes("D" + str + "\" & rs("Host Name").value).Tag = "server"
                            If ABWithSelectedPicture Then
                                nodeNew1.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    Else
                        If Not ANodeDomain Is Nothing Then
                            If Not ANodeDomain.Nodes.ContainsKey("WKC") Then
                                nodeNew = ANodeDomain.Nodes.Add("WKC", "Workstation(s)")
                                nodeNew.Tag = "WKC"
                            End If
                            If Not ANodeDomain.Nodes("WKC").Nodes.ContainsKey("D" + ANodeDomain.Text + "\" & rs("Host Name").value) Then
                                nodeNew1 = ANodeDomain.Nodes("WKC").Nodes.Add("D" + ANodeDomain.Text + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                                nodeNew1.Tag = "server"
                                If ABWithSelectedPicture Then
                                    nodeNew1.SelectedImageKey = "greencomputersel"
                                End If
                            End If
                        Else
                            nodeNew1 = ATree.Nodes.Add("D" + str + "\" & rs("Host Name").value, rs("Host Name").value, AStr_SelPict, AStr_SelPict)
                            ATree.Nodes("D" + str + "\" & rs("Host Name").value).Tag = "server"
                            If ABWithSelectedPicture Then
                                nodeNew1.SelectedImageKey = "greencomputersel"
                            End If
                        End If
                    End If
                    rs.MoveNext()
                End While
            End If
        End If

' Clean-up picks the close helpers by back end. Any value other than MDB goes to the SQL helpers.
' This block runs after normal completion and, through Resume, after an error.
CleanUp:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(rs, True)
            Hyper_V_Suite_Common.mGlob.CloseConnection(dbConnection)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rs)
            Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(dbConnection)
        End If

        Exit Function
ErrorHandler:
        ' Logs the error number and text with the module and function names, then resumes at
        ' CleanUp, which clears the error state so the connection and recordset are still closed.
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGlob", "GetComputersInDomain")
        Resume CleanUp
    End Function

    ''' <summary>
    ''' Opens an Access database file through the Jet 4.0 OLE DB provider and returns True if Open
    ''' succeeds. The caller owns the connection placed in dbConnection and must close it.
    ''' </summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As OleDb.OleDbConnection, ByVal DataSource As String) As Boolean

        Dim bRetval As Boolean = False

        Try

            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()

            bRetval = True
        Catch ex As Exception
            bRetval = False
        End Try

        Return bRetval

    End Function

End Module
End Namespace
