Imports System.Collections
Imports System.Configuration.Install
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms
Imports Xunit

Public Class InstallerTests
    ' Install as installutil drives it (parameters in the Context; the installer's state kept, nested, in
    ' HyperVManagementSuiteInstaller.InstallState beside the program); 008 then finds the data folder there.
    <Fact>
    Public Sub InstalledDataFolderIsFoundByTheSuite()
        Dim dataDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsinst" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dataDir)
        Dim installer As New Hyper_V_Suite_Installer.ProductInstaller()
        installer.Context = New InstallContext(Nothing, {"target=/opt/suite", "appdata=" & dataDir})
        Dim nested As New Hashtable()
        installer.Install(nested)
        Assert.Equal("/opt/suite", nested("ProgramFiles"))

        Dim strState As String = IO.Path.Combine(Application.StartupPath, "HyperVManagementSuiteInstaller.InstallState")
        Using fs As New IO.FileStream(strState, IO.FileMode.Create)
            Dim saved As New Hashtable From {{"_reserved_nestedSavedStates", New IDictionary() {nested}}}
            Call New SoapFormatter().Serialize(fs, saved)
        End Using
        Try
            Assert.Equal(dataDir, Hyper_V_Suite_Common.mGlob.RetrieveDataFromInstallState("ProgramData"))
        Finally
            IO.File.Delete(strState)
        End Try
    End Sub
End Class
