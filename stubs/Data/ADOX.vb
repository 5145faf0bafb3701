' Stands in for the COM component ADOX (Microsoft ADO Extensions for DDL): Catalog and Table with the ProgIds the
' suite creates, over the Jet stand-in (JetEngine). Catalog.Create makes an empty Jet file; Catalog.Tables lists
' the tables of the file its ActiveConnection has open.
Imports System.Runtime.InteropServices

Namespace ADOX

    <ComVisible(True), ProgId("ADOX.Catalog")>
    Public Class Catalog
        Public Property ActiveConnection As Object

        Public Function Create(ByVal ConnectString As String) As Object
            Try
                ADODB.JetEngine.Create(ConnectString)
            Catch ex As Exception
                Throw ADODB.JetEngine.Fail(ex)
            End Try
            Dim cn As New ADODB.Connection
            cn.Open(ConnectString)
            ActiveConnection = cn
            Return cn
        End Function

        Public ReadOnly Property Tables As List(Of Table)
            Get
                Dim cn = TryCast(ActiveConnection, ADODB.Connection)
                If cn Is Nothing OrElse cn.State = 0 Then Throw ADODB.JetEngine.Fail("Operation is not allowed when the object is closed.", &H800A0E78)
                Dim list As New List(Of Table)
                Using cmd = cn.Db.CreateCommand()
                    cmd.CommandText = "SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite%' ORDER BY name"
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            list.Add(New Table With {.Name = reader.GetString(0), .Type = reader.GetString(1).ToUpperInvariant()})
                        End While
                    End Using
                End Using
                Return list
            End Get
        End Property
    End Class

    <ComVisible(True), ProgId("ADOX.Table")>
    Public Class Table
        Public Property Name As String = ""
        Public Property Type As String = "TABLE"
    End Class

End Namespace
