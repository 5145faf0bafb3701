Imports Hyper_V_Suite_Common
Imports Xunit

' Domain jobs of 008 against the directory stand-in (stubs/DirectoryServices: slapd with the seed forest
' hvlab.test behind the bind-name proxy on 127.0.0.1:389), which .ci/run starts; the setup starts it too.
Public Class DirectoryTests
    Private Const Password As String = "HvLab#2024"

    Public Sub New()
        Dim script As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", "DirectoryServices", "start-slapd.sh")
        Using p As Process = Process.Start(New ProcessStartInfo("sh", """" & script & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ' A forest's domains are known by their NetBIOS names, read from the crossRefs of cn=Partitions on the
    ' forest's domain controller (found by the DC locator, which must answer first: without it the lookup
    ' goes serverless and shows its error in a message box) with the connection's credentials.
    <Fact>
    Public Sub ForestDomainsHaveTheirNetBiosNames()
        Assert.Equal("\\hvlab.test", mGlob.GetPDCName("hvlab.test"))
        Assert.Equal("CHILD", ADConnectionManager.GetNetBiosDomainName("child.hvlab.test", "hvlab.test", "HVLAB\Administrator", Password))
        Assert.Equal("HVLAB", ADConnectionManager.GetNetBiosDomainName("hvlab.test", "hvlab.test", "HVLAB\Administrator", Password))
    End Sub

    ' A domain-level bind with the domain's administrator succeeds: the entry of the domain comes back, and so
    ' does True.
    <Fact>
    Public Sub DomainBindReturnsItsEntryAndSuccess()
        Dim objEntry As System.DirectoryServices.DirectoryEntry = Nothing
        Assert.True(ADConnectionManager.OpenLDAPBinding("hvlab.test", "HVLAB\Administrator", Password, objEntry))
        Assert.False(String.IsNullOrEmpty(objEntry.Path))
    End Sub

    ' A domain connection saved with its profile is made again by the background reconnection (columns Is
    ' LogonContext, User Name, Is Credential Saved of the connection table) and is then marked Connected.
    <Fact>
    Public Sub SavedDomainConnectionIsMadeAgainInTheBackground()
        ProfileManagment.AddProfile("HVLAB\hvance", Password)
        ADConnectionManager.SaveInConnectionTable(Nothing, "HVLAB", "hvlab.test", 0, False, "HVLAB\hvance", True, "Not Connected", "", True)
        ADConnectionManager.ConnectUsingInVisibleMode()
        Assert.Equal("Connected", ADConnectionManager.ConnectionTable.Rows.Find("HVLAB")("Connection Status"))
    End Sub
End Class
