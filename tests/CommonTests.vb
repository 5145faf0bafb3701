Imports System.Windows.Forms
Imports Xunit
Imports Hyper_V_Suite_Common

' 008 Hyper_V_Suite_Common, through the module and classes as the other parts call them.
Public Class CommonTests
    Private folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvscommon" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
    End Sub

    ' A profile made in frmNewUserProfile and saved as the profile manager page saves it is listed
    ' with its password, the user's other credentials are not; the dialog refuses the name again.
    <Fact>
    Public Sub ProfileMadeInDialogIsListed()
        Dim strProfile As String = "HVLAB\t" & Guid.NewGuid.ToString("N")
        Pelvera.Windows.Management.StoredCredential.Save("git:https://hvlab.test", "Other#1", Pelvera.Windows.Management.StoredCredentialType.Generic)
        Dim fill = Function() As frmNewUserProfile
                       Dim frm As New frmNewUserProfile
                       frm.Show()
                       frm.txtUserName.Text = strProfile
                       frm.txtPassword.Text = "First#1"
                       frm.txtxConfirmPassword.Text = "First#1"
                       Return frm
                   End Function
        Using frm As frmNewUserProfile = fill()
            frm.AcceptButton.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            Assert.True(ProfileManagment.AddProfile(frm.txtUserName.Text, frm.txtPassword.Text))
        End Using
        Assert.Contains(strProfile, ProfileManagment.GetProfiles())
        Assert.DoesNotContain("git:https://hvlab.test", ProfileManagment.GetProfiles())
        Assert.Equal("First#1", ProfileManagment.GetPasswordForProfile(strProfile))
        Using frm As frmNewUserProfile = fill()
            Assert.Equal({"New Profile"}, ActivationTests.AsUser(Sub() frm.AcceptButton.PerformClick()))
            Assert.Equal(DialogResult.None, frm.DialogResult)
        End Using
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
