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

    ' The forest hvlab.test holds its root domain and the child child.hvlab.test. Once its domains are added through
    ' its domain controller (as "Add domains from forest" does), the forest list shows the forest once, choosing it
    ' lists both of its domains, and the connection table names the forest for each.
    <Fact>
    Public Sub AForestsDomainsAreListedUnderTheForest()
        Dim dataPath As String = mGlob.CommonAppDataPath
        mGlob.CommonAppDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "hvsforest" & Guid.NewGuid.ToString("N"))).FullName
        ProductConfiguration.ConfigurationManager.ProductConfig.CommonAppPath = mGlob.CommonAppDataPath
        ProductConfiguration.ConfigurationManager.Serialize()
        ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB
        Dim dh As New Hyper_V_Suite_Reporter_Analyzer.DataHandler With {.GStr_Path = mGlob.CurrentPath("", True)}
        IO.Directory.CreateDirectory(dh.GStr_Path)
        dh.CheckDb("ServerList")
        Dim forests As New Windows.Forms.ComboBox, domains As New Windows.Forms.ComboBox
        Try
            ADConnectionManager.GetADDomainListUsingContextFromForest(False, False, "hvlab.test", "HVLAB\Administrator", Password, False)
            ADConnectionManager.GetDomainsandForestComboAD(forests, False, False, "", False)
            ADConnectionManager.GetDomainsForSelectedForestComboAD("hvlab.test", domains, False, False, "", False)
            Assert.Equal({"hvlab.test"}, forests.Items.Cast(Of String)())
            Assert.Equal({"CHILD", "HVLAB"}, domains.Items.Cast(Of String)().OrderBy(Function(d) d))
            Assert.Equal("hvlab.test", ADConnectionManager.ConnectionTable.Rows.Find("CHILD")("Forest Name"))
        Finally
            ADConnectionManager.ConnectionTable.Clear()
            mGlob.CommonAppDataPath = dataPath
        End Try
    End Sub
End Class
