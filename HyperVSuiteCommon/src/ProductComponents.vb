Imports System.Runtime.InteropServices

' The product's own COM components that the parts create by ProgId; they hand on to what
' Utilities already does over the NetAPI (browser service) and the Jet or SQL back end.

Namespace Global.HyperVSuiteSupport
    ''' <summary>
    ''' Fills the domain and server tables of the inventory from the browser service, and reads a
    ''' computer's NetBIOS names.
    ''' </summary>
    <ProgId("HyperVSuiteSupport.ARKInfo")>
    Public Class ARKInfo
        Public Property ErrorLogFileName As String
        Public Property IsMDB As Boolean
        Public Property rsSQLConnct As Object
        Public Property WindowHWND As Integer

        ''' <summary>
        ''' Returns 0 when the domains were written to tblDomains, else the error number.
        ''' </summary>
        Public Function GetDomainList(ByVal strDatabasePath As String) As Integer
            Return Hyper_V_Suite_Common.Utilities.GetDomainList(strDatabasePath)
        End Function

        ''' <summary>
        ''' Returns 1 when the domain's servers were written to tblServers, 0 when not.
        ''' </summary>
        Public Function GetComputersInDomain(ByVal strDomainName As String, ByVal strDatabasePath As String, Optional ByVal lngServerType As Integer = 0) As Integer
            Return Hyper_V_Suite_Common.Utilities.GetComputersInDomain(strDomainName, strDatabasePath, IIf(IsMDB, "Select * from [tblServers]", "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]"))
        End Function

        ''' <summary>
        ''' Returns 0 on success, -1 on an exception, else the NetAPI error.
        ''' </summary>
        Public Function GetNETBIOSName(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal blnShowConnectAsDlg As Boolean,
                                       ByRef strNetbiosComputerName As String, ByRef strNetbiosDomainName As String, ByRef strMessage As String) As Integer
            Try
                Return Hyper_V_Suite_Common.Utilities.GetNetBiosNameEX(WindowHWND, strComputerName, strUserName, strPassword, blnShowConnectAsDlg, strNetbiosDomainName, strNetbiosComputerName, strMessage)
            Catch ex As Exception
                strMessage = ex.Message
                Return -1
            End Try
        End Function
    End Class
End Namespace

Namespace Global.HyperVSuiteAuditorRPT
    ''' <summary>
    ''' Finds a domain's domain controller for the reports.
    ''' </summary>
    <ProgId("HyperVSuiteAuditorRPT.ARKStandardReports")>
    Public Class ARKStandardReports
        Public Property WndHandle As Integer
        Public Property ErrorLogFileName As String
        Public Property DBFileName As String
        Public Property IsMDB As Boolean

        Public Sub GetDCName(ByVal strDomainName As String, ByVal strServerName As String, ByRef strDCName As String)
            strDCName = Hyper_V_Suite_Common.Utilities.GetDCName(strServerName, strDomainName)
        End Sub
    End Class
End Namespace

Namespace Global.HyperVDomainScannerHelper
    ''' <summary>
    ''' Lists the browser service's domains, and a domain's computers of the given OS types.
    ''' </summary>
    <ProgId("HyperVDomainScannerHelper.ScanProfileHelper")>
    Public Class ScanProfileHelper
        Public Property ErrorLogFileName As String

        Public Sub GetComputerList(ByVal strDomainName As String, ByRef intCount As Integer, ByRef arrComputers As Object, ByVal intOSTypeMask As Integer)
            Dim lstComputers As New List(Of String)
            Hyper_V_Suite_Common.Utilities.GetComputersCollectionsInDomain(strDomainName, lstComputers, intOSTypeMask)
            arrComputers = lstComputers.ToArray()
            intCount = lstComputers.Count
        End Sub

        Public Function GetDomainList(ByRef arrDomains As Object, ByRef intCount As Integer) As Boolean
            Dim lstDomains As New List(Of String)
            GetDomainList = Hyper_V_Suite_Common.Utilities.GetDomainsCollections(lstDomains)
            arrDomains = lstDomains.ToArray()
            intCount = lstDomains.Count
        End Function
    End Class
End Namespace
