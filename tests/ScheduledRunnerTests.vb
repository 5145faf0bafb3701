Imports System.Net
Imports System.Net.Sockets
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Xunit

' 004 HyperVSchedule.exe as the scheduled job starts it: `HyperVSchedule.exe "<task>"`, its own process (the
' runner ends with End), in an Xvfb display of its own with a window manager, which raises the form's Activated
' as a desktop does. Its data folder is $HOME/Hyper-V Management Suite (no product configuration here); the
' mail goes to 127.0.0.1:25, where the test listens.
<Collection("SMTP port 25")>
Public Class ScheduledRunnerTests
    Implements IDisposable
    Private ReadOnly home As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsched" & Guid.NewGuid.ToString("N"))
    Private ReadOnly data As String = IO.Path.Combine(home, "Hyper-V Management Suite")
    Private ReadOnly reports As String = IO.Path.Combine(home, "Reports")

    ' The task "Nightly" as the schedule wizard (002 Scheduler.xaml.vb) leaves it: Access back end, two hosts of
    ' the Hyper-V stand-in in domain HVLAB with its credential, three reports exported and mailed.
    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(data, "Settings"))
        CheckandCreateDatabaseSettings(IO.Path.Combine(data, "Settings", SQL_SERVER_SETTINGS), MDB_DATABASE, True, "", "", 0, False)
        CheckandCreateTaskSettings(IO.Path.Combine(data, SCHEDULE_DETAILS), "Nightly", MDB_DATABASE, False, 1)
        Dim dh As New DataHandler With {.GStr_Path = data & "/"}
        ADConnectionManager.BackEndDatabase = DatabaseOption.MDB
        dh.CheckDb("Schedule")
        Dim cn As Object = CreateObject("ADODB.Connection")
        OpenConnection(cn, dh.DbName("Schedule"))
        AddRow(cn, "tblScheduleMain", "Nightly")
        For Each report In {"Discovery-Summary|CSV", "Memory-Summary|HTML", "Processor-NUMA Topology|XLSX"}
            Dim name As String = report.Split("|"c)(0), format As String = report.Split("|"c)(1)
            AddRow(cn, "tblScheduledReports", "Nightly", name, "Y", reports, format, "", "", "Y", format, "admin@hvlab.test",
                   "reports@hvlab.test", name, "The report is attached.", "127.0.0.1", "N", "admin@hvlab.test")
            For Each host In {"HV01", "HV02"}
                AddRow(cn, "tblScheduleTaskDetails", "Nightly", name, "HVLAB", host, "", "Y", "N")
            Next
        Next
        AddRow(cn, "tblHostsCredential", "Nightly", "", "HVLAB", "HVLAB\Administrator", "HvLab#2024", "N")
        CloseConnection(cn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(home, True)
    End Sub

    ' One row, its values in the table's column order, added through a recordset as the wizard adds it.
    Private Shared Sub AddRow(ByVal cn As Object, ByVal table As String, ByVal ParamArray values() As String)
        Dim rs As Object = CreateObject("ADODB.Recordset")
        OpenRecordSet(rs, "Select * from " & table & " where 1=2", cn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
        rs.AddNew()
        For i As Integer = 0 To values.Length - 1
            rs(i) = values(i)
        Next
        rs.Update()
        CloseRecordset(rs)
    End Sub

    ' Runs the task as the job does; the runner's exit code, -1 when it did not end within the time.
    Private Function RunTask(ByVal task As String) As Integer
        Dim start As New ProcessStartInfo("xvfb-run", "-a bash -c 'matchbox-window-manager -use_titlebar no 2>/dev/null & exec mono HyperVSchedule.exe ""$0""' """ & task & """") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False}
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            Return If(p.WaitForExit(240000), p.ExitCode, -1)
        End Using
    End Function

    ' The mails received until the listener is stopped, each as the text sent after DATA.
    Friend Shared Function ReceiveMails(ByVal listener As TcpListener) As List(Of String)
        Dim mails As New List(Of String)
        Try
            Do
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim reader As New IO.StreamReader(client.GetStream())
                    Dim writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 localhost")
                    Dim line As String = reader.ReadLine()
                    Do Until line Is Nothing OrElse line.ToUpper.StartsWith("QUIT")
                        If line.ToUpper.StartsWith("DATA") Then
                            writer.WriteLine("354 end with .")
                            Dim mail As New Text.StringBuilder
                            line = reader.ReadLine()
                            Do Until line = "."
                                mail.AppendLine(line)
                                line = reader.ReadLine()
                            Loop
                            mails.Add(mail.ToString)
                        End If
                        writer.WriteLine("250 ok")
                        line = reader.ReadLine()
                    Loop
                    writer.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As SocketException
        End Try
        Return mails
    End Function

    ' The task collects both hosts for each report, writes each report in its format with its task log into
    ' <Export Path>\<task>\<time stamp>\ (no .ark left), mails each report and ends.
    <Fact>
    Public Sub TaskIsCollectedExportedAndMailed()
        Dim listener As New TcpListener(IPAddress.Loopback, 25)
        listener.Start()
        Dim received = Threading.Tasks.Task.Run(Function() ReceiveMails(listener))
        Assert.Equal(0, RunTask("Nightly"))
        listener.Stop()
        Dim run As String = Assert.Single(IO.Directory.GetDirectories(IO.Path.Combine(reports, "Nightly")))
        Dim files = IO.Directory.GetFiles(run).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"Discovery-Summary.CSV", "Memory-Summary.HTML", "Processor-NUMA Topology.XLSX",
                      "TaskInfo(Discovery-Summary).txt", "TaskInfo(Memory-Summary).txt", "TaskInfo(Processor-NUMA Topology).txt"}, files)
        Dim csv As String = IO.File.ReadAllText(IO.Path.Combine(run, "Discovery-Summary.CSV"))
        Assert.Contains("FILE01", csv)
        Assert.Contains("Task Name: Nightly", IO.File.ReadAllText(IO.Path.Combine(run, "TaskInfo(Memory-Summary).txt")))
        Dim mails As List(Of String) = received.Result
        For Each subject In {"Discovery-Summary", "Memory-Summary", "Processor-NUMA Topology"}
            Assert.Contains(mails, Function(m) m.Contains("Subject: " & subject))
        Next
    End Sub

    ' A task name that Schedules.XML does not hold ends the runner before anything is collected or exported.
    <Fact>
    Public Sub UnknownTaskEndsWithoutExport()
        Assert.Equal(0, RunTask("Weekly"))
        Assert.False(IO.Directory.Exists(reports))
    End Sub
End Class
