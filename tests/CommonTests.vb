Imports System.Windows.Forms
Imports Xunit
Imports Hyper_V_Suite_Common

' 008 Hyper_V_Suite_Common, through the module and classes as the other parts call them.
Public Class CommonTests
    Private folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvscommon" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
    End Sub

    ' A profile is stored by its name, replaced by a second AddProfile and listed by GetProfiles.
    <Fact>
    Public Sub ProfileIsStoredReplacedAndListed()
        Dim strProfile As String = "HVLAB\t" & Guid.NewGuid.ToString("N")
        Assert.False(ProfileManagment.IsProfileExists(strProfile))
        Assert.True(ProfileManagment.AddProfile(strProfile, "First#1"))
        Assert.True(ProfileManagment.AddProfile(strProfile, "Second#2"))
        Assert.True(ProfileManagment.IsProfileExists(strProfile))
        Assert.Equal("Second#2", ProfileManagment.GetPasswordForProfile(strProfile))
        Assert.Contains(strProfile, ProfileManagment.GetProfiles())
    End Sub

    ' With no licence on this machine the evaluation says so, and CheckEval keeps the expired state.
    <Fact>
    Public Sub CheckEvalWithoutLicenceLeavesNoFullVersion()
        Dim captions As New List(Of String)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   captions.Add(f.Text)
                                   f.Close()
                                   Exit For
                               Next
                           End Sub
        GB_FullVersion = True
        t.Start()
        CheckEval(False)
        t.Dispose()
        Assert.Contains(gstrProductLongName, captions)
        Assert.Equal(VSSEvalType.VSSEvalTypeExpired, gVssEvalType)
        Assert.False(GB_FullVersion)
        Assert.Equal("", gstrLicenseType)
    End Sub

    ' SQLServerDetails.xml keeps one row, the last one written, as the start-up reads it back.
    <Fact>
    Public Sub DatabaseSettingsAreRewritten()
        Dim strFile As String = IO.Path.Combine(folder, SQL_SERVER_SETTINGS)
        CheckandCreateDatabaseSettings(strFile, SQL_DATABASE, False, "sqlhost", "HVLAB\sa", 1, True)
        CheckandCreateDatabaseSettings(strFile, MDB_DATABASE, True, "", "", 0, False)
        Dim ds As New DataSet
        ds.ReadXml(strFile)
        Assert.Equal(DATABASE_PROFILE, ds.DataSetName)
        Dim row As DataRow = ds.Tables(DATABASE_DETAILS).Rows.Cast(Of DataRow).Single()
        Assert.Equal({MDB_DATABASE, "True", "", "", "0", "False", "ShowAll"}, row.ItemArray.Select(Function(o) o.ToString()).ToArray())
    End Sub

    ' The task XML holds one row a task: a task saved again is updated, another one is added.
    <Fact>
    Public Sub TaskSettingsUpdateByTaskName()
        Dim strFile As String = IO.Path.Combine(folder, SCHEDULE_DETAILS)
        CheckandCreateTaskSettings(strFile, "Nightly", MDB_DATABASE, False, 1)
        CheckandCreateTaskSettings(strFile, "Weekly", SQL_DATABASE, True, 0)
        CheckandCreateTaskSettings(strFile, "Nightly", SQL_DATABASE, True, 0)
        Dim ds As New DataSet
        ds.ReadXml(strFile)
        Dim rows = ds.Tables(SCHEDULES).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        Assert.Equal({"Nightly|SQL|True|0", "Weekly|SQL|True|0"}, rows)
    End Sub
End Class
