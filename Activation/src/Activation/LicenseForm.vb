Option Strict Off
Option Explicit On

Namespace Activation
''' <summary>
''' Controls and layout live in the designer partial of this class.
''' </summary>
Friend Class LicenseForm
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Keep the leading and trailing spaces in these text fragments.
	''' </summary>
	Dim strYouAreOnDay As String = "You are on day "
	Dim strOfYour As String = " of your "
	Dim strDayEvaluationPeriod As String = " day evaluation period"
	Dim strOf As String = " of "
	Dim strDay As String = " day"
	Dim strEvaluationExpired As String = "Your evaluation period has expired"
	
	''' <summary>
	''' Load reads this value, so it must be set before the form is shown. If it is empty or
	''' Nothing, the label's designer text is used instead.
	''' </summary>
	Public strContents As String
	Dim strAgreementRead As String = "I have read and understood the terms of the license agreement."
	
	Private Sub LicenseForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' When gbExceed is True, the expired message replaces the day count. The agreement text
		' and the closing sentence are still appended below.
		If gbExceed Then
			lblLicenseAgreement.Text = strEvaluationExpired
		Else
			' Option Strict Off lets the numbers join the text directly. For example, gnStart 3
			' and gnTotal 30 give "You are on day 3 of your 30 day evaluation period".
			lblLicenseAgreement.Text = strYouAreOnDay & gnStart & strOfYour & gnTotal & strDayEvaluationPeriod
		End If
		' Blank lines separate the status line, the agreement text and the closing sentence. IIf
		' evaluates both of its branches, but that is harmless here because both are plain reads.
		lblLicenseAgreement.Text = lblLicenseAgreement.Text & vbCrLf & vbCrLf & IIf(strContents <> "", strContents, lblContents.Text) & vbCrLf & vbCrLf & strAgreementRead
	End Sub
	
	' Evaluation reads gbOkFlag and gbActivateFullVersion once the form has closed.
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		gbOkFlag = True
		Me.Close()
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		gbOkFlag = False
		Me.Close()
	End Sub
	
	Private Sub cmdActivateFullVersion_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdActivateFullVersion.Click
		Dim frmActivate As New ActivationForm
		' Only an OK result from the activation dialog closes this form. Any other result leaves
		' it open for another choice.
		If frmActivate.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			' Setting gbOkFlag to False stops this path from counting as plain acceptance. Only
			' gbActivateFullVersion marks the activation.
			gbOkFlag = False
			gbActivateFullVersion = True
			Me.Close()
		End If
	End Sub
	
	Private Sub cmdPurchase_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPurchase.Click
		System.Diagnostics.Process.Start(strPurchaseUrl)
	End Sub
	
	Private Sub cmdLicense_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLicense.Click
		Dim frmLicense As New LicenseForm2
		frmLicense.ShowLicenseAgreement()
		' ShowLicenseAgreement runs before ShowDialog, which blocks until that form closes.
		frmLicense.ShowDialog()
	End Sub
	
End Class
End Namespace
