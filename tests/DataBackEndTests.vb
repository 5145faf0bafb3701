Imports Hyper_V_Suite_Common
Imports Xunit

' The Access (Jet) back end, through the parts' own Jet helpers over the ADODB/ADOX stand-ins (stubs/Data).
Public Class DataBackEndTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own folder
    ''' and Jet file and no test sees another's rows.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsjet" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As String

    ' A new Jet file with the host list table, made as the program's start-up makes its files.
    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        ' The file name matters: the DomainList check further down expects the handler to find
        ' this same file in this folder and to keep its rows.
        db = folder & "\HyperVMain.lst"
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        Dim cn As Object = Nothing
        mGlob.OpenConnection(cn, db)
        ' In ADO, 128 asks Execute to return no recordset, which is enough for a statement like
        ' Create Table.
        cn.Execute("Create Table [tblServers] ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , 128)
        mGlob.CloseConnection(cn)
    End Sub

    ''' <summary>
    ''' Each call opens and closes its own connection, so the later HasData and Zap calls read the
    ''' table through connections of their own.
    ''' </summary>
    Private Sub AddServer(ByVal domain As String, ByVal host As String)
        Dim cn As Object = Nothing, rs As Object = Nothing
        mGlob.OpenConnection(cn, db)
        ' The condition 1=2 matches no row, so this opens an empty recordset that still carries
        ' the table's columns for AddNew. OpenRecordSet returns True when the open succeeds.
        Assert.True(mGlob.OpenRecordSet(rs, "SELECT * FROM [tblServers] WHERE 1=2", cn, mGlob.CursorTypeEnum.adOpenForwardOnly, mGlob.LockTypeEnum.adLockOptimistic))
        rs.AddNew()
        rs("Domain Name") = domain
        rs("Host Name") = host
        rs("Server Type") = "Member"
        ' The new row is written only by Update. Without it the three fields set above are never
        ' stored.
        rs.Update()
        mGlob.CloseRecordset(rs)
        mGlob.CloseConnection(cn)
    End Sub

    ''' <summary>
    ''' HasData is True as soon as its query returns at least one row. ZapTable empties the whole
    ''' table, after which even an unfiltered select finds nothing.
    ''' </summary>
    <Fact>
    Public Sub RowsStoredThroughOpenRecordSetAreFoundByHasDataUntilZapTable()
        AddServer("CONTOSO", "HV01")
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Domain Name]='CONTOSO'", db))
        Assert.False(mGlob.HasData("Select * from [tblServers] where [Domain Name]='FABRIKAM'", db))
        Assert.True(mGlob.ZapTable("tblServers", db))
        Assert.False(mGlob.HasData("Select * from [tblServers]", db))
    End Sub

    <Fact>
    Public Sub ZapDeletesOnlyTheRowsItsConditionNames()
        AddServer("CONTOSO", "HV01")
        AddServer("FABRIKAM", "HV02")
        ' The third argument is the condition of the delete. Only CONTOSO's row goes, and
        ' FABRIKAM's HV02 stays.
        Assert.True(mGlob.Zap("tblServers", db, "[Domain Name]='CONTOSO'"))
        Assert.False(mGlob.HasData("Select * from [tblServers] where [Host Name]='HV01'", db))
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Host Name]='HV02'", db))
    End Sub

    <Fact>
    Public Sub AMissingTableIsAFailure()
        ' A table that does not exist makes all three helpers return False rather than throw.
        Assert.False(mGlob.Zap("tblNoSuchTable", db))
        Assert.False(mGlob.ZapTable("tblNoSuchTable", db))
        Assert.False(mGlob.HasData("Select * from [tblNoSuchTable]", db))
    End Sub

    <Fact>
    Public Sub CheckDbMakesEachDatabaseWithTheTablesTheReportsUse()
        ' The handler makes its database files in this folder, beside the test's own list file.
        Dim handler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler With {.GStr_Path = folder & "\"}
        Assert.True(handler.CheckDb("Schedule"))
        Assert.True(handler.CheckDb("CurrentStatus"))
        ' Zap returns False for a missing table, so a True result here shows that CheckDb created
        ' each table.
        For Each table In {"tblScheduleMain", "tblScheduledReports", "tblFilter", "tblCustomView"}
            Assert.True(mGlob.Zap(table, handler.DbName("Schedule")), table)
        Next
        Assert.True(mGlob.Zap("tblCurrentStatus", handler.DbName("CurrentStatus")))
        ' A settings database that is there already is kept, with its rows.
        Dim cn As Object = Nothing
        mGlob.OpenConnection(cn, handler.DbName("Schedule"))
        cn.Execute("insert into tblScheduleMain values ('Nightly')", , 128)
        mGlob.CloseConnection(cn)
        ' A second check on a file that already exists still returns True, and the row inserted
        ' just above survives it.
        Assert.True(handler.CheckDb("Schedule"))
        Assert.True(mGlob.HasData("Select * from tblScheduleMain where TaskName='Nightly'", handler.DbName("Schedule")))
        ' So is the list database; a settings file that cannot be opened is a failure.
        AddServer("CONTOSO", "HV01")
        Assert.True(handler.CheckDb("DomainList"))
        Assert.True(mGlob.HasData("Select * from [tblServers] where [Host Name]='HV01'", db))
        ' Writing plain text at HyperVInfo.src makes the next Schedule check fail, since that file
        ' can no longer be opened as a database.
        IO.File.WriteAllText(IO.Path.Combine(folder, "HyperVInfo.src"), "not a database")
        Assert.False(handler.CheckDb("Schedule"))
    End Sub

    ' A COM client gets each report class (007) and collector (010) by its own ProgId.
    <Theory>
    <InlineData("VmCurrentStatusInfo_NET.VmCurrentStatusInfo", "Hyper_V_Suite_Reporter_Analyzer.VMCurrentStatusInfo")>
    <InlineData("VmCurrentStatusInfo_NET.VMNetworkingStatusInfo", "Hyper_V_Suite_Reporter_Analyzer.VMNetworkingStatusInfo")>
    <InlineData("VmCurrentStatusInfo_NET.VMMemoryStatusInfo", "Hyper_V_Suite_Reporter_Analyzer.VMMemoryStatusInfo")>
    <InlineData("VmCurrentStatusInfo_NET.VMReplicationStatusInfo", "Hyper_V_Suite_Reporter_Analyzer.VMReplicationStatusInfo")>
    <InlineData("VmCurrentStatusInfo_NET.VMSnapshotsInfo", "Hyper_V_Suite_Reporter_Analyzer.VMSnapshotsInfo")>
    <InlineData("VmSummaryInfo_NET.VmSummaryInfo", "Hyper_V_Suite_Reporter_Analyzer.VMSummaryInfo")>
    <InlineData("VmSummaryInfo_NET.VMProcessorInfo", "Hyper_V_Suite_Reporter_Analyzer.VMProcessorInfo")>
    <InlineData("VMSettingsInfo_NET.VMSettingsInfo", "Hyper_V_Suite_Reporter_Analyzer.VMSettingsInfo")>
    <InlineData("ComputerStatusInfo_NET.ComputerStatusInfo", "Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo")>
    <InlineData("ComputerStatusInfo_NET.VMNetworkingStatusInfo", "Hyper_V_Suite_Reporter_DataCom.VMNetworkingStatusInfo")>
    <InlineData("ComputerStatusInfo_NET.VMMemoryStatusInfo", "Hyper_V_Suite_Reporter_DataCom.VMMemoryStatusInfo")>
    <InlineData("ComputerStatusInfo_NET.VMReplicationStatusInfo", "Hyper_V_Suite_Reporter_DataCom.VMReplicationStatusInfo")>
    <InlineData("ComputerStatusInfo_NET.VMSnapshotsInfo", "Hyper_V_Suite_Reporter_DataCom.VMSnapshotsInfo")>
    <InlineData("ComputerStatusInfo_NET.VMSummaryInfo", "Hyper_V_Suite_Reporter_DataCom.VMSummaryInfo")>
    <InlineData("ComputerStatusInfo_NET.VMProcessorInfo", "Hyper_V_Suite_Reporter_DataCom.VMProcessorInfo")>
    <InlineData("ComputerStatusInfo_NET.VMSettingsInfo", "Hyper_V_Suite_Reporter_DataCom.VMSettingsInfo")>
    Public Sub ReportClassesAreCreatedByTheirOwnProgId(ByVal progId As String, ByVal className As String)
        ' FullName includes the namespace. For example, ComputerStatusInfo_NET.ComputerStatusInfo
        ' must resolve to Hyper_V_Suite_Reporter_DataCom.VMCurrentStatusInfo, not to the class of
        ' the same name in the Analyzer assembly.
        Assert.Equal(className, CreateObject(progId).GetType().FullName)
    End Sub

    <Fact>
    Public Sub RequiredComponentsCheckFindsTheDataComponents()
        ' A failed check shows a message box: it is closed and shows up as a failure.
        Dim shown As New List(Of String)
        ' This Windows Forms timer ticks only while a message loop runs on this thread, such as
        ' the loop of a modal message box. Each tick records and closes every open form.
        Dim closer As New Windows.Forms.Timer With {.Interval = 500}
        AddHandler closer.Tick, Sub()
                                    ' The forms are copied to a list first, because closing a form
                                    ' removes it from OpenForms while the loop is still
                                    ' enumerating them.
                                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                        shown.Add(f.Text)
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            Assert.True(Pelvera.Hyper_V.UI.mGlob.CheckRequiredDlls())
        Finally
            ' Disposing the timer stops it, so it cannot close forms that later tests open.
            closer.Dispose()
        End Try
        ' The check must return True without having shown any box, so a box closed by the timer
        ' still fails the test.
        Assert.Empty(shown)
    End Sub
End Class
