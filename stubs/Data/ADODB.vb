' Stands in for the COM component ADODB (Microsoft ActiveX Data Objects): Connection, Recordset and Command with
' the ProgIds the suite creates, over the Jet stand-in (JetEngine). A Recordset holds the rows of its query;
' AddNew/Update/Delete write them back to the table the query reads.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Data.Common

Namespace ADODB

    ''' <summary>
    ''' Runs ADO-style calls over JetEngine connections. Connection opens a DbConnection, and
    ''' Recordset.Open or Connection.Execute runs the SQL and copies every returned row into a list
    ''' that Fields and Field reach through the recordset's Friend members. An edit goes into a
    ''' buffer that is a copy of the current row, or blank after AddNew. Update, or any cursor move,
    ''' writes that buffer back as an UPDATE or INSERT on the table named after FROM. Command only
    ''' carries its text, its connection and its parameter values, in order, into Recordset.Open.
    ''' </summary>
    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Enum ExecuteOptionEnum
        adExecuteNoRecords = 128
    End Enum

    <ComVisible(True), ProgId("ADODB.Connection")>
    Public Class Connection
        Friend Db As DbConnection

        Public Property ConnectionString As String = ""
        Public Property Provider As String = "MSDASQL"
        Public Property CursorLocation As Integer = CursorLocationEnum.adUseServer

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            If Db IsNot Nothing Then Throw JetEngine.Fail("Operation is not allowed when the object is open.", &H800A0E79)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Try
                Db = JetEngine.Open(Me.ConnectionString, Provider)
            Catch ex As Exception
                Throw JetEngine.Fail(ex)
            End Try
        End Sub

        Public Sub Close()
            If Db Is Nothing Then Throw JetEngine.Fail("Operation is not allowed when the object is closed.", &H800A0E78)
            Db.Close()
            Db = Nothing
        End Sub

        ''' <summary>Runs a statement; a query gives an open Recordset, anything else a closed one, and adExecuteNoRecords Nothing.</summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Object
            Dim rs As New Recordset With {.CursorLocation = CursorLocation}
            rs.Run(Me, CommandText, Nothing)
            RecordsAffected = rs.Affected
            If Options <> -1 AndAlso (Options And ExecuteOptionEnum.adExecuteNoRecords) <> 0 Then Return Nothing
            Return rs
        End Function

        Friend Function Live() As DbConnection
            If Db Is Nothing Then Throw JetEngine.Fail("Operation is not allowed when the object is closed.", &H800A0E78)
            Return Db
        End Function
    End Class

    <ComVisible(True), ProgId("ADODB.Recordset")>
    Public Class Recordset
        Private Conn As Connection
        Private OwnConn As Boolean
        Private Table As String
        Private Names() As String
        Private Declared() As String
        Private Rows As List(Of Object())
        Private Pos As Integer
        Private Buffer() As Object
        Private Changed() As Boolean
        Private Adding As Boolean
        Private Args As List(Of Object)
        Friend Affected As Integer

        Public Property CursorType As Integer = CursorTypeEnum.adOpenForwardOnly
        Public Property LockType As Integer = LockTypeEnum.adLockReadOnly
        Public Property CursorLocation As Integer = CursorLocationEnum.adUseServer
        Public Property ActiveConnection As Object
        Public Property Source As Object

        Public ReadOnly Property State As Integer
            Get
                Return If(Rows Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Open_().Count = 0 OrElse Pos >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Open_().Count = 0 OrElse Pos < 0
            End Get
        End Property

        ''' <summary>As ADO: -1 for a forward-only cursor on the server side, else the number of rows.</summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                If CursorLocation <> CursorLocationEnum.adUseClient AndAlso CursorType = CursorTypeEnum.adOpenForwardOnly Then Open_() : Return -1
                Return Open_().Count
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Open_()
                Return New Fields(Me)
            End Get
        End Property

        ''' <summary>rs("col") is the field, and rs("col") = v sets its value.</summary>
        Default Public Property Item(ByVal Index As Object) As Object
            Get
                Return Fields(Index)
            End Get
            Set(ByVal value As Object)
                Fields(Index).Value = value
            End Set
        End Property

        ''' <summary>
        ''' CursorType and LockType are stored but never checked, and Options is ignored. A
        ''' read-only recordset can therefore still be edited and updated here, whereas ADO raises
        ''' an error.
        ''' </summary>
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As Integer = -1, Optional ByVal LockType As Integer = -1, Optional ByVal Options As Integer = -1)
            If Rows IsNot Nothing Then Throw JetEngine.Fail("Operation is not allowed when the object is open.", &H800A0E79)
            If CursorType <> -1 Then Me.CursorType = CursorType
            If LockType <> -1 Then Me.LockType = LockType
            If ActiveConnection IsNot Nothing AndAlso Not TypeOf ActiveConnection Is Reflection.Missing Then Me.ActiveConnection = ActiveConnection
            If Source IsNot Nothing AndAlso Not TypeOf Source Is Reflection.Missing Then Me.Source = Source
            Dim sql As String, values As List(Of Object) = Nothing
            If TypeOf Me.Source Is Command Then
                Dim cmd = DirectCast(Me.Source, Command)
                Me.ActiveConnection = cmd.ActiveConnection
                sql = cmd.CommandText
                values = cmd.Parameters.Values()
            Else
                sql = CStr(Me.Source)
            End If
            Dim cn = TryCast(Me.ActiveConnection, Connection)
            If cn Is Nothing AndAlso TypeOf Me.ActiveConnection Is String Then
                cn = New Connection
                cn.Open(CStr(Me.ActiveConnection))
                OwnConn = True
            End If
            If cn Is Nothing Then Throw JetEngine.Fail("The connection cannot be used to perform this operation. It is either closed or invalid in this context.", &H800A0E7D)
            Run(cn, sql, values)
        End Sub

        ''' <summary>Runs the statement and keeps the rows it returns.</summary>
        Friend Sub Run(ByVal cn As Connection, ByVal sql As String, ByVal values As List(Of Object))
            Try
                Using cmd = JetEngine.Command(cn.Live(), sql)
                    If values IsNot Nothing Then
                        For Each v In values
                            JetEngine.AddParameter(cmd, Nothing, v)
                        Next
                    End If
                    Using reader = cmd.ExecuteReader()
                        If reader.FieldCount = 0 Then Affected = reader.RecordsAffected : Return
                        Dim list As New List(Of Object())
                        ReDim Names(reader.FieldCount - 1)
                        ReDim Declared(reader.FieldCount - 1)
                        For i = 0 To reader.FieldCount - 1
                            Names(i) = reader.GetName(i)
                            Declared(i) = reader.GetDataTypeName(i)
                        Next
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            list.Add(row)
                        End While
                        Rows = list
                    End Using
                End Using
            Catch ex As Exception
                If OwnConn Then cn.Close()
                Throw JetEngine.Fail(ex)
            End Try
            Conn = cn
            Me.Source = sql
            Args = values
            ' Update and Delete write to the first name after FROM, with brackets stripped:
            ' "SELECT a FROM [My Table] JOIN t" gives My Table. ADO instead works from each
            ' field's base table. A statement with no FROM leaves Table Nothing.
            Dim m = Regex.Match(sql, "\bFROM\s+(\[[^\]]+\]|[^\s,;()]+)", RegexOptions.IgnoreCase)
            Table = If(m.Success, m.Groups(1).Value.Trim("["c, "]"c), Nothing)
            Pos = 0
            Buffer = Nothing
            Adding = False
        End Sub

        Public Sub Close()
            Open_()
            Rows = Nothing
            Buffer = Nothing
            If OwnConn Then Conn.Close()
            OwnConn = False
        End Sub

        Public Sub Requery(Optional ByVal Options As Integer = -1)
            Open_()
            Run(Conn, CStr(Source), Args)
        End Sub

        Public Sub MoveNext()
            Save()
            If EOF Then Throw NoRecord()
            Pos += 1
        End Sub

        Public Sub MoveFirst()
            Save()
            Pos = 0
        End Sub

        Public Sub AddNew()
            Save()
            Adding = True
            ReDim Buffer(Names.Length - 1)
            For i = 0 To Buffer.Length - 1
                Buffer(i) = DBNull.Value
            Next
            Changed = New Boolean(Names.Length - 1) {}
        End Sub

        ''' <summary>Writes the new or changed row to the table: an INSERT of the fields set, or an UPDATE of the row read.</summary>
        Public Sub Update()
            If Buffer Is Nothing Then Open_() : Return
            Dim cmd = Conn.Live().CreateCommand()
            Dim cols As New List(Of String), marks As New List(Of String), sets As New List(Of String)
            For i = 0 To Names.Length - 1
                If Changed(i) Then
                    cols.Add("[" & Names(i) & "]")
                    marks.Add("@v" & i)
                    sets.Add("[" & Names(i) & "]=@v" & i)
                    JetEngine.AddParameter(cmd, "@v" & i, Buffer(i))
                End If
            Next
            If Not Adding Then
                cmd.CommandText = "UPDATE [" & Table & "] SET " & String.Join(",", sets) & " WHERE " & ThisRow(cmd)
            ElseIf cols.Count = 0 Then
                cmd.CommandText = "INSERT INTO [" & Table & "] DEFAULT VALUES"
            Else
                cmd.CommandText = "INSERT INTO [" & Table & "] (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", marks) & ")"
            End If
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                Throw JetEngine.Fail(ex)
            Finally
                cmd.Dispose()
            End Try
            If Adding Then
                Rows.Add(Buffer)
                Pos = Rows.Count - 1
            Else
                Rows(Pos) = Buffer
            End If
            Buffer = Nothing
            Adding = False
        End Sub

        Public Sub CancelUpdate()
            Buffer = Nothing
            Adding = False
        End Sub

        ''' <summary>Deletes the current row from the table; the next MoveNext goes to the row after it.</summary>
        Public Sub Delete(Optional ByVal AffectRecords As Integer = 1)
            If EOF OrElse BOF Then Throw NoRecord()
            CancelUpdate()
            Using cmd = Conn.Live().CreateCommand()
                cmd.CommandText = "DELETE FROM [" & Table & "] WHERE " & ThisRow(cmd)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Throw JetEngine.Fail(ex)
                End Try
            End Using
            Rows.RemoveAt(Pos)
            Pos -= 1
        End Sub

        ''' <summary>The condition that finds the current row in the table again, by the values it was read with.</summary>
        Private Function ThisRow(ByVal cmd As DbCommand) As String
            ' The row is found again by matching every column with IS against the value it was
            ' read with. When two table rows share all those values, the first one found is
            ' changed. A row changed elsewhere since the read matches nothing, so the statement
            ' silently affects no row, whereas ADO reports that the row cannot be located.
            Dim conds As New List(Of String)
            For i = 0 To Names.Length - 1
                conds.Add("[" & Names(i) & "] IS @o" & i)
                JetEngine.AddParameter(cmd, "@o" & i, Rows(Pos)(i))
            Next
            Return "rowid = (SELECT rowid FROM [" & Table & "] WHERE " & String.Join(" AND ", conds) & " LIMIT 1)"
        End Function

        ''' <summary>A pending edit is saved when the cursor moves on, as ADO does.</summary>
        Private Sub Save()
            Open_()
            If Buffer IsNot Nothing Then Update()
        End Sub

        Private Function Open_() As List(Of Object())
            If Rows Is Nothing Then Throw JetEngine.Fail("Operation is not allowed when the object is closed.", &H800A0E78)
            Return Rows
        End Function

        Private Shared Function NoRecord() As Exception
            Return JetEngine.Fail("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", &H800A0BCD)
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return Names.Length
            End Get
        End Property

        Friend Function Ordinal(ByVal Index As Object) As Integer
            Dim i = -1
            If TypeOf Index Is String Then
                i = Array.FindIndex(Names, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
            ElseIf IsNumeric(Index) Then
                i = CInt(Index)
            End If
            If i < 0 OrElse i >= Names.Length Then Throw JetEngine.Fail("Item cannot be found in the collection corresponding to the requested name or ordinal.", &H800A0CC1)
            Return i
        End Function

        Friend Function FieldName(ByVal i As Integer) As String
            Return Names(i)
        End Function

        Friend Function FieldType(ByVal i As Integer) As Integer
            Return JetEngine.AdoType(Declared(i), If(Rows.Count > 0, Rows(0)(i), Nothing))
        End Function

        Friend Function GetValue(ByVal i As Integer) As Object
            If Buffer IsNot Nothing Then Return Buffer(i)
            If EOF OrElse BOF Then Throw NoRecord()
            Return Rows(Pos)(i)
        End Function

        ''' <summary>Setting a field starts an edit of the current row (or fills the row AddNew began).</summary>
        Friend Sub SetValue(ByVal i As Integer, ByVal value As Object)
            If Buffer Is Nothing Then
                If EOF OrElse BOF Then Throw NoRecord()
                Buffer = CType(Rows(Pos).Clone(), Object())
                Changed = New Boolean(Names.Length - 1) {}
            End If
            If TypeOf value Is String AndAlso FieldType(i) = DataTypeEnum.adDate Then
                If Not IsDate(value) Then Throw JetEngine.Fail("Multiple-step operation generated errors. Check each status value.", &H80040E21)
                value = CDate(value)
            ElseIf TypeOf value Is Date AndAlso FieldType(i) <> DataTypeEnum.adDate Then
                value = CStr(value)
            End If
            Buffer(i) = If(value, DBNull.Value)
            Changed(i) = True
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly Rs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            Me.Rs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Rs.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return New Field(Rs, Rs.Ordinal(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Field)
            For i = 0 To Rs.Count - 1
                list.Add(New Field(Rs, i))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly Rs As Recordset
        Private ReadOnly Index As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal index As Integer)
            Me.Rs = rs
            Me.Index = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Rs.FieldName(Index)
            End Get
        End Property

        Public ReadOnly Property Type As Integer
            Get
                Return Rs.FieldType(Index)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return Rs.GetValue(Index)
            End Get
            Set(ByVal value As Object)
                Rs.SetValue(Index, value)
            End Set
        End Property
    End Class

    <ComVisible(True), ProgId("ADODB.Command")>
    Public Class Command
        Public Property ActiveConnection As Object
        Public Property CommandText As String = ""
        Public Property CommandType As Integer = 1
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As Integer = 0, Optional ByVal Direction As Integer = 1, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function
    End Class

    Public Class Parameters
        Private ReadOnly List As New List(Of Parameter)

        Public Sub Append(ByVal Parameter As Object)
            List.Add(DirectCast(Parameter, Parameter))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Friend Function Values() As List(Of Object)
            ' Only each parameter's Value is passed on, positionally and in Append order. Name,
            ' Type, Direction and Size are kept but never used, so an output parameter gets no
            ' value back, unlike in ADO.
            Return List.ConvertAll(Function(p) p.Value)
        End Function
    End Class

    Public Class Parameter
        Public Property Name As String
        Public Property Type As Integer
        Public Property Direction As Integer
        Public Property Size As Integer
        Public Property Value As Object
    End Class

End Namespace
