' Report helpers for the Hyper-V management UI. They read a report's status row and its stored
' host-input settings from either an Access (Jet) file or SQL Server, select a saved scan profile
' in a combo box, create analyzer objects by name, and export reports through the report services
' library. Each database routine branches on ADConnectionManager.BackEndDatabase: it uses
' late-bound ADODB objects for MDB and the ...Ex helpers for SQL, and closes its recordset and
' connection before returning. Errors are logged through WriteToLog and become a default result
' rather than being rethrown.
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Module mGlob

    ''' <summary>
    ''' Runs strQuery against Astr_DbName and maps the first row to a status. No row gives
    ''' "NotCollected" with an empty date, "C" gives "Canceled", and "D" gives "Done", each with
    ''' ReportDate as text. Any other code leaves ReportStatus as the caller passed it. Any
    ''' exception gives "Error". The value returned is the same one written to the ByRef
    ''' ReportStatus.
    ''' </summary>
    Public Function GetReportStatusWithTableName(ByRef strQuery As String, ByVal Astr_DbName As String, ByRef ReportGeneratedDate As String, ByRef ReportStatus As String) As String
        Dim lngError As Integer
        Dim vntConnection As Object = Nothing
        Dim vntRecordSet As Object = Nothing
        Dim strErrorMessage As String = String.Empty
        Try
            ' For MDB, Astr_DbName is the database file path fed to the Jet 4.0 provider; on SQL
            ' it is handed to OpenDBConnectionEx.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                vntConnection = CreateObject("ADODB.Connection")
                vntRecordSet = CreateObject("ADODB.Recordset")
                vntConnection.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Astr_DbName)
            Else
                OpenDBConnectionEx(vntConnection, Astr_DbName)
            End If
            ' ADO State is nonzero once an object is open, so a failed open skips the read and
            ' returns ReportStatus unchanged.
            If vntConnection.State Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' A forward-only, read-only cursor is enough because only the first row is
                    ' read.
                    vntRecordSet.Open(strQuery, vntConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly)
                Else
                    ' Only the SQL back end opens the recordset through the helper.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        OpenRecordsetEx(vntConnection, vntRecordSet, strQuery)
                    End If
                End If
                If vntRecordSet.State Then
                    If vntRecordSet.EOF Then
                        ReportStatus = "NotCollected"
                        ReportGeneratedDate = String.Empty
                    Else
                        If vntRecordSet("ReportStatus").Value = "C" Then
                            ReportStatus = "Canceled"
                            ReportGeneratedDate = vntRecordSet("ReportDate").Value.ToString
                        Else
                            If vntRecordSet("ReportStatus").Value = "D" Then
                                ReportStatus = "Done"
                                ReportGeneratedDate = vntRecordSet("ReportDate").Value.ToString
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Inside the Catch, Err is filled from the exception, so its number is available for
            ' logging.
            lngError = Err.Number
            strErrorMessage = ex.Message
            WriteToLog(lngError, strErrorMessage, "modGlob", "GetReportStatusWithTableName")
            ' The entry above is written for every error; this second write happens for every code
            ' except -2147467259.
            If Not lngError = -2147467259 Then
                WriteToLog(lngError, strErrorMessage, "modGlob", "GetReportStatusWithTableName")
            End If
            ReportStatus = "Error"
        Finally
            ' Resets any wait cursor a caller may have set, on success and on failure alike.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            ' Close is called only when State is nonzero, because ADO raises an error when closing
            ' an object that is not open.
            If Not vntRecordSet Is Nothing Then
                If vntRecordSet.State Then
                    vntRecordSet.Close()
                End If
            End If
            If Not vntConnection Is Nothing Then
                If vntConnection.State Then
                    vntConnection.Close()
                End If
            End If
            vntConnection = Nothing
            vntRecordSet = Nothing
        End Try
        Return ReportStatus
    End Function

    ''' <summary>
    ''' Selects strProfileName in the combo box when it is listed, and warns the user when it is
    ''' not. Blank or whitespace-only names are ignored. Errors are logged and the sub exits quietly
    ''' through Bye.
    ''' </summary>
    Public Sub LoadSelectedScanProfile(ByVal strProfileName As String, ByRef ScanProfilesComboBox As System.Windows.Forms.ComboBox)
        Dim intFoundItem As Short
        On Error GoTo Err 'Set Error Handler.
        'When Selection of Profiles from Load a Profile is completed Select the Profile 
        'which was Selected by the User from the list of scan Profiles.

        If Not ISEmpty(Trim(strProfileName)) Then
            ' IsItemPresentInList reports the matching index through intFoundItem; the text is set
            ' only for a non-negative index.
            If IsItemPresentInList(ScanProfilesComboBox, strProfileName, intFoundItem) = True Then
                If intFoundItem >= 0 Then
                    ' Setting Text on a WinForms ComboBox selects the item whose text matches.
                    ScanProfilesComboBox.Text = strProfileName
                End If
            Else
                MsgBox("The Profile " & Quotes(strProfileName) & " was not found.", MsgBoxStyle.Exclamation, Hyper_V_Suite_Common.mVariables.GStr_MsgCap)
            End If
        End If

