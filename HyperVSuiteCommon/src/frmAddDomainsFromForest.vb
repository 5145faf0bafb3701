''' <summary>
''' Adds the domains of a forest to the domain connections: binds to a domain controller of the
''' forest and lists the forest's domains into tblADDomains and the connection table.
''' </summary>
Public Class frmAddDomainsFromForest
    Inherits frmForestEnumeration

    Public Sub New()
        Text = "Add domains from forest"
    End Sub

    Protected Overrides Function SaveForestConnection(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean
        ADConnectionManager.GetADDomainListUsingContextFromForest(False, False, strDCName, strUserName, strPassword, chkConnectas.Checked)
        Return True
    End Function

End Class
