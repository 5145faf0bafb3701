' Provides the export page of a WPF UI: the email checkbox switches the mail panel and the
' compress option on and off, a mail-settings dialog reads and writes the shared mail fields in
' mGlob, a recipient picker appends chosen names to the To box, and a shell folder browser fills
' the export path. The mail dialog's To field and the page's To box are copied both ways, so both
' stay in step after an OK.
Imports System.Windows.Controls


Namespace Pelvera.Hyper_V.UI
Partial Public Class pgExport
    Inherits System.Windows.Controls.Page
    ''' <summary>
    ''' Its Mode picks which branch the mail-settings handler takes; only the value "Create" routes
    ''' to the branch that fills blanks from previous settings.
    ''' </summary>
    Private objSched As New ScheduledTask

    Public Sub New()
        InitializeComponent()
        AddHandler CheckNameButton.Click, AddressOf btncheckname
    End Sub

#Region "<Event Handlers>"
    Private Sub chkExport_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ExportCheckBox.Checked

    End Sub

    ''' <summary>
    ''' One dialog instance lives as long as the page, so text left in it from an earlier opening is
    ''' still there next time; the Create branch's blank checks depend on that.
    ''' </summary>
    Private frmAddAdditionalDetails As New frmAdditionalMailSettings

    Private additionalobj As New frmAdditionalMailSettings
    Private Sub cmdAdditionalSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AdditionalSettingsButton.Click
        Dim lngResult As System.Windows.Forms.DialogResult
        Try
            If objSched.Mode <> "Create" Then
                frmAddAdditionalDetails.SmtpServerBox.Text = Hyper_V_Suite_Common.mGlob.strmailserver
                frmAddAdditionalDetails.FromBox.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
                frmAddAdditionalDetails.SubjectBox.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
                frmAddAdditionalDetails.MailBodyBox.Text = Hyper_V_Suite_Common.mGlob.strmailbody
                frmAddAdditionalDetails.ToBox.Text = ToAddressBox.Text.Trim
                lngResult = frmAddAdditionalDetails.ShowDialog
                If lngResult = System.Windows.Forms.DialogResult.OK Then
                    Hyper_V_Suite_Common.mGlob.strmailbody = frmAddAdditionalDetails.MailBodyBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailsubject = frmAddAdditionalDetails.SubjectBox.Text
                    Hyper_V_Suite_Common.mGlob.strfromaddress = frmAddAdditionalDetails.FromBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailserver = frmAddAdditionalDetails.SmtpServerBox.Text
                    ToAddressBox.Text = frmAddAdditionalDetails.ToBox.Text.Trim

                End If
            Else

                ' If either the server or the sender is blank, the two boxes' text is handed to
                ' GetPreviousSettings to be filled in.
                If frmAddAdditionalDetails.SmtpServerBox.Text = "" Or frmAddAdditionalDetails.FromBox.Text = "" Then
                    mGlob.GetPreviousSettings(frmAddAdditionalDetails.SmtpServerBox.Text, frmAddAdditionalDetails.FromBox.Text)
                End If
                ' If either is still blank, all four fields fall back to the shared values, so the
                ' body and subject are only overwritten in this case.
                If frmAddAdditionalDetails.SmtpServerBox.Text = "" Or frmAddAdditionalDetails.FromBox.Text = "" Then
                    frmAddAdditionalDetails.MailBodyBox.Text = Hyper_V_Suite_Common.mGlob.strmailbody
                    frmAddAdditionalDetails.SubjectBox.Text = Hyper_V_Suite_Common.mGlob.strmailsubject
                    frmAddAdditionalDetails.FromBox.Text = Hyper_V_Suite_Common.mGlob.strfromaddress
                    frmAddAdditionalDetails.SmtpServerBox.Text = Hyper_V_Suite_Common.mGlob.strmailserver
                End If
                ' The dialog always opens with the page's current To list, trimmed.
                frmAddAdditionalDetails.ToBox.Text = ToAddressBox.Text.Trim

                lngResult = frmAddAdditionalDetails.ShowDialog
                ' Only OK copies the dialog back to the shared fields and the To box; any other
                ' result leaves them as they were.
                If lngResult = System.Windows.Forms.DialogResult.OK Then
                    Hyper_V_Suite_Common.mGlob.strmailbody = frmAddAdditionalDetails.MailBodyBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailsubject = frmAddAdditionalDetails.SubjectBox.Text
                    Hyper_V_Suite_Common.mGlob.strfromaddress = frmAddAdditionalDetails.FromBox.Text
                    Hyper_V_Suite_Common.mGlob.strmailserver = frmAddAdditionalDetails.SmtpServerBox.Text
                    ToAddressBox.Text = frmAddAdditionalDetails.ToBox.Text.Trim

                End If

            End If
        Catch ex As Exception
            ' Inside this Catch, Err still holds the exception's number and text, so the failure
            ' is logged rather than shown.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ScheduleExport", "cmdAdditionalSettings_Click")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Opens the directory picker on the user's domain and adds the names chosen to the To box,
    ''' separated by ";". Finish resolves names without "@" to e-mail addresses in the directory.
    ''' </summary>
    Private Sub btncheckname(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim objPicker As New Global.DirectorySearch.RecipientPickerDialog(System.Environment.UserDomainName, String.Empty, "Recipients", String.Empty, String.Empty, String.Empty, "Select Recipients", "Select the mail recipients the report is mailed to.", 0)
            If objPicker.ShowDialog = System.Windows.Forms.DialogResult.OK AndAlso objPicker.RecipientObjectsInfo IsNot Nothing Then
                For Each objRecipient In objPicker.RecipientObjectsInfo
                    ' A trailing ";" is trimmed and a separator is added only if the box is not
                    ' empty; for example "a; " becomes "a", then "a;b", while an empty box simply
                    ' becomes "b".
                    ToAddressBox.Text = ToAddressBox.Text.Trim.TrimEnd(";"c) & IIf(ToAddressBox.Text.Trim = "", "", ";") & objRecipient.Name
                Next
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ScheduleExport", "btncheckname")
        End Try
    End Sub

    Private Sub chkEmail_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles EmailCheckBox.Checked
        ' The mail fields and the compress option are usable only while email is checked.
        EmailPanel.IsEnabled = True
        CompressCheckBox.IsEnabled = True
    End Sub
    Private Sub chkEmail_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles EmailCheckBox.Unchecked
        EmailPanel.IsEnabled = False
        CompressCheckBox.IsEnabled = False
    End Sub

    Private Sub btnbrowsepath(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles BrowsePathButton.Click

        On Error Resume Next
        Dim sFolderName As String
        Dim lngOwner As Integer = 0
        sFolderName = ActivateDlg(lngOwner)
        ' An empty result means the browser was cancelled or found no path, so the current path is
        ' kept.
        If sFolderName <> "" Then
            ExportPathBox.Text = sFolderName
        End If
    End Sub
    ''' <summary>
    ''' Builds the owner and flags, shows the shell folder browser and turns the returned item
    ''' pointer into a path string; it returns "" when nothing was chosen.
    ''' </summary>
    Public Function ActivateDlg(ByRef hWindow As Integer)
        Dim PidlPtr As Integer
        Dim BrowseInfo As Hyper_V_Suite_Common.mGlob.BrowseInfo
        Dim sFolder As String
        Dim iPos As Short
        sFolder = ""
        With BrowseInfo
            .hWndOwner = hWindow
            .ulFlags = Hyper_V_Suite_Common.mGlob.BIF_RETURNONLYFSDIRS
        End With
        PidlPtr = mGlob.SHBrowseForFolder(BrowseInfo)
        ' A zero pointer means the user cancelled, and sFolder stays "".
        If PidlPtr Then
            ' The shell writes the path into a caller buffer, so 260 null characters, the usual
            ' Windows path limit, are set aside first.
            sFolder = New String(Chr(0), 260)
            mGlob.SHGetPathFromIDList(PidlPtr, sFolder)
            ' The shell allocated the item list, so the caller must free it.
            mGlob.CoTaskMemFree(PidlPtr)
            ' The path ends at the first null, so with "C:\Data" in the buffer iPos is 8 and Left
            ' keeps the first 7 characters.
            iPos = InStr(sFolder, Chr(0))
            If iPos Then sFolder = Left(sFolder, iPos - 1)
        End If
        ActivateDlg = sFolder
    End Function

End Class
End Namespace
