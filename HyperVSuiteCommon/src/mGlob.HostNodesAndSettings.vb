' Builds the host tree for one domain by reading host rows from the back-end database and sorting
' them into Domain Controller and Server/Workstation groups. It also turns a SID into a
' "domain\name" string and an account-type label, and writes the fixed header of a task log. It
' keeps a one-row XML settings file holding the chosen database and its connection options. Every
' method logs its own errors through WriteToLog, except InitTaskLog. The settings writer expects
' CheckandCreateDatabaseSettings to run first, so that the XML file exists before it is read.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Management
Imports System.Security.Permissions
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.CodeDom.Compiler
Imports ZalvaVik
Imports System.Security.Principal
Imports Pelvera.Windows
Imports Pelvera.Windows.Management
Imports System.Runtime.Serialization.Formatters.Soap
Imports Microsoft.Win32.SafeHandles
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Security.Principal.WindowsIdentity
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.AccountManagement


Partial Public Module mGlob



#Region "Share Information"

    'Resource Share Filter


    ''' <summary>
    ''' Fills the tree with the hosts of one domain, grouped into Domain Controllers and
    ''' Servers/Workstations. Errors are logged, not raised, so the tree keeps whatever nodes were
    ''' added before a failure.
    ''' </summary>
    Public Sub AddNodes(ByRef ATree As TreeView, ByRef ANodeDomain As TreeNode, ByRef ABWithSelectedPicture As Boolean, ByRef AStr_SelPict As String, Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)
        Dim objConnection As Object = Nothing
        Dim RsTemp As Object = Nothing
        Dim AStr_ServerType As String
        Dim ANodeServer As TreeNode
        Dim strDomainName As String = String.Empty
        Dim bOpen As Boolean = False
        Dim bOpenRs As Boolean = False
        Try

            ' In rooted mode the domain node's own text is the domain to query. Otherwise the
            ' caller's AStr_DomainName is used, so flat mode needs that argument to be set.
            If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                strDomainName = ANodeDomain.Text
            Else
                strDomainName = AStr_DomainName
            End If
            ' The MDB back end uses late-bound ADODB COM objects and the local HyperVMain.lst
            ' file. The other back end goes through the Ex helpers, which open the connection
            ' themselves into objConnection.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objConnection = CreateObject("ADODB.Connection")
                RsTemp = CreateObject("ADODB.Recordset")
                bOpen = OpenConnection(objConnection, CurrentPath("HyperVMain.lst", True))
            Else
                'OpenConnection
                bOpen = OpenDBConnectionEx(objConnection, ADConnectionManager.GetSQLDBName())
            End If
            If bOpen = True Then
                'Create Recordset
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' Single quotes in the domain name are doubled so the name stays inside the
                    ' SQL literal. For example, O'Lab becomes O''Lab.
                    bOpenRs = OpenRecordSet(RsTemp, "Select distinct * from tblADServers where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'", objConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
                Else
                    ' The SQL table name is the configured prefix from GetSQLTablesName joined to
                    ' MainDBtblADServers.
                    bOpenRs = OpenRecordsetEx(objConnection, RsTemp, "Select distinct * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers] where [Domain Name]='" & Replace(strDomainName, "'", "''") & "'")
                End If
                If bOpenRs = True Then
                    If ABWithRoot = True And Not ANodeDomain Is Nothing Then
                        ' The domain node is expected to already hold a placeholder child. On an
                        ' empty result that child is relabelled as the error entry, and both nodes
                        ' get error images.
                        If RsTemp.EOF Then
                            ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                            ANodeDomain.ImageKey = "domainerror"
                            ANodeDomain.FirstNode.ImageKey = "computererror"
                            ANodeDomain.FirstNode.SelectedImageKey = "computererror"
                        Else
                            ' When rows exist, the placeholder at index 0 is removed first, so
                            ' only the group nodes remain under the domain.
                            ANodeDomain.Nodes(0).Remove()
                            While Not RsTemp.EOF
                                AStr_ServerType = RsTemp("Server Type").value.ToString
                                ' Only an exact match with DC_KEY counts as a domain controller.
                                ' Any other server type, including an empty one, falls into the
                                ' Server/Workstation group.
                                If AStr_ServerType = DC_KEY Then
                                    If Not ANodeDomain Is Nothing Then
                                        ' Each group node is created when the first host of its
                                        ' kind appears. It is keyed by DC_KEY so later rows find
                                        ' it through ContainsKey.
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ANodeServer = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ANodeServer.Tag = DC_KEY
                                        End If
                                        ' Host keys are "D" + domain text + "\" + host name;
                                        ' domain CORP with host SRV01 gives "DCORP\SRV01". The
                                        ' ContainsKey check means duplicate rows add only one node
                                        ' per group.
                                        If Not ANodeDomain Is Nothing And Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value) Then
                                            ANodeServer = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ANodeServer.Tag = "server"
                                            ' Without the flag, the selected image stays
                                            ' AStr_SelPict, which is the same as the normal image.
                                            If ABWithSelectedPicture = True Then
                                                ANodeServer.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strDomainName & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                Else
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ANodeServer = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ANodeServer.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value) Then
                                            ANodeServer = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ANodeServer.Tag = "server"
                                            If ABWithSelectedPicture = True Then
                                                ANodeServer.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strDomainName & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                End If
                                RsTemp.MoveNext()
                            End While
                        End If
                    Else
                        ' Flat mode clears the whole tree before adding anything. An empty result
                        ' then leaves a single error node with an empty key.
                        ATree.Nodes.Clear()
                        If RsTemp.EOF Then
                            ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror")
                        Else
                            While Not RsTemp.EOF
                                AStr_ServerType = RsTemp("Server Type").value.ToString
                                If AStr_ServerType = DC_KEY Then
                                    ' With no domain node, hosts are added straight to the tree
                                    ' root with no grouping. Their keys are built from
                                    ' strDomainName instead of a node's text.
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(DC_KEY) Then
                                            ANodeServer = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT)
                                            ANodeServer.Tag = DC_KEY
                                        End If
                                        If Not ANodeDomain.Nodes.Item(DC_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value) Then
                                            ANodeServer = ANodeDomain.Nodes.Item(DC_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ANodeServer.Tag = "server"
                                            If ABWithSelectedPicture = True Then
                                                ANodeServer.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strDomainName & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If
                                Else
                                    If Not ANodeDomain Is Nothing Then
                                        If Not ANodeDomain.Nodes.ContainsKey(WK_KEY) Then
                                            ANodeServer = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT)
                                            ANodeServer.Tag = WK_KEY
                                        End If
                                        If Not ANodeDomain.Nodes.Item(WK_KEY).Nodes.ContainsKey("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value) Then
                                            ANodeServer = ANodeDomain.Nodes.Item(WK_KEY).Nodes.Add("D" & ANodeDomain.Text & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict)
                                            ANodeServer.Tag = "server"
                                            If ABWithSelectedPicture = True Then
                                                ANodeServer.SelectedImageKey = "greencomputersel"
                                            End If
                                        End If
                                    Else
                                        ATree.Nodes.Add("D" & strDomainName & "\" & RsTemp("Host Name").value, RsTemp("Host Name").value, AStr_SelPict, AStr_SelPict).Tag = "server"
                                    End If

                                End If
                                RsTemp.MoveNext()
                            End While
                        End If
                    End If
                End If

                'Close Recordset
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(RsTemp, True)
                Else
                    CloseRecordsetEx(RsTemp)
                End If
            End If
            'Close Connection
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "AddNodes")
            ' The error is logged, and the recordset and connection are closed before being
            ' released.
            If bOpenRs = True Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(RsTemp, True)
                Else
                    CloseRecordsetEx(RsTemp)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConnection)
            Else
                CloseDBConnectionEx(objConnection)
            End If
            If Not objConnection Is Nothing Then
                objConnection = Nothing
            End If
            If Not RsTemp Is Nothing Then
                RsTemp = Nothing
            End If
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Returns the account name and sets Type to its account-type label. username is cleared first,
    ''' so a failed lookup returns an empty string.
    ''' </summary>
    Public Function TranslateAccountSid(sid As SecurityIdentifier, systemname As String, ByRef username As String, ByRef Type As String) As String
        ' A 101-byte buffer receives the SID's binary form at offset 0.
        Dim buf(100) As Byte
        Dim name, refdomain As String
        Dim namelen, domlen As Integer
        Dim retcode As Long
        Dim use As Long, fulluser As String = ""
        'Convert SID to String
        name = ""
        refdomain = ""
        namelen = 0
        domlen = 0
        Try
            username = ""
            sid.GetBinaryForm(buf, 0)
            ' The first call passes zero lengths and empty strings. It is used only to receive the
            ' required name and domain lengths in namelen and domlen.
            retcode = LookupAccountSid(systemname, buf, name, namelen, refdomain, domlen, use)
            ' The buffers are sized from those lengths plus one space, then passed to the second
            ' call, which fills them.
            name = StrDup(namelen + 1, " ")
            refdomain = StrDup(domlen + 1, " ")
            retcode = LookupAccountSid(systemname, buf, name, namelen, refdomain, domlen, use)
            ' Only the reported lengths are kept, so padding is dropped. With domain CORP and name
            ' alice, this gives "CORP\alice".
            fulluser = refdomain.Substring(0, domlen) + "\" + name.Substring(0, namelen)
            ' An empty domain leaves a leading backslash. Backslashes are stripped, so "\Everyone"
            ' becomes "Everyone" and a bare "\" becomes empty.
            If fulluser.StartsWith("\") Then
                fulluser = Trim(fulluser.Replace("\", ""))
            End If
            ' An empty result is replaced by UNKNOWN_ACCOUNT, so a completed lookup never returns
            ' a blank name.
            If String.IsNullOrEmpty(fulluser) = True Then
                username = UNKNOWN_ACCOUNT
            Else
                username = fulluser
            End If
            ' The use code filled in by LookupAccountSid is turned into a text label for the
            ' caller's Type argument.
            GetSidUsage(use, Type)
        Catch ex As Exception
            ' On an exception, username keeps whatever value it had at the time. That is an empty
            ' string if the failure came before the name was assigned.
            fulluser = ""
        Finally
            name = Nothing
            refdomain = Nothing
        End Try
        Return username
    End Function

    ''' <summary>
    ''' Maps the numeric account-use codes 1 to 8 to labels. Any other value, such as 0 or 9, gives
    ''' an empty string.
    ''' </summary>
    Public Sub GetSidUsage(ByVal iType As Int64, ByRef SidType As String)
        Try
            SidType = ""
            Select Case iType
                Case 1
                    SidType = "User"
                Case 2
                    SidType = "Group"
                Case 3
                    SidType = "Domain Sid"
                Case 4
                    SidType = "Alias"
                Case 5
                    SidType = "Well Known Sid"
                Case 6
                    SidType = "Deleted Account"
                Case 7
                    SidType = "Unknown"
                Case 8
                    SidType = "Computer"
                Case Else
                    SidType = ""
            End Select
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetSidUsage")
        End Try
    End Sub

    'To initiate the task log
    Public Sub InitTaskLog(ByVal InputPath As String, ByRef InputWriter As StreamWriter)
        ' Writes the header only. The caller owns the writer and must have it open, and this
        ' method neither flushes nor closes it. The title line starts with 24 spaces, followed by
        ' the caption and version text.
        InputWriter.WriteLine(Space(24) + DefaultCaption + Space(1) + "v1.0" + Space(1))
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        InputWriter.WriteLine(CopyRight)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
        ' The machine name comes from the COMPUTERNAME environment variable of the running
        ' process.
        InputWriter.WriteLine("Current Server   : " & Environ("COMPUTERNAME"))
        InputWriter.WriteLine("Operating System : " & My.Computer.Info.OSFullName)
        InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------")
    End Sub

#End Region

    ''' <summary>
    ''' Ensures the settings file exists and then always overwrites its contents with the given
    ''' values. The Boolean DatabaseOption ends up in the IsSingleDatabaseSupported column.
    ''' </summary>
    Public Sub CheckandCreateDatabaseSettings(ByVal SettingsFileName As String, ByVal Database As String, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = "", Optional ByVal SQLServerUserName As String = "", Optional ByVal EnumSettings As Integer = 0, Optional ByVal DatabaseOption As Boolean = True, Optional ByVal ShowModules As String = "ShowAll")
        Dim m_DB_Ds As New DataSet(DATABASE_PROFILE)
        Try
            ' A missing file is first written as an empty dataset. This gives
            ' CreateDatabaseXMLFile something to read before it builds the table.
            If Not File.Exists(SettingsFileName) Then
                m_DB_Ds.WriteXml(SettingsFileName)
            End If
            CreateDatabaseXMLFile(SettingsFileName, Database, DatabaseOption, IsWindows, SQLServerName, SQLServerUserName, EnumSettings, ShowModules)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CheckandCreateDatabaseSettings")
        Finally
            m_DB_Ds = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the file with exactly one settings row, whether the file held no table or an existing
    ''' one.
    ''' </summary>
    Public Sub CreateDatabaseXMLFile(ByVal FilePath As String, ByVal Database As String, ByVal DatabaseOption As Boolean, Optional ByVal IsWindows As Boolean = False, Optional ByVal SQLServerName As String = Nothing, Optional ByVal SQLServerUserName As String = Nothing, Optional ByVal EnumSettings As Integer = 0, Optional ByVal ShowModules As String = "ShowAll")
        Dim m_DB_Ds As New DataSet(DATABASE_PROFILE)
        Try
            m_DB_Ds.ReadXml(FilePath)
            ' A file with no tables, such as the empty one just created, gets a new "Database
            ' Details" table with seven columns in a fixed order.
            If m_DB_Ds.Tables.Count <= 0 Then
                Dim m_DB_Dt As New DataTable("Database Details")
                ' Columns are added without a type, so they are strings. A Boolean True is stored
                ' as "True", and an EnumSettings value of 2 is stored as "2".
                m_DB_Dt.Columns.Add("DATABASE")
                m_DB_Dt.Columns.Add("Iswindows")
                m_DB_Dt.Columns.Add("SQLServerName")
                m_DB_Dt.Columns.Add("SQLServerUserName")
                m_DB_Dt.Columns.Add("EnumMode")
                m_DB_Dt.Columns.Add("IsSingleDatabaseSupported")
                m_DB_Dt.Columns.Add("ShowModules")
                Dim m_DB_Dr As DataRow = m_DB_Dt.NewRow
                m_DB_Dr(0) = Database
                m_DB_Dr(1) = IsWindows
                m_DB_Dr(2) = SQLServerName
                m_DB_Dr(3) = SQLServerUserName
                m_DB_Dr(4) = EnumSettings
                m_DB_Dr(5) = DatabaseOption
                m_DB_Dr(6) = ShowModules
                m_DB_Dt.Rows.Add(m_DB_Dr)
                m_DB_Dr = Nothing
                ' The Contains check keeps a second table with the same name from being added.
                If Not m_DB_Ds.Tables.Contains(m_DB_Dt.TableName) Then
                    m_DB_Ds.Tables.Add(m_DB_Dt)
                End If
                m_DB_Dt = Nothing
            Else
                ' Existing settings are replaced, not appended. The row is filled by position, so
                ' the first table in the file must keep the same seven-column order.
                m_DB_Ds.Tables(0).Rows.Clear()
                Dim m_DB_Dr As DataRow = m_DB_Ds.Tables(0).NewRow
                m_DB_Dr(0) = Database
                m_DB_Dr(1) = IsWindows
                m_DB_Dr(2) = SQLServerName
                m_DB_Dr(3) = SQLServerUserName
                m_DB_Dr(4) = EnumSettings
                m_DB_Dr(5) = DatabaseOption
                m_DB_Dr(6) = ShowModules
                m_DB_Ds.Tables(0).Rows.Add(m_DB_Dr)
                m_DB_Dr = Nothing
            End If
            ' The rows are marked unchanged before saving, and WriteXml then writes the current
            ' values over the file.
            m_DB_Ds.AcceptChanges()
            m_DB_Ds.WriteXml(FilePath)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CreateDatabaseXMLFile")
        Finally
            m_DB_Ds = Nothing
        End Try

    End Sub

End Module
