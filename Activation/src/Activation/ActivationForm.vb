' Dialog that activates the product either from a pasted license key or from a license file in a
' chosen folder. On load it fills an info box from a text file, reads the current license type and
' type code from the config file, and shows the product ID. The Load handler sets strPasswdType,
' which decides the branch cmdOk_Click takes. Results reach the caller through DialogResult and
' the shared bPasswordOk flag.
Imports Microsoft.VisualBasic.Compatibility

Namespace Activation

Friend Class ActivationForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Chooses the branch in cmdOk_Click; assigned "USE_CONFIG_PASSWORD" in the Load handler.
	''' </summary>
	Private strPasswdType As String

	Private Sub cmdBrowseFilePath_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowseFilePath.Click
		Dim strRes As String
		' The form's handle is passed as the owner window; an empty result leaves the current path
		' unchanged.
		strRes = ActivateDlg(Handle.ToInt32)
		If strRes <> "" Then
			txtFilePath.Text = strRes
		End If
	End Sub

	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Clears the shared flag so the caller sees the dialog as not passed.
		bPasswordOk = False
		Me.Close()
	End Sub

	Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
		' Under On Error Resume Next, a failure inside a called routine does not stop the handler;
		' it continues with whatever intActivationCode then holds.
		On Error Resume Next
		Dim intActivationCode As Integer
		Dim strMsg As String, strLicKey As String

		If strPasswdType = "USE_CONFIG_PASSWORD" Then
			strLicKey = Me.txtFirst.Text.Trim
			If String.IsNullOrEmpty(strLicKey) Then
				MsgBox("Enter a valid license key.", MsgBoxStyle.Information, gstrProductLongName)
				' Abort marks an empty key, unlike Cancel, which marks a key that failed
				' activation.
				Me.DialogResult = System.Windows.Forms.DialogResult.Abort
				Exit Sub
			End If

			ActivateProduct_common(gstrProductShortName, gstrProductVersion, "USE_CONFIG_PASSWORD", strLicKey, intActivationCode)

			' Any nonzero code counts as success and maps to OK; zero maps to Cancel.
			If intActivationCode Then
				Me.DialogResult = System.Windows.Forms.DialogResult.OK
			Else
				Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
			End If
			bPasswordOk = True
			Me.Close()
			Exit Sub
		Else
			If txtFilePath.Text <> "" Then
				' The leading backslash supplies the separator, so a folder C:\Lic becomes C:\Lic\
				' followed by the short name and the fixed suffix.
				gstrProductDestConfigFileName = "\" & gstrProductShortName & "Fennodex.cfg"

				' Clearing Err means only an error raised by the File.Exists check gets prepended
				' to the message.
				Err.Clear()
				If Not System.IO.File.Exists(txtFilePath.Text & gstrProductDestConfigFileName) Then
					strMsg = "Ensure the given path is valid and contains the product license file."
					If Err.Description <> "" Then
						strMsg = Err.Description & vbCrLf & strMsg
					End If
					MsgBox(strMsg, MsgBoxStyle.Exclamation, gstrProductLongName)
					Exit Sub
				Else
					ActivateProduct_common(gstrProductShortName, gstrProductVersion, "USE_LICENSE_FILE", txtFilePath.Text, intActivationCode)
					Me.Close()
				End If
			Else
				MsgBox("Specify a valid path that contains the product license file.", MsgBoxStyle.Exclamation, gstrProductLongName)
			End If
		End If
	End Sub

	Private Sub GetOrderServerInfotest()
		Call ShellExecute(Me.Handle.ToInt32, "Open", "IExplore.exe", strPurchaseUrl, "", 3)
	End Sub

	Private Sub ActivationForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Text = "Activate " & gstrProductLongName

		cmdOk.Text = "&Activate"

		strPasswdType = "USE_CONFIG_PASSWORD"
		bPasswordOk = False

		LoadActivateInfoFile(gstrActivateInfoFileName)

		SetAppPath_common(gszAppPath)

		Dim typeCode As String
		Dim strLicenseType As String

		Dim strLicenseMode As String

		typeCode = ""
		strLicenseType = ""
		strLicenseMode = ""

		' typeCode, strLicenseType and strLicenseMode are passed in to be filled; they are preset
		' to empty so a value that is not filled stays empty.
		GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, gstrProductShortName, gstrProductVersion, "", "", "", "", "", "", typeCode, strLicenseType, "", New Short, "", "", "", "", "", "", "", "", "", "", "", "", strLicenseMode)
		Me.lblLicenseType.Text = "License Type: "
		lblLicenseType.Text = lblLicenseType.Text & strLicenseType

		' An empty license type selects wording that also offers extending the evaluation.
		If strLicenseType = "" Then
			lblRegisterDesc.Text = "To register the software or to extend the evaluation period, enter or browse a valid path that contains the license file."
		Else
			lblRegisterDesc.Text = "To register the software, enter or browse a valid path that contains the license file."
		End If

		If typeCode = "Multi License" Then
			lblPID.Text = "Not applicable"
		Else
			lblPID.Text = GetIDFromCFG_common(gstrProductShortName, gstrProductVersion)
		End If

		' The ID is shown in txtPID at the label's position instead of in the hidden label.
		lblPID.Visible = False
		Me.txtPID.Text = Me.lblPID.Text

		Me.txtPID.Left = Me.lblPID.Left

		' Replaces whichever description was chosen above.
		lblRegisterDesc.Text = "To activate the software, copy and paste the license key in the textbox below:"
	End Sub

	Private Sub lblSampleLicenseKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSampleLicenseKey.Click
		Dim frmSample As LicenseForm2
		frmSample = New LicenseForm2
		frmSample.gstrShowOption = "SHOW_SAMPLELICENSEKEY"
		frmSample.ShowDialog()
		frmSample.Close()
		frmSample.gstrShowOption = "NONE"
		frmSample = Nothing
	End Sub

	Private Sub lblSampleLicenseKey_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lblSampleLicenseKey.MouseMove
		Dim Button As Short = CShort(eventArgs.Button \ &H100000)
		Dim Shift As Short = CShort(System.Windows.Forms.Control.ModifierKeys \ &H10000)
		Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
		Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
		lblSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Hand
		lblSampleLicenseKey.Cursor = System.Windows.Forms.Cursors.Default
	End Sub

	''' <summary>
	''' Reads the file line by line into txtActivateInfo, adding CRLF after each line. A missing
	''' file or a read error exits early and leaves the box editable and possibly partly filled.
	''' </summary>
	Sub LoadActivateInfoFile(ByVal strFileName As String)
		On Error Resume Next
		Dim strLine As String

		txtActivateInfo.ReadOnly = False
		txtActivateInfo.Text = ""

		If Not System.IO.File.Exists(strFileName) Then Exit Sub

		' Uses the fixed file number 1.
		FileOpen(1, strFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
		If Err.Number > 0 Then Exit Sub

		Do Until EOF(1)
			strLine = LineInput(1)
			If Err.Number > 0 Then Exit Sub
			txtActivateInfo.Text = txtActivateInfo.Text & strLine & vbCrLf
			If Err.Number > 0 Then Exit Sub
		Loop

		FileClose(1)

		' Reached only after a full read, so only a complete text becomes read-only and takes the
		' form's background colour.
		txtActivateInfo.ReadOnly = True
		txtActivateInfo.BackColor = Me.BackColor
	End Sub

End Class
End Namespace
