Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports Pelvera.DirectoryServices
Imports Xunit

' 006's Mailer as the scheduled runner (004 ScheduleForm.SendEmailSchedule) calls it: export from the Access back
' end through 012, zip, mail. SmtpClient(host) sends to port 25, where the test listens on 127.0.0.1 itself.
<Collection("SMTP port 25")>
Public Class MailerTests
    Implements IDisposable
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsmail" & Guid.NewGuid.ToString("N"))
    Private ReadOnly db As String
    Private ReadOnly log As String

    ' A report table of 15 VMs in a new Jet file.
    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        db = IO.Path.Combine(folder, "HyperVInfo.mdb")
        log = IO.Path.Combine(folder, "HyperVSuiteErrorLog.Log")
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
        cn.Execute("Create Table [tblVMSummary] ([VM Name] Text(50), [Host Name] Text(65))")
        For i As Integer = 1 To 15
            cn.Execute("Insert Into [tblVMSummary] ([VM Name], [Host Name]) Values ('VM" & i.ToString("00") & "', 'HV01')")
        Next
        cn.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(folder, True)
    End Sub

    Private Function NewMailer() As Mailer
        Dim server As String = "127.0.0.1", sender As String = "reports@hvlab.test"
        Dim m As New Mailer("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", "VM Summary", folder, log, ReportServicesTests.EvaluationState(), 10, server, sender)
        m.AddReportHeader("Report Name", "VM Summary")
        Return m
    End Function

    ' The report goes out zipped, cut to the evaluation limit (10 of 15 rows), and its export folder is removed.
    <Fact>
    Public Sub ScheduledSendMailsTheZippedReport()
        Dim listener As New TcpListener(IPAddress.Loopback, 25)
        listener.Start()
        Try
            Dim received = Threading.Tasks.Task.Run(Function() ScheduledRunnerTests.ReceiveMails(listener))
            Assert.Equal(EMailStaus.Success, NewMailer().SendMailInScheduleModeUsingMDB("admin@hvlab.test", "VM Summary", "The report is attached.", "CSV", True, "SELECT * FROM tblVMSummary", db, "", False, Nothing, "Attributes", Nothing, Nothing, Nothing, False, Nothing, "", "", Nothing))
            ' The export leaves the cursor reset, not on wait.
            Assert.Equal(Cursors.Default, Cursor.Current)
            listener.Stop()
            Assert.True(received.Wait(30000))
            Dim lines As String() = Assert.Single(received.Result).Split({vbCrLf, vbLf}, StringSplitOptions.None)
            Assert.Contains("Subject: VM Summary", lines)
            ' The zip part's base64 body: after the blank line that ends its headers, up to the next boundary.
            Dim i As Integer = Array.FindIndex(lines, Function(l) l.Contains("VM Summary.zip"))
            Assert.True(i > 0)
            Do Until lines(i) = "" : i += 1 : Loop
            Dim body As New StringBuilder
            i += 1
            Do Until lines(i) = "" OrElse lines(i).StartsWith("--")
                body.Append(lines(i))
                i += 1
            Loop
            Dim zip As Byte() = Convert.FromBase64String(body.ToString)
            ' The package's first part is the report, deflated (local file header: sizes at 18, name at 30).
            Dim nameLength As Integer = BitConverter.ToUInt16(zip, 26)
            Assert.Equal("VM_Summary.CSV", Encoding.ASCII.GetString(zip, 30, nameLength))
            Dim csv As String
            Using inflater As New IO.Compression.DeflateStream(New IO.MemoryStream(zip, 30 + nameLength + BitConverter.ToUInt16(zip, 28), BitConverter.ToInt32(zip, 18)), IO.Compression.CompressionMode.Decompress)
                csv = New IO.StreamReader(inflater).ReadToEnd()
            End Using
            Assert.Contains("""VM10"",""HV01""", csv)
            Assert.DoesNotContain("VM11", csv)
            Assert.Empty(IO.Directory.GetDirectories(folder))
        Finally
            listener.Stop()
        End Try
    End Sub

    ' With no recipient nothing is exported or sent: the refusal is logged and the status is None, not Success.
    <Fact>
    Public Sub AnEmptyRecipientListIsRefused()
        Dim status As String = "unset"
        Assert.Equal(EMailStaus.None, NewMailer().SendMailInScheduleModeUsingMDB("", "VM Summary", "", "CSV", True, "SELECT * FROM tblVMSummary", db, status))
        Assert.Equal("", status)
        Assert.Empty(IO.Directory.GetDirectories(folder))
        Assert.Contains("From/To address cannot be empty.", IO.File.ReadAllText(log))
    End Sub

    ' 006's recipient picker as the main program's export page opens it (002 pgExport, Check Name): on the
    ' directory stand-in (127.0.0.1:389, which .ci/run starts) the first recipient found is chosen and returned; a
    ' server that cannot be searched (127.0.0.9) gets its error into the suite's log, with no message box.
    <Fact>
    Public Sub RecipientPickerReturnsTheChosenRecipientOrLogsTheSearchError()
        Dim data As String = Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration()
        Dim created As Boolean = Not IO.Directory.Exists(data)
        IO.Directory.CreateDirectory(data)
        Dim suiteLog As String = IO.Path.Combine(data, "HyperVSuiteErrorLog.Log")
        Dim before As Integer = If(IO.File.Exists(suiteLog), IO.File.ReadAllText(suiteLog).Length, 0)
        Try
            Assert.Empty(PickRecipient("127.0.0.9"))
            Assert.Contains("BrowseForReceipientsDialog-EnumerateRecipients", IO.File.ReadAllText(suiteLog).Substring(before))
            Assert.Equal({"Administrator"}, PickRecipient("127.0.0.1"))
        Finally
            If created Then IO.Directory.Delete(data, True)
        End Try
    End Sub

    ' Opens the picker on a server, waits for its search and confirms the row it selects; returns the names
    ' chosen. A message box fails the test.
    Private Shared Function PickRecipient(ByVal server As String) As String()
        Dim picker As New DirectorySearch.RecipientPickerDialog(server, String.Empty, "Recipients", String.Empty, String.Empty, String.Empty, "Select Recipients", "", 0)
        Assert.Empty(ActivationTests.AsUser(Sub()
                                                picker.Show()
                                                ' No window manager runs under Xvfb to activate it, so activation is raised as Windows would.
                                                GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(picker, {EventArgs.Empty})
                                                Dim until As Date = Now.AddSeconds(20)
                                                Do While DirectCast(picker.Controls.Find("ToolStrip1", True)(0), ToolStrip).Items("ClearButton").Text = "Stop" AndAlso Now < until
                                                    Application.DoEvents()
                                                Loop
                                                If DirectCast(picker.Controls.Find("RecipientsListview", True)(0), ListView).Items.Count = 0 Then
                                                    picker.Close()
                                                Else
                                                    DirectCast(picker.Controls.Find("OK_Button", True)(0), Button).PerformClick()
                                                End If
                                            End Sub, Function(f) f Is picker))
        If picker.RecipientObjectsInfo Is Nothing Then Return {}
        Return picker.RecipientObjectsInfo.Select(Function(r) r.Name).ToArray()
    End Function
End Class
