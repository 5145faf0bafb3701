' Stands in for System.Data.OleDb with the Jet 4.0 provider, which Mono leaves unimplemented: the members the
' suite calls, handed on to the Jet stand-in (ADODB.JetEngine, over SQLite). A project that uses OleDb compiles
' this file in, off Windows only, beside a reference to the stand-in's project (a type in source wins over the
' framework's); paths from the project's folder:
'   <Compile Include="..\..\stubs\Data\OleDb.vb" Condition="'$(OS)' != 'Windows_NT'" Link="OleDb.vb"/>
'   <ProjectReference Include="..\..\stubs\Data\ADODB.vbproj" Condition="'$(OS)' != 'Windows_NT'"/>
Imports System.Data
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend Db As DbConnection

        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Db Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            If Db IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Db = Global.ADODB.JetEngine.Open(ConnectionString)
        End Sub

        Public Sub Close()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandText As String = ""
        ''' <summary>
        ''' CommandType is kept but never read in this stub, so the text always runs as SQL; the
        ''' framework treats StoredProcedure and TableDirect text differently.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text

        Public Sub New()
        End Sub

        Friend Function Prepare() As DbCommand
            If Connection Is Nothing Then Throw New InvalidOperationException("Connection property has not been initialized.")
            If Connection.Db Is Nothing Then Throw New InvalidOperationException("Connection is not open.")
            Return Global.ADODB.JetEngine.Command(Connection.Db, CommandText)
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Try
                Return New OleDbDataReader(Prepare().ExecuteReader())
            Catch ex As Exception
                Throw Global.ADODB.JetEngine.Fail(ex)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using cmd = Prepare()
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Engine errors reach the caller as the COMException that JetEngine.Fail builds,
                ' with the provider's HRESULT; the framework raises OleDbException instead, so a
                ' handler must catch ExternalException, their common base, or Exception to take
                ' both alike.
                Throw Global.ADODB.JetEngine.Fail(ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As DbDataReader

        Friend Sub New(ByVal reader As DbDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return Reader.FieldCount
            End Get
        End Property

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return Reader(ordinal)
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return Reader.GetName(ordinal)
        End Function

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Close()
            Reader.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

    ''' <summary>Fills tables from a query, on the given connection or on one it opens for the fill.</summary>
    Public Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly SelectText As String
        Private ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectText = selectCommandText
            Connection = selectConnection
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            Me.New(selectCommandText, New OleDbConnection(selectConnectionString))
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return Run(Function(a) a.Fill(dataTable))
        End Function

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Run(Function(a) a.Fill(dataSet, srcTable))
        End Function

        Private Function Run(ByVal fill As Func(Of DbDataAdapter, Integer)) As Integer
            Dim opened = Connection.State = ConnectionState.Closed
            If opened Then Connection.Open()
            Try
                Using adapter = Global.ADODB.JetEngine.Adapter(Global.ADODB.JetEngine.Command(Connection.Db, SelectText))
                    Return fill(adapter)
                End Using
            Catch ex As Exception
                Throw Global.ADODB.JetEngine.Fail(ex)
            Finally
                If opened Then Connection.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Made for an adapter, as the callers do; they issue no update through it.</summary>
    Public Class OleDbCommandBuilder
        ''' <summary>
        ''' This stub ignores the adapter, so no insert, update or delete commands are generated;
        ''' the framework's builder derives them from the adapter's select command.
        ''' </summary>
        Public Sub New(ByVal adapter As OleDbDataAdapter)
        End Sub
    End Class

End Namespace
