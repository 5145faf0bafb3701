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
	
	Public strContents As String
	Dim strAgreementRead As String = "I have read and understood the terms of the license agreement."
	
End Class
End Namespace
