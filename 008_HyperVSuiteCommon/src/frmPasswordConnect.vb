''' <summary>
''' Asks for the password of a user whose password for a domain (or a forest's domain controller)
''' is neither stored nor known yet. The caller reads txtPassword after OK.
''' </summary>
Public Class frmPasswordConnect
    Inherits Form

    Friend txtPassword As New TextBox With {.UseSystemPasswordChar = True, .Width = 260}
    Private lblPrompt As New Label With {.AutoSize = True}
    Private strServer As String
    Private strUser As String

    Public Property IsForestEnum As Boolean

    Public Sub New(ByVal strServerName As String, ByVal strUserName As String)
        strServer = strServerName
        strUser = strUserName
        LayoutDialog(Me, GStr_MsgCap, New Size(300, 130), True, lblPrompt, txtPassword)
    End Sub

    Private Sub frmPasswordConnect_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblPrompt.Text = "Enter the password of '" & strUser & "' for the " & IIf(IsForestEnum, "domain controller", "domain") & " '" & strServer & "':"
    End Sub

End Class
