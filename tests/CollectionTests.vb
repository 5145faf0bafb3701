Imports System.Windows.Forms
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Xunit
Imports UIGlob = Pelvera.Hyper_V.UI.mGlob

' Collection jobs of 007/010/009: a report category, made as the main program's CreateObjectForHyperVManager
' makes it, collected through 007's Collect from the Hyper-V host stand-in (bin/HyperVInventory.xml: HV01 is
' 2008 R2, HV02 2012 R2, HV03 2012, OLDHV unreachable) into the Access stand-in, in a report folder of its
' own, and read back through 007's queries.
Public Class CollectionTests
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvscol" & Guid.NewGuid.ToString("N")) & "/"
    Private ReadOnly dh As New DataHandler

    ' Sets up the report as the runner does (resource, tab, report database, resource level), then
    ' collects. A domain's hosts come from its tblADServers rows ("HV01+OLDHV"); a VM is "HOST/VM".
    Private Function Collect(ByVal report As Object, ByVal resource As String, ByVal tab As String, ByVal level As String,
                             ByVal name As String, Optional ByVal hwnd As Integer = 0) As String
        IO.Directory.CreateDirectory(folder)
        ADConnectionManager.BackEndDatabase = DatabaseOption.MDB
        dh.GStr_Path = folder
        dh.GStr_Resource = resource
        dh.GStr_Tab = resource & "-" & tab
        dh.GStr_Domain = "HVLAB"
        dh.CheckDb(".")
        mVariables.IS_RESOURCE_DOMAIN = (level = "D")
        mVariables.IS_RESOURCE_HOST = (level = "H")
        mVariables.IS_RESOURCE_VM = (level = "V")
        If level = "D" Then
            For Each host In name.Split("+"c)
                Execute("insert into tblADServers values ('HVLAB','" & host & "','Member')")
            Next
            report.EnumMode = 1
        Else
            dh.GStr_Host = name.Split("/"c)(0)
            If level = "V" Then dh.Gstr_VM = name.Split("/"c)(1)
        End If
        report.GObj_DataHandler = dh
        Dim status As String = ""
        report.Collect(status, True, hwnd)
        Return status
    End Function

    Private Sub Execute(ByVal sql As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dh.DbName("."))
        cn.Execute(sql)
        cn.Close()
    End Sub

    ' The rows of a query on the report database, each as its values joined by "|".
    Private Function Rows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dh.DbName("."))
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            Dim values As New List(Of String)
            For i As Integer = 0 To rs.Fields.Count - 1
                values.Add(Convert.ToString(rs.Fields(i).Value))
            Next
            result.Add(String.Join("|", values))
            rs.MoveNext()
        Loop
        cn.Close()
        Return result
    End Function

    ' One report a category, on each resource level; the VMs of the report and one value its collector read.
    <Theory>
    <InlineData("Summary", "Summary", "D", "HV01+HV02", "tblSummaryInfo", "WEB01,SQL01,APP01,FILE01,EXCH01,LAB01,BUILD01", "FILE01", "DNS Name", "file01.hvlab.test")>
    <InlineData("Summary", "Summary", "H", "HV01", "tblSummaryInfo", "WEB01,SQL01,APP01", "SQL01", "Number of Processors", "4")>
    <InlineData("Memory", "Summary", "H", "HV02", "tblMemoryStatus", "FILE01,EXCH01,LAB01,BUILD01", "FILE01", "Startup Memory (MB)", "2048")>
    <InlineData("Networking", "Summary", "V", "HV02/FILE01", "tblVMNetworkingStatus", "FILE01", "FILE01", "Connection Type", "External")>
    <InlineData("Processor", "Configuration", "H", "HV02", "tblConfiguration", "FILE01,EXCH01,LAB01,BUILD01", "EXCH01", "Number of Sockets", "2")>
    <InlineData("Replication", "Summary", "H", "HV03", "tblReplicationInfo", "FILE01", "FILE01", "Replication Type", "Recovery")>
    <InlineData("CurrentStatus", "Summary", "H", "HV01", "tblCurrentStatus", "WEB01,WEB01,SQL01,APP01", "WEB01", "Currently Logged on User", "HVLAB\webadmin,HVLAB\jsmith")>
    <InlineData("CurrentStatus", "Summary", "H", "HV01", "tblCurrentStatus", "WEB01,WEB01,SQL01,APP01", "WEB01", "CPU Usage (%)", "15,15")>
    <InlineData("CurrentStatus", "Summary", "D", "HV01", "tblCurrentStatus", "WEB01,WEB01,SQL01,APP01", "WEB01", "Currently Logged on User", "HVLAB\webadmin,HVLAB\jsmith")>
    <InlineData("CurrentStatus", "Summary", "V", "HV01/WEB01", "tblCurrentStatus", "WEB01,WEB01", "WEB01", "Currently Logged on User", "HVLAB\webadmin,HVLAB\jsmith")>
    <InlineData("Snapshots", "Summary", "D", "HV01+HV02", "tblSnapshotsInfo", "WEB01,FILE01", "FILE01", "Snapshot Path", "E:\Hyper-V\FILE01")>
    <InlineData("Snapshots", "Integration Services", "D", "HV01+HV02", "tblSnapshotIntegrationInfo", "WEB01,FILE01", "WEB01", "Operating system shutdown", "Enabled")>
    <InlineData("HardDisk", "Summary", "V", "HV02/EXCH01", "tblHardDiskInfo", "EXCH01", "EXCH01", "Type", "FixedSize")>
    <InlineData("IntegrationServices", "Summary", "D", "HV02", "tblIntegerationServices", "FILE01,EXCH01,LAB01,BUILD01", "FILE01", "Time synchronization", "Disabled")>
    <InlineData("DVDDrive", "Summary", "H", "HV01", "tblVMDVDDriveInfo", "WEB01,SQL01,APP01", "WEB01", "Controller", "IDE Controller 1")>
    Public Sub CategoryIsCollectedIntoItsTable(ByVal resource As String, ByVal tab As String, ByVal level As String, ByVal name As String,
                                               ByVal table As String, ByVal vms As String, ByVal vm As String, ByVal column As String, ByVal expected As String)
        Assert.Equal("Done", Collect(UIGlob.CreateObjectForHyperVManager(resource), resource, tab, level, name))
        Assert.Equal(vms.Split(","c), Rows("select [VM Name] from [" & table & "]"))
        Assert.Equal(expected.Split(","c), Rows("select [" & column & "] from [" & table & "] where [VM Name]='" & vm & "'"))
    End Sub

    ' Snapshot tabs with two more VMs on HV01 (the sample inventory with them, named by HYPERV_INVENTORY): NEW01,
    ' listed by the host without its settings, so its snapshot lookup returns nothing and it gets an empty row;
    ' DEV01, running, whose checkpoint has no notes, so reading its details fails part-way and the host is logged as
    ' an error. Neither carries a value into the row of the VM or the checkpoint after it.
    <Theory>
    <InlineData("Management Actions", "D", "HV01", "tblSnapshotManagementInfo", "WEB01,NEW01,DEV01", "NEW01", "Automatic Start Action", "")>
    <InlineData("Show All", "D", "HV01+HV02", "tblSnapshotAllInfo", "WEB01,WEB01,WEB01,WEB01,WEB01,WEB01,NEW01,FILE01,FILE01,FILE01,FILE01,FILE01,FILE01", "FILE01", "Memory",
                "Startup Memory (MB) =2048,Dynamic Memory Enabled =True,Minimum Memory(MB) =512,Maximum Memory(MB) =4096,Memory Buffer =20,Memory Weight =5000")>
    Public Sub SnapshotRowsTakeNothingFromAnEarlierVMOrCheckpoint(ByVal tab As String, ByVal level As String, ByVal name As String, ByVal table As String,
                                                                ByVal vms As String, ByVal vm As String, ByVal column As String, ByVal expected As String)
        Dim inventory = XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperVInventory.xml"))
        inventory.Root.Elements("Host").First(Function(h) h.@Name = "HV01").Elements("Namespace").First(Function(n) n.@Name = "root\virtualization").Add(
            <Msvm_ComputerSystem CreationClassName="Msvm_ComputerSystem" Name="8D3E5F44-9130-4243-AD54-3FA0B1C24344" ElementName="NEW01"
                Caption="Virtual Machine" Description="Microsoft Virtual Machine" EnabledState="3" HealthState="5" OperationalStatus="2"/>,
            <Msvm_ComputerSystem CreationClassName="Msvm_ComputerSystem" Name="9E4F6055-A241-4354-BE65-40B1C2D35455" ElementName="DEV01"
                Caption="Virtual Machine" Description="Microsoft Virtual Machine" EnabledState="2" HealthState="5" OperationalStatus="2">
                <Msvm_VirtualSystemSettingData _via="Msvm_SettingsDefineState" InstanceID="Microsoft:9E4F6055-A241-4354-BE65-40B1C2D35455" ElementName="DEV01"
                    SystemName="9E4F6055-A241-4354-BE65-40B1C2D35455" VirtualSystemType="301" CreationTime="20140105090000.000000+000" Notes=""/>
                <Msvm_VirtualSystemSettingData _via="Msvm_SnapshotOfVirtualSystem" InstanceID="Microsoft:AF507166-B352-4465-8F76-51C2D3E46566"
                    ElementName="DEV01 - Before update (2/3/2014 - 4:05:06 PM)" SystemName="9E4F6055-A241-4354-BE65-40B1C2D35455" VirtualSystemType="301"
                    CreationTime="20140203160506.000000+000">
                    <Msvm_MemorySettingData _via="Msvm_VirtualSystemSettingDataComponent" InstanceID="Microsoft:AF507166-B352-4465-8F76-51C2D3E46566\4764334d-e001-4176-82ee-5594ec9b530e"
                        ElementName="Memory" ResourceType="4" AllocationUnits="MB" VirtualQuantity="1024" Reservation="1024" Limit="1024"
                        DynamicMemoryEnabled="false" TargetMemoryBuffer="20" Weight="5000"/>
                </Msvm_VirtualSystemSettingData>
            </Msvm_ComputerSystem>)
        IO.Directory.CreateDirectory(folder)
        inventory.Save(folder & "HyperVInventory.xml")
        Environment.SetEnvironmentVariable("HYPERV_INVENTORY", folder & "HyperVInventory.xml")
        Try
            CategoryIsCollectedIntoItsTable("Snapshots", tab, level, name, table, vms, vm, column, expected)
        Finally
            Environment.SetEnvironmentVariable("HYPERV_INVENTORY", Nothing)
        End Try
    End Sub

    ' Management actions on each resource level, and on a host for the VMs a schedule lists: EXCH01's start delay
    ' of 2 minutes 30 seconds is stored in seconds, once.
    <Theory>
    <InlineData("D", "HV02", "")>
    <InlineData("H", "HV02", "")>
    <InlineData("H", "HV02", "EXCH01,FILE01")>
    <InlineData("V", "HV02/EXCH01", "")>
    Public Sub ManagementStoresTheWholeStartDelay(ByVal level As String, ByVal name As String, ByVal scheduled As String)
        Dim report As New VMSummaryInfo
        If scheduled <> "" Then report.ScheduleVMCollection = scheduled.Split(","c).ToList()
        Assert.Equal("Done", Collect(report, "Summary", "Management", level, name))
        Assert.Equal({"150 Seconds"}, Rows("select [Automatic Start Delay] from tblManagementInfo where [VM Name]='EXCH01'"))
        If scheduled <> "" Then Assert.Equal(scheduled.Split(","c), Rows("select [VM Name] from tblManagementInfo"))
    End Sub

    ' A host's hard disk summary for the VMs a schedule lists holds each listed VM's disks once, and no other VM's.
    <Fact>
    Public Sub HostHardDiskSummaryTakesOnlyTheScheduledVMs()
        Dim report As Object = UIGlob.CreateObjectForHyperVManager("HardDisk")
        report.ScheduleVMCollection = New List(Of String) From {"EXCH01", "FILE01"}
        Assert.Equal("Done", Collect(report, "HardDisk", "Summary", "H", "HV02"))
        Assert.Equal({"EXCH01", "FILE01"}, Rows("select [VM Name] from tblHardDiskInfo"))
    End Sub

    ' VM settings are stored one row an attribute, one column a VM, in a table named after the host.
    <Fact>
    Public Sub VMSettingsAreCollectedAsAttributeRowsOfTheHost()
        Assert.Equal("Done", Collect(New VMSettingsInfo, "VMSettings", "All Settings", "H", "HV02"))
        Assert.Equal({"2048|32768|1024|4096"}, Rows("select FILE01, EXCH01, LAB01, BUILD01 from [HV02-tblAllSettingInfo] where Attributes='Startup Memory (MB)'"))
    End Sub

    ' The report's query keeps the rows of the user's filter and shows the columns of the custom view.
    <Fact>
    Public Sub QueryAppliesTheFilterAndTheCustomView()
        Dim report As New VMMemoryStatusInfo
        Collect(report, "Memory", "Summary", "H", "HV02")
        dh.CheckDb("Filter")
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dh.DbName("Filter"))
        cn.Execute("insert into tblFilter values ('Memory','HVLAB','','Memory-Summary',1,'[State]=''Running''')")
        cn.Execute("insert into tblCustomView values ('Memory','HVLAB','','Memory-Summary','[VM Name], [Dynamic Memory Enabled]')")
        cn.Close()
        Assert.True(report.IsFiltered)
        Assert.True(report.IsCustomized)
        Assert.Equal({"FILE01|True", "EXCH01|False"}, Rows(report.Query))
    End Sub

    ' Showing a report again without refreshing: a collection that was canceled is left as it is,
    ' and a host the domain's run did not cover is looked up by its own status and collected.
    <Theory>
    <InlineData("Memory", "tblMemoryStatus")>
    <InlineData("IntegrationServices", "tblIntegerationServices")>
    Public Sub CanceledCollectionIsNotCollectedAgainWithoutRefresh(ByVal resource As String, ByVal table As String)
        Dim report As Object = UIGlob.CreateObjectForHyperVManager(resource)
        Collect(report, resource, "Summary", "D", "HV02")
        Execute("update tblStatus set ReportStatus='C'")
        Dim status As String = ""
        report.Collect(status, False, 0)
        Assert.Equal("Canceled", status)
        Assert.Equal(4, Rows("select [VM Name] from " & table).Count)
        mVariables.IS_RESOURCE_DOMAIN = False
        mVariables.IS_RESOURCE_HOST = True
        dh.GStr_Host = "HV01"
        report.Collect(status, False, 0)
        Assert.Equal("Done", status)
        Assert.Equal({"WEB01", "SQL01", "APP01"}, Rows("select [VM Name] from " & table & " where [Host Name]='HV01'"))
    End Sub

    ' Interactive collection: a host that does not answer is stored in tblError, which the error list
    ' shows after the progress window has closed; the list is then cleared and the report is done.
    <Fact>
    Public Sub UnreachableHostIsListedAsErrorAfterInteractiveCollection()
        Dim listed As New List(Of String)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Name = "frmshowerror" AndAlso f.Visible Then
                                       For Each item As ListViewItem In DirectCast(f.Controls("lvwErrors"), ListView).Items
                                           listed.Add(item.Text & "|" & item.SubItems(3).Text)
                                       Next
                                       f.Close()
                                       Return
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            Assert.Equal("Done", Collect(New VMMemoryStatusInfo, "Memory", "Summary", "D", "OLDHV+HV01", 1))
        Finally
            t.Dispose()
        End Try
        Assert.Equal({"OLDHV|Unable to Bind to computer"}, listed)
        Assert.Empty(Rows("select * from tblError"))
        Assert.Equal({"WEB01", "SQL01", "APP01"}, Rows("select [VM Name] from tblMemoryStatus"))
    End Sub
End Class
