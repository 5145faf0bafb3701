''' <summary>
''' The domain connections, for a domain that could not be bound silently: the user adds a
''' connection or connects the selected one (which leaves its credentials in ServerEnumUserName
''' and ServerEnumPassword), then closes with OK.
''' </summary>
Public Class frmConnectionManager
    Inherits Form

    Private dgConnectEntries As New DataGridView

    Public Property DomainToProcess As String = String.Empty

    Public Sub New()
        Dim cmdAdd As New Button With {.Text = "Add..."}
        Dim cmdConnect As New Button With {.Text = "Connect"}
        Dim cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        LayoutGrid(Me, "Domain connections", New Size(560, 300), dgConnectEntries, New String() {"DomainName", "UserName", "Password", "ConnectionStatus", "ForestName"}, cmdAdd, cmdConnect, cmdOK, cmdCancel)
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        AddHandler cmdAdd.Click, Sub() ADConnectionManager.MakeNewConnection(dgConnectEntries)
        AddHandler cmdConnect.Click, Sub() ADConnectionManager.ShowProcessStatus("LDAPCONNECTION", dgConnectEntries)
    End Sub

    Private Sub frmConnectionManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ADConnectionManager.LoadExistingConnection(dgConnectEntries)
        For Each objRow As DataGridViewRow In dgConnectEntries.Rows
            objRow.Selected = String.Equals(CStr(objRow.Cells("DomainName").Value), DomainToProcess, StringComparison.InvariantCultureIgnoreCase)
        Next
    End Sub

End Class
