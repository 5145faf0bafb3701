Imports CleanupViews
Imports Hyper_V_Suite_Common
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.Windows.Application.Schedule
Imports Pelvera.Windows.Management
Imports System.Windows.Forms
Imports Xunit

' The uninstall wizard's cleanup (003) on a prepared data folder: the options page's choice, then the
' Process view's own cleanup against the job store, the credential store and the Access files.
Public Class CleanupTests
    Implements IDisposable

    Private ReadOnly root As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsclean" & Guid.NewGuid.ToString("N"))
    Private ReadOnly data As String = IO.Path.Combine(root, "data", "Hyper-V Management Suite")
    Private ReadOnly oldStubData As String = Environment.GetEnvironmentVariable("HYPERV_SUITE_STUB_DATA")
    Private ReadOnly oldConfig As ProductConfiguration.ProductConfig = ProductConfiguration.ConfigurationManager.ProductConfig

    Private Class Finisher
        Implements HyperVTaskCleaner.Flow.IWizardFinisher
        Public Finished As Boolean
        Public Sub Finish() Implements HyperVTaskCleaner.Flow.IWizardFinisher.Finish
            Finished = True
        End Sub
    End Class

    ' The folders as an installed suite leaves them: the configuration naming the data folder, the
    ' database settings (Access), HyperVInfo.src listing task Nightly, a report file, the task in the
    ' job store, a profile's credential and another program's credential.
    Public Sub New()
        Environment.SetEnvironmentVariable("HYPERV_SUITE_STUB_DATA", IO.Path.Combine(root, "stub"))
        mGlob.CommonAppDataPath = IO.Path.Combine(root, "app")
        IO.Directory.CreateDirectory(mGlob.CommonAppDataPath)
        ProductConfiguration.ConfigurationManager.ProductConfig = New ProductConfiguration.ProductConfig With {.CommonAppPath = IO.Path.Combine(root, "data")}
        ProductConfiguration.ConfigurationManager.Serialize()
        mGlob.CommonUserDataPath = data
        IO.Directory.CreateDirectory(IO.Path.Combine(data, "Settings"))
        IO.Directory.CreateDirectory(IO.Path.Combine(data, "Reports"))
        IO.File.WriteAllText(IO.Path.Combine(data, "Reports", "Summary.csv"), "Host,VM")
        mGlob.CheckandCreateDatabaseSettings(IO.Path.Combine(data, "Settings", mGlob.SQL_SERVER_SETTINGS), mGlob.MDB_DATABASE, True)
        Dim handler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler With {.GStr_Path = data & "\"}
        handler.CheckDb("Schedule")
        Dim cn As Object = Nothing
        mGlob.OpenConnection(cn, handler.DbName("Schedule"))
        cn.Execute("insert into tblScheduleMain values ('Nightly')", , 128)
        mGlob.CloseConnection(cn)
        ScheduleTaskSettings.AssociateProductScheduleHandle("HyperVSuiteScheduleMgr.JobScheduler", "HyperVSuiteScheduleMgrLIB_1286")
        ScheduleTaskSettings.ScheduleTaskRunnerAbsolutePath = IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "HyperVSchedule.exe")
        Call New ScheduleTaskSettings With {.ScheduleTaskName = "Nightly"}.SaveScheduleSettings()
        ProfileManagment.AddProfile("HVLAB\hvance", "HvLab#2024")
        StoredCredential.Save("git:https://hvlab.test", "Other#1", StoredCredentialType.Generic)
        ErrorLog.CreateErrorLogWriter(LogFileType.XMLFile).ErrorLogPath = root
        ' The wizard works from the user's desktop folder, which Windows always has.
        IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("HYPERV_SUITE_STUB_DATA", oldStubData)
        ProductConfiguration.ConfigurationManager.ProductConfig = oldConfig
        mGlob.CommonAppDataPath = ""
        mGlob.CommonUserDataPath = ""
        If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
    End Sub

    ' Chooses an option on the options page as the user does, then runs the Process view's cleanup.
    Private Sub RunCleanup(ByVal cleanUp As Boolean)
        Dim settings As New HyperVTaskCleaner.CleanupSettings
        Dim options As New CleanupOptionsView("CleanupOptions", settings)
        If cleanUp Then options.CleanupWorkerFilesOption.Checked = True Else options.UninstallNTFSAuditorOption.Checked = True
        Assert.True(options.Validate())
        options.Save()
        Assert.True(settings.UninstallProduct)
        Dim finisher As New Finisher
        Call New CleanupProcessView("CleanupProcess", settings, finisher).DoCleanup()
        Assert.True(finisher.Finished)
    End Sub

    ' What is left: the task, the credential, the Access file, the report file, the configuration folder.
    Private Function Remaining() As Boolean()
        Return {ScheduleTaskSettings.IsTaskExists("Nightly", False), ProfileManagment.IsProfileExists("HVLAB\hvance"),
                IO.File.Exists(IO.Path.Combine(data, "HyperVInfo.src")), IO.File.Exists(IO.Path.Combine(data, "Reports", "Summary.csv")),
                IO.Directory.Exists(mGlob.CommonAppDataPath)}
    End Function

    ' The wizard's pages follow its Next and Back buttons: Welcome, Cleanup Options (Back returns to Welcome),
    ' and, once an option is chosen, Cleanup Process, where Finish is offered.
    <Fact>
    Public Sub WizardPagesFollowNextAndBack()
        Using wizard As New HyperVTaskCleaner.Wizards.CleanupUninstallWizard
            wizard.Show()
            Dim control = Function(name As String) wizard.Controls.Find(name, True)(0)
            Dim titles As New List(Of String) From {control("BannerTitleLabel").Text}
            For Each button In {"NextButton", "BackButton", "NextButton"}
                CType(control(button), Button).PerformClick()
                titles.Add(control("BannerTitleLabel").Text)
            Next
            CType(control("ContainerPanel").Controls(0), CleanupOptionsView).UninstallNTFSAuditorOption.Checked = True
            CType(control("NextButton"), Button).PerformClick()
            titles.Add(control("BannerTitleLabel").Text)
            Assert.Equal({"Welcome to Hyper-V Management Suite Uninstall Wizard", "Cleanup Options", "Welcome to Hyper-V Management Suite Uninstall Wizard", "Cleanup Options", "Cleanup Process"}, titles)
            Assert.True(control("FinishButton").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CleanupRemovesTasksCredentialsAndDataFiles()
        ' The common application data folder holds a folder with a folder inside it.
        IO.Directory.CreateDirectory(IO.Path.Combine(mGlob.CommonAppDataPath, "Logs", "2024"))
        RunCleanup(True)
        Assert.Equal({False, False, False, False, False}, Remaining())
        Assert.False(IO.Directory.Exists(data))
        Assert.True(StoredCredential.Exists("git:https://hvlab.test", StoredCredentialType.Generic))
    End Sub

    <Fact>
    Public Sub UninstallOnlyKeepsEverything()
        RunCleanup(False)
        Assert.Equal({True, True, True, True, True}, Remaining())
        Assert.True(mGlob.HasData("Select * from tblScheduleMain where TaskName='Nightly'", IO.Path.Combine(data, "HyperVInfo.src")))
    End Sub
End Class
