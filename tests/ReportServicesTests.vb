Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Pelvera.ReportServices
Imports Xunit

' 012's exports over an Access file (the Jet stand-in): as the scheduled runner (004
' ScheduleForm.ExportReportInSchedule) and the mailer (006 DirectoryHelper) call ScheduleExporter, and as the main
' program calls Main with its ExportOptions dialog.
Public Class ReportServicesTests
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsexp" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As String
    Private ReadOnly isEval As Boolean = EvaluationState()
    Private Const SummaryQuery As String = "SELECT [VM Name], [State] FROM [tblVMSummary] ORDER BY [Sno]"

    ' A Jet file with 15 VMs and the VM settings of one VM in two sections.
    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        db = folder & "\HyperVMain.mdb"
        mGlob.ErrLogFilePath = folder & "\HyperVSuiteErrorLog.Log"
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        Dim cn As Object = Nothing, rs As Object = Nothing
        mGlob.OpenConnection(cn, db)
        cn.Execute("Create Table [tblVMSummary] ([VM Name] Text(65), [State] Text(25), [Sno] Integer)")
        cn.Execute("Create Table [tblVMSettings] ([Attributes] Text(65), [Value] Text(65), [Sno] Integer)")
        mGlob.OpenRecordSet(rs, "Select * from [tblVMSummary]", cn, mGlob.CursorTypeEnum.adOpenKeyset, mGlob.LockTypeEnum.adLockOptimistic)
        For i = 1 To 15
            rs.AddNew() : rs("VM Name") = "vm" & i : rs("State") = "Running" : rs("Sno") = i : rs.Update()
        Next
        mGlob.CloseRecordset(rs)
        mGlob.OpenRecordSet(rs, "Select * from [tblVMSettings]", cn, mGlob.CursorTypeEnum.adOpenKeyset, mGlob.LockTypeEnum.adLockOptimistic)
        Dim settings() As String = {"Memory", "", "Startup RAM", "2048 MB", "Processor", "", "Virtual processors", "2", "Notes", """Gold"" image"}
        For i = 0 To settings.Length - 1 Step 2
            rs.AddNew() : rs("Attributes") = settings(i) : rs("Value") = settings(i + 1) : rs("Sno") = i : rs.Update()
        Next
        mGlob.CloseRecordset(rs)
        mGlob.CloseConnection(cn)
    End Sub

    ' The evaluation state as the runner takes it from the suite's own check (008 CheckEval, which says
    ' so in a message box): no licence is installed here, so evaluation is on.
    Friend Shared Function EvaluationState() As Boolean
        ActivationTests.AsUser(Sub() Hyper_V_Suite_Common.mGlob.CheckEval(False))
        Return Not Hyper_V_Suite_Common.mGlob.GB_FullVersion
    End Function

    ' Exports a query as the runner does and returns the file's text (an XLSX file's first sheet); the caller's
    ' report headers are left out when withHeaders is False.
    Private Function ScheduledExport(ByVal format As String, ByVal query As String, Optional ByVal vmSettingColours As Dictionary(Of String, String) = Nothing, Optional ByVal withHeaders As Boolean = True) As String
        Dim result As Object = Nothing
        Dim exporter As New ScheduleExporter("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", folder, mGlob.ErrLogFilePath, isEval, "Summary", Now.ToString, format, result, If(withHeaders, New Dictionary(Of String, String) From {{"Report Name", "Summary"}, {"Source", "HV01"}}, Nothing), 10, 2)
        exporter.ScheduleReportExportMDB(result, db, query, vmSettingColours IsNot Nothing, Nothing, "Attributes", Nothing, Nothing, Nothing, False, vmSettingColours, "")
        exporter.EndCustomExportprocess(result, "")
        Return FileText(IO.Path.Combine(folder, "Summary." & format))
    End Function

    Private Shared Function FileText(ByVal file As String) As String
        If Not file.EndsWith(".XLSX") Then Return IO.File.ReadAllText(file)
        ' ZipFile (System.IO.Compression.FileSystem) is called late bound: the test project does not reference the
        ' assembly of its ZipArchive.
        Dim book As Object = GetType(IO.Compression.ZipFile).GetMethod("OpenRead").Invoke(Nothing, {file})
        Try
            Return New IO.StreamReader(CType(book.GetEntry("xl/worksheets/sheet1.xml").Open(), IO.Stream)).ReadToEnd()
        Finally
            book.Dispose()
        End Try
    End Function

    ' The VM names in the text of an exported file (a CSV field, an HTML or XLSX cell).
    Private Shared Function VmRows(ByVal text As String) As Integer
        Return Regex.Matches(text, "[>""]vm\d+[<""]").Count
    End Function

    <Theory>
    <InlineData("HTML", True)>
    <InlineData("CSV", True)>
    <InlineData("XLSX", True)>
    <InlineData("XLSX", False)>
    Public Sub ScheduledExportWritesTheQueryRowsUpToTheEvaluationCount(ByVal format As String, ByVal withHeaders As Boolean)
        Dim text = ScheduledExport(format, SummaryQuery, withHeaders:=withHeaders)
        Assert.Equal(10, VmRows(text))
        Assert.Contains("vm10", text)
        ' The report name is among the report headers, also when the caller gives none.
        Assert.Contains("Report Name", text)
        If format = "CSV" Then
            ' Report headers are quoted once; inner quotes, a leading one too, are doubled.
            Assert.Contains("""Source"",""HV01""", text)
            Assert.Contains("""Notes"",""""""Gold"""" image""", ScheduledExport(format, "SELECT [Attributes], [Value] FROM [tblVMSettings] ORDER BY [Sno]"))
        End If
    End Sub

    <Fact>
    Public Sub VmSettingsSectionRowsGetTheBackColourInXlsx()
        Dim text = ScheduledExport("XLSX", "SELECT [Attributes], [Value] FROM [tblVMSettings] ORDER BY [Sno]", New Dictionary(Of String, String) From {{"Memory", "Bisque"}, {"Processor", "Bisque"}})
        ' Style 15 is the back colour; the key column is the first of two.
        Assert.Equal({"Memory", "Processor"}, Regex.Matches(text, "<x:c s=""15"" t=""str""><x:v>(\w+)</x:v>").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        ' The column widths as the worksheet schema names them.
        Assert.Contains(" bestFit=""1""", text)
    End Sub


    ' The user's answers to the ExportOptions dialogs in turn: cancel (Nothing), or the format given with a
    ' time-stamped folder.
    Private Shared Function ExportOptionsAnswers(ByVal ParamArray formats() As String) As Func(Of Form, Boolean)
        Dim answers As New Queue(Of String)(formats)
        Return Function(f As Form) As Boolean
                   If TypeOf f IsNot ExportOptions Then Return False
                   If f.Tag IsNot Nothing Then Return True
                   f.Tag = answers.Dequeue()
                   If f.Tag Is Nothing Then Return False
                   f.Controls.Find("cmbFileType", True)(0).Text = CStr(f.Tag)
                   DirectCast(f.Controls.Find("chkExporttoTimeStampFolder", True)(0), CheckBox).Checked = True
                   f.BeginInvoke(New MethodInvoker(AddressOf DirectCast(f.Controls.Find("cmdOk", True)(0), Button).PerformClick))
                   Return True
               End Function
    End Function

    ' The exported files under the Export folder's time-stamped subfolders.
    Private Function Exported(ByVal pattern As String) As String()
        Return IO.Directory.GetFiles(IO.Path.Combine(folder, "Export"), pattern, IO.SearchOption.AllDirectories)
    End Function

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub InteractiveExportWritesTheChosenFormatIntoATimeStampedFolder(ByVal withHeaders As Boolean)
        ' As the main program's ExportReportUsingReportServices calls it, or with the report headers left out.
        Dim result As Object = Nothing
        Dim captions = ActivationTests.AsUser(Sub()
                                  Dim report As New Main("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", folder, mGlob.ErrLogFilePath, isEval, "Summary", "", result, If(withHeaders, New Dictionary(Of String, String) From {{"Report Name", "Summary"}}, Nothing), 10, "HTML", False, 0)
                                  report.ExportReportsInteractivewithMDB(result, db, SummaryQuery, False, Nothing, "Attributes", Nothing, Nothing, Nothing, False, Nothing, "")
                                  report.EndCustomExportprocess(result, "")
                              End Sub, ExportOptionsAnswers("CSV"))
        Assert.Equal({"HyperVManagementSuite"}, captions)
        Dim file = Assert.Single(Exported("Summary.CSV"))
        Assert.Matches("\d{4}-\d\d-\d\d \d\d\.\d\d\.\d\d$", IO.Path.GetDirectoryName(file))
        Dim text = IO.File.ReadAllText(file)
        Assert.Equal(10, VmRows(text))
        Assert.Contains("""Report Name"",""Summary""", text)
    End Sub

    <Theory>
    <InlineData("XLSX")>
    <InlineData("CSV")>
    <InlineData("HTML")>
    Public Sub GridExportReportsSuccess(ByVal format As String)
        Dim grid As New DataGridView With {.AllowUserToAddRows = False}
        grid.Columns.Add("VM Name", "VM Name")
        ' A column whose cells are left empty (Nothing).
        grid.Columns.Add("Notes", "Notes")
        For i = 1 To 15 : grid.Rows.Add("vm" & i) : Next
        Dim ok As Boolean
        ' The dialog of Main's constructor is cancelled; the grid's is confirmed.
        Dim captions = ActivationTests.AsUser(Sub()
                                  Dim report As New Main("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", folder, mGlob.ErrLogFilePath, isEval, "Grid", "", Nothing)
                                  report.ApplicationDirectoryPath = folder
                                  report.ReportName = "Grid"
                                  report.Grd = grid
                                  ok = report.ExportReportsUsingCustomExport()
                              End Sub, ExportOptionsAnswers(Nothing, format))
        Assert.True(ok)
        Assert.Equal({"Export", "HyperVManagementSuite"}, captions)
        Assert.Equal(10, VmRows(FileText(Assert.Single(Exported("Grid." & format)))))
    End Sub
End Class
