Imports Hyper_V_Suite_Common
Imports Xunit

' The Access (Jet) back end, through the parts' own Jet helpers over the ADODB/ADOX stand-ins (stubs/Data).
Public Class DataBackEndTests
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsjet" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As String

    ' A new Jet file with the host list table, made as the program's start-up makes its files.
    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        db = folder & "\HyperVMain.lst"
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        Dim cn As Object = Nothing
        mGlob.OpenConnection(cn, db)
        cn.Execute("Create Table [tblServers] ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)
        mGlob.CloseConnection(cn)
    End Sub

    Private Sub AddServer(ByVal domain As String, ByVal host As String)
        Dim cn As Object = Nothing, rs As Object = Nothing
        mGlob.OpenConnection(cn, db)
        Assert.True(mGlob.OpenRecordSet(rs, "SELECT * FROM [tblServers] WHERE 1=2", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic))
        rs.AddNew()
        rs("Domain Name") = domain
        rs("Host Name") = host
        rs("Server Type") = "Member"
        rs.Update()
        mGlob.CloseRecordset(rs)
        mGlob.CloseConnection(cn)
    End Sub

    <Fact>
    Public Sub RowsStoredThroughOpenRecordSetAreFoundByHasDataUntilZapTable()
        AddServer("CONTOSO", "HV01")
        ' Jet compares text without regard to case.
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Domain Name]='contoso'", db))
        Assert.False(mGlob.HasData("Select * from [tblServers] where [Domain Name]='fabrikam'", db))
        Assert.True(mGlob.ZapTable("tblServers", db))
        Assert.False(mGlob.HasData("Select * from [tblServers]", db))
    End Sub

    <Fact>
    Public Sub ZapDeletesOnlyTheRowsItsConditionNames()
        AddServer("CONTOSO", "HV01")
        AddServer("FABRIKAM", "HV02")
        Assert.True(mGlob.Zap("tblServers", db, "[Domain Name]='CONTOSO'"))
        Assert.False(mGlob.HasData("Select * from [tblServers] where [Host Name]='HV01'", db))
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Host Name]='HV02'", db))
    End Sub

    <Fact>
    Public Sub AChangedRowIsWrittenBackAndReadAgain()
        AddServer("CONTOSO", "HV01")
        Dim cn As Object = Nothing, rs As Object = Nothing
        mGlob.OpenConnection(cn, db)
        Assert.True(mGlob.OpenRecordSet(rs, "Select * from [tblServers]", cn))
        Assert.Equal(1, rs.RecordCount)
        rs("Server Type") = "DC"
        rs.Update()
        mGlob.CloseRecordset(rs)
        mGlob.CloseConnection(cn)
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Server Type]='DC' and [Host Name]='HV01'", db))
    End Sub

    <Fact>
    Public Sub AMissingFileOrTableIsAFailureNotANewDatabase()
        Dim cn As Object = Nothing
        Dim missing = folder & "\HyperVevn.dat"
        Assert.False(mGlob.OpenConnection(cn, missing))
        Assert.False(IO.File.Exists(missing.Replace("\", "/")))
        Assert.False(mGlob.Zap("tblNoSuchTable", db))
        Assert.False(mGlob.ZapTable("tblNoSuchTable", db))
        Assert.False(mGlob.HasData("Select * from [tblNoSuchTable]", db))
    End Sub
End Class
