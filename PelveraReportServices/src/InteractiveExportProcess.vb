' Builds an HTML, CSV or Excel report from one of three sources: a grid view, an Access database
' query or a SQL Server query. The settings come from the ExportSettingsInfo in
' objExportSettingsInfo, which must be assigned before any export method is called. Every export
' method drives one exporter, chosen by ExportFormat, through the same order of calls: create a
' new instance, fill its ReportHeaders and file settings, call StartReportProcessing, append the
' data, then call EndReportProcessing. The three exporter fields are state shared across methods,
' and each method replaces the one it uses, so nothing from an earlier export carries over.
' Exceptions are caught and passed to WriteToLog instead of being raised to the caller.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' One instance holds one settings object and three exporter fields that every export method
''' overwrites, so two exports running at the same time on the same instance would share those
''' fields.
''' </summary>
Public Class InteractiveExportProcess
    ''' <summary>
    ''' These starting instances are replaced in whichever branch matches ExportFormat before they
    ''' are used, so headers added during one export never appear in the next one.
    ''' </summary>
    Dim objCSVExport As New CustomCSVExport()
    Dim objHTMLExport As New CustomHTMLExport()
    Dim objExcelExport As New CustomExcelExport()

    ''' <summary>
    ''' Stays Nothing until a caller assigns it. Each export method reads it on its first line, so
    ''' an unassigned value raises a NullReferenceException that the method's Catch logs, and no
    ''' report is produced.
    ''' </summary>
    Private _objExportSettingsInfo As ExportSettingsInfo
    ''' <summary>
    ''' Passed to WriteToLog as the source label for every error logged from this class.
    ''' </summary>
    Private Const strAssemblyName As String = "Pelvera.ReportServices - InteractiveExportProcess"

    Public Property objExportSettingsInfo() As ExportSettingsInfo
        Get
            Return _objExportSettingsInfo
        End Get
        Set(ByVal Value As ExportSettingsInfo)
            _objExportSettingsInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' Exports the grid in objExportSettingsInfo.Grd by testing ExportFormat in three passes: the
    ''' first configures and starts the exporter, the second appends the grid rows, and the third
    ''' ends the report. A format other than HTML, CSV, XLS or XLSX, including SQL, matches none of
    ''' the passes, so the method returns without creating or writing anything.
    ''' </summary>
    Public Sub ExportFromGridView()
        Try

            ' ReportFormat is set from the export format before any exporter is created, and it is
            ' set even when the format matches none of the branches below.
            ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strValue As String = String.Empty
            ' Each of these holds a copy of the current loop key inside a single branch only.
            ' strValue receives the value that goes with that key.
            Dim I, strCsvKey, strExcelKey As String
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport = New CustomHTMLExport
                With objHTMLExport

                    ' The fixed headers are added before the caller's headers, so on a key clash
                    ' the fixed value is the one kept.
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    ' Caller headers are copied only when their key is not already present. For
                    ' example, if ReportGenerateDate is set and ReportHeadervalues also has a
                    ' "Generated on" entry, the caller's entry is skipped and the settings date
                    ' stays in the header.
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each KEY As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            I = KEY
                            ' The key comes from the same collection's Keys, so the lookup finds
                            ' it and strValue gets that key's value.
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(I, strValue)
                            ' This test also stops Add from being called a second time with a key
                            ' that is already in the headers.
                            If .ReportHeaders.ContainsKey(I) = False Then
                                .ReportHeaders.Add(I, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    ' The file name is the report name with the format as its extension. For
                    ' example, directory "Reports", name "Users" and format "HTML" give
                    ' "Reports\Users.HTML".
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With

            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport = New CustomCSVExport
                With objCSVExport
                    ' The CSV header key carries a trailing colon, unlike the HTML and Excel keys.
                    ' A caller key "Report Name" therefore does not match it in the duplicate
                    ' test, and both entries are added.
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strCsvKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strCsvKey, strValue)
                            If .ReportHeaders.ContainsKey(strCsvKey) = False Then
                                .ReportHeaders.Add(strCsvKey, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    ' As in the HTML branch, the extension is the format string itself, for
                    ' example "Users.CSV".
                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                ' XLS and XLSX share this branch, so both produce the same kind of exporter.
                objExcelExport = New CustomExcelExport
                With objExcelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strExcelKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strExcelKey, strValue)
                            If .ReportHeaders.ContainsKey(strExcelKey) = False Then
                                .ReportHeaders.Add(strExcelKey, strValue)
                            End If
                        Next
                    End If

                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion

                    ' The extension is always .XLSX, even when ExportFormat is XLS. For example,
                    ' "Users" becomes "Reports\Users.XLSX" for either format. The XLS/XLSX choice
                    ' is passed to the exporter through XLSVersion two lines below.
                    .InputFileName = System.IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    ' Only the Excel exporter receives XLSVersion. The HTML and CSV branches have
                    ' no equivalent setting.
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
            End If
            ' This second pass tests the format again and appends the grid to the exporter that
            ' was started above. It runs only after StartReportProcessing has run on that same
            ' instance.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            End If

            ' The third pass finishes the report on the same exporter. Each format gets an empty
            ' string argument here.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport.EndReportProcessing("")
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport.EndReportProcessing("")
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport.EndReportProcessing("")
            End If
        Catch ex As Exception
            ' The exception is logged by number and description and is not rethrown, so a failed
            ' export reaches the caller only as a log entry.
            WriteToLog(Err.Number, Err.Description, strAssemblyName, "ExportFromGridView")
        End Try
    End Sub


    ''' <summary>
    ''' Exports the result of strQuery from the Access database file at MDBfilename. The highlight
    ''' arguments go unchanged to the exporter's AppendDatareaderforMDB, with Nothing as the last
    ''' argument. The header and exporter setup matches ExportFromGridView, except that this method
    ''' has no SQL branch.
    ''' </summary>
    Public Sub ExportInteractiveMDB(ByVal MDBfilename As String, ByVal strQuery As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccountstoHighlight As List(Of String) = Nothing)
        ' The connection and reader are declared outside the Try so that the Finally block can
        ' close them.
        Dim MyConnection As OleDbConnection = Nothing
        Dim MyDataReader As OleDb.OleDbDataReader = Nothing
        Try
            ' ReportFormat is set from the export format before any exporter is created.
            ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strValue As String = String.Empty
            Dim I, strCsvKey, strExcelKey As String
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport = New CustomHTMLExport
                With objHTMLExport

                    ' The fixed headers go in first, so caller headers with the same keys are
                    ' skipped by the ContainsKey test below.
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each KEY As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            I = KEY
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(I, strValue)
                            If .ReportHeaders.ContainsKey(I) = False Then
                                .ReportHeaders.Add(I, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport = New CustomCSVExport
                With objCSVExport
                    ' As in ExportFromGridView, the CSV key ends in a colon and so does not clash
                    ' with a caller key "Report Name".
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strCsvKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strCsvKey, strValue)
                            If .ReportHeaders.ContainsKey(strCsvKey) = False Then
                                .ReportHeaders.Add(strCsvKey, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport = New CustomExcelExport
                With objExcelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strExcelKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strExcelKey, strValue)
                            If .ReportHeaders.ContainsKey(strExcelKey) = False Then
                                .ReportHeaders.Add(strExcelKey, strValue)
                            End If
                        Next
                    End If

                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion

                    ' The Excel file always gets the .XLSX extension. The XLS/XLSX difference
                    ' travels only in XLSVersion.
                    .InputFileName = System.IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With
            End If
            ' The database is opened and queried even when no exporter branch matched. In that
            ' case the results are read and then discarded.
            MyConnection = New OleDbConnection
            Dim MyCommand As OleDbCommand = New OleDbCommand
            Dim lstColumnNames As List(Of String) = New List(Of String)
            Dim strConnectionString As String
            strConnectionString = String.Empty
            ' The Jet 4.0 OLE DB provider is loaded only in 32-bit processes. MDBfilename is
            ' inserted into the connection string as it is, without quoting.
            strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBfilename & ";"
            MyConnection.ConnectionString = strConnectionString
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = strQuery
            MyCommand.CommandType = CommandType.Text
            ' The reader keeps MyConnection busy until it is closed. It is the source of the rows
            ' that are exported.
            MyDataReader = MyCommand.ExecuteReader()
            Dim MyDatatable As DataTable = New DataTable
            ' This adapter opens its own connection from the same connection string and runs the
            ' query a second time. The table it fills is used only to learn the column names.
            Dim MyDataAdapter As OleDbDataAdapter = New OleDbDataAdapter(strQuery, strConnectionString)
            MyDataAdapter.Fill(MyDatatable)

            ' Column names are collected in result order. For example, a query returning Name and
            ' Rights gives the list Name, Rights, which is passed to the exporter with the reader.
            For Each dcColumn As DataColumn In MyDatatable.Columns
                lstColumnNames.Add(dcColumn.ColumnName.ToString)
            Next

            ' When the query returns no rows, the Else branch below still ends the report, so the
            ' exporter is finished with only its headers and no appended data.
            If MyDataReader IsNot Nothing AndAlso MyDataReader.HasRows = True Then
                ' The reader is advanced to its first row before it is handed to
                ' AppendDatareaderforMDB.
                MyDataReader.Read()

                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    objHTMLExport.AppendDatareaderforMDB(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objHTMLExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    objCSVExport.AppendDatareaderforMDB(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objCSVExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    objExcelExport.AppendDatareaderforMDB(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objExcelExport.EndReportProcessing("")
                End If
            Else
                ' This is the no-rows case. Each started exporter is still finished here.
                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    objHTMLExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    objCSVExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    objExcelExport.EndReportProcessing("")
                End If
            End If
            ' These lines run on the success path. The Finally below also closes the reader and
            ' connection when an exception is thrown.
            MyDataReader.Close()
            ' The adapter is disposed, and the table and command references are released, only on
            ' the success path. If an exception is thrown before this point, these lines are
            ' skipped.
            MyDataAdapter.Dispose()
            MyDatatable = Nothing
            MyCommand = Nothing
            ' This Close runs on the success path only. The Finally block closes the connection
            ' again in every case.
            MyConnection.Close()
        Catch ex As Exception
            ' Errors from this method are logged under the method label ExportFromGridView.
            WriteToLog(Err.Number, Err.Description, strAssemblyName, "ExportFromGridView")
        Finally
            ' Close on a reader or connection that is already closed does not throw, so this block
            ' is harmless after the success path has already closed both.
            If MyDataReader IsNot Nothing Then MyDataReader.Close()
            If MyConnection IsNot Nothing Then MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Exports the result of SQLQuery from a SQL Server database. The query is run once through a
    ''' data adapter to get the column names and once through a data reader to get the rows. The
    ''' highlight arguments go unchanged to AppendDatareaderforSQL, with Nothing as the last
    ''' argument.
    ''' </summary>
    Public Sub ExportInteractiveSQL(ByVal SQLQuery As String, ByVal DatabaseName As String, ByVal SqlServername As String, ByVal AuthenticationMode As AuthenticationMode, ByVal UserName As String, ByVal Password As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional Columnkey As String = "", Optional ByVal ItmestoHighlight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccountstoHighlight As List(Of String) = Nothing)
        Dim MyDataReader As SqlDataReader = Nothing
        Dim MyConnection As SqlConnection = Nothing
        Try
            ' ReportFormat is set from the export format before any exporter is created.
            ReportFormat = objExportSettingsInfo.ExportFormat
            Dim strValue As String = String.Empty
            Dim I, strCsvKey, strExcelKey As String
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport = New CustomHTMLExport
                With objHTMLExport
                    ' The fixed headers are added before the caller's headers, so on a key clash
                    ' the fixed value is the one kept.
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each KEY As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            I = KEY
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(I, strValue)
                            If .ReportHeaders.ContainsKey(I) = False Then
                                .ReportHeaders.Add(I, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport = New CustomCSVExport
                With objCSVExport
                    ' The CSV key ends in a colon here as well, so a caller key "Report Name" is
                    ' added alongside it.
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strCsvKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strCsvKey, strValue)
                            If .ReportHeaders.ContainsKey(strCsvKey) = False Then
                                .ReportHeaders.Add(strCsvKey, strValue)
                            End If
                        Next
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport = New CustomExcelExport
                With objExcelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If

                    If objExportSettingsInfo.ReportHeadervalues.Count <> 0 Then
                        For Each Key As String In objExportSettingsInfo.ReportHeadervalues.Keys
                            strExcelKey = Key
                            objExportSettingsInfo.ReportHeadervalues.TryGetValue(strExcelKey, strValue)
                            If .ReportHeaders.ContainsKey(strExcelKey) = False Then
                                .ReportHeaders.Add(strExcelKey, strValue)
                            End If
                        Next
                    End If

                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion

                    ' As in the other methods, Excel output is always named with the .XLSX
                    ' extension.
                    .InputFileName = System.IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With

            End If
            Dim connectionString As String
            connectionString = String.Empty
            Dim MyCommand As SqlCommand = New SqlCommand
            Dim MyDatatable As DataTable
            MyDatatable = Nothing
            Dim lstColumnNames As List(Of String) = New List(Of String)
            ' The authentication branch is chosen by CurrentAuthMode. The server name and
            ' credentials come from strSQLServerName, strSQLServerUserName and
            ' strSQLServerUserPassword, and DatabaseName becomes the Initial Catalog.
            If (CurrentAuthMode = mGlob.AuthenticationMode.SQLAuthentication) Then
                connectionString = "Data Source=" & strSQLServerName & ";" & "Initial Catalog=" & DatabaseName & ";" & "User ID=" & strSQLServerUserName & ";" & "Password=" & strSQLServerUserPassword
            Else
                ' With Integrated Security=SSPI, the connection signs in with the Windows identity
                ' of the running process, and no user name or password is sent.
                connectionString = "Data Source=" & strSQLServerName & ";" & "Initial Catalog=" & DatabaseName & ";" & "Integrated Security=SSPI"
            End If
            MyConnection = New SqlConnection(connectionString)
            MyConnection.Open()
            ' The adapter is given the open connection. Fill leaves a connection that is already
            ' open still open, so the reader below can use the same connection.
            Dim Myadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SQLQuery, MyConnection)
            MyDatatable = New DataTable()
            Myadapter.Fill(MyDatatable)
            ' Column names are taken from the filled table in result order and passed to the
            ' exporter together with the reader.
            For Each dcColumn As DataColumn In MyDatatable.Columns
                lstColumnNames.Add(dcColumn.ColumnName.ToString)
            Next

            ' MyDataReader is still Nothing at this point, so this block always runs. The
            ' adapter's Fill has already completed, so the connection is free for a new reader.
            If MyDataReader Is Nothing Then
                MyCommand = New SqlCommand
                MyCommand.Connection = MyConnection
                MyCommand.CommandText = SQLQuery
                ' The reader goes to the exporter without a Read call or a HasRows check, unlike
                ' in the Access method. An empty result still reaches AppendDatareaderforSQL, and
                ' EndReportProcessing is called afterward.
                MyDataReader = MyCommand.ExecuteReader
                If objExportSettingsInfo.ExportFormat = "HTML" Then
                    objHTMLExport.AppendDatareaderforSQL(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItmestoHighlight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objHTMLExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                    objCSVExport.AppendDatareaderforSQL(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItmestoHighlight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objCSVExport.EndReportProcessing("")
                ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                    objExcelExport.AppendDatareaderforSQL(MyDataReader, lstColumnNames, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItmestoHighlight, PermissionstoHighlight, AccountstoHighlight, Nothing)
                    objExcelExport.EndReportProcessing("")
                End If
                MyCommand = Nothing
            End If

            ' These lines run on the success path. The Finally below also closes the reader and
            ' connection when an exception is thrown.
            MyDataReader.Close()
            ' The adapter and table are disposed only when no exception was thrown before this
            ' point.
            Myadapter.Dispose()
            MyDatatable.Dispose()
            MyConnection.Close()
        Catch ex As Exception
            ' Errors from this method are also logged under the method label ExportFromGridView.
            WriteToLog(Err.Number, Err.Description, strAssemblyName, "ExportFromGridView")
        Finally
            ' These closes run on every path. Closing a reader or connection that is already
            ' closed does not throw.
            If MyDataReader IsNot Nothing Then MyDataReader.Close()
            If MyConnection IsNot Nothing Then MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Exports the grid in objExportSettingsInfo.Grd in the same three passes as
    ''' ExportFromGridView. The difference is that the extra header comes from DomainName or
    ''' ServerName instead of ReportHeadervalues, and ReportFormat is not set here.
    ''' </summary>
    Public Sub ProcessGridViewContents()
        Try
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport = New CustomHTMLExport
                With objHTMLExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    ' At most one of Domain and Server becomes a header, and Domain is preferred.
                    ' For example, DomainName "CORP" with ServerName "SRV1" adds only "Domain ".
                    ' If DomainName is Nothing, it compares equal to "" in VB, so a set ServerName
                    ' is used instead.
                    If String.IsNullOrEmpty(objExportSettingsInfo.DomainName) = False Or String.IsNullOrEmpty(objExportSettingsInfo.ServerName) = False Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            ' The header keys "Domain " and "Server " end in a space, and the same
                            ' spelling is used in all three format branches.
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval
                    .StartReportProcessing()
                End With

            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport = New CustomCSVExport
                With objCSVExport
                    .ReportHeaders.Add("Report Name:", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    ' The CSV branch applies the same choice between domain and server, preferring
                    ' the domain.
                    If String.IsNullOrEmpty(objExportSettingsInfo.DomainName) = False Or String.IsNullOrEmpty(objExportSettingsInfo.ServerName) = False Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If

                    .ReportName = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .ProductVersion = objExportSettingsInfo.ApplicationVersion

                    .InputFileName = Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & "." & objExportSettingsInfo.ExportFormat)
                    .IsEval = objExportSettingsInfo.IsEval

                    .StartReportProcessing()
                End With
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport = New CustomExcelExport
                With objExcelExport
                    .ReportHeaders.Add("Report Name", objExportSettingsInfo.ReportName)
                    If String.IsNullOrEmpty(objExportSettingsInfo.ReportGenerateDate) = False Then
                        .ReportHeaders.Add("Generated on", objExportSettingsInfo.ReportGenerateDate)
                    End If
                    If String.IsNullOrEmpty(objExportSettingsInfo.DomainName) = False Or String.IsNullOrEmpty(objExportSettingsInfo.ServerName) = False Then
                        If objExportSettingsInfo.DomainName <> "" Then
                            .ReportHeaders.Add("Domain ", objExportSettingsInfo.DomainName)
                        Else
                            .ReportHeaders.Add("Server ", objExportSettingsInfo.ServerName)
                        End If
                    End If


                    .Reportname = objExportSettingsInfo.ReportName
                    .Productname = objExportSettingsInfo.ApplicationName
                    .productVersion = objExportSettingsInfo.ApplicationVersion

                    ' The Excel file is named with .XLSX whether the format is XLS or XLSX.
                    .InputFileName = System.IO.Path.Combine(objExportSettingsInfo.ApplicationDirectoryPath, objExportSettingsInfo.ReportName & ".XLSX")
                    .IsEval = objExportSettingsInfo.IsEval
                    .XLSVersion = objExportSettingsInfo.XLSVersion
                    .StartReportProcessing()
                End With

            ElseIf objExportSettingsInfo.ExportFormat = "SQL" Then
            End If
            ' This second pass appends the grid rows to the exporter started above. Formats that
            ' matched no branch skip it.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport.AppendDataFromGridView(objExportSettingsInfo.Grd)
            End If

            ' This third pass ends the report on the same exporter instance that was started and
            ' filled above.
            If objExportSettingsInfo.ExportFormat = "HTML" Then
                objHTMLExport.EndReportProcessing("")
            ElseIf objExportSettingsInfo.ExportFormat = "CSV" Then
                objCSVExport.EndReportProcessing("")
            ElseIf objExportSettingsInfo.ExportFormat = "XLS" Or objExportSettingsInfo.ExportFormat = "XLSX" Then
                objExcelExport.EndReportProcessing("")
            End If
        Catch ex As Exception
            ' The exception is logged under this method's own name and is not rethrown.
            WriteToLog(Err.Number, Err.Description, strAssemblyName, "ProcessGridViewContents")
        End Try
    End Sub

End Class
