Imports System.Management
Imports Hyper_V_Suite_Common
Imports Xunit

' Host jobs of 008 against the Hyper-V host stand-in (stubs/Management), which serves the sample inventory
' beside the assemblies (bin/HyperVInventory.xml): HV01 is Windows Server 2008 R2 (root\virtualization),
' HV02 2012 R2 (root\virtualization\v2); DC01 is no inventory host, so it is unreachable over WMI.
Public Class HyperVHostTests
    Private Const User As String = "HVLAB\Administrator"
    Private Const Password As String = "HvLab#2024"

    ' The host's OS version picks the namespace in which its own "Hosting Computer System" entry is found.
    <Fact>
    Public Sub HostingComputerSystemIsFoundInTheNamespaceOfItsVersion()
        Assert.True(mGlob.IsHostingComputerSystem("HV01", User, Password))
        Assert.True(mGlob.IsHostingComputerSystem("HV02", User, Password))
        Assert.False(mGlob.IsHostingComputerSystem("DC01", User, Password))
    End Sub

    <Fact>
    Public Sub VMListLeavesOutTheHost()
        Assert.Equal(New String() {"WEB01", "SQL01", "APP01"}, mGlob.GetVMList("HV01", User, Password).ToArray())
    End Sub

    <Fact>
    Public Sub VirtualMachineGUIDIsTheNameOfTheVMWithThatElementName()
        Dim scope As New ManagementScope("\\HV02\root\virtualization\v2")
        Assert.Equal("A1F2E3D4-C5B6-47A8-9B0C-1D2E3F405162", mGlob.VirtualMachineGUID("FILE01", scope))
        Assert.Equal("", mGlob.VirtualMachineGUID("NOSUCHVM", scope))
    End Sub

    ' Win32_PingStatus: a host that replies gives status 0; a name that does not resolve has no status code,
    ' which the check stores as 11003.
    <Fact>
    Public Sub PingCheckGivesTheStatusCodeOfTheReply()
        Dim status As Integer, errorInfo As Object = Nothing
        Assert.True(ADConnectionManager.IsHostAvailable("HV02", status, errorInfo))
        Assert.Equal(0, status)
        Assert.True(ADConnectionManager.IsHostAvailable("OLDHV", status, errorInfo))
        Assert.Equal(11003, status)
    End Sub
End Class
