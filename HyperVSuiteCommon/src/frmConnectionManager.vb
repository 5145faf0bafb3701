''' <summary>
''' The domain connections, for a domain that could not be bound silently: the user adds a
''' connection or connects the selected one (which leaves its credentials in ServerEnumUserName
''' and ServerEnumPassword), then closes with OK.
''' </summary>
Public Class frmConnectionManager

    Public Property DomainToProcess As String = String.Empty

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        ADConnectionManager.MakeNewConnection(dgConnectEntries)
    End Sub

    Private Sub cmdConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdConnect.Click
        ADConnectionManager.ShowProcessStatus("LDAPCONNECTION", dgConnectEntries)
    End Sub

    Private Sub frmConnectionManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ADConnectionManager.LoadExistingConnection(dgConnectEntries)
        For Each objRow As DataGridViewRow In dgConnectEntries.Rows
            objRow.Selected = String.Equals(CStr(objRow.Cells("DomainName").Value), DomainToProcess, StringComparison.InvariantCultureIgnoreCase)
        Next
    End Sub

End Class
