''' <summary>
''' The forest connections, with the adding of a new one.
''' </summary>
Public Class frmForestManager
    Inherits Form

    Private dgConnectEntries As New DataGridView

    Public Sub New()
        Dim cmdAdd As New Button With {.Text = "Add..."}
        Dim cmdClose As New Button With {.Text = "Close", .DialogResult = DialogResult.OK}
        LayoutGrid(Me, "Forest connections", New Size(480, 280), dgConnectEntries, New String() {"forestDCName", "forestUserName", "forestPassword", "forestConnectionStatus"}, cmdAdd, cmdClose)
        CancelButton = cmdClose
        AddHandler cmdAdd.Click, Sub() ADConnectionManager.MakeNewForestConnection(dgConnectEntries)
        AddHandler Load, Sub() ADConnectionManager.LoadExistingForestConnection(dgConnectEntries)
    End Sub

End Class
