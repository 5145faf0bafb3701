Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Data
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Data.Common
Imports System.Data.DataTable
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Globalization.CultureInfo
Imports System.Collections.Generic

''' <summary>
''' This class is used to Export a Report at Runtime.This class is provided for the Pelvera Schedulers to export reports at runtime.
''' </summary>
Public Class ScheduleExporter

    ''' <summary>
    ''' The calling order is New, then ScheduleReportExportSQL or ScheduleReportExportMDB one or
    ''' more times, then EndCustomExportprocess. All three act on whatever formatter object they are
    ''' given, so pass the one returned through objCustomformat.
    ''' </summary>
    Dim _strModulename As String = "Pelvera.ReportServices - ScheduleExporter"
    Dim objCustomCSV As New CustomCSVExport
    Dim objCustomHTMl As New CustomHTMLExport
    Dim objCustomExcel As New CustomExcelExport
    Dim objExportSettings As ExportSettingsInfo = Nothing
    Dim ObjEncryptString As Object = Nothing
    Dim objComplianceProcessor As Object = Nothing

    Public Property ReportGenerateDate() As String
        Get
            Return m_ReportGenerateDate
        End Get
        Set(ByVal value As String)
            m_ReportGenerateDate = value
        End Set
    End Property

    Public Property ApplicationDirectoryPath() As String
        Get
            Return m_ApplicationDirectoryPath
        End Get
        Set(ByVal value As String)
            m_ApplicationDirectoryPath = value
        End Set
    End Property

    Public Property ApplicationVersion() As String
        Get
            Return m_ApplicationVersion
        End Get
        Set(ByVal value As String)
            m_ApplicationVersion = value
        End Set
    End Property

    Public Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(ByVal value As String)
            m_ApplicationName = value
        End Set
    End Property

    Public Property ApplicationShortName() As String
        Get
            Return m_ApplicationShortName
        End Get
        Set(ByVal value As String)
            m_ApplicationShortName = value
        End Set
    End Property

    Public Property ReportName() As String
        Get
            Return m_ReportName
        End Get
        Set(ByVal value As String)
            m_ReportName = value
        End Set
    End Property

    Public Property ErrorLogFilePath() As String
        Get
            Return m_ErrorLogFilePath
        End Get
        Set(ByVal value As String)
            m_ErrorLogFilePath = value
        End Set
    End Property

    Public Property CurrentDateTime() As String
        Get
            Return m_CurrentDateTime
        End Get
        Set(ByVal value As String)
            m_CurrentDateTime = value
        End Set
    End Property

    Public Property ReportHeadervalues() As Generic.Dictionary(Of String, String)
        Get
            Return m_ReportHeadervalues
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            m_ReportHeadervalues = value
        End Set
    End Property

    Dim m_ReportGenerateDate As String
    Public IsEval As Boolean
    Public EvalMessage As String
    Public MaxEvalRecordCount As Integer
    Dim m_ApplicationDirectoryPath As String
    Dim m_ApplicationVersion As String
    Dim m_ApplicationName As String
    Dim m_ApplicationShortName As String
    Dim m_ReportName As String
    Dim m_ErrorLogFilePath As String
    Dim m_CurrentDateTime As String
    Dim m_ReportHeadervalues As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Use this constructor for passing the value to the Properties.
    ''' </summary>
    ''' <param name="strapplicationName">Enter the name of the application as string.
    ''' For eg.Days of SOX or any product name.</param>
    ''' 
    ''' <param name="strApplicationShortName">Enter the application short name as string.
    ''' For eg.DOS etc.</param>
    ''' 
    ''' <param name="strapplicationVersion">Enter the version of the application as string.
    ''' For eg.1.1.0.0 or any other versions.</param>
    ''' 
    ''' <param name="strapplicationDirectoryPath">Enter the application directory path.</param>
    ''' 
    ''' <param name="strerrorLogFilePath">Enter the Error log path as string. 
    ''' Error log path indicates the path which logs the error report generated during the Export Operation.</param>
    ''' 
    ''' <param name="isEvalVersion">Enter whether the product is a Eval version or not as boolean.</param>
    ''' 
    ''' <param name="strReportName">Enter the name of the Report as string.
    ''' For eg.Report name can be My Company Name or name of the client etc.</param>
    ''' 
    ''' <param name="strReportGeneratedDate">Enter the Report Generated Date as string which is the date 
    ''' on which the Report is generated.</param>
    ''' 
    ''' <param name="strReportFormat">Enter the Report Format as string which indicates in 
    ''' which formtat the file is exported.</param>
    ''' 
    ''' <param name="objCustomformat">Enter the custom format as object.This indicates the format Object of the Custom Export i.e. CustomCSVExport,
    ''' CustomHTMLExport.</param>
    ''' <param name="ReportHeaders"> Dictionary which contains the Report headers In Key/Value Pair</param>
    ''' <param name="MaxiEvalRecordCount">Indicates the maximum number of records proceess in an Eval version</param>
    Public Sub New(ByVal strapplicationName As String, ByVal strApplicationShortName As String, ByVal strapplicationVersion As String, ByVal strapplicationDirectoryPath As String, _
                          ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean, ByVal strReportName As String, _
                          ByVal strReportGeneratedDate As String, ByVal strReportFormat As String, ByRef objCustomformat As Object, Optional ByVal ReportHeaders As Generic.Dictionary(Of String, String) = Nothing, _
                          Optional ByVal MaxiEvalRecordCount As Long = 10, Optional ByVal ColumnCount As Integer = 0)
        ' The dictionary is created before the Try block, so ReportHeadervalues is never Nothing
        ' even when the rest of the constructor fails.
        ReportHeadervalues = New Generic.Dictionary(Of String, String)
        Try
            ApplicationName = strapplicationName
            ApplicationVersion = strapplicationVersion
            ApplicationDirectoryPath = strapplicationDirectoryPath
            ReportName = strReportName
            ' The log path is stored in ErrLogFilePath, which the export methods copy into the
            ' settings. The ErrorLogFilePath property is not set here.
            ErrLogFilePath = strerrorLogFilePath
            ReportGenerateDate = strReportGeneratedDate
            IsEval = isEvalVersion
            ' Now is stored as a string in the current culture's format. The export methods parse
            ' it back with CDate, so both steps must run under the same culture.
            CurrentDateTime = Now()
            ' A value outside the Integer range throws OverflowException here. The error is logged
            ' and the remaining steps, including formatter creation, are skipped.
            MaxEvalRecordCount = CInt(MaxiEvalRecordCount)
            Productname = strapplicationName
            productVersion = strapplicationVersion
            ' This keeps the full Long value, and the export methods compare EvalCounter against
            ' it.
            EVAL_RECORD_COUNT = MaxiEvalRecordCount
            ReportFormat = strReportFormat
            ' Each new exporter resets the counter. The export methods return without output once
            ' it reaches EVAL_RECORD_COUNT.
            EvalCounter = 0
            ExcelColumnCount = ColumnCount
            ' "Report Name" is added first. A caller key with the same name is skipped below and
            ' cannot override it.
            ReportHeadervalues.Add("Report Name", strReportName)
            If CheckDictinary(ReportHeaders) Then
                If ReportHeaders.Count <> 0 Then
                    Dim ReportheaderValue As String = String.Empty
                    'Adding Rportheaders to the existing variables
                    For Each ReportheaderKey As String In ReportHeaders.Keys
                        ' Only keys that are not already present are copied, so an existing value
                        ' is never replaced. TryGetValue always finds the key because it comes
                        ' from the same dictionary.
                        If Not ReportHeadervalues.ContainsKey(ReportheaderKey) Then
                            ReportHeaders.TryGetValue(ReportheaderKey, ReportheaderValue)
                            ReportHeadervalues.Add(ReportheaderKey, ReportheaderValue)
                        End If
                    Next
                End If

            End If
            ' The comparison is case-sensitive, so "html" or "Csv" leaves objCustomformat as the
            ' caller passed it.
            If strReportFormat = "HTML" Then
                objCustomformat = New CustomHTMLExport
            ElseIf strReportFormat = "CSV" Then
                objCustomformat = New CustomCSVExport
            ElseIf strReportFormat = "XLS" Or strReportFormat = "XLSX" Then
                objCustomformat = New CustomExcelExport
            End If
            ' XLS is renamed only after the formatter is chosen, so both XLS and XLSX write a file
            ' with the .XLSX extension.
            If strReportFormat = "XLS" Then
                strReportFormat = "XLSX"
            End If

            ' The formatter is late-bound. If the format is not recognised and the caller passed
            ' Nothing, or passed an object without these members, the error is logged and
            ' StartReportProcessing is not called.
            With objCustomformat
                ' The formatter gets the merged ReportHeadervalues, with "Report Name" included,
                ' as ExportSettingsInfo does in the export methods.
                .ReportHeaders = ReportHeadervalues
                .ReportName = ReportName
                .Productname = ApplicationName
                .ProductVersion = ApplicationVersion

                ' For example, directory "C:\Out", report "Audit" and format "XLS" give
                ' "C:\Out\Audit.XLSX".
                .InputFileName = Path.Combine(ApplicationDirectoryPath, ReportName & "." & strReportFormat)
                .IsEval = IsEval
                .StartReportProcessing()
            End With


        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, _strModulename, "New")
        End Try
    End Sub

    ''' <summary>
    ''' Dictionaryvalues.Count is never negative, so this returns True for any dictionary, including
    ''' an empty one. It returns False only when reading Count fails, which means the dictionary is
    ''' Nothing.
    ''' </summary>
    Public Function CheckDictinary(ByVal Dictionaryvalues As Generic.Dictionary(Of String, String)) As Boolean
        On Error GoTo L0
        If Dictionaryvalues.Count >= 0 Then
            Return True
        End If
        Return True
L0:
        Return False
    End Function
    ''' <summary>
    ''' End Custom Export process.
    ''' </summary>
    ''' <param name="objCustomformat"></param>
    ''' <param name="Legends"></param>
    ''' <remarks></remarks>
    Public Sub EndCustomExportprocess(ByVal objCustomformat As Object, Optional ByVal Legends As String = "")
        Try
            ' EndReportProcessing is resolved at run time. A Nothing object or a missing member
            ' throws, and the error is only logged.
            Call objCustomformat.EndReportProcessing(Legends)
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, _strModulename, "EndCustomExportprocess")
        End Try
    End Sub
    ''' <summary>
    ''' ScheduleReportExportSQL help to export SQL table data into Export format based on the query.
    ''' </summary>
    ''' <param name="CustomformatObject"></param>
    ''' <param name="DatabaseName"></param>
    ''' <param name="SqlServername"></param>
    ''' <param name="AuthenticationMode"></param>
    ''' <param name="UserName"></param>
    ''' <param name="Password"></param>
    ''' <param name="SQLQuery"></param>
    ''' <remarks></remarks>
    Public Sub ScheduleReportExportSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, ByVal UserName As String, ByVal Password As String,
                                       Optional ByVal IsHighlightNeeded As Boolean = False, _
                                       Optional ByVal ItemstoHighlightwithColor As Generic.Dictionary(Of String, String) = Nothing, _
                                       Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As Generic.List(Of String) = Nothing, _
                                       Optional ByVal PermissionstoHighlight As Generic.List(Of String) = Nothing, Optional ByVal AccounttoHighlight As Generic.List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False _
                                       , Optional ByVal ItemstoHighlightwithBackColor As Generic.Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        ' Every failure below, including a bad connection, a bad query or a formatter error, is
        ' logged and not rethrown, so the caller gets no sign that the export did not happen.
        Try
            'Initialisation and declaration
            'If property is eval then check eval exceed condition.
            If IsEval AndAlso EvalCounter >= EVAL_RECORD_COUNT Then Exit Sub
            Dim strRowValue As String = String.Empty
            Dim strColName As New Object
            Dim strRowName As String = ""
            Dim colCount() As String = Nothing
            Dim iCount As Boolean = False
            Dim i As Short = 0
            strSQLDBname = DatabaseName
            strSQLServerName = SqlServername
            strSQLServerUserName = UserName
            strSQLServerUserPassword = Password
            CurrentAuthMode = AuthenticationMode
            strSqlQuery = SQLQuery
            objExportSettings = New ExportSettingsInfo
            objExportSettings.ReportName = ReportName
            objExportSettings.ReportGenerateDate = ReportGenerateDate
            objExportSettings.ErrorLogFilePath = ErrLogFilePath
            objExportSettings.ApplicationName = ApplicationName
            objExportSettings.ApplicationVersion = ApplicationVersion
            objExportSettings.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettings.IsEval = IsEval
            objExportSettings.MaxEvalRecordCount = MaxEvalRecordCount
            ' If the constructor failed before setting CurrentDateTime, this CDate call throws and
            ' the whole export is skipped.
            objExportSettings.CurrentDateTime = CDate(CurrentDateTime)
            objExportSettings.ReportHeadervalues = ReportHeadervalues
            Dim objSqlDatareader As SqlDataReader = Nothing
            Dim sConnectionString As String = String.Empty
            Dim objSqlCommand As New SqlCommand
            Dim objSqlConnection As New SqlConnection
            Dim ObjVariablelist As New Generic.List(Of String)
            'Connection string based upon the Authentication mode.
            If CurrentAuthMode = mGlob.AuthenticationMode.SQLAuthentication Then
                ' Only this branch uses UserName and Password. Every other AuthenticationMode
                ' value connects with the Windows account the process runs under (SSPI).
                sConnectionString = "Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName & ";User ID=" & strSQLServerUserName & ";Password=" & strSQLServerUserPassword
            Else
                sConnectionString = "Data Source=" & strSQLServerName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI"
            End If
            objSqlConnection = New SqlConnection(sConnectionString)
            Try
                objSqlConnection.Open()
                objSqlCommand = New SqlCommand
                objSqlCommand.Connection = objSqlConnection
                objSqlCommand.CommandText = SQLQuery
                ' The reader is handed over unread, and the formatter consumes the rows. The reader
                ' and connection are closed only after the formatter call returns.
                objSqlDatareader = objSqlCommand.ExecuteReader()
                If Not objSqlDatareader Is Nothing Then
                    ' Column names are collected in ordinal order. Duplicate names from the query stay
                    ' as separate entries.
                    For iColumnCount As Integer = 0 To objSqlDatareader.FieldCount - 1
                        ObjVariablelist.Add(objSqlDatareader.GetName(iColumnCount))
                    Next
                    ' A command that returns no columns, such as a statement with no result set, skips
                    ' the formatter call entirely, so nothing is appended.
                    If ObjVariablelist.Count > 0 Then
                        'Pass the Data apart from Headers and Data for the processing for the respective Custom Formatter.
                        If IsCompareACLs Then
                            ' Only the compare-ACL variant receives IsCompareACLs and ColumnName. The
                            ' other variant never sees ColumnName.
                            Call CustomformatObject.AppendDatareaderforCompareACLUsingSQL(objSqlDatareader, ObjVariablelist, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        Else
                            Call CustomformatObject.AppendDatareaderforSQL(objSqlDatareader, ObjVariablelist, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                        End If
                    End If
                End If
            Finally
                If objSqlDatareader IsNot Nothing Then objSqlDatareader.Close()
                objSqlConnection.Close()
            End Try
            System.Windows.Forms.Cursor.Current = Cursors.Default


        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, _strModulename, "ScheduleReportExportSQL")
        End Try
    End Sub


    ''' <summary>
    ''' ScheduleReportExportMDB help to export Access table data into Export format based on the query.
    ''' </summary>
    ''' <param name="CustomformatObject"></param>
    ''' <param name="MDBFilename"></param>
    ''' <param name="StrQuery"></param>
    ''' <remarks></remarks>
    Public Sub ScheduleReportExportMDB(ByVal CustomformatObject As Object, ByVal MDBFilename As String, ByVal StrQuery As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Generic.Dictionary(Of String, String) = Nothing, _
                                        Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As Generic.List(Of String) = Nothing, _
                                        Optional ByVal PermissionstoHighlight As Generic.List(Of String) = Nothing, Optional ByVal AccounttoHighlight As Generic.List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, _
                                        Optional ByVal ItemstoHighlightwithBackColor As Generic.Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        'initialisation and declaration
        Dim strRowValue As String = String.Empty
        Dim strColName As New Object
        Dim strRowName As String = ""
        Dim colCount() As String = Nothing
        Dim iCount As Boolean = False
        Dim i As Short
        Try
            'If property is eval then check eval exceed condition.
            If IsEval AndAlso EvalCounter >= EVAL_RECORD_COUNT Then Exit Sub
            i = 0
            ' A new settings object replaces the previous one on every call. It is filled from the
            ' values set in the constructor.
            objExportSettings = New ExportSettingsInfo
            objExportSettings.ReportName = ReportName
            objExportSettings.ReportGenerateDate = ReportGenerateDate
            objExportSettings.ErrorLogFilePath = ErrLogFilePath
            objExportSettings.ApplicationName = ApplicationName
            objExportSettings.ApplicationVersion = ApplicationVersion
            objExportSettings.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettings.IsEval = IsEval
            objExportSettings.MaxEvalRecordCount = MaxEvalRecordCount
            objExportSettings.CurrentDateTime = CDate(CurrentDateTime)
            objExportSettings.ReportHeadervalues = ReportHeadervalues
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Dim ObjdbDataReader As OleDbDataReader = Nothing
            Dim ObjOleDbConnection As New OleDbConnection
            Dim ObjOleDbCommand As New OleDbCommand
            Dim ObjVariablelist As New Generic.List(Of String)
            Dim ConnectionString As String = String.Empty
            ' The Jet 4.0 provider opens .mdb files only and loads only in a 32-bit process. The
            ' file name is inserted into the connection string as given.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBFilename & ";"

            ObjOleDbConnection.ConnectionString = ConnectionString
            Try
                ObjOleDbConnection.Open()
                ObjOleDbCommand.Connection = ObjOleDbConnection
                'Search the current Table or query or View of the current database
                ObjOleDbCommand.CommandText = StrQuery
                ObjOleDbCommand.CommandType = CommandType.Text
                ObjdbDataReader = ObjOleDbCommand.ExecuteReader()
                If Not ObjdbDataReader Is Nothing Then
                    For iColumnCount As Integer = 0 To ObjdbDataReader.FieldCount - 1
                        ObjVariablelist.Add(ObjdbDataReader.GetName(iColumnCount))
                    Next
                    If ObjVariablelist.Count > 0 Then
                        'Pass the Data apart from Headers and Data for the processing for the respective Custom Formatter.
                        If IsCompareACLs Then
                            ' The same rules apply as in the SQL path: the formatter reads the rows,
                            ' and the compare variant alone gets IsCompareACLs and ColumnName.
                            Call CustomformatObject.AppendDatareaderforCompareACLUsingMDB(ObjdbDataReader, ObjVariablelist, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        Else
                            Call CustomformatObject.AppendDatareaderforMDB(ObjdbDataReader, ObjVariablelist, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                        End If
                    End If

                End If
            Finally
                'Cleaing the objects used in this function
                If ObjdbDataReader IsNot Nothing Then ObjdbDataReader.Close()
                ' These closes run whether or not an exception occurred above.
                ObjOleDbConnection.Close()
            End Try
        Catch ex As Exception
            WriteToLog(Err.Number.ToString(), ex.Message, _strModulename, "ScheduleReportExportMDB")
        End Try
    End Sub

End Class