Bye: Exit Sub
' Reached only through On Error; logs the error and resumes at Bye so the sub still exits
' normally.
Err:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "LoadSelectedScanProfile")
        Resume Bye
    End Sub

    ''' <summary>
    ''' Looks up the Host Input Option stored for a report (and task, when given) in the Schedule
    ''' database's tblReportHostInputSettings. It returns that option and fills the profile name and
    ''' type from the same row. With no row, a failed open or an error, it returns 0 and leaves the
    ''' outputs as Nothing and 0.
    ''' </summary>
    Public Function GetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByRef strProfileName As String, ByRef ProfileType As ScanProfileTypeEnum) As Short
        On Error GoTo Err 'Set Error Handler.
        Dim blnConnectionOpen, blnRecordsetOpen As Boolean
        Dim intReturn As Short
        Dim strMainTableName As String
        Dim strDbPath As String
        Dim strCrit As String
        Dim vntConnection, vntRecordset As Object
        Dim strResourceTable As String = String.Empty
        vntConnection = Nothing
        vntRecordset = Nothing
        blnConnectionOpen = False
        blnRecordsetOpen = False
        ' Outputs are cleared first so a failed lookup never leaves stale values with the caller.
        strProfileName = Nothing
        ProfileType = 0
        ' Both branches of blnFromSchedule resolve the same "Schedule" database; only the SQL back
        ' end also gets a resource-table prefix.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If blnFromSchedule = True Then
                strDbPath = GObj_DataHandler.DbName("Schedule")
            Else
                strDbPath = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule = True Then
                strDbPath = GObj_DataHandler.SingleSQLDbName("Schedule")
                strResourceTable = GObj_DataHandler.GetTableResName("Schedule")
            Else
                strDbPath = GObj_DataHandler.SingleSQLDbName("Schedule")
                strResourceTable = GObj_DataHandler.GetTableResName("Schedule")
            End If

        End If
        ' Bracketed name built as the SQL tables prefix, then the resource prefix (empty for MDB),
        ' then the base table name.
        strMainTableName = "[" & ADConnectionManager.GetSQLTablesName() & strResourceTable & "tblReportHostInputSettings]"
        strCrit = " WHERE [Report Name] = " & Quotes(strReportName)
        ' Without a task name, the filter matches on report name only and the first matching row
        ' is used.
        If Not ISEmpty(strTaskName) Then
            strCrit = strCrit & " And [TaskName] = " & Quotes(strTaskName)
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            vntConnection = CreateObject("ADODB.Connection")
            ' OpenConnection and OpenRecordSet report success as Booleans, which decide below
            ' whether anything is read or closed.
            blnConnectionOpen = OpenConnection(vntConnection, strDbPath)
            If blnConnectionOpen = True Then
                vntRecordset = CreateObject("ADODB.Recordset")
                blnRecordsetOpen = OpenRecordSet(vntRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strMainTableName & strCrit, vntConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            End If
        Else
            blnConnectionOpen = OpenDBConnectionEx(vntConnection, strDbPath)
            If blnConnectionOpen = True Then
                blnRecordsetOpen = OpenRecordsetEx(vntConnection, vntRecordset, "SELECT [Host Input Option], [Profile Name], [Profile Type] FROM " & strMainTableName & strCrit)
            End If
        End If
        ' 0 is the result whenever no row is read.
        intReturn = 0
        If blnConnectionOpen = True Then

            If blnRecordsetOpen = True Then

                If Not (vntRecordset.EOF) Then
                    ' Only the first row is read; the field types are converted implicitly into
                    ' Short, String and the enum.
                    intReturn = vntRecordset("Host Input Option").Value
                    strProfileName = vntRecordset("Profile Name").Value
                    ProfileType = vntRecordset("Profile Type").Value
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(vntRecordset, True)
                Else
                    CloseRecordsetEx(vntRecordset)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(vntConnection)
            Else
                CloseDBConnectionEx(vntConnection)
            End If
        End If

' Bye is reached by fall-through as well as by Resume from the handler. So the return value is
' assigned and the close helpers are called on every exit path, including right after the closes
' above.
Bye:
        GetReportHostInputOption = intReturn
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(vntRecordset, True)
            CloseConnection(vntConnection)
        Else
            CloseRecordsetEx(vntRecordset)
            CloseDBConnectionEx(vntConnection)
        End If
        Exit Function
' The handler logs the error and resumes at Bye. intReturn keeps whatever was assigned before the
' failure, which is 0 unless the row was already read.
Err:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetReportHostInputOption")
        Resume Bye
    End Function

    ''' <summary>
    ''' Maps a fixed set of names to new Hyper_V_Suite_Reporter_Analyzer instances. An unknown name
    ''' returns Nothing, and so does an exception thrown while constructing the instance, which is
    ''' also logged. Callers must check for Nothing.
    ''' </summary>
    Public Function CreateObjectForHyperVManager(ByVal strClassName As String) As Object
        'This function return the instance of the Report Class specified in the class name.
        Try
            Select Case strClassName
                Case "DataHandler"
                    Return New Hyper_V_Suite_Reporter_Analyzer.DataHandler
                Case "CurrentStatus"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMCurrentStatusInfo
                Case "DVDDrive"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMDVDDriveInfo
                Case "IntegrationServices"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMIntegerationServicesInfo
                Case "HardDisk"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMHardDiskInfo
                Case "Snapshots"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSnapshotsInfo
                Case "Replication"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMReplicationStatusInfo
                Case "Networking"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMNetworkingStatusInfo
                Case "Memory"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMMemoryStatusInfo
                Case "Processor"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMProcessorInfo
                Case "Summary"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSummaryInfo
                Case "VMSettings"
                    Return New Hyper_V_Suite_Reporter_Analyzer.VMSettingsInfo
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "Main", "CreateObjectForManager ")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exports a report through ReportServices. It builds header lines and, for VM settings, a
    ''' colour map, then creates the report handle. MDB exports each query in SQLQueryListExpEmail,
    ''' or strQuery alone when that list is empty. SQL either writes to SQL tables, when the handle
    ''' reports that format, or exports interactively per query. EndCustomExportprocess finishes
    ''' every successful path. Returns True only when no exception occurred.
    ''' </summary>
    Public Function ExportReportUsingReportServices(ByRef objExportSettings As ExportSettingsInfo, ByVal strDatabaseName As String, ByVal strQuery As String, Optional ByVal FrmVMSettings As Boolean = False) As Boolean
        Dim blnEvalType As Boolean
        Dim objReportHandle As Global.Pelvera.ReportServices.Main = Nothing
        Dim objHeaderInfo As Dictionary(Of String, String) = Nothing
        Dim objSQLExport As SQLExportInfo = Nothing
        Dim objReportHandleNew As Object = Nothing
        Dim objColorInfoDictionary As Dictionary(Of String, String) = Nothing
        Dim blnresult As Boolean = False
        Try
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' The evaluation flag goes to the report handle and also picks between the query-based
            ' and grid-based SQL export below.
            If Hyper_V_Suite_Common.mGlob.gVssEvalType = Hyper_V_Suite_Common.mGlob.VSSEvalType.VssEvalTypeEval Then
                blnEvalType = True
            Else
                blnEvalType = False
            End If
            objHeaderInfo = New Dictionary(Of String, String)
            With objHeaderInfo
                ' Dictionary.Add throws on a duplicate key; the keys here are distinct, so each
                ' header line appears at most once.
                .Add("Report Name", objExportSettings.ReportName)
                If Not String.IsNullOrEmpty(objExportSettings.ReportGenerateDate) Then
                    .Add("Generated on", objExportSettings.ReportGenerateDate)
                End If
                ' Domain takes precedence over server, and only one of the two is added. Since
                ' Nothing = "" is True in VB string comparison, a Nothing DomainName with
                ' ServerName "S1" adds "Server " = "S1".
                If Not String.IsNullOrEmpty(objExportSettings.DomainName) Or Not String.IsNullOrEmpty(objExportSettings.ServerName) Then
                    If Not objExportSettings.DomainName = "" Then
                        .Add("Domain ", objExportSettings.DomainName)
                    Else
                        .Add("Server ", objExportSettings.ServerName)
                    End If
                End If

                If Not String.IsNullOrEmpty(objExportSettings.HostName) Then
                    .Add("Host Machine", objExportSettings.HostName)
                End If
            End With
            ' Outside VM settings exports the colour map stays Nothing and is passed as such.
            If FrmVMSettings = True Then
                objColorInfoDictionary = New Dictionary(Of String, String)
                With objColorInfoDictionary
                    .Add("Memory", "Bisque")
                    .Add("Processor", "Bisque")
                    .Add("Network", "Bisque")
                    .Add("Replication", "Bisque")
                    .Add("Hard Disk", "Bisque")
                    .Add("Integration Services", "Bisque")
                    .Add("DVD Drives", "Bisque")
                    .Add("SnapShots", "Bisque")
                End With
            End If

            ' The same objReportHandleNew variable is handed to the constructor, to every export
            ' call and to EndCustomExportprocess.
            objReportHandle = New Global.Pelvera.ReportServices.Main("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", CurrentPath("", True), CurrentPath("HyperVSuiteErrorLog.Log", True), blnEvalType, objExportSettings.ReportName, "", objReportHandleNew, objHeaderInfo, 10, "HTML", False, 0)
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                ' When the e-mail query list has entries, strQuery is not exported on the MDB
                ' path.
                If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                    For Each strQry As String In objExportSettings.SQLQueryListExpEmail
                        objReportHandle.ExportReportsInteractivewithMDB(objReportHandleNew, strDatabaseName, strQry, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, objColorInfoDictionary, "")
                    Next
                Else
                    objReportHandle.ExportReportsInteractivewithMDB(objReportHandleNew, strDatabaseName, strQuery, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, objColorInfoDictionary, "")
                End If
            Else
                ' IsSQLFormatSelected is read from the handle after construction and chooses
                ' direct SQL export over the interactive export.
                If objReportHandle.IsSQLFormatSelected Then
                    objSQLExport = New SQLExportInfo
                    If blnEvalType = False Then 'Check if evaluation mode
                        ' Appends strQuery to the caller's own SQLQueryList, so the list still
                        ' holds it after this call returns.
                        If objExportSettings.SQLQueryList.Count = 0 And Not String.IsNullOrEmpty(strQuery) Then
                            objExportSettings.SQLQueryList.Add(strQuery)
                        End If
                        If objExportSettings.SQLQueryList.Count > 0 Then
                            objSQLExport.ExportTOSQLInInteractiveMode(objExportSettings.ReportName, objExportSettings.SQLQueryList, Date.Now.ToString, "", Nothing)
                        End If
                    Else
                        ' In evaluation mode the grid contents are exported instead of the query
                        ' results.
                        objSQLExport.ExportDataGridContentsToSQL(objExportSettings.Grd, objExportSettings.ReportName, Date.Now.ToString, "", Nothing)
                    End If
                    ' Shown only when the SQL export calls return without throwing.
                    System.Windows.MessageBox.Show("Report exported successfully.", "HyperVManagementSuite", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Else
                    If objExportSettings.SQLQueryListExpEmail.Count > 0 Then
                        For Each strQry As String In objExportSettings.SQLQueryListExpEmail
                            objReportHandle.ExportReportsInteractivewithSQL(objReportHandleNew, strQry, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, objColorInfoDictionary, "")
                        Next
                    Else
                        objReportHandle.ExportReportsInteractivewithSQL(objReportHandleNew, strQuery, strDatabaseName, ADConnectionManager.SQLServerName, ADConnectionManager.CurrentAuthMode, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVMSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, objColorInfoDictionary, "")
                    End If
                End If
            End If
            ' Skipped when any export throws, since control then goes to the Catch.
            objReportHandle.EndCustomExportprocess(objReportHandleNew, "")
            blnresult = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "ExportReportUsingReportServices")
            blnresult = False
        Finally
            objReportHandleNew = Nothing
            objReportHandle = Nothing
            objHeaderInfo = Nothing
            ' Assigned in Finally, so the function returns blnresult on both the success and the
            ' failure path.
            ExportReportUsingReportServices = blnresult
        End Try
    End Function

End Module
End Namespace
