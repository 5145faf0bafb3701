' Password dialog that edits the m_strPassword field of the ScheduleInfo object passed in through
' TaskInfo. The value "." stands for "no password": Cancel writes it, and on first activation it
' makes both boxes start empty. Any other stored value pre-fills both boxes. OK writes back only
' when both boxes match. TaskInfo must be set before the form is shown, because activation and
' both buttons use m_TaskPWD.
Namespace App.Scheduling.UI
Friend Class PasswordForm

    Public WriteOnly Property TaskInfo() As Pelvera.Hyper_V.UI.ScheduleInfo
        Set(ByVal Value As Pelvera.Hyper_V.UI.ScheduleInfo)
            m_TaskPWD = Value
        End Set
    End Property

    Public m_TaskPWD As Pelvera.Hyper_V.UI.ScheduleInfo
    ''' <summary>
    ''' Makes the Activated handler fill the boxes only once, not each time the form regains focus.
    ''' </summary>
    Dim MVarFormActivated As Boolean

    Private Sub cmdcancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdcancel.Click
        ' Cancel overwrites any earlier password with the "." marker.
        m_TaskPWD.m_strPassword = "."
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If txtPassword.Text = txtCfmPassword.Text Then
            m_TaskPWD.m_strPassword = txtPassword.Text
            Me.Close()
        Else
            MsgBox("Password and confirm password must be same", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
        End If
    End Sub

    Private Sub frmPassword_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If MVarFormActivated = False Then
            If txtCfmPassword.Text.Length <= 0 Then
                cmdOK.Enabled = False
            End If
            MVarFormActivated = True

            ' Pre-filling both boxes with the same stored text fires TextChanged, which re-enables
            ' OK.
            If m_TaskPWD.m_strPassword = "." Then
                txtPassword.Text = ""
                txtCfmPassword.Text = ""
            Else
                txtPassword.Text = m_TaskPWD.m_strPassword
                txtCfmPassword.Text = txtPassword.Text
            End If
        End If
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged, txtCfmPassword.TextChanged
        ' Checks only the box that just changed, so OK can be enabled while the other box is
        ' empty. The mismatch check in cmdOK_Click catches that case.
        If sender.Text.Length > 0 Then
            cmdOK.Enabled = True
        Else
            cmdOK.Enabled = False
        End If
    End Sub
End Class
End Namespace
