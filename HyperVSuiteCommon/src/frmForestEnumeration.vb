''' <summary>
''' Adds or edits a forest connection: a domain controller of the forest, and the current logon or
''' a stored user profile to bind to it with.
''' </summary>
Public Class frmForestEnumeration

    ''' <summary>
    ''' Passed unchanged to SaveInForestConnectionTable; the form's own edit-mode checks read
    ''' ConnectInfo.OperationMode instead.
    ''' </summary>
    Public Property OperationMode As Integer
    ''' <summary>
    ''' When this is Nothing, or its mode is not Edit, the form opens empty to add a forest.
    ''' </summary>
    Public Property ConnectInfo As ForestConnectSelInfo

    Private Sub frmForestEnumeration_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        LoadExistingProfiles(cboUserName)
        ' In Edit mode the domain controller name is shown read-only, so an edit cannot point the
        ' entry at another controller.
        If ConnectInfo IsNot Nothing AndAlso ConnectInfo.OperationMode = frmEnumeration.Mode.Edit Then
            Text = "Edit forest"
            txtDCName.Text = ConnectInfo.DCName
            txtDCName.ReadOnly = True
            chkConnectas.Checked = ConnectInfo.Connect
            cboUserName.Text = ConnectInfo.UserName
            chkStoreApplet.Checked = ConnectInfo.StoreApplet
        End If
        ' Runs the handler directly so the credential fields match the checkbox even when loading
        ' changed nothing and no CheckedChanged event fired.
        chkConnectas_CheckedChanged(sender, e)
    End Sub

    Private Sub chkConnectas_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkConnectas.CheckedChanged
        cboUserName.Enabled = Not chkConnectas.Checked
        txtPassword.Enabled = Not chkConnectas.Checked
        chkStoreApplet.Enabled = Not chkConnectas.Checked
    End Sub

    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboUserName.SelectedIndexChanged
        ' Only a name that matches a stored profile fills in the password; any other name leaves
        ' the password field unchanged.
        If ProfileManagment.IsProfileExists(cboUserName.Text) Then txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text)
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim strDCName As String = txtDCName.Text.Trim()
        ' IIf evaluates both branches, so the text box is trimmed even when the current logon name
        ' is used.
        Dim strUserName As String = IIf(chkConnectas.Checked, My.User.Name, cboUserName.Text.Trim())
        Dim strPassword As String = IIf(chkConnectas.Checked, String.Empty, txtPassword.Text.Trim())
        Try
            ' Checks run in order: DC name, then account format (skipped for the current logon),
            ' then the binding; any failure leaves DialogResult unset and the dialog open.
            If String.IsNullOrEmpty(strDCName) Then
                MessageBox.Show(Me, "Enter a domain controller name.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf Not chkConnectas.Checked AndAlso Not IsValidAccountName(strUserName) Then
                MessageBox.Show(Me, "Enter a valid user name in domain\username format.", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf ADConnectionManager.MakeForestBinding(strDCName, strUserName, strPassword, chkConnectas.Checked, Me) Then
                ' A profile is stored only after a successful binding, and never for the current
                ' logon.
                If chkStoreApplet.Checked AndAlso Not chkConnectas.Checked Then ProfileManagment.AddProfile(strUserName, strPassword)
                ' The dialog closes with OK only when this returns True; derived forms override
                ' it.
                If SaveForestConnection(strDCName, strUserName, strPassword) Then
                    DialogResult = DialogResult.OK
                End If
            End If
        Catch ex As Exception
            ' An exception is logged under this form's Name, and the dialog stays open.
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-" & Name, "cmdOK_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the binding to the domain controller has succeeded.
    ''' </summary>
    Protected Overridable Function SaveForestConnection(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean
        Return ADConnectionManager.SaveInForestConnectionTable(Me, strDCName, OperationMode, chkConnectas.Checked, strUserName, chkStoreApplet.Checked, "Connected", strPassword, ConnectInfo IsNot Nothing AndAlso ConnectInfo.OperationMode = frmEnumeration.Mode.Edit)
    End Function

End Class
