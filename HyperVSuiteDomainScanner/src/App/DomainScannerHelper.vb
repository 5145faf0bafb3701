Imports System.Data.SqlClient

Namespace App
''' <summary>
''' Helpers of the scan profile forms and of ScanProfile: the caller's error log, the stores of the
''' profiles and of the host cache (an Access file, or tables in the SQL database) and the domain and
''' computer tree of the browse dialog.
''' </summary>
Module DomainScannerHelper

    ''' <summary>
    ''' Appends one line to the given log: date, time, module-function, host, error number and
    ''' message. Errors while logging are dropped.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal strLogFilePathName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, ByVal strHostName As String)
        Dim iFileNumber As Short
        On Error GoTo ErrHnd
        If Not mGlob.ISEmpty(strLogFilePathName) Then
            iFileNumber = FreeFile()
            FileOpen(iFileNumber, strLogFilePathName, OpenMode.Append)
            PrintLine(iFileNumber, Format(Now, "MM-dd-yyyy HH:mm:ss") & Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & CStr(lngErrorNumber) & vbTab & strErrorMessage)
        End If
cleanup:
        If iFileNumber <> 0 Then
            FileClose(iFileNumber)
        End If
        Exit Sub
ErrHnd:
        Resume cleanup
    End Sub

    ''' <summary>
    ''' Creates an empty Access file through ADOX.
    ''' </summary>
    Public Function CreateMDB(ByVal strPath As String, ByVal strLogFile As String) As Boolean
        Dim objCatalog As Object
        Try
            objCatalog = CreateObject("ADOX.Catalog")
            objCatalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)
            objCatalog = Nothing
            CreateMDB = True
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, Err.Description, "DomainScannerHelper", "CreateMDB", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' True when the SQL Server of the settings holds a database of this name.
    ''' </summary>
    Public Function CheckSQLExistence(ByVal strDatabaseName As String, ByVal strLogFile As String) As Boolean
        Dim cn As SqlConnection = Nothing
        Try
            If mGlob.OpenSQLConnection(cn, "Master") Then
                Dim cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", cn)
                cmd.Parameters.AddWithValue("@name", strDatabaseName)
                CheckSQLExistence = CInt(cmd.ExecuteScalar()) > 0
            End If
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, Err.Description, "DomainScannerHelper", "CheckSQLExistence", Nothing)
        Finally
            mGlob.CloseSQLConnection(cn, True)
        End Try
    End Function

    Public Function CreateSQLDatabase(ByVal strDatabaseName As String, ByVal strLogFile As String) As Boolean
        Dim cn As Object = Nothing
        Try
            If mGlob.OpenDBConnectionEx(cn, "Master") Then
                cn.Execute("CREATE DATABASE [" & Replace(strDatabaseName, "]", "]]") & "]", , adExecuteNoRecords)
                CreateSQLDatabase = True
            End If
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, Err.Description, "DomainScannerHelper", "CreateSQLDatabase", Nothing)
        Finally
            mGlob.CloseDBConnectionEx(cn)
        End Try
    End Function

    ''' <summary>
    ''' True when the open SQL connection's database has a table of this name.
    ''' </summary>
    Public Function ResourceTableExistsSQL(ByRef cn As Object, ByVal strTableName As String, ByVal strLogFile As String) As Boolean
        Dim cmd, rs As Object
        Try
            cmd = CreateObject("ADODB.Command")
            cmd.ActiveConnection = cn
            cmd.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = ?"
            cmd.Parameters.Append(cmd.CreateParameter("TableName", 202, 1, 255, strTableName))
            rs = CreateObject("ADODB.Recordset")
            rs.Open(cmd)
            ResourceTableExistsSQL = CInt(rs(0).Value) > 0
            rs.Close()
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, Err.Description, "DomainScannerHelper", "ResourceTableExistsSQL", Nothing)
        End Try
    End Function

    Public Function CheckProfileTableExistence(ByVal strDatabaseName As String, ByVal strLogFile As String, ByVal strTableName As String) As Boolean
        Dim cn As Object = Nothing
        If mGlob.OpenDBConnectionEx(cn, strDatabaseName) Then
            CheckProfileTableExistence = ResourceTableExistsSQL(cn, strTableName, strLogFile)
        End If
        mGlob.CloseDBConnectionEx(cn)
    End Function

    ''' <summary>
    ''' A computer entry is Domain\Computer: both parts given, one backslash, no blanks.
    ''' </summary>
    Public Function IsValidHostName(ByVal strName As String) As Boolean
        Dim arrParts() As String = Split(strName, "\")
        IsValidHostName = UBound(arrParts) = 1 AndAlso Len(arrParts(0)) > 0 AndAlso Len(arrParts(1)) > 0 AndAlso InStr(strName, " ") = 0
    End Function

    ''' <summary>
    ''' The node of the tree with this key (node name), or Nothing.
    ''' </summary>
    Public Sub GetTreeNode(ByVal strKey As String, ByRef tv As TreeView, ByRef oNode As TreeNode)
        Dim arrFound() As TreeNode = tv.Nodes.Find(strKey, True)
        oNode = If(arrFound.Length > 0, arrFound(0), Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the "torch" placeholder of a domain node with the domain's computers from the host
    ''' cache (tblServers, or the SQL table of the given resource name), which the scanner fills
    ''' first when it holds none for the domain.
    ''' </summary>
    Public Sub LoadComputersToTree(ByVal strDatabaseName As String, ByRef oDomainNode As TreeNode, ByRef objScanner As ComputerScanner, ByRef tv As TreeView, ByVal strLogFile As String, ByVal strResourceName As String)
        Dim cn As Object = Nothing
        Dim cmd, rs As Object
        Dim lstComputers As New List(Of String)
        Try
            If objScanner.GetComputerList(strDatabaseName, oDomainNode.Text) Then
                If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    objScanner.OpenConnection(cn, strDatabaseName)
                    cmd = CreateObject("ADODB.Command")
                    cmd.CommandText = "SELECT [Host Name] FROM [tblServers] WHERE [Domain Name] = ?"
                Else
                    mGlob.OpenDBConnectionEx(cn, strDatabaseName)
                    cmd = CreateObject("ADODB.Command")
                    cmd.CommandText = "SELECT [Host Name] FROM [" & ADConnectionManager.GetSQLTablesName() & strResourceName & "tblServers] WHERE [Domain Name] = ?"
                End If
                cmd.ActiveConnection = cn
                cmd.Parameters.Append(cmd.CreateParameter("DomainName", 202, 1, 255, oDomainNode.Text))
                rs = CreateObject("ADODB.Recordset")
                rs.Open(cmd)
                Do While Not rs.EOF
                    lstComputers.Add(CStr(rs("Host Name").Value))
                    rs.MoveNext()
                Loop
                rs.Close()
            End If
        Catch ex As Exception
            WriteToLogFile(strLogFile, Err.Number, Err.Description, "DomainScannerHelper", "LoadComputersToTree", oDomainNode.Text)
        Finally
            If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                objScanner.CloseConnection(cn)
            Else
                mGlob.CloseDBConnectionEx(cn)
            End If
        End Try
        AddComputerNodes(oDomainNode, lstComputers)
    End Sub

    ''' <summary>
    ''' As LoadComputersToTree, with the domain's Hyper-V hosts from the directory (or its cache in
    ''' tblADServers).
    ''' </summary>
    Public Sub LoadComputersToTreeForAD(ByRef oDomainNode As TreeNode, ByRef tv As TreeView, ByVal strLogFile As String, ByVal strResourceName As String)
        Dim dctServers As Dictionary(Of String, String) = Nothing
        ADConnectionManager.EnumerateADComputersForDomain(oDomainNode.Text, dctServers)
        AddComputerNodes(oDomainNode, If(dctServers Is Nothing, New List(Of String), New List(Of String)(dctServers.Keys)))
    End Sub

    ''' <summary>
    ''' Computer nodes are keyed "domain\computer" in lower case and show the computer in upper case.
    ''' With none found, the placeholder says so and loses its "torch" key.
    ''' </summary>
    Private Sub AddComputerNodes(ByVal oDomainNode As TreeNode, ByVal lstComputers As List(Of String))
        If lstComputers.Count = 0 Then
            oDomainNode.FirstNode.Text = "No Workstations/Servers found."
            oDomainNode.FirstNode.ImageKey = "computererror"
            oDomainNode.FirstNode.SelectedImageKey = "computererror"
            oDomainNode.ImageKey = "domainerror"
            oDomainNode.SelectedImageKey = "domainerror"
            Exit Sub
        End If
        oDomainNode.Nodes.Clear()
        For Each strComputer As String In lstComputers
            oDomainNode.Nodes.Add(LCase(oDomainNode.Text & "\" & strComputer), UCase(strComputer), "greencomputer", "greencomputersel")
        Next
    End Sub

End Module
End Namespace
