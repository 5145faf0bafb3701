' Collects the SMTP server, From address and other mail details in a modal dialog, and tells the
' caller through DialogResult whether to use them. The confirm handler checks, in order, that the
' server box is filled, that the From box is filled, and that IsValidMailAddress accepts the From
' text. At the first failure it shows a balloon tip through ShowFormTip and leaves the dialog
' open. The Load handler makes boxes that already hold text read-only before the user sees them.
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Public Class frmAdditionalMailSettings
    ''-------------------------------------------------------------
    ''Purpose: 	Module Constant Declaration for frmAdditionalMailSettings
    ''History: 	None
    ''-------------------------------------------------------------

    Public Const MODULE_NAME As String = "HYPERV-Main-frmAdditionalMailSettings"

    ''-------------------------------------------------------------
    ''Purpose:	Close the dialog after capturing the SMTP Server, From and To and Subject message details
    ''Modified: 	None
    ''Parameter: -
    ''a,b Sender and Event arguments
    ''Return: -
    ''None
    ''-------------------------------------------------------------
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfirmButton.Click
        ' The first failed check shows its tip and exits, so only one message appears per click
        ' and the dialog stays open with no result set.
        If SmtpServerBox.Text.Trim <> "" Then
            If FromBox.Text.Trim <> "" Then
                ' IsValidMailAddress trims its input itself, so From text with leading or trailing
                ' spaces can still pass.
                If IsValidMailAddress(FromBox.Text) = True Then
                    ' Setting DialogResult to OK is what tells the caller to read the boxes; no
                    ' values are stored by this handler itself.
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    ShowFormTip("Enter a valid From address in someone@example.com format.", FromBox)
                    ShowFormTip("Enter a valid From address in someone@example.com format.", FromBox)
                    Exit Sub
                End If
            Else
                ShowFormTip("Enter a value for 'From' address.", FromBox)
                ShowFormTip("Enter a value for 'From' address.", FromBox)
                FromBox.Focus()
                Exit Sub
            End If
        Else
            ShowFormTip("Enter SMTP server name.", SmtpServerBox)
            ShowFormTip("Enter SMTP server name.", SmtpServerBox)
            SmtpServerBox.Focus()
            Exit Sub
        End If
    End Sub

    ''-------------------------------------------------------------
    ''Purpose: 		Close the dialog without capturing the values.
    ''Modified: 	None
    ''Parameter: 	-
    ''a,b Sender and Event arguments
    ''Return : 		-
    ''None
    ''-------------------------------------------------------------
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelActionButton.Click
        ' Cancel tells the caller to ignore whatever was typed into the boxes.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''-------------------------------------------------------------
    ''Purpose: 		Displays the tooltip.
    ''Modified: 	None
    ''Parameter: 	-
    ''msg-Message to be displayed
    ''wnd-Control to display the tooltip
    ''Return : 		-
    ''None
    ''-------------------------------------------------------------
    Public Sub ShowFormTip(ByVal msg As String, ByVal wnd As IWin32Window)
        ' The single Infotip component is reused for every message, so each call sets the icon,
        ' title and balloon style again before showing msg next to the control passed as wnd.
        With Me.Infotip
            Call .GetToolTip(wnd)
            .ToolTipIcon = ToolTipIcon.Info
            .ToolTipTitle = "E-mail"
            .ShowAlways = False
            .IsBalloon = True
            .Show(msg, wnd)
        End With
    End Sub


    ''-------------------------------------------------------------
    ''Purpose:	Load event of the frmAdditionalMailSettings
    ''Modified: 	None
    ''Parameter: -
    ''a,b Sender and Event arguments
    ''Return: -
    ''None
    ''-------------------------------------------------------------
    Private Sub frmAdditionalMailSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A box that already holds text at load, presumably filled by the caller before
            ' showing the form, becomes read-only so that value cannot be edited; an empty box
            ' stays editable.
            If SmtpServerBox.Text.Trim <> "" Then
                SmtpServerBox.ReadOnly = True
            Else
                SmtpServerBox.ReadOnly = False
            End If
            If FromBox.Text.Trim <> "" Then
                FromBox.ReadOnly = True
            Else
                FromBox.ReadOnly = False
            End If
            ' ToBox is never made read-only here: prefilled text only gets a white background, and
            ' an empty box is left editable.
            If ToBox.Text.Trim <> "" Then
                ToBox.BackColor = Color.White
            Else
                ToBox.ReadOnly = False
            End If

        Catch ex As Exception
            ' Any error is logged under this module and method name rather than raised, so the
            ' form still opens.
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "frmAdditionalMailSettings_Load")
        End Try
    End Sub

    ''-------------------------------------------------------------
    ''Purpose: 		check the given email address is valid or invalid
    ''Modified: 	None
    ''Parameter: 	-
    ''EmailAddress-email to be validated
    ''Return : 		-
    ''True if the address is valid, otherwise False
    ''-------------------------------------------------------------
    Public Function IsValidMailAddress(ByVal EmailAddress As String) As Boolean
        ' The flag starts False, and every Exit Function below leaves through the Finally block
        ' that returns it, so each early exit means the address is rejected.
        Dim blnMailAddressValidationFlag As Boolean = False
        Dim EmailAddressParts() As String = {}
        Try
            If Not String.IsNullOrEmpty(EmailAddress) Then
                EmailAddress = EmailAddress.Trim
                ' Text without an @ skips all further checks and is rejected.
                If EmailAddress.Contains("@") = True Then
                    If EmailAddress.StartsWith(".") = True Then
                        Exit Function
                    End If
                    If EmailAddress.EndsWith(".") = True Then
                        Exit Function
                    End If
                    If EmailAddress.Contains("..") = True Then
                        Exit Function
                    End If
                    If EmailAddress.StartsWith("@") = True Then
                        Exit Function
                    End If
                    If EmailAddress.EndsWith("@") = True Then
                        Exit Function
                    End If
                    EmailAddressParts = EmailAddress.Split("@"c)
                    If EmailAddressParts.GetUpperBound(0) > 1 Then
                        Exit Function
                    Else
                        If EmailAddressParts(1).Contains(".") = True Then
                            If EmailAddressParts(1).StartsWith("-") = True Then
                                Exit Function
                            End If
                            If EmailAddressParts(0).EndsWith(".") = True Then
                                Exit Function
                            End If
                            blnMailAddressValidationFlag = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception during the checks is logged, and the address is treated as invalid.
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidMailAddress")
            blnMailAddressValidationFlag = False
        Finally
            IsValidMailAddress = blnMailAddressValidationFlag
        End Try
    End Function

End Class
End Namespace
