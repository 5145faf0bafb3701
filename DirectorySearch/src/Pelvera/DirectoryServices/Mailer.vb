' Wraps report e-mailing for the directory search product: interactive settings dialogs, scheduled
' sends that render a report and attach it, and plain sends without attachments. The constructors
' fix the product text, the export and report settings, and whether a report is attached
' (_HasOptions). The public ShowEmailDialog* methods hand all of that state to EmailSettingsDialog
' and copy the chosen SMTP server and sender back into the instance. The SendMailInScheduleMode*
' methods forward to the private non-interactive senders, which check settings, render the report
' into a timestamped folder, locate the file and call SendEmail. SendEmail goes through
' SendEmailMessage, which builds the MIME message, sends it over SMTP and reports errors through a
' ByRef string.
Imports System.DirectoryServices
Imports System.IO
Imports System.Net.Mail
Imports DirectorySearch

Namespace Pelvera.DirectoryServices
Public Class Mailer

    ''' <summary>
    ''' Passed as the module argument on every WriteToLogFile call, so each log entry from this
    ''' class carries this name, including its leading space.
    ''' </summary>
    Private Const Module_Name As String = " Pelvera.DirectoryServices.Mailer"

    ''' <summary>
    ''' Set by the report constructors and forwarded to the dialog and the report renderer together
    ''' with _EvalRecordCount; this class never reads it for its own decisions.
    ''' </summary>
    Private _ISeValVersion As Boolean
    Private _EvalRecordCount As Integer
    ''' <summary>
    ''' Log file used by every error path here and passed on to the dialog, the renderer and the zip
    ''' helper; every constructor sets it.
    ''' </summary>
    Private _ErrorLogFileName As String
    ''' <summary>
    ''' Root folder for rendered reports. Each non-interactive send renders into a subfolder named
    ''' by the current time, and the files are looked up under it.
    ''' </summary>
    Private _ExportPath As String
    ''' <summary>
    ''' Becomes the attachment's base file name. The non-interactive senders overwrite it with ':',
    ''' '/' and '=' replaced by '-', so the change persists for later calls on the same instance.
    ''' </summary>
    Private _ReportName As String
    Private _ProductShortVersion As String
    Private _ProductShortName As String
    Private _ProductLongName As String
    ''' <summary>
    ''' Read as the sender's precondition and replaced by the dialog's value whenever a settings
    ''' dialog closes without Cancel.
    ''' </summary>
    Private _SMTPServerName As String
    Private _FromAddress As String
    ''' <summary>
    ''' Stays Nothing until AddReportHeader first adds an entry, so the dialog and the renderer may
    ''' receive Nothing when no headers were added.
    ''' </summary>
    Private _ReportHeaders As List(Of MailHeader)
    ''' <summary>
    ''' True means a report is rendered and attached when sending. Only the six-argument constructor
    ''' (server, sender, log file) sets it False, and that selects the attachment-free path in both
    ''' the senders and SendEmailMessage.
    ''' </summary>
    Private _HasOptions As Boolean = True

    ''' <summary>
    ''' Report constructor without mail settings. The SMTP server and sender stay Nothing until the
    ''' properties are set or a dialog returns them; until then a scheduled send only logs and
    ''' returns None.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer)
        _ProductLongName = ProductLongName
        _ProductShortName = ProductShortName
        _ProductShortVersion = ProductShortVersion
        _ReportName = ReportName
        _ExportPath = ExportPath
        _ErrorLogFileName = ErrorLogFileName
        _ISeValVersion = ISeValVersion
        _EvalRecordCount = evalRecordCount
    End Sub

    ''' <summary>
    ''' The server name is taken ByRef but only read, so the caller's variable is never written
    ''' back.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer, ByRef SMTPServerName As String)
        _ProductLongName = ProductLongName
        _ProductShortName = ProductShortName
        _ProductShortVersion = ProductShortVersion
        _ReportName = ReportName
        _ExportPath = ExportPath
        _ErrorLogFileName = ErrorLogFileName
        _ISeValVersion = ISeValVersion
        _EvalRecordCount = evalRecordCount
        _SMTPServerName = SMTPServerName
    End Sub

    ''' <summary>
    ''' Mail-only constructor. Report name, export path and evaluation fields stay unset and
    ''' _HasOptions becomes False, so sends from this instance carry only subject and body.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal SMTPServerName As String, ByVal FromAddress As String, ByVal ErrorLogFileName As String)
        _ProductLongName = ProductLongName
        _ProductShortName = ProductShortName
        _ProductShortVersion = ProductShortVersion
        _ErrorLogFileName = ErrorLogFileName
        _FromAddress = FromAddress
        _SMTPServerName = SMTPServerName
        _HasOptions = False
    End Sub

    ''' <summary>
    ''' Full constructor with both mail settings, which lets a scheduled send proceed without
    ''' showing the dialog first. The ByRef parameters are only read.
    ''' </summary>
    Public Sub New(ByVal ProductLongName As String, ByVal ProductShortName As String, ByVal ProductShortVersion As String, ByVal ReportName As String, ByVal ExportPath As String, ByVal ErrorLogFileName As String, ByVal ISeValVersion As Boolean, ByVal evalRecordCount As Integer, ByRef SMTPServerName As String, ByRef FromAddress As String)
        _ProductLongName = ProductLongName
        _ProductShortName = ProductShortName
        _ProductShortVersion = ProductShortVersion
        _ReportName = ReportName
        _ExportPath = ExportPath
        _ErrorLogFileName = ErrorLogFileName
        _ISeValVersion = ISeValVersion
        _EvalRecordCount = evalRecordCount
        _SMTPServerName = SMTPServerName
        _FromAddress = FromAddress
    End Sub

    ''' <summary>
    ''' Reads and writes the same field that the dialogs update and the non-interactive senders
    ''' check before doing any work.
    ''' </summary>
    Public Property SMTPServerName() As String
        Get
            Return _SMTPServerName
        End Get
        Set(ByVal value As String)
            _SMTPServerName = value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            Return _FromAddress
        End Get
        Set(ByVal value As String)
            _FromAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one name/value pair to the headers handed to the dialog and the report renderer. The
    ''' list is created on first use. Calls with an empty or Nothing name or value are ignored
    ''' silently, and duplicates are kept in order.
    ''' </summary>
    Public Sub AddReportHeader(ByVal HeaderName As String, ByVal HeaderValue As String)
        Try
            If (Not String.IsNullOrEmpty(HeaderName)) AndAlso (Not String.IsNullOrEmpty(HeaderValue)) Then
                If _ReportHeaders Is Nothing Then _ReportHeaders = New List(Of MailHeader)
                _ReportHeaders.Add(New MailHeader(HeaderName, HeaderValue))
            End If
        Catch ex As Exception
            ' Any exception is logged and swallowed, so callers get no signal that a header was
            ' not added.
            DirectoryHelper.WriteToLogFile(Module_Name, "AddReportHeader", ex.Message, _ErrorLogFileName, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the e-mail settings dialog for a report drawn from a SQL Server query. It returns
    ''' Cancel, Success, or Failure if an exception occurs; None is only the initial value. All
    ''' highlighting options are passed through untouched for the dialog to use.
    ''' </summary>
    Public Function ShowEmailDialog(ByVal exportQuery As String, ByVal Authenticationmode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal DatabaseName As String, ByVal sqlservername As String, ByVal sqluserName As String, ByVal sqluserpassword As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "") As EMailStaus
        ' Assigning the function name sets the return value that the later branches overwrite.
        ShowEmailDialog = EMailStaus.None
        Try
            ' The dialog receives every setting through properties before ShowDialog, so all
            ' assignments must come before that call.
            Dim dlgUI As New EmailSettingsDialog
            With dlgUI
                .IsevalPeriod = _ISeValVersion
                .EValRecordCount = _EvalRecordCount
                .ErrorLogFileName = _ErrorLogFileName
                .ExportPath = _ExportPath
                .ReportName = _ReportName
                .ProductLongName = _ProductLongName
                .ProductShortName = _ProductShortName
                .ProductShortVersion = _ProductShortVersion
                .SMTPServerName = _SMTPServerName
                .FromAddress = _FromAddress
                ' The header list is handed over by reference when it exists, so entries the
                ' dialog might add would also be seen by this instance.
                .ReportHeaders = _ReportHeaders
                .exportQuery = exportQuery
                .AuthenticationMode = Authenticationmode
                .DatabaseName = DatabaseName
                .sqlserverName = sqlservername
                .sqluserName = sqluserName
                .sqluserpassword = sqluserpassword
                ' False tells the dialog to use the SQL server, database and credential fields
                ' instead of an MDB file.
                .IsMDBDatabase = False
                .IsHighLightNeeded = IsHighlightNeeded
                .ItemstoHighlightwithColor = ItemstoHighlightwithColor
                .ColumnKey = Columnkey
                .ItemstoHiglight = ItemstoHiglight
                .PermissionstoHighLight = PermissionstoHighlight
                .AccountstoHighlight = AccounttoHighlight
                .IsCompareACLs = IsCompareACLs
                .ItemstoHighlightwithBackColor = ItemstoHighlightwithBackColor
                .ColumnName = ColumnName
                .Legends = Legends
                ' Only Cancel counts as cancellation. Any other result, such as OK or closing
                ' through another button, is treated as success.
                If .ShowDialog = DialogResult.Cancel Then
                    ShowEmailDialog = EMailStaus.Cancel
                Else
                    ' Copying the dialog's server and sender back here lets later
                    ' SendMailInScheduleMode calls on this instance use the values the user just
                    ' entered.
                    _SMTPServerName = .SMTPServerName
                    _FromAddress = .FromAddress
                    ShowEmailDialog = EMailStaus.Success
                End If
                ' Disposed before the With block ends, so the dialog's window resources are freed
                ' on both the Cancel and the success branch.
                dlgUI.Dispose()
            End With
        Catch EX As Exception
            ' The log entry records the method as "ShowCheckNameDialog", so search the log by that
            ' text for failures in this method and in both MDB overloads.
            DirectoryHelper.WriteToLogFile(Module_Name, "ShowCheckNameDialog", EX.Message, _ErrorLogFileName, 0)
            ShowEmailDialog = EMailStaus.Failure
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ShowEmailDialog, but the report data comes from a single MDB file instead of
    ''' SQL Server, and lstQuery lets the dialog receive several queries.
    ''' </summary>
    Public Function ShowEmailDialogForMDB(ByVal exportQuery As String, ByVal MDBFileName As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        ShowEmailDialogForMDB = EMailStaus.None
        Try
            Dim dlgUI As New EmailSettingsDialog
            With dlgUI
                .IsevalPeriod = _ISeValVersion
                .EValRecordCount = _EvalRecordCount
                .ErrorLogFileName = _ErrorLogFileName
                .ExportPath = _ExportPath
                .ReportName = _ReportName
                .ProductLongName = _ProductLongName
                .ProductShortName = _ProductShortName
                .ProductShortVersion = _ProductShortVersion
                .SMTPServerName = _SMTPServerName
                .FromAddress = _FromAddress
                .ReportHeaders = _ReportHeaders
                .exportQuery = exportQuery
                .MDBFileName = MDBFileName
                ' True switches the dialog to the MDB source, so the SQL connection properties are
                ' left unset.
                .IsMDBDatabase = True
                .IsHighLightNeeded = IsHighlightNeeded
                .ItemstoHighlightwithColor = ItemstoHighlightwithColor
                .ColumnKey = Columnkey
                .ItemstoHiglight = ItemstoHiglight
                .PermissionstoHighLight = PermissionstoHighlight
                .AccountstoHighlight = AccounttoHighlight
                .IsCompareACLs = IsCompareACLs
                .ItemstoHighlightwithBackColor = ItemstoHighlightwithBackColor
                .ColumnName = ColumnName
                .Legends = Legends
                .lstQuery = lstQuery
                If .ShowDialog = DialogResult.Cancel Then
                    ShowEmailDialogForMDB = EMailStaus.Cancel
                Else
                    _SMTPServerName = .SMTPServerName
                    _FromAddress = .FromAddress
                    ShowEmailDialogForMDB = EMailStaus.Success
                End If
                dlgUI.Dispose()
            End With
        Catch EX As Exception
            DirectoryHelper.WriteToLogFile(Module_Name, "ShowCheckNameDialog", EX.Message, _ErrorLogFileName, 0)
            ShowEmailDialogForMDB = EMailStaus.Failure
        End Try
    End Function

    ''' <summary>
    ''' Overload for several MDB files. It differs from the single-file version only in passing
    ''' lstMDBFiles instead of MDBFileName.
    ''' </summary>
    Public Function ShowEmailDialogForMDB(ByVal exportQuery As String, ByVal lstMDBFiles As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        ShowEmailDialogForMDB = EMailStaus.None
        Try
            Dim dlgUI As New EmailSettingsDialog
            With dlgUI
                .IsevalPeriod = _ISeValVersion
                .EValRecordCount = _EvalRecordCount
                .ErrorLogFileName = _ErrorLogFileName
                .ExportPath = _ExportPath
                .ReportName = _ReportName
                .ProductLongName = _ProductLongName
                .ProductShortName = _ProductShortName
                .ProductShortVersion = _ProductShortVersion
                .SMTPServerName = _SMTPServerName
                .FromAddress = _FromAddress
                .ReportHeaders = _ReportHeaders
                .exportQuery = exportQuery
                .lstMDBFiles = lstMDBFiles
                .lstQuery = lstQuery
                .IsMDBDatabase = True
                .IsHighLightNeeded = IsHighlightNeeded
                .ItemstoHighlightwithColor = ItemstoHighlightwithColor
                .ColumnKey = Columnkey
                .ItemstoHiglight = ItemstoHiglight
                .PermissionstoHighLight = PermissionstoHighlight
                .AccountstoHighlight = AccounttoHighlight
                .IsCompareACLs = IsCompareACLs
                .ItemstoHighlightwithBackColor = ItemstoHighlightwithBackColor
                .ColumnName = ColumnName
                .Legends = Legends
                If .ShowDialog = DialogResult.Cancel Then
                    ShowEmailDialogForMDB = EMailStaus.Cancel
                Else
                    _SMTPServerName = .SMTPServerName
                    _FromAddress = .FromAddress
                    ShowEmailDialogForMDB = EMailStaus.Success
                End If
                dlgUI.Dispose()
            End With
        Catch EX As Exception
            DirectoryHelper.WriteToLogFile(Module_Name, "ShowCheckNameDialog", EX.Message, _ErrorLogFileName, 0)
            ShowEmailDialogForMDB = EMailStaus.Failure
        End Try
    End Function

    ''' <summary>
    ''' Joins queries with " UNION ALL " in list order; for example {"Q1","Q2","Q3"} gives "Q1 UNION
    ''' ALL Q2 UNION ALL Q3". An empty list returns String.Empty, and a Nothing list throws
    ''' NullReferenceException because there is no Try.
    ''' </summary>
    Public Function MakeQueryForMultiple(ByVal lstQuery As List(Of String)) As String
        Dim SQLQuery As String = String.Empty
        For Each query As String In lstQuery
            ' The separator is added only once the text is non-empty, so no leading " UNION ALL "
            ' appears. A leading empty query adds nothing, and the next one also gets no
            ' separator.
            If Not String.IsNullOrEmpty(SQLQuery) Then
                SQLQuery += Space(1) & "UNION ALL" & Space(1)
            End If
            SQLQuery += query
        Next
        Return SQLQuery
    End Function

    ''' <summary>
    ''' Public entry for scheduled SQL Server reports. It only reorders the arguments for
    ''' SendMailInNonInteractiveMode, with the attachment format and zip flag moved after the
    ''' credentials.
    ''' </summary>
    Public Function SendMailInScheduleMode(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal exportQuery As String, ByVal authenticationmode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal DatabaseName As String, ByVal sqlserverName As String, ByVal sqlusername As String, ByVal sqluserPassword As String, Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "") As EMailStaus
        Return SendMailInNonInteractiveMode(ToAddress, MailSubject, MailBodyText, exportQuery, authenticationmode, DatabaseName, sqlserverName, sqlusername, sqluserPassword, AttachmentFormat, IsZipNeed, MailDeliveryStatus, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends)
    End Function

    ''' <summary>
    ''' Short overload for SQL Server reports. It passes an empty attachment format, zipping off and
    ''' default highlighting, so the format given to the renderer and to the attachment name is
    ''' empty.
    ''' </summary>
    Public Function SendMailInScheduleMode(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal strExportQuery As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal strDataBaseName As String, ByVal sqlServerName As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByRef MailDeliveryStatus As String = "") As EMailStaus
        Return SendMailInNonInteractiveMode(ToAddress, MailSubject, MailBodyText, strExportQuery, AuthenticationMode, strDataBaseName, sqlServerName, sqluserName, sqluserPassword, "", False, MailDeliveryStatus)
    End Function

    ''' <summary>
    ''' Scheduled send for a report read from one MDB file. It forwards every argument, including
    ''' lstQuery, to the private MDB sender.
    ''' </summary>
    Public Function SendMailInScheduleModeUsingMDB(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal exportQuery As String, ByVal MDBFileName As String, Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        Return SendMailInNonInteractiveModeUsingMDB(ToAddress, MailSubject, MailBodyText, exportQuery, MDBFileName, AttachmentFormat, IsZipNeed, MailDeliveryStatus, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
    End Function

    ''' <summary>
    ''' Scheduled send over several MDB files. Overload resolution on List(Of String) routes it to
    ''' the multi-file private sender.
    ''' </summary>
    Public Function SendMailInScheduleModeUsingMDB(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal AttachmentFormat As String, ByVal IsZipNeed As Boolean, ByVal exportQuery As String, ByVal lstMDBFiles As List(Of String), Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        Return SendMailInNonInteractiveModeUsingMDB(ToAddress, MailSubject, MailBodyText, exportQuery, lstMDBFiles, AttachmentFormat, IsZipNeed, MailDeliveryStatus, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
    End Function

    ''' <summary>
    ''' Non-interactive send for SQL Server data. Preconditions are checked in order: server, both
    ''' addresses, then (report mode only) the report name. In report mode it renders into
    ''' ExportPath\timestamp, finds the file, mails it and deletes the timestamp folder. The Finally
    ''' always copies the SMTP error text into MailDeliveryStatus.
    ''' </summary>
    Private Function SendMailInNonInteractiveMode(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal strExportQuery As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal strDataBaseName As String, ByVal sqlServerName As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByVal strAttachmentFormat As String = "", Optional ByVal blnIsZipNeeded As Boolean = False, Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "") As EMailStaus
        Dim bRetVal As Boolean
        Dim ErrString As String = String.Empty
        ' Stays None only when the server or address checks fail; each other branch returns
        ' Success or Failure explicitly.
        SendMailInNonInteractiveMode = EMailStaus.None

        Try
            ' If the server name or either address is empty, this only logs and falls through to
            ' End Function. The caller then receives None, not Failure, and MailDeliveryStatus
            ' is left empty.
            If Not String.IsNullOrEmpty(_SMTPServerName) Then
                If (Not String.IsNullOrEmpty(_FromAddress)) And (Not String.IsNullOrEmpty(ToAddress)) Then
                    ' The report and attachment branch; instances built with the mail-only
                    ' constructor go to the Else branch and send text only.
                    If _HasOptions = True Then
                        ' Checked before any folder is created, so a missing report name fails
                        ' without touching the disk.
                        If String.IsNullOrEmpty(_ReportName) Then
                            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", "Report Name cannot be empty.", _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If

                        ' Folder name built from local time as MM-dd-yyyy-HH-mm-ss, e.g.
                        ' "03-07-2024-14-05-09" for that moment, which keeps it free of path
                        ' separators. Two sends in the same second on the same export path share
                        ' one folder.
                        Dim presentFileName As String = Now.ToString("MM") + "-" + Now.ToString("dd") + "-" + Now.ToString("yyyy") + "-" + Now.ToString("HH") + "-" + Now.ToString("mm") + "-" + Now.ToString("ss")
                        ' Replaces characters that cannot appear in Windows file names; for
                        ' example "Users:Active/Group=1" becomes "Users-Active-Group-1". The
                        ' result is written back to the field, so it also feeds the renderer call
                        ' below.
                        _ReportName = _ReportName.Replace(":", "-")
                        _ReportName = _ReportName.Replace("/", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        ' The renderer writes the report into the timestamped folder under the
                        ' export path. Its output location must match the paths built on the next
                        ' two lines for the direct lookup to succeed.
                        DirectoryHelper.ShowReportViewerInNonInteractiveMode(IO.Path.Combine(_ExportPath, presentFileName), strAttachmentFormat, _ProductLongName, _ProductShortVersion, _ProductShortName, _ErrorLogFileName, _ExportPath, _ReportName, _ISeValVersion, _EvalRecordCount, _ReportHeaders, strExportQuery, AuthenticationMode, strDataBaseName, sqlServerName, sqluserName, sqluserPassword, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends)
                        ' Expected file: ExportPath\timestamp\ReportName.format, built with a
                        ' literal backslash, so it assumes Windows paths. The zip path differs
                        ' only by its extension.
                        Dim strAttachmentName As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & "." & strAttachmentFormat
                        Dim strAttachmentNameZip As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & ".zip"
                        ' Runs after rendering and only ensures the root folder exists; the
                        ' timestamp folder itself is not created here.
                        If Not System.IO.Directory.Exists(_ExportPath) Then System.IO.Directory.CreateDirectory(_ExportPath)
                        ' If the renderer used another name or a subfolder, the first file with
                        ' the requested extension anywhere under the timestamp folder is used
                        ' instead. If that folder does not exist, GetFiles throws and the outer
                        ' Catch returns Failure.
                        If Not System.IO.File.Exists(strAttachmentName) Then
                            Dim strTemp() As String
                            strTemp = System.IO.Directory.GetFiles(_ExportPath & "\" & presentFileName, "*." & strAttachmentFormat, IO.SearchOption.AllDirectories)
                            Dim mFilename As String
                            For Each mFilename In strTemp
                                strAttachmentName = mFilename
                                ' Keeps everything up to and including the last dot, drops as many
                                ' characters as the format has, then appends "zip"; for example
                                ' "...\Report.pdf" with format "pdf" becomes "...\Report.zip". If
                                ' no file matches, the loop does nothing and the original names
                                ' remain.
                                strAttachmentNameZip = strAttachmentName.Remove(strAttachmentName.LastIndexOf(".") + 1, strAttachmentFormat.Length) + "zip"
                                Exit For
                            Next
                        End If

                        ' Passing _FromAddress as the last argument makes the display name equal
                        ' the sender address. The zip flag and zip path decide which file
                        ' SendEmailMessage attaches.
                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, strAttachmentFormat, SMTPServerName, strAttachmentName, blnIsZipNeeded, strAttachmentNameZip, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            ' The timestamp folder and everything in it is deleted recursively
                            ' after sending, so rendered reports are not kept. SendEmailMessage
                            ' disposes the attachment first, which releases the file before this
                            ' delete.
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ErrString, _ErrorLogFileName, 0)
                            ' Cleanup also runs on failure. The SMTP error text was already logged
                            ' inside SendEmailMessage and is logged again here.
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Failure
                        End If
                    Else
                        ' Text-only overload: no attachment path and no zip, matching
                        ' SendEmailMessage's _HasOptions check, which skips the attachment block.
                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ErrString, _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If
                    End If
                Else
                    DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", "From/To address cannot be empty.", _ErrorLogFileName, 0)
                End If
            Else
                DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", "SMTP server name cannot be empty.", _ErrorLogFileName, 0)
            End If
        Catch ex As Exception
            ' Catches failures from rendering, the file lookup or the directory delete. ErrString
            ' may still be empty then, so MailDeliveryStatus carries no text for these cases.
            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ex.Message, _ErrorLogFileName, 0)
            Return EMailStaus.Failure
        Finally
            ' Runs on every exit, including the early Return statements, so the ByRef status
            ' always reflects the last SMTP error text or is empty.
            MailDeliveryStatus = ErrString
        End Try
    End Function

    ''' <summary>
    ''' MDB counterpart of SendMailInNonInteractiveMode with the same checks, folder layout, file
    ''' lookup and cleanup. Only the renderer call differs: it takes the MDB file and the optional
    ''' query list instead of SQL connection details.
    ''' </summary>
    Private Function SendMailInNonInteractiveModeUsingMDB(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal strExportQuery As String, ByVal strMDBFileName As String, Optional ByVal strAttachmentFormat As String = "", Optional ByVal blnIsZipNeeded As Boolean = False, Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        Dim bRetVal As Boolean
        Dim ErrString As String = String.Empty
        SendMailInNonInteractiveModeUsingMDB = EMailStaus.None

        Try
            If Not String.IsNullOrEmpty(_SMTPServerName) Then
                If (Not String.IsNullOrEmpty(_FromAddress)) And (Not String.IsNullOrEmpty(ToAddress)) Then
                    If _HasOptions = True Then
                        If String.IsNullOrEmpty(_ReportName) Then
                            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", "Report Name cannot be empty.", _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If

                        Dim presentFileName As String = Now.ToString("MM") + "-" + Now.ToString("dd") + "-" + Now.ToString("yyyy") + "-" + Now.ToString("HH") + "-" + Now.ToString("mm") + "-" + Now.ToString("ss")
                        _ReportName = _ReportName.Replace(":", "-")
                        _ReportName = _ReportName.Replace("/", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        ' Renders from the single MDB file. When lstQuery is given, it is passed
                        ' on for the renderer to use.
                        DirectoryHelper.ShowReportViewerInNonInteractiveModeUsingMDB(IO.Path.Combine(_ExportPath, presentFileName), strAttachmentFormat, _ProductLongName, _ProductShortVersion, _ProductShortName, _ErrorLogFileName, _ExportPath, _ReportName, _ISeValVersion, _EvalRecordCount, _ReportHeaders, strExportQuery, strMDBFileName, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
                        Dim strAttachmentName As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & "." & strAttachmentFormat
                        Dim strAttachmentNameZip As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & ".zip"
                        If Not System.IO.Directory.Exists(_ExportPath) Then System.IO.Directory.CreateDirectory(_ExportPath)
                        If Not System.IO.File.Exists(strAttachmentName) Then
                            Dim strTemp() As String
                            strTemp = System.IO.Directory.GetFiles(_ExportPath & "\" & presentFileName, "*." & strAttachmentFormat, IO.SearchOption.AllDirectories)
                            Dim mFilename As String
                            For Each mFilename In strTemp
                                strAttachmentName = mFilename
                                strAttachmentNameZip = strAttachmentName.Remove(strAttachmentName.LastIndexOf(".") + 1, strAttachmentFormat.Length) + "zip"
                                Exit For
                            Next
                        End If

                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, strAttachmentFormat, SMTPServerName, strAttachmentName, blnIsZipNeeded, strAttachmentNameZip, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ErrString, _ErrorLogFileName, 0)
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Failure
                        End If
                    Else
                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", ErrString, _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If
                    End If
                Else
                    DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", "From/To address cannot be empty.", _ErrorLogFileName, 0)
                End If
            Else
                DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", "SMTP server name cannot be empty.", _ErrorLogFileName, 0)
            End If
        Catch ex As Exception
            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ex.Message, _ErrorLogFileName, 0)
            Return EMailStaus.Failure
        Finally
            MailDeliveryStatus = ErrString
        End Try
    End Function

    ''' <summary>
    ''' Multi-file MDB variant. Apart from passing lstMDBFiles to the renderer, it follows the
    ''' single-file version step for step, including writing the sanitized report name back to the
    ''' field.
    ''' </summary>
    Private Function SendMailInNonInteractiveModeUsingMDB(ByVal ToAddress As String, ByVal MailSubject As String, ByVal MailBodyText As String, ByVal strExportQuery As String, ByVal lstMDBFiles As List(Of String), Optional ByVal strAttachmentFormat As String = "", Optional ByVal blnIsZipNeeded As Boolean = False, Optional ByRef MailDeliveryStatus As String = "", Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As EMailStaus
        Dim bRetVal As Boolean
        Dim ErrString As String = String.Empty
        SendMailInNonInteractiveModeUsingMDB = EMailStaus.None

        Try
            If Not String.IsNullOrEmpty(_SMTPServerName) Then
                If (Not String.IsNullOrEmpty(_FromAddress)) And (Not String.IsNullOrEmpty(ToAddress)) Then
                    If _HasOptions = True Then
                        If String.IsNullOrEmpty(_ReportName) Then
                            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", "Report Name cannot be empty.", _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If

                        Dim presentFileName As String = Now.ToString("MM") + "-" + Now.ToString("dd") + "-" + Now.ToString("yyyy") + "-" + Now.ToString("HH") + "-" + Now.ToString("mm") + "-" + Now.ToString("ss")
                        _ReportName = _ReportName.Replace(":", "-")
                        _ReportName = _ReportName.Replace("/", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        _ReportName = _ReportName.Replace("=", "-")
                        ' Overload resolution on List(Of String) picks the renderer that accepts
                        ' several MDB files.
                        DirectoryHelper.ShowReportViewerInNonInteractiveModeUsingMDB(IO.Path.Combine(_ExportPath, presentFileName), strAttachmentFormat, _ProductLongName, _ProductShortVersion, _ProductShortName, _ErrorLogFileName, _ExportPath, _ReportName, _ISeValVersion, _EvalRecordCount, _ReportHeaders, strExportQuery, lstMDBFiles, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName, Legends, lstQuery)
                        Dim strAttachmentName As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & "." & strAttachmentFormat
                        Dim strAttachmentNameZip As String = _ExportPath & "\" & presentFileName & "\" & _ReportName & ".zip"
                        If Not System.IO.Directory.Exists(_ExportPath) Then System.IO.Directory.CreateDirectory(_ExportPath)
                        If Not System.IO.File.Exists(strAttachmentName) Then
                            Dim strTemp As String()
                            ' Same fallback search as the other senders, recursive under the
                            ' timestamp folder for the requested extension.
                            strTemp = System.IO.Directory.GetFiles(_ExportPath & "\" & presentFileName, "*." & strAttachmentFormat, System.IO.SearchOption.AllDirectories)
                            Dim mFilename As String
                            For Each mFilename In strTemp
                                strAttachmentName = mFilename
                                strAttachmentNameZip = strAttachmentName.Remove(strAttachmentName.LastIndexOf(".") + 1, strAttachmentFormat.Length) + "zip"
                                Exit For
                            Next
                        End If

                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, strAttachmentFormat, SMTPServerName, strAttachmentName, blnIsZipNeeded, strAttachmentNameZip, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ErrString, _ErrorLogFileName, 0)
                            If System.IO.Directory.Exists(_ExportPath & "\" & presentFileName) Then System.IO.Directory.Delete(_ExportPath & "\" & presentFileName, True)
                            Return EMailStaus.Failure
                        End If
                    Else
                        bRetVal = SendEmail(_FromAddress, ToAddress, MailSubject, MailBodyText, SMTPServerName, ErrString, _FromAddress)
                        If bRetVal = True Then
                            _SMTPServerName = SMTPServerName
                            _FromAddress = _FromAddress
                            Return EMailStaus.Success
                        Else
                            If Not String.IsNullOrEmpty(ErrString) Then DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", ErrString, _ErrorLogFileName, 0)
                            Return EMailStaus.Failure
                        End If
                    End If
                Else
                    DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", "From/To address cannot be empty.", _ErrorLogFileName, 0)
                End If
            Else
                DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveModeUsingMDB", "SMTP server name cannot be empty.", _ErrorLogFileName, 0)
            End If
        Catch ex As Exception
            DirectoryHelper.WriteToLogFile(Module_Name, "SendMailInNonInteractiveMode", ex.Message, _ErrorLogFileName, 0)
            Return EMailStaus.Failure
        Finally
            MailDeliveryStatus = ErrString
        End Try
    End Function

    ''' <summary>
    ''' Attachment overload. strAttachmentFormat is accepted but not passed on; SendEmailMessage
    ''' works only from the file paths.
    ''' </summary>
    Private Function SendEmail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal strAttachmentFormat As String, ByVal SMTPServerName As String, ByVal strAttachmentname As String, ByVal bIsZipNeede As Boolean, ByVal strZipAttachmentname As String, Optional ByRef ErrString As String = "", Optional ByVal MailFromName As String = "") As Boolean
        Return SendEmailMessage(FromAddress, ToAddress, Subject, Body, SMTPServerName, strAttachmentname, bIsZipNeede, strZipAttachmentname, ErrString, MailFromName)
    End Function

    ''' <summary>
    ''' Text-only overload, with an empty attachment path and no zip.
    ''' </summary>
    Private Function SendEmail(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal SMTPServerName As String, Optional ByRef ErrString As String = "", Optional ByVal MailFromName As String = "") As Boolean
        Return SendEmailMessage(FromAddress, ToAddress, Subject, Body, SMTPServerName, "", False, "", ErrString, MailFromName)
    End Function

    ''' <summary>
    ''' Builds a message with plain-text and HTML views that both carry a product footer, adds one
    ''' attachment in report mode, and sends it through SmtpClient. It returns True only after Send
    ''' completes. Every error text is gathered into sError, returned through ErrString and logged
    ''' again at the end.
    ''' </summary>
    Private Function SendEmailMessage(ByVal FromAddress As String, ByVal ToAddress As String, ByVal Subject As String, ByVal Body As String, ByVal SMTPServerName As String, Optional ByVal strAttachmentname As String = "", Optional ByVal bIsZipNeede As Boolean = False, Optional ByVal strZipAttachmentname As String = "", Optional ByRef ErrString As String = "", Optional ByVal MailFromName As String = "") As Boolean
        Dim Smtp_Server As String = ""
        Dim sTo As String
        Dim sError As String = ""
        Dim bIsZipdone As Boolean
        Dim IsEmailMessageSent As Boolean = False

        ' HTML footer appended after the caller's body, naming the product long name, version and
        ' short name.
        Dim strCnst_Body As String = "<br /><br /><br /><hr color=""#0000ff"" style=""font-size: 12pt; font-family: Times New Roman"" /><span style=""font-size: 10pt; font-family: Tahoma"">This is automatically generated mail from " & _ProductLongName & " v" & _ProductShortVersion & " (" & _ProductShortName & "). Please visit </span><a href=""http://www.software-vendor.example/""><span style=""font-size: 10pt; font-family: Tahoma"">www.software-vendor.example</span></a><span style=""font-size: 10pt; font-family: Tahoma"">" & " for updates and more products.</span>"
        ' Plain-text footer, preceded by three line breaks to separate it from the body.
        Dim strCnst_PlainBody As String = vbCrLf & vbCrLf & vbCrLf & "This is automatically generated mail from " & _ProductLongName & " " & _ProductShortVersion & " (" & _ProductShortName & "). Please visit www.software-vendor.example for updates and more products."

        Try
            Dim iSize As Integer
            Dim oMessage As Mail.MailMessage

            ' An empty server name is replaced by the text "Default", so the following non-empty
            ' check passes and SmtpClient is created with that host name.
            If String.IsNullOrEmpty(SMTPServerName) Then
                SMTPServerName = "Default"
            End If

            Smtp_Server = SMTPServerName
            If Not String.IsNullOrEmpty(Smtp_Server) Then
                oMessage = New Mail.MailMessage
                ' With no display name, the address itself is used as the display name.
                If Not String.IsNullOrEmpty(MailFromName) Then
                    oMessage.From = New Mail.MailAddress(FromAddress, MailFromName)
                Else
                    oMessage.From = New Mail.MailAddress(FromAddress, FromAddress)
                End If
                sTo = ToAddress

                ' Recipients are separated by ';'; empty pieces are skipped, so "first;;second;"
                ' adds two recipients. A malformed piece makes MailAddressCollection.Add throw,
                ' which the outer Catch turns into a False result.
                For Each sSingleAddress As String In sTo.Split(CType(";", Char))
                    If Not String.IsNullOrEmpty(sSingleAddress) Then
                        oMessage.To.Add(sSingleAddress)
                    End If
                Next
                oMessage.Subject = Subject
                Dim strHTMLBody As String
                Dim HTMLBody As AlternateView
                Dim PlainBodyView As AlternateView
                ' Passing Nothing for the encoding leaves the choice to System.Net.Mail.
                PlainBodyView = AlternateView.CreateAlternateViewFromString(Body + strCnst_PlainBody, Nothing, System.Net.Mime.MediaTypeNames.Text.Plain)
                ' Only line feeds become "<br />", so "a" CRLF "b" becomes "a", CR, "<br />b". The
                ' body is not HTML-encoded, so markup in it is rendered as HTML.
                strHTMLBody = Body.Replace(vbLf, "<br />")
                HTMLBody = AlternateView.CreateAlternateViewFromString(strHTMLBody + strCnst_Body, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)
                ' Plain is added before HTML because in multipart/alternative the last part is the
                ' one mail clients prefer.
                oMessage.AlternateViews.Add(PlainBodyView)
                oMessage.AlternateViews.Add(HTMLBody)
                ' Body is also set alongside the alternate views.
                oMessage.Body = Body
                Dim oAttachment As Net.Mail.Attachment = Nothing

                ' Attachments exist only in report mode, so the mail-only constructor never
                ' reaches the file paths passed in.
                If _HasOptions = True Then
                    If bIsZipNeede = True Then
                        bIsZipdone = DirectoryHelper.ZipFilesAndFolders(strAttachmentname, strZipAttachmentname, _ErrorLogFileName)
                    End If
                    ' bIsZipdone stays False when no zip was requested or when ZipFilesAndFolders
                    ' returns False, so the unzipped report is attached in both cases. A missing
                    ' file throws here and is caught by the outer handler.
                    If bIsZipdone = True Then
                        oAttachment = New Net.Mail.Attachment(strZipAttachmentname)
                    Else
                        oAttachment = New Net.Mail.Attachment(strAttachmentname)
                    End If
                    oMessage.Attachments.Add(oAttachment)
                End If

                Dim objSmtpClient As Net.Mail.SmtpClient
                Try
                    ' A new client per message, on the default port and with no credentials set
                    ' here.
                    objSmtpClient = New Net.Mail.SmtpClient(Smtp_Server)
                    objSmtpClient.Send(oMessage)
                    IsEmailMessageSent = True
                    ' Clearing and disposing right after Send releases the attachment's file, so
                    ' the caller can delete the timestamp folder.
                    If _HasOptions = True Then
                        oMessage.Attachments.Clear()
                        oAttachment.Dispose()
                        oAttachment = Nothing
                    End If
                    objSmtpClient = Nothing
                Catch exSMTPf As Net.Mail.SmtpFailedRecipientsException
                    IsEmailMessageSent = False
                    DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage - SMTPException - FailedRecipients", exSMTPf.Message, _ErrorLogFileName, 0)
                    sError = "Failed to deliver message to following recipients."
                    ' Each failed recipient is logged and appended on its own line. With two
                    ' failures, sError holds the heading line plus two address lines.
                    For iSize = 0 To exSMTPf.InnerExceptions.Length - 1
                        DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage - Failed to deliver message to " + exSMTPf.InnerExceptions(iSize).FailedRecipient, exSMTPf.Message, _ErrorLogFileName, 0)
                        sError &= vbCrLf & exSMTPf.InnerExceptions(iSize).FailedRecipient
                    Next iSize
                Catch exSMTP As Net.Mail.SmtpException
                    IsEmailMessageSent = False
                    If Not exSMTP.InnerException Is Nothing Then
                        sError &= exSMTP.Message & exSMTP.InnerException.Message
                        DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage - SMTPException - InnerException", exSMTP.Message & exSMTP.InnerException.Message, _ErrorLogFileName, 0)
                    Else
                        sError &= exSMTP.Message
                        DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage - SMTPException", exSMTP.Message, _ErrorLogFileName, 0)
                    End If
                Catch ex As Exception
                    IsEmailMessageSent = False
                    sError &= ex.Message
                    DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage", ex.Message, _ErrorLogFileName, 0)
                Finally
                    ' Runs on success and failure so the attachment is always disposed before
                    ' returning. The check on oAttachment covers a send that failed before an
                    ' attachment was created.
                    If _HasOptions = True Then
                        oMessage.Attachments.Clear()
                        If Not oAttachment Is Nothing Then
                            oAttachment.Dispose()
                        End If
                    End If
                    objSmtpClient = Nothing
                End Try
            Else
                sError &= "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name."
                DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage", "SMTP Server name is not set. Go to Tools menu and click E-mail Settings to Enter SMTP Server name.", _ErrorLogFileName, 0)
                IsEmailMessageSent = False
            End If
        Catch ex As Exception
            IsEmailMessageSent = False
            sError &= ex.Message
            DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage", ex.Message, _ErrorLogFileName, 0)
        Finally
            ' Set in Finally so ErrString is filled on every path; on success sError is empty.
            ErrString = sError
        End Try

        ' Repeats the gathered error text as one log entry, in addition to the per-exception
        ' entries written above.
        If Not String.IsNullOrEmpty(sError) Then
            DirectoryHelper.WriteToLogFile(Module_Name, "SendEmailMessage", sError, _ErrorLogFileName, 0)
        End If
        Return IsEmailMessageSent
    End Function


End Class
End Namespace
