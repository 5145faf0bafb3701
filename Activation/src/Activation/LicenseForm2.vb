' A dialog that, depending on gstrShowOption set before it loads, either shows a sample-key
' picture stretched over the client area or reads the licence file named by LicenseManager line by
' line into a read-only text box.
Imports Microsoft.VisualBasic.Compatibility

Namespace Activation
Friend Partial Class LicenseForm2
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Read only by the Load handler, so it must be set before the form is shown; any value other
	''' than SHOW_SAMPLELICENSEKEY loads the licence file.
	''' </summary>
	Public gstrShowOption As String
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Me.Close()
	End Sub
	Private Sub frmLicense_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		On Error Resume Next

		tbLicense.Visible = True
		imgSampleLicenseKey.Visible = False
		If gstrShowOption = "SHOW_SAMPLELICENSEKEY" Then
            Me.Text = "How to copy license key"
            Me.Height = VB6.TwipsToPixelsY(3600)
            Me.Width = VB6.TwipsToPixelsX(6100)
            tbLicense.Visible = False
			imgSampleLicenseKey.Visible = True
			imgSampleLicenseKey.Left = tbLicense.Left
			' The client width is converted to twips, trimmed by 70 twips and converted back, so
			' the picture ends roughly 4 to 5 pixels short at 15 twips per pixel.
			imgSampleLicenseKey.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(Me.ClientRectangle.Width) - 70)
			imgSampleLicenseKey.Top = tbLicense.Top
            imgSampleLicenseKey.Height = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(Me.ClientRectangle.Height) - 70)
		Else
			LoadLicenseFile((LicenseManager.gstrLicenseFileName))
		End If
	End Sub
	''' <summary>
	''' The About dialog's view: the licence file rather than the sample-key picture.
	''' </summary>
	Public Sub ShowLicenseAgreement()
		gstrShowOption = "NONE"
	End Sub
	Public Sub LoadLicenseFile(ByVal strFileName As String)
		On Error Resume Next
		Dim strLine As String

		' The box is made writable while filling and set read-only again only after the read loop
		' ends.
		tbLicense.ReadOnly = False
		tbLicense.Text = ""


		'check if file exist
		If System.IO.File.Exists(strFileName) = False Then
			Exit Sub
		End If

		FileOpen(1, strFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
		' Because errors are resumed, Err is checked after each step to stop reading early.
		If Err().Number > 0 Then Exit Sub

		While Not EOF(1)
			strLine = LineInput(1)
			If Err().Number > 0 Then Exit While

			' Each line gets a CRLF appended, so the text ends with a line break.
			tbLicense.Text = tbLicense.Text & strLine & vbCrLf
			If Err().Number > 0 Then Exit While
		End While

		FileClose(1)
		tbLicense.ReadOnly = True
	End Sub
End Class
End Namespace
