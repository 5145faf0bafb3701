''' <summary>
''' The forest connections, with the adding of a new one.
''' </summary>
Public Class frmForestManager

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        ADConnectionManager.MakeNewForestConnection(dgConnectEntries)
    End Sub

    Private Sub frmForestManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ADConnectionManager.LoadExistingForestConnection(dgConnectEntries)
    End Sub

End Class
