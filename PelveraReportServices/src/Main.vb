' Builds reports by showing an export-options dialog, creating an HTML, CSV or Excel exporter
' chosen there, and feeding it rows from a SQL Server query or an Access MDB query through
' late-bound calls. The constructor copies its arguments into properties, into shared mGlob state
' and into an ExportSettingsInfo object, then shows the dialog and, on OK, returns the exporter
' through its ByRef argument after calling StartReportProcessing. The caller then passes that
' exporter to ExportReportsInteractivewithSQL or ExportReportsInteractivewithMDB, once or more,
' and finally to EndCustomExportprocess. ExportReportsUsingCustomExport is a separate path that
' exports the Grd grid through InteractiveExportProcess. Every public routine catches its own
' exceptions and writes them to the mGlob log.
Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Holds one report session; its settings also live in shared mGlob fields, so the data-loading
''' methods read the evaluation limit and connection details from there rather than from this
''' instance.
''' </summary>
Public Class Main

#Region "Declarations"
    ''' <summary>
    ''' Settings passed to the ExportOptions dialog; it is rebuilt by the constructor and again by
    ''' ExportReportsUsingCustomExport, so the latest one wins.
    ''' </summary>
    Private objExportSettingsInfo As ExportSettingsInfo = Nothing
    ''' <summary>
    ''' Module tag written with every log entry so logged errors can be traced to this class.
    ''' </summary>
    Private MODULE_NAME As String = "Pelvera.ReportServices - Main"
    Private _EvalRecordInfo As Integer
    Private _ReportName As String
    Private _ApplicationName As String
    Private _ApplicationShortName As String
    Private _ApplicationVersion As String
    Private _ApplicationDirectoryPath As String
    Private _ErrorLogFilePath As String
    Private _IsEval As Boolean
    Private _MaxEvalRecordCount As Integer
    Private _ExportFormat As String
    Private _Grd As DataGridView
    Private _ReportGenerateDate As String
    Private _XLSVersion As String
    Private _CurrentDateTime As Date
    ''' <summary>
    ''' Header name/value pairs handed to the exporter; created empty in the constructor, so
    ''' AddReportHeader works on any constructed instance.
    ''' </summary>
    Private _ReportHeaders As Dictionary(Of String, String)
    ''' <summary>
    ''' Set only when the dialog returns the SQL format; the constructor then exits without creating
    ''' an exporter, so the caller must check this before using the returned object.
    ''' </summary>
    Private _IsSQLFormatSelected As Boolean

    ''' <summary>
    ''' Win32 call; passing 0 releases any window-update lock so the form repaints after the dialog
    ''' and export work.
    ''' </summary>
    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

#End Region

