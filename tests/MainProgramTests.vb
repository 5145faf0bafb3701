Imports System.Windows.Forms
Imports App.Scheduling.UI
Imports Hyper_V_Suite_Common
Imports Xunit
Imports UIGlob = Pelvera.Hyper_V.UI.mGlob

''' <summary>
''' The main program's non-WPF code: the schedule wizard's checks and the report dialogs that save
''' filters and custom views.
''' </summary>
Public Class MainProgramTests
    ''' <summary>
    ''' Each test instance gets its own temp folder, named with a GUID in "N" format (32 hex digits,
    ''' no dashes). The trailing slash is there because the folder is assigned as the data handler's
    ''' GStr_Path.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsmain" & Guid.NewGuid.ToString("N")) & "/"

    ''' <summary>Runs a check and closes the message box it shows, as a user would.</summary>
    Private Shared Function Answered(Of T)(ByVal check As Func(Of T)) As T
        ' A WinForms Timer ticks through the UI message loop, so it still fires while a modal
        ' message box blocks check(). Every 300 ms it closes whatever forms are open.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    ' ToList copies Application.OpenForms first, because closing a
                                    ' form removes it from that collection while the loop is
                                    ' running.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        f.Close()
                                    Next
                                End Sub
        ' The timer has to be running before check() is called, because the message box check()
        ' shows does not return until it is closed.
        closer.Start()
        Try
            Return check()
        Finally
            ' Stopping the timer in Finally keeps it from closing forms that later tests open,
            ' even when check() throws.
            closer.Stop()
        End Try
    End Function

    ''' <summary>A report on HV01's memory in domain HVLAB, with its Access databases in a new folder.</summary>
    Private Sub OpenReport()
        IO.Directory.CreateDirectory(folder)
        ' The Access back end is chosen so that SavedRows can read the Filter database through
        ' Jet.
        ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB
        ' GObj_DataHandler is shared global state, so a new DataHandler is created here to keep
        ' each test from starting with another test's report settings.
        UIGlob.GObj_DataHandler = New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        With UIGlob.GObj_DataHandler
            .GStr_Path = folder
            .GStr_Resource = "Memory"
            .GStr_Tab = "Summary"
            .GStr_Host = "HV01"
            ' The Filter database is checked as well, because SavedRows reads it through
            ' DbName("Filter") and one test deletes it.
            .CheckDb(".")
            .CheckDb("Filter")
        End With
    End Sub

    ''' <summary>
    ''' Returns one column from the rows of a table that match the Memory resource and Summary tab
    ''' set in OpenReport, and the HVLAB domain the dialogs are given. No matching rows gives an
    ''' empty list.
    ''' </summary>
    Private Function SavedRows(ByVal table As String, ByVal column As String) As List(Of String)
        Dim rows As New List(Of String)
        ' ADODB is created late bound through COM, so cn's members are resolved at run time.
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & UIGlob.GObj_DataHandler.DbName("Filter"))
        Dim rs As Object = cn.Execute("select * from [" & table & "] where RLevel='Memory' and STab='Summary' and [Domain Name]='HVLAB'")
        ' When no row matches, EOF is already true here, and the empty list is what the custom
        ' view test expects after Select All.
        Do While Not rs.EOF
            ' Convert.ToString returns an empty string for a DBNull value.
            rows.Add(Convert.ToString(rs(column).Value))
            rs.MoveNext()
        Loop
        cn.Close()
        Return rows
    End Function

    <Fact>
    Public Sub DayOfMonthMustOccurInAChosenMonth()
        ' January has a 31st, so the first call passes. Neither February nor April has a 31st, so
        ' the second call fails, and Answered closes the message box it shows. An empty month list
        ' is refused.
        Assert.True(UIGlob.ValidDayofMonth("JANUARY | FEBRUARY", 31))
        Assert.False(Answered(Function() UIGlob.ValidDayofMonth("FEBRUARY | APRIL", 31)))
        Assert.False(UIGlob.ValidDayofMonth("", 1))
    End Sub

    <Fact>
    Public Sub TaskNameMustBeGivenAndNew()
        ' The variable is set before CreateObject, so the scheduler object created next can read
        ' it.
        Environment.SetEnvironmentVariable("HYPERV_SUITE_STUB_DATA", folder)
        Dim scheduler As Object = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        scheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        ' Saving "Nightly" first makes it an existing name. An empty name and that duplicate are
        ' then refused with a message, a new name is accepted, and the "Edit" mode accepts the
        ' existing name.
        scheduler.AddTask("Nightly")
        scheduler.SaveTask()
        Assert.False(Answered(Function() UIGlob.IsTaskNameValid("")))
        Assert.False(Answered(Function() UIGlob.IsTaskNameValid("Nightly")))
        Assert.True(UIGlob.IsTaskNameValid("Weekly"))
        Assert.True(UIGlob.IsTaskNameValid("Nightly", "Edit"))
    End Sub

    <Fact>
    Public Sub CustomViewKeepsTheChosenColumns()
        OpenReport()
        Dim dialog As New CustomViewDialog With {.SelectedDom = "HVLAB"}
        dialog.Show()
        ' There must be at least three fields so that item 2 exists to be unchecked.
        Assert.True(dialog.LstFields.Items.Count > 2)
        Dim dropped As String = dialog.LstFields.Items(2).ToString
        ' One unchecked column should save exactly one row, whose SFields holds the bracketed
        ' names of the checked columns: the first column but not the dropped one.
        dialog.LstFields.SetItemChecked(2, False)
        dialog.CmdOk.PerformClick()
        Dim saved As List(Of String) = SavedRows("tblCustomView", "SFields")
        Assert.Single(saved)
        Assert.DoesNotContain("[" & dropped & "]", saved(0))
        Assert.Contains("[" & dialog.LstFields.Items(0).ToString & "]", saved(0))

        ' Every column chosen again: the saved view is removed, so the report shows all.
        Dim again As New CustomViewDialog With {.SelectedDom = "HVLAB"}
        again.Show()
        ' A new dialog reads the saved view back, so the column dropped earlier opens unchecked.
        Assert.False(again.LstFields.GetItemChecked(2))
        again.CmdSelectAll.PerformClick()
        again.CmdOk.PerformClick()
        Assert.Empty(SavedRows("tblCustomView", "SFields"))
    End Sub

    ''' <summary>The report window's members that a report reads and sets, late bound.</summary>
    Public Class ReportWindow
        Public Handle As IntPtr
        Public Tag As String = ""
        ''' <summary>
        ''' IsCancelled starts False. The VM report test sets it to True before showing the report a
        ''' second time.
        ''' </summary>
        Public Enabled, IsCancelled As Boolean
        Public ReportViewerSQLQuery, ReportDBName, ReportDate As String
        Public Sub Refresh()
        End Sub
    End Class

    <Fact>
    Public Sub FilterSavesItsConditionsInOrder()
        OpenReport()
        ' The host's report is shown first, as in the report window; the filter is saved for that host.
        ADConnectionManager.SaveInConnectionTable(Nothing, "HVLAB", "hvlab.test", 0, False, "HVLAB\Administrator", False, "Connected", "HvLab#2024", True)
        UIGlob.GObj_DataHandler.GstrCustomDomainName = "HVLAB"
        ' The report writes its query, database name and date into this ReportWindow's fields
        ' instead of a real window.
        UIGlob.GObj_DataHandler.GFrm = New ReportWindow
        UIGlob.GenerateReportForHost(False, False, "", "")
        Dim dialog As New FilterForm With {.SelectedDom = "HVLAB"}
        dialog.Show()
        ' No window manager runs under Xvfb to activate it, so activation is raised as Windows would.
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {EventArgs.Empty})
        Assert.True(dialog.cbField.Items.Count > 0)
        dialog.cbField.SelectedIndex = 0
        dialog.cbOperator.SelectedIndex = 0
        dialog.cbValues.Text = "VM1"
        ' The first Add builds a condition that starts with the chosen field. The second is saved
        ' with a leading "OR", and both rows carry host HV01.
        dialog.cbnAdd0.PerformClick()
        dialog.cbnAdd1.PerformClick()
        Assert.Equal(2, dialog.lbConditions.Items.Count)
        dialog.OkButton.PerformClick()
        Dim saved As List(Of String) = SavedRows("tblFilter", "Conditions")
        Assert.Equal(2, saved.Count)
        Assert.StartsWith(dialog.cbField.Text, saved(0))
        Assert.StartsWith("OR", saved(1))
        Assert.Equal({"HV01", "HV01"}, SavedRows("tblFilter", "Host Name"))
    End Sub

    <Fact>
    Public Sub FilterOpensWhenItsSavedConditionsCannotBeRead()
        OpenReport()
        ' Deleting the Filter database makes the saved conditions unreadable. The dialog must
        ' still list its fields, show no conditions, keep its Add caption, and hide on OK.
        IO.File.Delete(UIGlob.GObj_DataHandler.DbName("Filter"))
        Dim dialog As New FilterForm With {.SelectedDom = "HVLAB"}
        dialog.Show()
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {EventArgs.Empty})
        Assert.True(dialog.cbField.Items.Count > 0)
        Assert.Equal(0, dialog.lbConditions.Items.Count)
        Assert.Equal("&Add to Filter", dialog.cbnAdd0.Text)
        dialog.OkButton.PerformClick()
        Assert.False(dialog.Visible)
    End Sub

    <Fact>
    Public Sub CustomViewOpensEmptyWhenTheSqlServerCannotBeReached()
        OpenReport()
        ' An error in the dialog's Load reaches the user as an unhandled-exception message.
        Dim failure As Exception = Nothing
        ' Application.ThreadException receives exceptions left unhandled on the UI thread, so an
        ' error raised in Load would end up in failure.
        Dim record As Threading.ThreadExceptionEventHandler = Sub(s, e) failure = e.Exception
        AddHandler Application.ThreadException, record
        ' The SQL back end points at a server that cannot be reached here. Finally restores MDB
        ' because BackEndDatabase is shared by every test.
        ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL
        Try
            Dim dialog As New CustomViewDialog With {.SelectedDom = "HVLAB"}
            dialog.Show()
            Assert.Null(failure)
            Assert.Empty(dialog.LstFields.Items)
            dialog.Close()
        Finally
            ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB
            RemoveHandler Application.ThreadException, record
        End Try
    End Sub

    ' A report on a VM or on a domain whose connection dialog the user cancels leaves the host chosen before it.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ReportKeepsTheChosenHost(ByVal vmReport As Boolean)
        OpenReport()
        UIGlob.GObj_DataHandler.GFrm = New ReportWindow
        ' Answered closes any message boxes or dialogs the report opens. The lambda returns True
        ' only because Answered needs a Func.
        Answered(Function()
                     If vmReport Then UIGlob.GenerateReportForVM(False, False, "", "") Else UIGlob.ShowReport(False, False, "", "")
                     Return True
                 End Function)
        ' HV01 is the host OpenReport set, and it must survive either report.
        Assert.Equal("HV01", UIGlob.GObj_DataHandler.GStr_Host)
    End Sub

    ' WEB01's Advanced Features report is collected, then shown again from its stored result in a cancelled window,
    ' under Active Directory enumeration with the domain's hosts in HyperVMain.lst of the data folder: its rows stay.
    <Fact>
    Public Sub VMReportShownAgainKeepsTheDomainsRows()
        OpenReport()
        ' The current data path is kept so that Finally can restore it for later tests.
        Dim dataPath As String = mGlob.CommonAppDataPath
        mGlob.CommonAppDataPath = folder
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = folder
        ProductConfiguration.ConfigurationManager.Serialize()
        ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory
        ADConnectionManager.SaveInConnectionTable(Nothing, "HVLAB", "hvlab.test", 0, False, "HVLAB\Administrator", False, "Connected", "HvLab#2024", True)
        mVariables.IS_RESOURCE_VM = True
        Dim window As New ReportWindow
        With UIGlob.GObj_DataHandler
            ' GStr_Path now follows the data folder set above, and it is created before CheckDb
            ' runs.
            .GStr_Path = mGlob.CurrentPath("", True)
            .GStr_Resource = "Networking"
            .GStr_Tab = "Advanced Features"
            IO.Directory.CreateDirectory(.GStr_Path)
            .CheckDb(".")
            .CheckDb("ServerList")
            .GStr_Domain = "HVLAB"
            .Gstr_VM = "WEB01"
            .GstrCustomDomainName = "HVLAB"
            .GFrm = window
        End With
        Try
            Dim cn As Object = CreateObject("ADODB.Connection")
            ' HyperVMain.lst is opened as a Jet database, and HV01 is added as a member of HVLAB,
            ' giving Active Directory enumeration a host in that domain.
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mGlob.CurrentPath("HyperVMain.lst", True))
            cn.Execute("insert into tblADServers values ('HVLAB','HV01','Member')")
            cn.Close()
            ' The first call, with its second argument True, collects WEB01's data. With
            ' IsCancelled set, the second call shows the stored result again.
            UIGlob.GenerateReportForVM(False, True, "", "")
            window.IsCancelled = True
            UIGlob.GenerateReportForVM(False, False, "", "")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & UIGlob.GObj_DataHandler.DbName("."))
            ' At least one HVLAB row must remain in tblAdvancedFeatures after the cancelled
            ' showing.
            Dim rs As Object = cn.Execute("select [VM Name] from tblAdvancedFeatures where [Domain Name]='HVLAB'")
            Assert.False(rs.EOF)
            cn.Close()
        Finally
            ' The enumeration mode, the VM flag and the data path are shared globals, so they are
            ' reset even when an assertion fails.
            ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService
            mVariables.IS_RESOURCE_VM = False
            mGlob.CommonAppDataPath = dataPath
        End Try
    End Sub
End Class
