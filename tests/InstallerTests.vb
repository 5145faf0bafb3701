Imports System.Windows.Forms
Imports Xunit

Public Class InstallerTests
    ' Install as installutil drives it (the host in bin/, InstallUtil.exe, hands the installer its parameters
    ' as given and keeps its state, nested, in HyperVManagementSuiteInstaller.InstallState beside the
    ' installer, which is beside the programs; here the program is the test runner); 008 then finds the
    ' folders there, their case kept.
    <Fact>
    Public Sub InstalledDataFolderIsFoundByTheSuite()
        Dim dataDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "HvsInst Data" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dataDir)
        Dim start As New ProcessStartInfo("mono", "InstallUtil.exe /target=/opt/Suite ""/appdata=" & dataDir & """ HyperVManagementSuiteInstaller.dll") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False}
        Using p As Process = Process.Start(start)
            p.WaitForExit()
        End Using
        Dim strState As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HyperVManagementSuiteInstaller.InstallState")
        Dim strBeside As String = IO.Path.Combine(Application.StartupPath, "HyperVManagementSuiteInstaller.InstallState")
        IO.File.Move(strState, strBeside)
        Try
            Assert.Equal("/opt/Suite", Hyper_V_Suite_Common.mGlob.RetrieveDataFromInstallState("ProgramFiles"))
            Assert.Equal(dataDir, Hyper_V_Suite_Common.mGlob.RetrieveDataFromInstallState("ProgramData"))
        Finally
            IO.File.Delete(strBeside)
            IO.Directory.Delete(dataDir)
        End Try
    End Sub
End Class