#Region "Properties"
    Public Property EvalRecordInfo() As Integer
        Get
            Return _EvalRecordInfo
        End Get
        Set(ByVal value As Integer)
            _EvalRecordInfo = value
        End Set
    End Property
    Public Property ReportName() As String
        Get
            Return _ReportName
        End Get
        Set(ByVal value As String)
            _ReportName = value
        End Set
    End Property
    Public Property ApplicationName() As String
        Get
            Return _ApplicationName
        End Get
        Set(ByVal value As String)
            _ApplicationName = value
        End Set
    End Property
    Public Property ApplicationShortName() As String
        Get
            Return _ApplicationShortName
        End Get
        Set(ByVal value As String)
            _ApplicationShortName = value
        End Set
    End Property
    Public Property ApplicationVersion() As String
        Get
            Return _ApplicationVersion
        End Get
        Set(ByVal value As String)
            _ApplicationVersion = value
        End Set
    End Property
    Public Property ApplicationDirectoryPath() As String
        Get
            Return _ApplicationDirectoryPath
        End Get
        Set(ByVal value As String)
            _ApplicationDirectoryPath = value
        End Set
    End Property
    Public Property ErrorLogFilePath() As String
        Get
            Return _ErrorLogFilePath
        End Get
        Set(ByVal value As String)
            _ErrorLogFilePath = value
        End Set
    End Property
    Public Property IsEval() As Boolean
        Get
            Return _IsEval
        End Get
        Set(ByVal value As Boolean)
            _IsEval = value
        End Set
    End Property
    Public Property MaxEvalRecordCount() As Integer
        Get
            Return _MaxEvalRecordCount
        End Get
        Set(ByVal value As Integer)
            _MaxEvalRecordCount = value
        End Set
    End Property
    Public Property ExportFormat() As String
        Get
            Return _ExportFormat
        End Get
        Set(ByVal value As String)
            _ExportFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Grid exported by ExportReportsUsingCustomExport; it must be set before that call because it
    ''' is copied into the export settings there.
    ''' </summary>
    Public Property Grd() As DataGridView
        Get
            Return _Grd
        End Get
        Set(ByVal value As DataGridView)
            _Grd = value
        End Set
    End Property
    Public Property ReportGenerateDate() As String
        Get
            Return _ReportGenerateDate
        End Get
        Set(ByVal value As String)
            _ReportGenerateDate = value
        End Set
    End Property
    Public Property XLSVersion() As String
        Get
            Return _XLSVersion
        End Get
        Set(ByVal value As String)
            _XLSVersion = value
        End Set
    End Property
    Public Property CurrentDateTime() As Date
        Get
            Return _CurrentDateTime
        End Get
        Set(ByVal value As Date)
            _CurrentDateTime = value
        End Set
    End Property
    Public Property ReportHeaders() As Dictionary(Of String, String)
        Get
            Return _ReportHeaders
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _ReportHeaders = value
        End Set
    End Property
    Public Property IsSQLFormatSelected() As Boolean
        Get
            Return _IsSQLFormatSelected
        End Get
        Set(ByVal value As Boolean)
            _IsSQLFormatSelected = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Shows the export dialog and, on OK, returns the exporter through objCustomformat; if the
    ''' dialog is cancelled or an error is logged, objCustomformat keeps whatever the caller passed
    ''' in.
    ''' </summary>
    Public Sub New(ByVal strapplicationName As String, ByVal strApplicatioShortName As String, ByVal strapplicationVersion As String, ByVal strapplicationDirectoryPath As String, ByVal strerrorLogFilePath As String, ByVal isEvalVersion As Boolean, _
                       ByVal strReportName As String, ByVal strReportGeneratedDate As String, ByRef objCustomformat As Object, Optional ByVal ReportHeadervals As System.Collections.Generic.Dictionary(Of String, String) = Nothing, _
                       Optional ByVal evalRecordCountval As Long = 10, Optional ByRef strReportFormat As String = "HTML", Optional ByVal blnIncludeSqlFormat As Boolean = False, Optional ByVal ColumnCount As Integer = 0)
        Me.ReportHeaders = New Dictionary(Of String, String)
        Try
            Dim strInputFileName As String = ""
            ReportName = strReportName
            ' Shared log path is set first so any failure in the later steps is logged to the
            ' caller's file.
            mGlob.ErrLogFilePath = strerrorLogFilePath
            ApplicationName = strapplicationName
            ApplicationVersion = strapplicationVersion
            ApplicationDirectoryPath = strapplicationDirectoryPath
            ReportGenerateDate = strReportGeneratedDate
            IsEval = isEvalVersion
            MaxEvalRecordCount = CInt(evalRecordCountval)
            CurrentDateTime = Now
            mGlob.Productname = strapplicationName
            mGlob.ProductShortName = strApplicatioShortName
            mGlob.productVersion = strapplicationVersion
            ' Resets the shared evaluation counter and limit; with the default of 10, the
            ' data-loading methods stop adding data once mGlob.EvalCounter reaches 10.
            mGlob.EVAL_RECORD_COUNT = evalRecordCountval
            mGlob.EvalCounter = 0
            ' ColumnCount defaults to 0 and is kept in shared state for the exporters to read.
            mGlob.ExcelColumnCount = ColumnCount
            objExportSettingsInfo = New ExportSettingsInfo

            objExportSettingsInfo.ReportName = ReportName
            objExportSettingsInfo.ReportGenerateDate = ReportGenerateDate
            objExportSettingsInfo.ErrorLogFilePath = ErrorLogFilePath
            objExportSettingsInfo.ApplicationName = ApplicationName
            objExportSettingsInfo.ApplicationVersion = ApplicationVersion
            objExportSettingsInfo.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettingsInfo.IsEval = IsEval
            objExportSettingsInfo.MaxEvalRecordCount = MaxEvalRecordCount
            objExportSettingsInfo.CurrentDateTime = CurrentDateTime
            ' Headers are still empty here; they are filled only after the dialog returns OK.
            objExportSettingsInfo.ReportHeadervalues = ReportHeaders
            strInputFileName = objExportSettingsInfo.ReportName
            objExportSettingsInfo.ExportFormat = strReportFormat
            objExportSettingsInfo.IncludeSQLFormat = blnIncludeSqlFormat
            ' The wait cursor set here is put back by ExportReportsInteractivewithSQL when that
            ' method completes without error.
            Cursor.Current = Cursors.WaitCursor


            Dim objexportoptions As ExportOptions
            objexportoptions = New ExportOptions(objExportSettingsInfo)
            ' The dialog receives objExportSettingsInfo, so the format tested below is whatever
            ' that object holds once the dialog closes, not necessarily strReportFormat.
            If objexportoptions.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' "Report Name" is always the first header; caller headers with the same key are
                ' skipped rather than raising a duplicate-key error.
                ReportHeaders.Clear()
                ReportHeaders.Add("Report Name", strReportName)
                ' CheckDictinary returns False for a Nothing dictionary, so optional headers that
                ' were left out are ignored without an exception.
                If Me.CheckDictinary(ReportHeadervals) Then
                    If ReportHeadervals.Count <> 0 Then
                        Dim StrValues As String = String.Empty
                        For Each Dickey As String In ReportHeadervals.Keys
                            If Not ReportHeaders.ContainsKey(Dickey) Then
                                ' StrValues is reused across iterations; TryGetValue overwrites it
                                ' for each key taken from the same dictionary.
                                ReportHeadervals.TryGetValue(Dickey, StrValues)
                                ReportHeaders.Add(Dickey, StrValues)
                            End If
                        Next
                    End If
                End If
                ' XLS is mapped to XLSX so both choices use the Excel exporter and the output file
                ' gets the .XLSX extension.
                If objExportSettingsInfo.ExportFormat = "XLS" Then
                    objExportSettingsInfo.ExportFormat = "XLSX"
                End If
                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    objCustomformat = New CustomHTMLExport()
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    objCustomformat = New CustomCSVExport()
                ElseIf objExportSettingsInfo.ExportFormat = "XLSX" Then
                    objCustomformat = New CustomExcelExport()
                ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
                    ' For SQL no exporter is created and StartReportProcessing is not called; the
                    ' window lock is released before leaving because the normal release further
                    ' down is skipped.
                    IsSQLFormatSelected = True
                    LockWindowUpdate(0)
                    Exit Sub
                End If

                ' The members below are late-bound on Object, so an exporter missing any of them
                ' raises a run-time error that the Catch logs.
                With objCustomformat
                    .ReportHeaders = ReportHeaders
                    .ReportName = ReportName
                    .Productname = ApplicationName
                    .ProductVersion = ApplicationVersion
                    ' For example, directory C:\Reports, report name Users and format XLSX give
                    ' C:\Reports\Users.XLSX.
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, (objExportSettingsInfo.ReportName + "." + objExportSettingsInfo.ExportFormat))
                    .IsEval = IsEval
                    .StartReportProcessing()
                End With
                LockWindowUpdate(0)
            End If

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number.ToString(), ex.Message, MODULE_NAME, "New")
        End Try
    End Sub

    ''' <summary>
    ''' Both branches return True, so the result only shows whether Count could be read: a Nothing
    ''' dictionary raises an error that jumps to ex and returns False.
    ''' </summary>
    Public Function CheckDictinary(ByVal Dicvalu As Dictionary(Of String, String)) As Boolean
        On Error GoTo ex
        If Dicvalu.Count >= 0 Then
            Return True
        Else
            Return True
        End If
ex:
        Return False
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on an existing key, for example one already added by the constructor,
    ''' and that exception is not caught here.
    ''' </summary>
    Public Sub AddReportHeader(ByVal Headername As String, ByVal HeaderValue As String)
        ReportHeaders.Add(Headername, HeaderValue)
    End Sub
    'Export Reports from specific SQL query
    Public Sub ExportReportsInteractivewithSQL(ByVal CustomformatObject As Object, ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As mGlob.AuthenticationMode, _
                                               ByVal UserName As String, ByVal Password As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                               Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlighwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        ' In evaluation mode, once the shared counter reaches the limit, the call returns before
        ' any connection is opened and the exporter gets no data.
        Try
            If IsEval = True Then
                If mGlob.EvalCounter >= mGlob.EVAL_RECORD_COUNT Then
                    Exit Sub
                End If
            End If
            Dim strLogMessage As String = String.Empty
            Dim RowCounter As New Object
            Dim ErrorDesc As String = ""
            Dim ErrorValues() As String = Nothing
            Dim bln As Boolean = False
            Dim incre As Short = 0
            ' Connection details are kept in shared mGlob fields as well as used locally below.
            mGlob.strSQLDBname = DatabaseName
            mGlob.strSQLServerName = SqlServername
            mGlob.strSQLServerUserName = UserName
            mGlob.strSQLServerUserPassword = Password
            mGlob.CurrentAuthMode = AuthenticationMode
            mGlob.strSqlQuery = SQLQuery
            Dim objSqlDataReader As SqlDataReader = Nothing
            Dim strSqlConString As String = String.Empty
            Dim objSqldata As New SqlCommand
            Dim objSqlcon As New SqlConnection
            Dim lstreportHeaders As New List(Of String)

            ' For example, server SRV1 and database Audit with Windows authentication give "Data
            ' Source=SRV1;Initial Catalog=Audit;Integrated Security=SSPI".
            If mGlob.CurrentAuthMode = mGlob.AuthenticationMode.SQLAuthentication Then
                strSqlConString = "Data Source=" & mGlob.strSQLServerName & ";Initial Catalog=" & DatabaseName & ";User ID=" & mGlob.strSQLServerUserName & ";Password=" & mGlob.strSQLServerUserPassword
            Else
                strSqlConString = "Data Source=" & mGlob.strSQLServerName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI"
            End If


            objSqlcon = New SqlConnection(strSqlConString)
            objSqlcon.Open()

            objSqldata = New SqlCommand()
            objSqldata.Connection = objSqlcon
            objSqldata.CommandText = SQLQuery

            objSqlDataReader = objSqldata.ExecuteReader()

            If Not objSqlDataReader Is Nothing Then

                ' Column names are gathered in query order and become the report's header row; a
                ' result with no columns leaves the list empty and nothing is appended.
                For i As Integer = 0 To (objSqlDataReader.FieldCount - 1)
                    lstreportHeaders.Add(objSqlDataReader.GetName(i))
                Next

                If lstreportHeaders.Count > 0 Then

                    ' The compare variant also takes IsCompareACLs and ColumnName; the plain
                    ' variant takes neither.
                    If IsCompareACLs = True Then
                        CustomformatObject.AppendDatareaderforCompareACLUsingSQL(objSqlDataReader, lstreportHeaders, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlighwithBackColor, ColumnName)
                    Else
                        CustomformatObject.AppendDatareaderforSQL(objSqlDataReader, lstreportHeaders, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlighwithBackColor)
                    End If

                End If

            End If

            objSqldata = Nothing
            ' The reader is closed only after the exporter has consumed it, and the connection is
            ' closed after the reader.
            objSqlDataReader.Close()
            objSqlcon.Close()

            Cursor.Current = Cursors.Default

        Catch ex As Exception
            mGlob.WriteToLog(Err.Number.ToString(), ex.Message, MODULE_NAME, "ExportReportsInteractivewithSQL")
        End Try
    End Sub
    'Export Reports from specific MDB file
    Public Sub ExportReportsInteractivewithMDB(ByVal CustomformatObject As Object, ByVal MDBFilename As String, ByVal StrQuery As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, _
                                               Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "")
        ' These locals are declared before the Try so they exist for the whole method.
        Dim strLogMessage As String = String.Empty
        Dim RowCounter As New Object
        Dim ErrorDesc As String = ""
        Dim ErrorValues() As String = Nothing
        Dim bln As Boolean = False
        Try
            ' Same evaluation-limit check as the SQL path, based on the shared counter reset by
            ' the constructor.
            If IsEval = True Then
                If mGlob.EvalCounter >= mGlob.EVAL_RECORD_COUNT Then
                    Exit Sub
                End If
            End If
            Dim incre As Short = 0
            Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
            Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand

            Dim objOleDbDataReader As OleDbDataReader
            Dim lstreportHeaders As New List(Of String)

            Dim strConnection As String = String.Empty

            ' For example, C:\data\audit.mdb gives "Provider=Microsoft.Jet.OLEDB.4.0;Data
            ' source=C:\data\audit.mdb;".
            strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" + MDBFilename + ";"
            objOleDbConnection.ConnectionString = strConnection
            objOleDbConnection.Open()

            objOleDbCommand.Connection = objOleDbConnection
            objOleDbCommand.CommandText = StrQuery
            objOleDbCommand.CommandType = System.Data.CommandType.Text

            objOleDbDataReader = objOleDbCommand.ExecuteReader()

            If Not objOleDbDataReader Is Nothing Then

                ' Column names in query order become the header list passed to the exporter, as in
                ' the SQL path.
                For i As Integer = 0 To (objOleDbDataReader.FieldCount - 1)
                    lstreportHeaders.Add(objOleDbDataReader.GetName(i))
                Next

                If lstreportHeaders.Count > 0 Then


                    ' The choice between the compare and plain MDB methods mirrors the SQL path,
                    ' with the same extra arguments for the compare variant.
                    If IsCompareACLs = True Then
                        CustomformatObject.AppendDatareaderforCompareACLUsingMDB(objOleDbDataReader, lstreportHeaders, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                    Else
                        CustomformatObject.AppendDatareaderforMDB(objOleDbDataReader, lstreportHeaders, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, ItemstoHighlightwithBackColor)
                    End If

                End If
            End If

            ' Closing happens only after the exporter has read every row it needs from the reader.
            objOleDbDataReader.Close()
            objOleDbConnection.Close()


        Catch ex As Exception
            mGlob.WriteToLog(Err.Number.ToString(), ex.Message, MODULE_NAME, "ExportReportsInteractivewithMDB")
        End Try
    End Sub
    'Export the grid view through the export options
    Public Function ExportReportsUsingCustomExport() As Boolean
        Dim strLogMessage As String = String.Empty
        Dim RowCounter As New Object
        Dim strInputFileName As String = ""
        Dim ErrorValues() As String = Nothing
        Dim bln As Boolean = False
        ExportReportsUsingCustomExport = False
        Try
            ' A fresh settings object is built here, with Grd included, so this path does not
            ' depend on the one built by the constructor.
            objExportSettingsInfo = New ExportSettingsInfo
            objExportSettingsInfo.ReportName = ReportName
            objExportSettingsInfo.ReportGenerateDate = ReportGenerateDate
            objExportSettingsInfo.ErrorLogFilePath = ErrorLogFilePath
            objExportSettingsInfo.ApplicationName = ApplicationName
            objExportSettingsInfo.ApplicationVersion = ApplicationVersion
            objExportSettingsInfo.ApplicationDirectoryPath = ApplicationDirectoryPath
            objExportSettingsInfo.IsEval = IsEval
            objExportSettingsInfo.MaxEvalRecordCount = MaxEvalRecordCount
            objExportSettingsInfo.CurrentDateTime = CurrentDateTime
            objExportSettingsInfo.Grd = Grd
            objExportSettingsInfo.ReportHeadervalues = ReportHeaders
            strInputFileName = objExportSettingsInfo.ReportName
            Cursor.Current = Cursors.WaitCursor
            Dim objexportoptions As ExportOptions
            objexportoptions = New ExportOptions(objExportSettingsInfo)
            If objexportoptions.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim exporthtml As New InteractiveExportProcess
                exporthtml.objExportSettingsInfo = objExportSettingsInfo
                ' The export format is left for the dialog to set on objExportSettingsInfo;
                ' ExportFromGridView reads it from there.
                exporthtml.ExportFromGridView()
                exporthtml = Nothing
                LockWindowUpdate(0)
                System.Windows.Forms.MessageBox.Show("Report exported successfully.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ExportReportsUsingCustomExport = True
            End If
            ' Headers are cleared after either dialog outcome, so headers added through
            ' AddReportHeader apply to a single export only.
            ReportHeaders.Clear()
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ExportReportsUsingCustomExport")
            ExportReportsUsingCustomExport = False
        End Try
    End Function
    'End Custom Export process
    Public Sub EndCustomExportprocess(ByVal objCustomformat As Object, Optional ByVal legends As String = "")
        Try
            ' The legends text, empty by default, is passed to the exporter; if
            ' EndReportProcessing throws, the error is logged and no success message appears.
            objCustomformat.EndReportProcessing(legends)
            System.Windows.Forms.MessageBox.Show("Report exported successfully.", mGlob.ProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "EndCustomExportprocess")
        End Try
    End Sub

End Class
