' Stands in for the Jet 4.0 OLE DB provider (Microsoft.Jet.OLEDB.4.0) behind ADODB, ADOX and System.Data.OleDb:
' the Data Source of a Jet connection string is a SQLite file, opened through Mono.Data.Sqlite, and the Jet SQL
' the suite sends is handed on with the translation its statements need. A SQL Server provider (sqloledb) fails
' on open as it does when no server can be reached.
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB

    Public NotInheritable Class JetEngine

        Private Sub New()
        End Sub

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetLCase))
            SqliteFunction.RegisterFunction(GetType(JetUCase))
            SqliteFunction.RegisterFunction(GetType(JetNow))
        End Sub

        ''' <summary>The keys of a connection string ("Provider = x; Data Source = y"), lower case and trimmed.</summary>
        Private Shared Function Keys(ByVal connectionString As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For Each part In connectionString.Split(";"c)
                Dim eq = part.IndexOf("="c)
                If eq > 0 Then result(part.Substring(0, eq).Trim().ToLowerInvariant()) = part.Substring(eq + 1).Trim().Trim(""""c, "'"c)
            Next
            Return result
        End Function

        ''' <summary>The Jet file a connection string names; a string without "=" is the file itself, as ADO takes it.</summary>
        Public Shared Function DataSource(ByVal connectionString As String, Optional ByVal provider As String = "") As String
            If connectionString Is Nothing Then connectionString = ""
            Dim k = Keys(connectionString)
            If k.ContainsKey("provider") Then provider = k("provider")
            If provider Is Nothing OrElse provider = "" Then provider = "MSDASQL"
            If Not provider.ToLowerInvariant().StartsWith("microsoft.jet.oledb") Then
                Throw Fail("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.", &H80004005)
            End If
            If Not connectionString.Contains("=") Then Return connectionString.Trim()
            If k.ContainsKey("data source") Then Return k("data source")
            Throw Fail("Could not find file ''.", &H80004005)
        End Function

        ''' <summary>The file as it lies here: backslashes are path separators and names are matched without regard to case.</summary>
        Public Shared Function LocalPath(ByVal path As String) As String
            Dim result = "/"
            For Each part In IO.Path.GetFullPath(path.Replace("\"c, "/"c)).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim found = IO.Path.Combine(result, part)
                If IO.Directory.Exists(result) Then
                    For Each entry In IO.Directory.GetFileSystemEntries(result)
                        Dim name = IO.Path.GetFileName(entry)
                        If name = part Then found = entry : Exit For
                        If String.Equals(name, part, StringComparison.OrdinalIgnoreCase) Then found = entry
                    Next
                End If
                result = found
            Next
            Return result
        End Function

        ''' <summary>Opens the Jet file of a connection string; like Jet, a missing file is an error.</summary>
        Public Shared Function Open(ByVal connectionString As String, Optional ByVal provider As String = "") As DbConnection
            Dim file = DataSource(connectionString, provider)
            Dim path = LocalPath(file)
            If Not IO.File.Exists(path) Then Throw Fail("Could not find file '" & file & "'.", &H80004005)
            Dim cn As New SqliteConnection("Data Source=" & path & ";Synchronous=Off;Default Timeout=5")
            cn.Open()
            Return cn
        End Function

        ''' <summary>Makes an empty Jet file, as ADOX Catalog.Create does; an existing file is an error.</summary>
        Public Shared Sub Create(ByVal connectionString As String)
            Dim file = DataSource(connectionString)
            Dim path = LocalPath(file)
            If IO.File.Exists(path) Then Throw Fail("Database already exists.", &H80040E17)
            SqliteConnection.CreateFile(path)
        End Sub

        Public Shared Function Command(ByVal cn As DbConnection, ByVal sql As String) As DbCommand
            Dim cmd = cn.CreateCommand()
            cmd.CommandText = Translate(sql)
            Return cmd
        End Function

        Public Shared Sub AddParameter(ByVal cmd As DbCommand, ByVal name As String, ByVal value As Object)
            Dim p = cmd.CreateParameter()
            p.ParameterName = name
            p.Value = DbValue(value)
            cmd.Parameters.Add(p)
        End Sub

        Public Shared Function Adapter(ByVal cmd As DbCommand) As DbDataAdapter
            Return New SqliteDataAdapter(DirectCast(cmd, SqliteCommand))
        End Function

        ''' <summary>
        ''' Jet SQL to SQLite: string literals in double quotes, #dates#, "&amp;" for concatenation, DELETE * FROM,
        ''' and in CREATE TABLE the Memo type and text compared without regard to case, as Jet compares it.
        ''' </summary>
        Public Shared Function Translate(ByVal sql As String) As String
            Dim literals As New List(Of String)
            Dim code As New StringBuilder
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                Dim close = If(c = "["c, "]"c, c)
                If c <> "'"c AndAlso c <> """"c AndAlso c <> "["c AndAlso c <> "#"c Then
                    code.Append(c)
                    i += 1
                    Continue While
                End If
                Dim j = sql.IndexOf(close, i + 1)
                While (c = "'"c OrElse c = """"c) AndAlso j >= 0 AndAlso j + 1 < sql.Length AndAlso sql(j + 1) = close
                    j = sql.IndexOf(close, j + 2)
                End While
                If j < 0 Then j = sql.Length - 1
                Dim token = sql.Substring(i, j - i + 1)
                If c = """"c Then token = "'" & token.Substring(1, token.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
                If c = "#"c Then token = "'" & DbValue(Date.Parse(token.Substring(1, token.Length - 2), Globalization.CultureInfo.InvariantCulture)).ToString() & "'"
                code.Append(ChrW(1) & literals.Count & ChrW(2))
                literals.Add(token)
                i = j + 1
            End While
            Dim text = code.ToString().Replace("&", "||")
            text = Regex.Replace(text, "^(\s*DELETE)\s+\*(\s+FROM\b)", "$1$2", RegexOptions.IgnoreCase)
            If Regex.IsMatch(text, "^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then
                text = Regex.Replace(text, "\bMEMO\b", "LONGTEXT", RegexOptions.IgnoreCase)
                text = Regex.Replace(text, "\b(TEXT|CHAR|VARCHAR|NVARCHAR|LONGTEXT)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
            End If
            Return Regex.Replace(text, ChrW(1) & "(\d+)" & ChrW(2), Function(m) literals(CInt(m.Groups(1).Value)))
        End Function

        ''' <summary>A value as it is stored: dates as Jet keeps them, to the second, in a form that sorts.</summary>
        Public Shared Function DbValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return value
        End Function

        ''' <summary>The ADO type (DataTypeEnum) of a column, from its declared type or else its value.</summary>
        Public Shared Function AdoType(ByVal declared As String, ByVal value As Object) As Integer
            Select Case Regex.Replace(If(declared, ""), "\s*\(.*", "").ToUpperInvariant()
                Case "TEXT", "CHAR", "VARCHAR", "NVARCHAR" : Return DataTypeEnum.adVarWChar
                Case "LONGTEXT", "MEMO" : Return DataTypeEnum.adLongVarWChar
                Case "DATE", "DATETIME" : Return DataTypeEnum.adDate
                Case "DOUBLE", "FLOAT", "NUMBER", "REAL" : Return DataTypeEnum.adDouble
                Case "INTEGER", "LONG", "INT" : Return DataTypeEnum.adInteger
                Case "BIT", "YESNO", "LOGICAL", "BOOLEAN" : Return DataTypeEnum.adBoolean
            End Select
            If TypeOf value Is Long OrElse TypeOf value Is Integer Then Return DataTypeEnum.adInteger
            If TypeOf value Is Double Then Return DataTypeEnum.adDouble
            If TypeOf value Is Boolean Then Return DataTypeEnum.adBoolean
            If TypeOf value Is Date Then Return DataTypeEnum.adDate
            Return DataTypeEnum.adVarWChar
        End Function

        ''' <summary>An engine error as the provider reports it (Err.Number is its HRESULT).</summary>
        Public Shared Function Fail(ByVal ex As Exception) As Exception
            If Not TypeOf ex Is SqliteException Then Return ex
            Dim message = Regex.Replace(ex.Message, "^SQLite error\s*", "")
            Return Fail(message, If(message.Contains("no such table"), &H80040E37, &H80040E14))
        End Function

        Public Shared Function Fail(ByVal message As String, ByVal hresult As Integer) As Exception
            Return New COMException(message, hresult)
        End Function

    End Class

    <SqliteFunction(Name:="LCASE", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetLCase
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return If(IsDBNull(args(0)), args(0), Cased(CStr(args(0))))
        End Function
        Protected Overridable Function Cased(ByVal text As String) As String
            Return text.ToLower()
        End Function
    End Class

    <SqliteFunction(Name:="UCASE", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetUCase
        Inherits JetLCase
        Protected Overrides Function Cased(ByVal text As String) As String
            Return text.ToUpper()
        End Function
    End Class

    <SqliteFunction(Name:="NOW", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Friend Class JetNow
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args() As Object) As Object
            Return JetEngine.DbValue(Date.Now)
        End Function
    End Class

End Namespace
