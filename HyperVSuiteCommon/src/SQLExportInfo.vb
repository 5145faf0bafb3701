' Exports report results into SQL Server tables named after each report. InitializeSQlConnection
' builds and opens a connection from the ADConnectionManager settings, then calls
' CreateSQLExportTables, so the report's table is created or upgraded before any export path
' writes to it. Rows arrive in one of two ways: a SELECT runs on one connection and SqlBulkCopy
' streams its reader into a second connection, or a DataTable or DataGridView is copied from
' memory. Interactive query exports and grid exports add a Source Name column (machine name, plus
' "-TaskName" when a task is given) and a Task Run Time column to every row, matching the first
' two columns of every table created here. GetReportName resolves report IDs and titles to table
' names, and the destination falls back to the raw ID when it returns empty.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Windows.Forms


''' <summary>
''' Holds no connection state between calls. Every export method opens its own connections through
''' InitializeSQlConnection and closes them through TerminateSQlConnection, so instances can be
''' reused across reports.
''' </summary>
Public Class SQLExportInfo
    ''' <summary>
    ''' Passed to every WriteToLog call as the source module, next to a per-method tag.
    ''' </summary>
    Public Const MODULE_NAME As String = "SQLExportInfo"
    
    ''' <summary>
    ''' Defaults to the negation of the global GB_FullVersion flag. When True,
    ''' SavePermissionDataInTableForReportViwer stops after ten grid rows.
    ''' </summary>
    Public Property IsEval As Boolean = Not GB_FullVersion
    Public Property ScheduleExportTable() As DataTable = New DataTable

    ''' <summary>
    ''' Maps either a "ReportNNN" identifier or the report's full title to one canonical title,
    ''' which is then used as the SQL table name. For example, "Report211" and "List of permissions
    ''' for folders" both return "List of permissions for folders". Any ID not listed here, such as
    ''' "Domains - Shares" or "Compare Report", returns String.Empty, and the export methods then
    ''' use the ID itself as the table name.
    ''' </summary>
    Public Function GetReportName(ReportID As String) As String
        GetReportName = String.Empty
        Try
            ' Accepting the title as well as the ID means a value that has already been resolved
            ' maps to itself, so callers may pass either form without checking which one they
            ' hold.
            If ReportID = "Report222" OrElse ReportID = "List of permissions for specific users and groups on folders" Then
                GetReportName = "List of permissions for specific users and groups on folders"
            ElseIf ReportID = "Report211" OrElse ReportID = "List of permissions for folders" Then
                GetReportName = "List of permissions for folders"
            ElseIf ReportID = "Report213" OrElse ReportID = "List of all permissions for folders (Inherited & Explicit)" Then
                GetReportName = "List of all permissions for folders (Inherited & Explicit)"
            ElseIf ReportID = "Report223" OrElse ReportID = "List of permissions for specific users and groups on files" Then
                GetReportName = "List of permissions for specific users and groups on files"
            ElseIf ReportID = "Report212" OrElse ReportID = "List of permissions for files" Then
                GetReportName = "List of permissions for files"
            ElseIf ReportID = "Report214" OrElse ReportID = "List of effective permissions for users and groups on folders" Then
                GetReportName = "List of effective permissions for users and groups on folders"
            ElseIf ReportID = "Report215" OrElse ReportID = "List of effective permissions for users and groups on files" Then
                GetReportName = "List of effective permissions for users and groups on files"
            ElseIf ReportID = "Report224" OrElse ReportID = "List of effective permissions for specific users and groups on folders" Then
                GetReportName = "List of effective permissions for specific users and groups on folders"
            ElseIf ReportID = "Report225" OrElse ReportID = "List of effective permissions for specific users and groups on files" Then
                GetReportName = "List of effective permissions for specific users and groups on files"
            ElseIf ReportID = "Report226" OrElse ReportID = "Effective DAC permissions for specific users and groups on folders" Then
                GetReportName = "Effective DAC permissions for specific users and groups on folders"
            ElseIf ReportID = "Report216" OrElse ReportID = "Effective DAC permissions for Accounts having permissions on specific folders" Then
                GetReportName = "Effective DAC permissions for Accounts having permissions on specific folders"
            ElseIf ReportID = "Report217" OrElse ReportID = "List of Central Access Policies (CAP) and Central Access Rules on the Domain" Then
                GetReportName = "List of Central Access Policies (CAP) and Central Access Rules on the Domain"
            ElseIf ReportID = "Report218" OrElse ReportID = "Folders affected/not affected by DAC Central Access Policies" OrElse ReportID = "Folders affected_not affected by DAC Central Access Policies" Then
                GetReportName = "Folders affected_not affected by DAC Central Access Policies"
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetReportName")
        End Try
        
        Return GetReportName
    End Function

    ''' <summary>
    ''' Reports whether any object in sys.objects has exactly this name. The check ignores schema
    ''' and object type, so a view or procedure with the same name also counts as existing. If the
    ''' query fails, the error is logged and the function returns False, which sends callers down
    ''' the create-table path.
    ''' </summary>
    Private Function TableExistsScheduleSQL(ByRef SqlConnection As SqlConnection, ByRef TableName As String) As Boolean
        TableExistsScheduleSQL = False
        Try
            Dim cmd As SqlCommand
            Dim TableCount As Integer
            ' The name is sent as a parameter, so table names that contain spaces, brackets or
            ' quotes need no escaping here. A Nothing name is sent as an empty string.
            Dim Query As String = "Select count(*) as FldCount from sys.objects where name = @TableName"
            cmd = New SqlCommand(Query, SqlConnection)
            cmd.Parameters.AddWithValue("@TableName", If(TableName, String.Empty))
            TableCount = Convert.ToInt32(cmd.ExecuteScalar)

            ' COUNT(*) is never negative, so these two branches cover every result that converts
            ' successfully.
            If (TableCount = 0) Then
                TableExistsScheduleSQL = False
            ElseIf (TableCount > 0) Then
                TableExistsScheduleSQL = True
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "TableExistsScheduleSQL")
        End Try
        Return TableExistsScheduleSQL
    End Function
    ''' <summary>
    ''' Makes sure the destination table for ReportID exists and has its current layout. A missing
    ''' table is created with the full column list. An existing table gets ALTER statements instead,
    ''' which widen the path columns and add the Account Type or Access Type columns that older
    ''' layouts lacked. Every layout starts with [Source Name] and [Task Run Time], which the export
    ''' methods fill in. The checks are separate If blocks rather than one chain, and at most one of
    ''' them matches a given ReportID. ReportID is ByRef because the Shares block can rewrite it for
    ''' the caller.
    ''' </summary>
    Public Sub CreateSQLExportTables(ByRef ReportID As String, ByRef DBConnection As Object, Optional ByRef GrdData As DataGridView = Nothing)
        Dim objCmd As SqlCommand = Nothing
        Dim strQuery As String = String.Empty
        Try
            ' These table names are the report IDs themselves, because GetReportName returns empty
            ' for them and the export methods then fall back to ReportID as the destination.
            If ReportID = "Domains - Shares" Then
                If (TableExistsScheduleSQL(DBConnection, "Domains - Shares") = False) Then
                    objCmd = New SqlCommand("Create table [Domains - Shares] ([Source Name] nvarchar(255), [Task Run Time] nvarchar(35), [Host Name] nvarchar(255), [Share Name] nvarchar(255), Path nvarchar(max), [User Name] nvarchar(255), [Security] nvarchar(255), [Maximum Uses] nvarchar(15), Comment nvarchar(max))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            ' Both spellings share the single hyphen-only table. The rewrite below only runs when
            ' the table is missing, so InitializeSQlConnection repeats it after this call returns.
            If ReportID = "Shares and Resources-Shares" OrElse ReportID = "Shares and Resources - Shares" Then
                If (TableExistsScheduleSQL(DBConnection, "Shares and Resources-Shares") = False) Then
                    If ReportID = "Shares and Resources - Shares" Then
                        ReportID = "Shares and Resources-Shares"    'to handle adhoc naming mismatch
                    End If
                    objCmd = New SqlCommand("Create table [Shares and Resources-Shares] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),Path nvarchar(max),[User Name] nvarchar(255),[Security] nvarchar(255),[Maximum Uses] nvarchar(15),Comment nvarchar(max))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If

            If ReportID = "Shares and Resources - Folders" Then
                If (TableExistsScheduleSQL(DBConnection, "Shares and Resources - Folders") = False) Then
                    objCmd = New SqlCommand("Create table [Shares and Resources - Folders] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),[Folder Path] nvarchar(255),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited]nvarchar(15),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Shares and Resources - Files" Then
                If (TableExistsScheduleSQL(DBConnection, "Shares and Resources - Files") = False) Then
                    objCmd = New SqlCommand("Create table [Shares and Resources - Files] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Share Name] nvarchar(255),[Folder/File Path] nvarchar(255),[Folder/File Name] nvarchar(255),[Folder/File Type] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited] nvarchar(15),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "List of Shares" Then
                If (TableExistsScheduleSQL(DBConnection, "List of Shares") = False) Then
                    objCmd = New SqlCommand("Create table [List of Shares] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Domain/Server] nvarchar(255),[Share Name] nvarchar(255),Path nvarchar(max),[Maximum Uses] nvarchar(15),Comment nvarchar(max))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "List of Shares with permissions" Then
                If (TableExistsScheduleSQL(DBConnection, "List of Shares with permissions") = False) Then
                    objCmd = New SqlCommand("Create table [List of Shares with permissions] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Domain/Server] nvarchar(255),[Share Name] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),Path nvarchar(max),[Maximum Uses] nvarchar(15),[Comment] nvarchar(max))", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If

            ' The Compare Report layout depends on the grid: every DataGridView column becomes an
            ' nvarchar(max) column after the two fixed columns, so GrdData must be supplied for
            ' this report. If it is Nothing, the loop throws and the exception is logged by the
            ' Catch at the end.
            If ReportID = "Compare Report" Then
                If (TableExistsScheduleSQL(DBConnection, ReportID) = False) Then
                    ' The name is written with a space before the closing bracket, unlike the
                    ' other CREATE statements.
                    strQuery = "Create table [" & ReportID & " ] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),"
                    Dim col As DataGridViewColumn
                    For Each col In GrdData.Columns
                        ' Column Name values, not HeaderText, are used here, with "]" doubled so
                        ' that names containing brackets stay valid inside [...]. For example, a
                        ' column named a]b becomes [a]]b].
                        strQuery = strQuery & "[" & col.Name.Replace("]", "]]") & "] nvarchar(max),"
                    Next
                    ' Removes the comma left after the last column. For grid columns X and Y the
                    ' statement ends "...,[X] nvarchar(max),[Y] nvarchar(max))". With no grid
                    ' columns only the two fixed columns remain.
                    strQuery = strQuery.TrimEnd(",") & ")"
                    objCmd = New SqlCommand(strQuery, DBConnection)
                    objCmd.ExecuteNonQuery()
                End If

            End If

            ' The table name here comes from GetReportName, so the same table is used whether the
            ' caller passed "Report222" or the full title.
            If ReportID = "Report222" OrElse ReportID = "List of permissions for specific users and groups on folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[User Name] nvarchar(255),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    ' This runs on every call for an existing table, so the column is widened to
                    ' nvarchar(max) each time. Repeating it on a column that is already
                    ' nvarchar(max) leaves the column unchanged.
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report211" OrElse ReportID = "List of permissions for folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report213" OrElse ReportID = "List of all permissions for folders (Inherited & Explicit)" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[Security] nvarchar(255),[Inherited] nvarchar(15),[Apply To] nvarchar(255),[Type(Inherited & Explicit)] nvarchar(max), [Account Type] nvarchar(255), [Access Type] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    ' INFORMATION_SCHEMA is checked first so the ADD runs only once: a table that
                    ' already has Account Type is left alone, which makes repeated calls harmless.
                    ' Only the Account Type column is checked, and both columns are added
                    ' together.
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255), [Access Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report223" OrElse ReportID = "List of permissions for specific users and groups on files" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[User Name] nvarchar(255),[Folder/File Path] nvarchar(max),[Folder/File Name] nvarchar(255),[Folder/File Type] nvarchar(255),[Owner] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder/File Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report212" OrElse ReportID = "List of permissions for files" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder/File Path] nvarchar(max),[Folder/File Name] nvarchar(255),[Folder/File Type] nvarchar(255),[Owner] nvarchar(255),[User Name] nvarchar(255),[SID] nvarchar(255),[Account Type] nvarchar(255),[Member of] nvarchar(max),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Access Type] nvarchar(255),[Inherited] nvarchar(255),[Security] nvarchar(255),[Apply To] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder/File Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report214" OrElse ReportID = "List of effective permissions for users and groups on folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255) )", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    ' Same idempotent upgrade as above, but only Account Type is added for this
                    ' layout.
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report215" OrElse ReportID = "List of effective permissions for users and groups on files" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder/File Path] nvarchar(max),[Folder/File Name] nvarchar(255),[Folder/File Type] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder/File Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report224" OrElse ReportID = "List of effective permissions for specific users and groups on folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(max),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[User/Group Name]nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report225" OrElse ReportID = "List of effective permissions for specific users and groups on files" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder/File Path] nvarchar(max),[Folder/File Name] nvarchar(255),[Folder/File Type] nvarchar(255),[Owner] nvarchar(255),[User/Group Name] nvarchar(255),[Members] nvarchar(max),[Member Type] nvarchar(max),[Sub-Group Members] nvarchar(max),[Type (Inherited & Explicit)] nvarchar(max),[Effective Permissions] nvarchar(max), [Account Type] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder/File Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report226" OrElse ReportID = "Effective DAC permissions for specific users and groups on folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(255),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[Applied Policy] nvarchar(255),[User Name] nvarchar(255),[Account Type] nvarchar(255),[Access Limited by] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report216" OrElse ReportID = "Effective DAC permissions for Accounts having permissions on specific folders" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(255),[Sub-Folders] nvarchar(255),[Owner] nvarchar(255),[Applied Policy] nvarchar(255),[User Name] nvarchar(255),[Account Type] nvarchar(255),[Access Limited by] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(max)", DBConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd = New SqlCommand("IF NOT EXISTS(SELECT column_name FROM INFORMATION_SCHEMA.columns WHERE (table_name =" & Quotes(GetReportName(ReportID)) & " and column_name = 'Account Type')) Alter table [" & GetReportName(ReportID) & "]  add [Account Type] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
            If ReportID = "Report217" OrElse ReportID = "List of Central Access Policies (CAP) and Central Access Rules on the Domain" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Domain Name] nvarchar(255),[Policy Name] nvarchar(255),[Rule Name] nvarchar(255),[Rule Condition] nvarchar(max),[User Name] nvarchar(255),[Access Type] nvarchar(255),[Security] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    ' Existing tables are set back to nvarchar(255) for Domain Name, which matches
                    ' the CREATE statement above.
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Domain Name] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If

            If ReportID = "Report218" OrElse ReportID = "Folders affected/not affected by DAC Central Access Policies" OrElse ReportID = "Folders affected_not affected by DAC Central Access Policies" Then
                If (TableExistsScheduleSQL(DBConnection, GetReportName(ReportID)) = False) Then
                    objCmd = New SqlCommand("Create table [" & GetReportName(ReportID) & "] ([Source Name] nvarchar(255),[Task Run Time] nvarchar(35),[Folder Path] nvarchar(255), [Sub-Folders] nvarchar(255), [Owner] nvarchar(255), [Applied Policy] nvarchar(255))", DBConnection)
                    objCmd.ExecuteNonQuery()
                Else
                    ' Unlike the other folder reports, this layout keeps Folder Path at
                    ' nvarchar(255) when the table already exists.
                    objCmd = New SqlCommand("Alter table [" & GetReportName(ReportID) & "]  ALTER COLUMN [Folder Path] nvarchar(255)", DBConnection)
                    objCmd.ExecuteNonQuery()
                End If
            End If
        Catch ex As Exception
            ' The log tag differs from the method name, so log entries for table creation appear
            ' under "GetSQLExportTablesQuery".
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "GetSQLExportTablesQuery")
        Finally
            ' Only the last command created is disposed here. Earlier commands in the same call
            ' are simply replaced when objCmd is reassigned.
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
            End If
        End Try


    End Sub


    

    ''' <summary>
    ''' Returns a new SqlConnection, opened only when the back end is SQL and the connect succeeds.
    ''' Callers tell the cases apart by checking State = Open, never by checking for Nothing. Each
    ''' successful open also runs CreateSQLExportTables for ReportID, so calling this is enough to
    ''' ensure the destination table exists. ResultGridView only matters for the Compare Report
    ''' layout.
    ''' </summary>
    Public Function InitializeSQlConnection(ByRef ReportID As String, Optional ByVal ResultGridView As DataGridView = Nothing) As SqlConnection
        Dim sqlConSb As SqlConnectionStringBuilder
        Dim SqlConnectionString As String = String.Empty
        Dim objConn As SqlConnection = Nothing
        Try
            objConn = New SqlConnection
            ' When the back end is not SQL, the connection is returned unopened, and every export
            ' method then skips its work because of its State check.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then

                ' SQL authentication puts the stored user name and password into the string.
                ' Windows authentication uses the current process identity through SSPI. If the
                ' mode is neither, the string stays empty, Open throws, and the error is logged.
                If (ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication) Then
                    SqlConnectionString = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName() & ";User ID=" & ADConnectionManager.SQLServerUserName & ";Password=" & ADConnectionManager.SQLServerUserPassword
                ElseIf (ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication) Then
                    SqlConnectionString = "Data Source=" & ADConnectionManager.SQLServerName & ";Initial Catalog=" & ADConnectionManager.GetSQLDBName() & ";Integrated Security=SSPI"
                End If

                ' The string is run through SqlConnectionStringBuilder so that it is parsed and
                ' normalized before being assigned. A malformed string throws here and is logged
                ' rather than reaching Open.
                sqlConSb = New SqlConnectionStringBuilder(SqlConnectionString)
                objConn.ConnectionString = sqlConSb.ConnectionString
                ' Open throws on an unreachable server or bad credentials. The Catch logs it and
                ' the closed connection is still returned.
                objConn.Open()
                If objConn.State = ConnectionState.Open Then
                    ' The table is created or upgraded while this connection is open, which is
                    ' before any reader or bulk copy uses it.
                    CreateSQLExportTables(ReportID, objConn, ResultGridView)

                    'condition where Shares and resources -> Shares will be called to avoid the naming mismatch issue in datatype file with schedule mode
                    If ReportID = "Shares and Resources - Shares" Then
                        ReportID = "Shares and Resources-Shares"
                    End If
                End If

            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InitializeSQlConnection")
        End Try
        ' The caller owns this connection and must pass it to TerminateSQlConnection, even if it
        ' never opened.
        Return objConn
    End Function

    ''' <summary>
    ''' Closing is enough to release the connection. A failure while closing is logged rather than
    ''' raised, so cleanup in callers' Finally blocks cannot throw from here.
    ''' </summary>
    Public Sub TerminateSQlConnection(ByRef SQlConnection As SqlConnection)
        Try
            If Not (SQlConnection Is Nothing) Then
                SQlConnection.Close()
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "TerminateSQlConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Streams the result of SelectQuery, run on SQlConnection, into the report's table over
    ''' SQlDestinationConnection. Before running, the query is rewritten so every row also carries
    ''' Source Name and Task Run Time. Columns are matched by name using MappingColums, so every
    ''' name in the list must exist both in the query result and in the table. The two connections
    ''' must be different, because ADO.NET cannot run the bulk copy on a connection that has an open
    ''' data reader unless MARS is enabled.
    ''' </summary>
    Public Sub ExportTOSQLUsingBulkCopy(ReportID As String, SelectQuery As String, TimeStamp As String, TaskName As String, ByRef SQlConnection As SqlConnection, ByRef SQlDestinationConnection As SqlConnection, ByRef MappingColums() As String)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        Try
            ' A closed source connection makes the whole call do nothing, and nothing is logged.
            If SQlConnection.State = ConnectionState.Open Then

                ' Adds the Source Name and Task Run Time columns to the front of the SELECT list,
                ' which lets the fixed columns present in every table be mapped by name.
                UpdateSelectQueryWithCustomDetails(SelectQuery, TimeStamp, TaskName)

                Dim cmd As SqlCommand = New SqlCommand(SelectQuery, SQlConnection)
                ' Zero disables the command timeout, so long permission scans are not cut off at
                ' the default of 30 seconds.
                cmd.CommandTimeout = 0
                Dim sdr As SqlDataReader
                sdr = cmd.ExecuteReader

                ' Resolved after the query has started. An unknown ID writes to a table named
                ' after the ID itself.
                DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))

                Try
                    ' Inside its own Try, so a failed copy still reaches the Finally that closes
                    ' the reader and the bulk copy object.
                    If SQlDestinationConnection.State = ConnectionState.Open Then
                        bulkCopy = New SqlBulkCopy(SQlDestinationConnection)

                        ' The name is put in brackets because report titles contain spaces and
                        ' symbols such as "&" and "(".
                        bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                        ' Each entry is trimmed, so a list from GetFieldMapping such as "Share
                        ' Name, Path" maps "Share Name" and "Path" to identically named
                        ' destination columns.
                        For Each FieldMapping As String In MappingColums
                            Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                            mapColPair.SourceColumn = FieldMapping.Trim()
                            mapColPair.DestinationColumn = FieldMapping.Trim()
                            bulkCopy.ColumnMappings.Add(mapColPair)
                        Next

                        ' Zero disables the bulk copy timeout, matching the unlimited command
                        ' timeout of the reader it consumes.
                        bulkCopy.BulkCopyTimeout = 0
                        ' Rows are sent to the server in batches of 1000 as they are read.
                        bulkCopy.BatchSize = 1000

                        ' Consumes the reader to the end. A mapping name missing from the reader
                        ' or the table makes this throw, and the error is logged under the "1"
                        ' tag.
                        bulkCopy.WriteToServer(sdr)
                        sdr.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
                Finally
                    ' Closing a reader that is already closed has no effect, so the reader is
                    ' released on both the success path and the failure path.
                    sdr.Close()
                    If Not (bulkCopy Is Nothing) Then
                        bulkCopy.Close()
                    End If
                End Try
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy")
        End Try
    End Sub


    ''' <summary>
    ''' Strips the first occurrence of sourcestring from a query and puts Source Name and Task Run
    ''' Time select items in front of it. For example, "Select a, b from T" with task "Nightly" on
    ''' machine SRV01 becomes "Select [Source Name] = " plus Quotes("SRV01-Nightly") plus ",[Task
    ''' Run Time] = " plus Quotes(TimeStamp) plus ", a, b from T". When the input does not begin
    ''' with "Select", the rewrite is skipped and the input is returned unchanged.
    ''' </summary>
    Public Function RemoveFirstOccurence(inputstring As String, sourcestring As String, TimeStamp As String, TaskName As String) As String
        Dim strQueryAfterSourceString As String = String.Empty
        Dim strinputQuery As String = String.Empty
        Dim i As Integer
        Dim strresulttemp As String

        Try
            strinputQuery = inputstring
            ' StartsWith is case-sensitive here, so "select ..." or a query with leading spaces is
            ' passed through untouched, while the Split below matches without regard to case.
            If (strinputQuery.Contains("Select") AndAlso strinputQuery.StartsWith("Select") = True) Then
                ' A limit of 2 splits only at the first match, so later "Select" keywords in
                ' subqueries stay in the second piece. For "Select x from T" the pieces are "" and
                ' " x from T".
                Dim strArray() As String = Split(strinputQuery, sourcestring, 2, CompareMethod.Text)

                If Not strArray Is Nothing Then

                    If strArray.Length = 0 Then
                        strQueryAfterSourceString = strArray(0)
                    Else
                        strresulttemp = String.Empty
                        ' Concatenating the non-empty pieces drops the empty text before the
                        ' leading "Select" and keeps the rest of the query exactly as it was.
                        For i = 0 To strArray.Length - 1
                            If Not String.IsNullOrEmpty(strArray(i)) Then
                                strresulttemp = strresulttemp & strArray(i)
                            End If
                        Next
                        strQueryAfterSourceString = strresulttemp
                    End If

                End If


                ' IIf omits the "-TaskName" suffix when TaskName is empty, so ad hoc runs are
                ' stamped with the bare machine name.
                strQueryAfterSourceString = "Select [Source Name] = " & Quotes(My.Computer.Name & IIf(TaskName = "", "", "-" & TaskName)) & ",[Task Run Time] = " & Quotes(TimeStamp) & "," & strQueryAfterSourceString
            End If

            ' Also covers a query that was not rewritten, because the result is then still empty
            ' and the original text is returned.
            If String.IsNullOrEmpty(strQueryAfterSourceString) Then
                strQueryAfterSourceString = inputstring
            End If


        Catch ex As Exception
            ' Failures are shown in a message box rather than logged, and the original query is
            ' not restored in that case.
            MessageBox.Show(ex.Message, "RemoveFirstOccurence")
        End Try

        Return strQueryAfterSourceString
    End Function

    ''' <summary>
    ''' Rewrites InputQuery in place through ByRef, so the caller's variable holds the stamped
    ''' SELECT afterwards. The first "Select" keyword is the one removed.
    ''' </summary>
    Public Sub UpdateSelectQueryWithCustomDetails(ByRef InputQuery As String, TimeStamp As String, TaskName As String)
        Try
            InputQuery = RemoveFirstOccurence(InputQuery, "Select", TimeStamp, TaskName)
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "UpdateSelectQueryWithCustomDetails")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a comma-separated column list into the names used for bulk copy mappings. Entries
    ''' keep their surrounding spaces because every mapping loop trims them. If the split fails, for
    ''' example on a Nothing input, the exception is swallowed and Nothing is returned, which the
    ''' mapping-optional export methods treat as "no explicit mappings".
    ''' </summary>
    Public Function GetFieldMapping(Input As String) As String()
        Dim mappingCol As IEnumerable(Of String) = Nothing

        Try
            ' A single comma is the only separator, so a column name containing a comma cannot
            ' appear in this list.
            mappingCol = Input.Split(",").ToArray()
        Catch ex As Exception
        End Try


        Return mappingCol
    End Function

    ''' <summary>
    ''' Bulk-copies an in-memory DataTable into the report's table over a connection opened, and
    ''' schema-checked, just for this call. With MappingColums given, columns are matched by name.
    ''' Without it, SqlBulkCopy maps by column position, so ResultTable must then have the table's
    ''' own column order, starting with Source Name and Task Run Time. TimeStamp and TaskName are
    ''' not added to the rows here, so ResultTable must already contain those values.
    ''' </summary>
    Public Sub ExportDataTableTOSQL(ByRef ResultTable As DataTable, ReportID As String, TimeStamp As String, TaskName As String, Optional ByRef MappingColums() As String = Nothing)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        Try
            Dim objConn As New SqlConnection
            ' Opens the connection and creates or upgrades the destination table for ReportID in
            ' one step.
            objConn = InitializeSQlConnection(ReportID)

            ' Computed after InitializeSQlConnection, because that call may have rewritten
            ' ReportID to the hyphen-only Shares name.
            DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))


            Try
                If objConn.State = ConnectionState.Open Then
                    bulkCopy = New SqlBulkCopy(objConn)

                    bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"

                    ' When this is Nothing, no mappings are added and the column order decides
                    ' where each value goes.
                    If Not (MappingColums Is Nothing) Then
                        For Each FieldMapping As String In MappingColums
                            Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                            mapColPair.SourceColumn = FieldMapping.Trim()
                            mapColPair.DestinationColumn = FieldMapping.Trim()
                            bulkCopy.ColumnMappings.Add(mapColPair)
                        Next

                    End If
                    bulkCopy.BulkCopyTimeout = 0
                    bulkCopy.BatchSize = 1000

                    ' The rows are copied in batches of 1000 with no timeout. A type or column
                    ' mismatch throws here and is logged under the "1" tag.
                    bulkCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLUsingBULKCopy1")
            Finally
                ' The connection is closed in the Finally so that it is released even when the
                ' copy fails.
                If Not (bulkCopy Is Nothing) Then
                    bulkCopy.Close()
                End If
                TerminateSQlConnection(objConn)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataTableTOSQL")
        End Try
    End Sub
    ''' <summary>
    ''' Copies every row of a DataGridView, capped at ten rows in evaluation mode, into the report's
    ''' table. A Source Name of the machine name plus an optional task suffix and the given
    ''' TimeStamp are added to each row. When no mappings are given, they are built from the grid's
    ''' header texts and written back to the caller through the ByRef MappingColums, so a later call
    ''' can reuse them.
    ''' </summary>
    Public Sub ExportDataGridContentsToSQL(ByRef ResultGridView As DataGridView, ByRef ReportID As String, TimeStamp As String, TaskName As String, Optional ByRef MappingColums() As String = Nothing)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        Try
            Dim objConn As New SqlConnection
            ' ReportID is ByRef here, so the Shares rename done by InitializeSQlConnection also
            ' changes the caller's variable.
            objConn = InitializeSQlConnection(ReportID)

            DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))


            Try
                If objConn.State = ConnectionState.Open Then
                    bulkCopy = New SqlBulkCopy(objConn)

                    bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"
                    Dim strColumns As String
                    ' Explicit mappings must use the grid's header texts, because that is how the
                    ' intermediate DataTable built below names its columns.
                    If Not (MappingColums Is Nothing) Then
                        For Each FieldMapping As String In MappingColums
                            Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                            mapColPair.SourceColumn = FieldMapping.Trim()
                            mapColPair.DestinationColumn = FieldMapping.Trim()
                            bulkCopy.ColumnMappings.Add(mapColPair)
                        Next

                    Else
                        ' Header texts are used without brackets, which makes them usable directly
                        ' as mapping names.
                        strColumns = GetColumns(ResultGridView, True)
                        ' Adds the two fixed columns only when neither name is already among the
                        ' headers, so a grid that shows them is not mapped twice.
                        If Not (strColumns.Contains("Source Name")) AndAlso Not (strColumns.Contains("Task Run Time")) Then
                            strColumns = "Source Name,Task Run Time," & strColumns
                        End If
                        ' The generated list replaces the caller's Nothing, for example "Source
                        ' Name,Task Run Time,Share Name,Path" for a grid with those two headers.
                        MappingColums = strColumns.Split(",")
                        For Each FieldMapping As String In MappingColums
                            Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                            mapColPair.SourceColumn = FieldMapping.Trim()
                            mapColPair.DestinationColumn = FieldMapping.Trim()
                            bulkCopy.ColumnMappings.Add(mapColPair)
                        Next

                    End If
                    ' A fresh table with no columns, so the conversion below lays out its columns
                    ' as Source Name, Task Run Time and then every header.
                    Dim ResultTable As DataTable = New DataTable()
                    ' The return value is not checked here. If the conversion stops early, the
                    ' rows gathered so far are still written.
                    SavePermissionDataInTableForReportViwer(ResultGridView, ResultTable, TimeStamp, My.Computer.Name & IIf(TaskName = String.Empty, "", "-" & TaskName.ToString))

                    ' Copies all rows of the intermediate table at once. No batch size or timeout
                    ' is set here, so SqlBulkCopy's defaults apply.
                    bulkCopy.WriteToServer(ResultTable)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataGridContentsToSQL")
            Finally
                If Not (bulkCopy Is Nothing) Then
                    bulkCopy.Close()
                End If
                TerminateSQlConnection(objConn)
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportDataTableTOSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Joins the header texts of all grid columns with commas, in column order. For headers "Share
    ''' Name" and "Path", showAll True gives "Share Name,Path" and False gives "[Share
    ''' Name],[Path]". A grid with no columns returns Nothing, and callers that concatenate the
    ''' result then get only their own prefix.
    ''' </summary>
    Private Function GetColumns(ByRef grdView As DataGridView, Optional showAll As Boolean = False) As String
        Dim strColumns As String = Nothing
        Dim i As Short

        ' The first header is written without a leading comma, so the result has separators only
        ' between names.
        If grdView.ColumnCount > 0 Then
            ' The bracketed form is suitable for SQL select lists, while the plain form is used
            ' for DataTable column names and bulk copy mappings, which callers split on commas.
            If Not showAll Then
                strColumns = strColumns & "[" & grdView.Columns(0).HeaderText & "]"
                For i = 1 To grdView.ColumnCount - 1
                    strColumns = strColumns & ",[" & grdView.Columns(i).HeaderText & "]"
                Next i
            Else
                ' "+=" on a Nothing string gives just the first header, because VB treats Nothing
                ' as an empty string in concatenation.
                strColumns += grdView.Columns(0).HeaderText
                For i = 1 To grdView.ColumnCount - 1
                    strColumns = strColumns & "," & grdView.Columns(i).HeaderText
                Next i
            End If
        End If
        ' Assigning the function name returns the joined string, or Nothing when the grid has no
        ' columns.
        GetColumns = strColumns
    End Function

    ''' <summary>
    ''' Copies grid rows into ResultTable, putting SourceName in column 0 and TimeStamp in column 1
    ''' of every row, with grid cell i in column i+2. Returns True when the loop finishes or stops
    ''' at the evaluation cap, and False when an error is caught. Columns are created only when
    ''' ResultTable has none, so a table passed in with existing columns must already follow this
    ''' layout.
    ''' </summary>
    Public Function SavePermissionDataInTableForReportViwer(ByVal objGrid As DataGridView, ByRef ResultTable As DataTable, TimeStamp As String, SourceName As String) As Boolean
        Dim colCount As Integer = 0
        Dim strUniqueKey As Integer = 0
        Dim strColumns As String = Nothing
        Dim enumerator As Object
        Dim datarowobj As DataRow
        Dim RecordCount As Integer = 0
        SavePermissionDataInTableForReportViwer = False
        Try
            ' Plain header texts, which become DataTable column names after splitting on commas,
            ' so headers must not contain commas.
            strColumns = GetColumns(objGrid, True)
            strColumns = "Source Name,Task Run Time," & strColumns
            If Not strColumns Is Nothing Then
                enumerator = strColumns.Split(",")
                Dim StringColmn As String
                ' Existing column definitions are kept, which lets a caller call this again and
                ' append more rows to the same table.
                If ResultTable.Columns.Count = 0 Then
                    For Each StringColmn In enumerator
                        ResultTable.Columns.Add(StringColmn)
                    Next
                End If

                ' RowCount can include a new-row placeholder when the grid allows users to add
                ' rows, and that placeholder is copied like any other row.
                For strUniqueKey = 0 To objGrid.RowCount - 1
                    ' RecordCount only increases in evaluation mode, so the full version copies
                    ' every row. For example, an evaluation run over a 25-row grid adds 10 rows
                    ' and then exits.
                    If RecordCount >= 10 Then
                        Exit For
                    Else
                        Err.Clear()
                        datarowobj = ResultTable.NewRow()

                        ' The row is counted before its cells are filled, so the cap counts rows
                        ' started, each of which is then added.
                        If IsEval Then
                            RecordCount = RecordCount + 1
                        End If
                        For colCount = 0 To objGrid.ColumnCount - 1
                            ' Written again for each column, with the same values each time.
                            ' Columns 0 and 1 always receive the source and timestamp strings.
                            datarowobj(0) = SourceName.ToString()
                            datarowobj(1) = TimeStamp.ToString()
                            ' Cell values are stored as they are. A grid with more columns than
                            ' the table throws here and the Catch returns False.
                            datarowobj(colCount + 2) = objGrid.Rows(strUniqueKey).Cells(colCount).Value
                        Next
                        ResultTable.Rows.Add(datarowobj)
                        ' Err is cleared at the start of each row, so this check reflects only the
                        ' row just added.
                        If Err.Number <> 0 Then
                            SavePermissionDataInTableForReportViwer = False
                            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInDataTable1")
                            Exit For
                        End If
                    End If
                Next
                ' Also reached after the evaluation cap stops the loop early, so True does not
                ' mean every grid row was copied.
                SavePermissionDataInTableForReportViwer = True
            End If


        Catch ex As Exception
            ' Any exception ends the conversion. Rows already added stay in ResultTable.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "SaveDataInTableForSQLExport")
            SavePermissionDataInTableForReportViwer = False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Runs strQuery exactly as given, with no Source Name or Task Run Time rewrite, and
    ''' bulk-copies its result into the report's table. Any stamp columns named in MappingColums
    ''' must therefore already come from the query itself. Two connections are opened so that the
    ''' reader and the bulk copy never share one.
    ''' </summary>
    Public Sub ExportTOSQLInScheduleMode(ReportID As String, strQuery As String, TimeStamp As String, TaskName As String, Optional ByRef MappingColums() As String = Nothing)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        DestinationTableName = String.Empty

        Try
            Dim objConn As New SqlConnection
            ' Each InitializeSQlConnection call also runs the table check. On the second call
            ' below the table already exists, so that call only applies the idempotent ALTER
            ' upgrades.
            objConn = InitializeSQlConnection(ReportID)

            Dim objConndestination As New SqlConnection
            ' A separate destination is needed because the source connection is busy while its
            ' reader stays open.
            objConndestination = InitializeSQlConnection(ReportID)


            If objConn.State = ConnectionState.Open Then
                ' Zero disables the command timeout, so a long-running scheduled query is not
                ' cancelled.
                Dim cmd As SqlCommand = New SqlCommand(strQuery, objConn)
                cmd.CommandTimeout = 0
                Dim sdr As SqlDataReader = Nothing

                DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))

                Try
                    ' The reader is opened inside the inner Try, so a failing query is logged
                    ' under the "1" tag and still reaches the cleanup in the Finally.
                    sdr = cmd.ExecuteReader
                    If objConndestination.State = ConnectionState.Open Then
                        bulkCopy = New SqlBulkCopy(objConndestination)

                        bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"

                        ' Without mappings, the reader's columns are matched to the table by
                        ' position.
                        If Not (MappingColums Is Nothing) Then
                            For Each FieldMapping As String In MappingColums
                                Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                                mapColPair.SourceColumn = FieldMapping.Trim()
                                mapColPair.DestinationColumn = FieldMapping.Trim()
                                bulkCopy.ColumnMappings.Add(mapColPair)
                            Next
                        End If

                        bulkCopy.BulkCopyTimeout = 0
                        bulkCopy.BatchSize = 1000

                        ' Rows are written in batches of 1000 with no timeout while the reader is
                        ' read to the end.
                        bulkCopy.WriteToServer(sdr)
                        sdr.Close()
                    End If
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLInScheduleMode1")
                Finally
                    ' The reader is closed even when the destination connection was not open and
                    ' no copy ran.
                    If Not (sdr Is Nothing) Then
                        sdr.Close()
                    End If
                    If Not (bulkCopy Is Nothing) Then
                        bulkCopy.Close()
                    End If
                End Try
            End If

            ' Both connections are closed only when no exception escaped to the outer Catch.
            TerminateSQlConnection(objConn)
            TerminateSQlConnection(objConndestination)


        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLInScheduleMode")
        End Try

    End Sub

#Region "Interactive Mode Code"

    ''' <summary>
    ''' Runs each query in SelectQueryList, adds the Source Name and Task Run Time stamps, and
    ''' bulk-copies every result into the same Compare Report table. Each query gets its own reader
    ''' and SqlBulkCopy, so a failing query is logged and the loop moves on to the next one. The
    ''' grid is passed to InitializeSQlConnection so that a missing Compare Report table is created
    ''' with one column per grid column.
    ''' </summary>
    Public Sub ExportTOSQLInInteractiveModeForCompareReport(ByRef ResultDataGridview As DataGridView, ReportID As String, SelectQueryList As List(Of String), TimeStamp As String, TaskName As String, Optional ByRef MappingColums() As String = Nothing)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        DestinationTableName = String.Empty

        Try
            Dim objConn As New SqlConnection
            ' The grid must be supplied here, because CreateSQLExportTables reads its columns when
            ' the Compare Report table does not exist yet.
            objConn = InitializeSQlConnection(ReportID, ResultDataGridview)

            Dim objConndestination As New SqlConnection
            objConndestination = InitializeSQlConnection(ReportID, ResultDataGridview)


            If objConn.State = ConnectionState.Open Then

                ' Every query writes to one destination and uses the same mappings, so every query
                ' must return columns with the mapped names.
                For Each Query As String In SelectQueryList
                    ' Only the loop variable is rewritten. The entries in SelectQueryList stay as
                    ' the caller gave them.
                    UpdateSelectQueryWithCustomDetails(Query, TimeStamp, TaskName)
                    Dim cmd As SqlCommand = New SqlCommand(Query, objConn)
                    cmd.CommandTimeout = 0
                    Dim sdr As SqlDataReader = Nothing

                    ' Recomputed on each pass but always the same value, because ReportID does not
                    ' change inside the loop.
                    DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))

                    Try
                        ' A query that fails to start throws here. Its error is logged and the
                        ' loop continues with the next query.
                        sdr = cmd.ExecuteReader
                        If objConndestination.State = ConnectionState.Open Then
                            ' A new bulk copy object for each query, closed in the Finally, so
                            ' mappings are never added twice to one object.
                            bulkCopy = New SqlBulkCopy(objConndestination)

                            bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"

                            If Not (MappingColums Is Nothing) Then
                                For Each FieldMapping As String In MappingColums
                                    Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                                    mapColPair.SourceColumn = FieldMapping.Trim()
                                    mapColPair.DestinationColumn = FieldMapping.Trim()
                                    bulkCopy.ColumnMappings.Add(mapColPair)
                                Next
                            End If


                            bulkCopy.BulkCopyTimeout = 0
                            bulkCopy.BatchSize = 1000

                            bulkCopy.WriteToServer(sdr)
                            sdr.Close()
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode1")
                    Finally
                        If Not (sdr Is Nothing) Then
                            sdr.Close()
                        End If
                        If Not (bulkCopy Is Nothing) Then
                            bulkCopy.Close()
                        End If
                    End Try
                Next
            End If

            TerminateSQlConnection(objConn)
            TerminateSQlConnection(objConndestination)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode")
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the Compare Report variant: each query is stamped, read from one connection and
    ''' bulk-copied into the report's table over a second connection. The difference is that no grid
    ''' is passed, so the table layout comes only from the fixed definitions in
    ''' CreateSQLExportTables.
    ''' </summary>
    Public Sub ExportTOSQLInInteractiveMode(ReportID As String, SelectQueryList As List(Of String), TimeStamp As String, TaskName As String, Optional ByRef MappingColums() As String = Nothing)
        Dim DestinationTableName As String = String.Empty
        Dim bulkCopy As SqlBulkCopy = Nothing

        DestinationTableName = String.Empty

        Try
            Dim objConn As New SqlConnection
            objConn = InitializeSQlConnection(ReportID)

            Dim objConndestination As New SqlConnection
            ' The second call finds the table already in place and only applies the ALTER
            ' upgrades.
            objConndestination = InitializeSQlConnection(ReportID)


            If objConn.State = ConnectionState.Open Then

                ' Queries run one after another, and their rows are appended to the same table in
                ' list order.
                For Each Query As String In SelectQueryList
                    ' Adds the stamp columns so that the mapped [Source Name] and [Task Run Time]
                    ' exist in each result.
                    UpdateSelectQueryWithCustomDetails(Query, TimeStamp, TaskName)
                    Dim cmd As SqlCommand = New SqlCommand(Query, objConn)
                    cmd.CommandTimeout = 0
                    Dim sdr As SqlDataReader = Nothing

                    DestinationTableName = If(GetReportName(ReportID) = String.Empty, ReportID, GetReportName(ReportID))

                    Try
                        ' Opened inside the inner Try so that a bad query only affects its own
                        ' pass through the loop.
                        sdr = cmd.ExecuteReader
                        If objConndestination.State = ConnectionState.Open Then
                            bulkCopy = New SqlBulkCopy(objConndestination)

                            bulkCopy.DestinationTableName = "dbo.[" & DestinationTableName & "]"

                            If Not (MappingColums Is Nothing) Then
                                For Each FieldMapping As String In MappingColums
                                    Dim mapColPair As SqlBulkCopyColumnMapping = New SqlBulkCopyColumnMapping()
                                    mapColPair.SourceColumn = FieldMapping.Trim()
                                    mapColPair.DestinationColumn = FieldMapping.Trim()
                                    bulkCopy.ColumnMappings.Add(mapColPair)
                                Next
                            End If


                            bulkCopy.BulkCopyTimeout = 0
                            bulkCopy.BatchSize = 1000

                            ' Rows are written in batches of 1000 with no timeout. Batches already
                            ' committed stay in the table even if a later row fails.
                            bulkCopy.WriteToServer(sdr)
                            sdr.Close()
                        End If
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode1")
                    Finally
                        If Not (sdr Is Nothing) Then
                            sdr.Close()
                        End If
                        If Not (bulkCopy Is Nothing) Then
                            bulkCopy.Close()
                        End If
                    End Try
                Next
            End If

            ' Both connections are closed after all queries have run, because the same pair is
            ' reused for every query.
            TerminateSQlConnection(objConn)
            TerminateSQlConnection(objConndestination)

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportTOSQLinInteractiveMode")
        End Try

    End Sub
#End Region

End Class
