Imports System.Collections
Imports System.Configuration.Install
Imports Xunit

Public Class InstallerTests
    ' Drives the installer class as installutil does: parameters in the Context, Install then Commit.
    <Fact>
    Public Sub InstallStoresTargetAndDataFolders()
        Dim dataDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvsinst" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dataDir)
        Dim installer As New Hyper_V_Suite_Installer.ProductInstaller()
        installer.Context = New InstallContext(Nothing, {"target=/opt/suite", "appdata=" & dataDir})
        Dim state As New Hashtable()
        installer.Install(state)
        Assert.Equal("/opt/suite", state("ProgramFiles"))
        Assert.Equal(dataDir, state("ProgramData"))
    End Sub
End Class
