Imports Pelvera.DirectoryServices

Namespace DirectorySearch
''' <summary>
''' The e-mail dialog that Mailer.ShowEmailDialog and ShowEmailDialogForMDB open. It takes the SMTP server, sender,
''' recipients, subject, body, attachment format and zip option, then exports the report and mails it the way the
''' scheduled send does. OK closes it only once the mail is sent; Cancel sends nothing.
''' </summary>
Friend Class EmailSettingsDialog

    Public Property IsevalPeriod As Boolean
    Public Property EValRecordCount As Integer
    Public Property ErrorLogFileName As String
    Public Property ExportPath As String
    Public Property ReportName As String
    Public Property ProductLongName As String
    Public Property ProductShortName As String
    Public Property ProductShortVersion As String
    ''' <summary>
    ''' Seeds the SMTP server box on load; after a successful send it is overwritten with the value
    ''' the Mailer reports, so the caller can read back the server that was used.
    ''' </summary>
    Public Property SMTPServerName As String
    ''' <summary>
    ''' Follows the same round trip as SMTPServerName: it is shown in the From box, then replaced
    ''' from the Mailer on success.
    ''' </summary>
    Public Property FromAddress As String
    Public Property ReportHeaders As List(Of MailHeader)
    Public Property exportQuery As String
    Public Property AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode
    Public Property DatabaseName As String
    Public Property sqlserverName As String
    Public Property sqluserName As String
    Public Property sqluserpassword As String
    ''' <summary>
    ''' Chooses the send path in OK_Button_Click. False exports through the SQL connection
    ''' properties above; True exports from the MDB file or file list.
    ''' </summary>
    Public Property IsMDBDatabase As Boolean
    Public Property MDBFileName As String
    ''' <summary>
    ''' When set, this list is used in place of MDBFileName; MDBFileName is used only when this is
    ''' Nothing.
    ''' </summary>
    Public Property lstMDBFiles As List(Of String)
    Public Property lstQuery As List(Of String)
    ''' <summary>
    ''' The dialog never reads this or the highlight and ACL-comparison properties after it. They
    ''' are handed unchanged to whichever send method runs.
    ''' </summary>
    Public Property IsHighLightNeeded As Boolean
    Public Property ItemstoHighlightwithColor As Dictionary(Of String, String)
    Public Property ColumnKey As String
    Public Property ItemstoHiglight As List(Of String)
    Public Property PermissionstoHighLight As List(Of String)
    Public Property AccountstoHighlight As List(Of String)
    Public Property IsCompareACLs As Boolean
    Public Property ItemstoHighlightwithBackColor As Dictionary(Of String, String)
    Public Property ColumnName As String
    Public Property Legends As String

    ''' <summary>
    ''' Fills the editable fields from the caller's properties, and the subject defaults to the
    ''' report name. Recipients and body are not pre-filled here.
    ''' </summary>
    Private Sub EmailSettingsDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        SMTPServerTextBox.Text = SMTPServerName
        FromTextBox.Text = FromAddress
        SubjectTextBox.Text = ReportName
        ' Selects the first attachment format, so a format is chosen before the user changes
        ' anything.
        FormatComboBox.SelectedIndex = 0
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Passed to the send method and appended to the failure warning, so any delivery detail it
        ' holds reaches the user.
        Dim strDeliveryStatus As String = String.Empty
        Dim MailStatus As EMailStaus
        ' Builds a new Mailer on each OK click. It takes the trimmed server and sender from the
        ' text boxes, not from the properties.
        Dim objMailer As New Mailer(ProductLongName, ProductShortName, ProductShortVersion, ReportName, ExportPath, ErrorLogFileName, IsevalPeriod, EValRecordCount, SMTPServerTextBox.Text.Trim, FromTextBox.Text.Trim)
        ' Headers are optional; a Nothing list just adds none.
        If ReportHeaders IsNot Nothing Then
            For Each header As MailHeader In ReportHeaders
                objMailer.AddReportHeader(header.Header_Name, header.Header_Value)
            Next
        End If
        ' The wait cursor covers the export and send, which run synchronously on the UI thread.
        Me.Cursor = Cursors.WaitCursor
        If Not IsMDBDatabase Then
            MailStatus = objMailer.SendMailInScheduleMode(ToTextBox.Text.Trim, SubjectTextBox.Text, BodyTextBox.Text, FormatComboBox.Text, ZipCheckBox.Checked, exportQuery, AuthenticationMode, DatabaseName, sqlserverName, sqluserName, sqluserpassword, strDeliveryStatus, IsHighLightNeeded, ItemstoHighlightwithColor, ColumnKey, ItemstoHiglight, PermissionstoHighLight, AccountstoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends)
        ElseIf lstMDBFiles IsNot Nothing Then
            MailStatus = objMailer.SendMailInScheduleModeUsingMDB(ToTextBox.Text.Trim, SubjectTextBox.Text, BodyTextBox.Text, FormatComboBox.Text, ZipCheckBox.Checked, exportQuery, lstMDBFiles, strDeliveryStatus, IsHighLightNeeded, ItemstoHighlightwithColor, ColumnKey, ItemstoHiglight, PermissionstoHighLight, AccountstoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
        Else
            ' With no file list, this makes the same MDB call but passes the single MDBFileName.
            MailStatus = objMailer.SendMailInScheduleModeUsingMDB(ToTextBox.Text.Trim, SubjectTextBox.Text, BodyTextBox.Text, FormatComboBox.Text, ZipCheckBox.Checked, exportQuery, MDBFileName, strDeliveryStatus, IsHighLightNeeded, ItemstoHighlightwithColor, ColumnKey, ItemstoHiglight, PermissionstoHighLight, AccountstoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
        End If
        Me.Cursor = Cursors.Default
        ' Any status other than Success keeps the dialog open, so the user can correct the fields
        ' and press OK again.
        If MailStatus = EMailStaus.Success Then
            ' These values are copied back from the Mailer, not from the text boxes, so the caller
            ' gets what the send actually used.
            SMTPServerName = objMailer.SMTPServerName
            FromAddress = objMailer.FromAddress
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show("The e-mail could not be sent. " & strDeliveryStatus, ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Closes without touching SMTPServerName or FromAddress, so the caller keeps the values it
    ''' passed in.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
End Namespace
