''' <summary>
''' Asks for the password of a user whose password for a domain (or a forest's domain controller)
''' is neither stored nor known yet. The caller reads txtPassword after OK.
''' </summary>
Public Class frmPasswordConnect

    Private strServer As String
    Private strUser As String

    Public Property IsForestEnum As Boolean

    Public Sub New(ByVal strServerName As String, ByVal strUserName As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        strServer = strServerName
        strUser = strUserName
    End Sub

    Private Sub frmPasswordConnect_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblPrompt.Text = "Enter the password of '" & strUser & "' for the " & IIf(IsForestEnum, "domain controller", "domain") & " '" & strServer & "':"
    End Sub

End Class
