' Maps resource-level names to table-name stems and database names, and creates, checks and seeds
' the SQL tables kept for a resource. GetTableResName and SingleSQLDbName both treat "." as the
' current resource held in the shared GStr_Resource. Table names are built by joining the
' ADConnectionManager.GetSQLTablesName prefix, the resource name and a fixed suffix such as
' "tblError". CheckSQLTablesEx and SQLTableExists answer whether tables exist by counting matching
' rows in sys.objects. SeedDefaultSettingsWithRes reads through a plain ADODB recordset on an MDB
' back end and through OpenRecordsetEx otherwise, then inserts default rows into empty settings
' tables.
Imports Hyper_V_Suite_Common

Partial Public Class DataHandler
    ''' <summary>
    ''' Returns the table-name stem for a resource through a fixed Select Case. For example,
    ''' "Memory" gives "VMMemConfig", and "TempScheduleInfo" shares "Info" with "Filter" and the
    ''' other settings resources.
    ''' </summary>
    Public Function GetTableResName(ByVal AStr_Resource As String) As String
        Dim strTableResName As String
        Dim strResLevel As String

        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        strResLevel = AStr_Resource
        Select Case strResLevel
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                strTableResName = "Info"
            Case "DomainList", "ServerList"
                strTableResName = "MainDB"
            Case "Domains"
                strTableResName = "StandardDom"
            Case "TempScheduleInfo"
                strTableResName = "Info"
            Case "Enumerator"
                strTableResName = "Enumeration"
            Case "EvalSettings"
                strTableResName = "Eval"
            Case "Archive"
                strTableResName = "Archive"
            Case "SavedProfiles"
                strTableResName = "SavedProfiles"
            Case "NetworkConfigurations"
                strTableResName = "VMNetConfig"
            Case "Memory"
                strTableResName = "VMMemConfig"
            Case "Summary"
                strTableResName = "VMSummaryInfo"
            Case "Processor"
                strTableResName = "VMProcessorInfo"
            Case "CurrentStatus"
                strTableResName = "VMCurrentStatus"
            Case "DVDDrive"
                strTableResName = "VMDVDDriveInfo"
            Case "IntegrationServices"
                strTableResName = "VMIntegerationServicesInfo"
            Case "HardDisk"
                strTableResName = "VMHardDiskInfo"
            Case "Snapshots"
                strTableResName = "VMSnapshotsInfo"
            Case "Replication"
                strTableResName = "VMReplicationInfo"
            Case "Networking"
                strTableResName = "VMNetworkingStatus"
            ' Any name not listed gives an empty string, including "VMSettings", which
            ' SingleSQLDbName does accept, so callers must test for empty before building a table
            ' name.
            Case Else
                strTableResName = ""
        End Select
        GetTableResName = strTableResName
    End Function
    ''' <summary>
    ''' Creates the error, status and comparison tables for one resource. With resource "Memory",
    ''' the first table is the prefix followed by "MemorytblError".
    ''' </summary>
    Public Sub MakeDefaultSQLTablesWithRes(ByRef ObjSqlConnection As Object, ByVal stDBName As String, ByVal strResourceName As String)
        Dim ex As Exception
        ' The three statements share one Try, so if one fails, for example because its table
        ' already exists, the remaining ones are skipped. Only the error number and description
        ' are logged.
        Try
            ' adExecuteNoRecords tells ADO that the statement returns no rows.
            ObjSqlConnection.Execute("Create Table [" + ADConnectionManager.GetSQLTablesName + strResourceName + "tblError]  (Src nvarchar(255), ReportName nvarchar(255), ErrorNumber bigint, ErrorItemName nvarchar(255), ErrorMessage nvarchar(max))", , adExecuteNoRecords)
            ObjSqlConnection.Execute("Create Table [" + ADConnectionManager.GetSQLTablesName + strResourceName + "tblStatus] (Src nvarchar(255), ReportName nvarchar(255), ReportStatus nvarchar(2),[ReportDate] nvarchar(100))", , adExecuteNoRecords)
            ObjSqlConnection.Execute("Create Table [" + ADConnectionManager.GetSQLTablesName + strResourceName + "tblComparison] (Category nvarchar(255), Property nvarchar(255), Value1 nvarchar(max), Value2 nvarchar(max), Value3 nvarchar(max), Value4 nvarchar(max), Value5 nvarchar(max), Value6 nvarchar(max), Sno Integer)", , adExecuteNoRecords)
        Catch ex
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeDefaultSQLTablesWithRes")
        End Try
    End Sub
    ''' <summary>
    ''' Names the database that holds a resource's tables. In MultipleDB mode the machine name is
    ''' appended, so "Summary" on a computer named HOST1 gives "HyperVManagementSuite-HOST1".
    ''' </summary>
    Public Function SingleSQLDbName(Optional ByVal AStr_Resource As String = ".") As String
        Dim strSQLDBName As String = String.Empty
        Dim strResLevel As String
        SingleSQLDbName = String.Empty
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        strResLevel = AStr_Resource
        ' Resources not in this list, such as "Archive" and "TempScheduleInfo", keep the empty
        ' name.
        Select Case strResLevel
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList", "Domains", "Enumerator", "EvalSettings", "SavedProfiles", "NetworkConfigurations", "Replication", "Memory", "CurrentStatus", "DVDDrive", "IntegrationServices", "Summary", "Processor", "Networking", "Snapshots", "HardDisk", "VMSettings"
                strSQLDBName = "HyperVManagementSuite"
        End Select
        ' The machine-name suffix is added only to a name that is not empty, so unknown resources
        ' still return an empty string.
        If Not String.IsNullOrEmpty(strSQLDBName) = True Then
            If ADConnectionManager.SQLDatabaseCreation = mGlob.SQLDatabaseCreation.MultipleDB Then
                strSQLDBName = strSQLDBName & "-" & My.Computer.Name
            End If
        End If
        SingleSQLDbName = strSQLDBName
    End Function
    ''' <summary>
    ''' Returns True when at least one object's name starts with strResource. The appended "%" makes
    ''' it a LIKE prefix match, so any "_" or "%" already in the resource name also acts as a
    ''' wildcard. A failing query is logged and gives False.
    ''' </summary>
    Private Function CheckSQLTablesEx(ByVal ObjSqlconnection As Object, ByRef strResource As String) As Boolean
        Dim rstTemp As Object = Nothing
        Dim strQry As String
        Dim blnRetVal As Boolean
        Dim ex As Exception
        Try
            blnRetVal = False
            rstTemp = CreateObject("ADODB.Recordset")
            strQry = "Select count(*) as FldCount from sys.objects where name like " & Quotes(strResource & "%")
            rstTemp = ObjSqlconnection.Execute(strQry)
            ' A nonzero state means the recordset is open. A closed one leaves the result False.
            If rstTemp.state Then
                If rstTemp("FldCount").Value = 0 Then
                    blnRetVal = False
                Else
                    If rstTemp("FldCount").Value > 0 Then
                        blnRetVal = True
                    End If
                End If
            End If
        Catch ex
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLTablesEx")
        End Try
        CheckSQLTablesEx = blnRetVal
    End Function
    ''' <summary>
    ''' Ensures the tip-setting and custom-property tables each hold their default rows. This method
    ''' has no error handling, so a failing query or insert raises to the caller.
    ''' </summary>
    Private Sub SeedDefaultSettingsWithRes(ByRef ObjSqlConnection As Object, ByVal strResource As String)
        Dim rsTemp As Object = Nothing
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            rsTemp = CreateObject("ADODB.Recordset")
            rsTemp.Open("Select * from [" & strResource & "tblTipSetting]", ObjSqlConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            OpenRecordsetEx(ObjSqlConnection, rsTemp, "Select * from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblTipSetting]")
        End If
        ' EOF and BOF are both true only when the recordset has no rows, so the default 'Y' row is
        ' added just to an empty table.
        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If
        rsTemp.Close()
        ' The recordset object is reopened after Close rather than created again.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            rsTemp.Open("Select * from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings]", ObjSqlConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            OpenRecordsetEx(ObjSqlConnection, rsTemp, "Select * from [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings]")
        End If
        ' The recordset is not requeried between these inserts, so all five tests see the same
        ' state as when it was opened. An empty table gets all five default properties, while a
        ' table with any row gets none.
        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings] values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If
        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings] values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If
        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings] values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If
        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings] values ('ShowConfigPane','Y')", , adExecuteNoRecords)
        End If

        If rsTemp.EOF And rsTemp.bof Then
            Call ObjSqlConnection.execute("insert into [" & ADConnectionManager.GetSQLTablesName & strResource & "tblCustomPropertySettings] values ('Startup','Y')", , adExecuteNoRecords)
        End If
        ' The recordset is closed and released only on the path with no error.
        rsTemp.Close()
        rsTemp = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when an object named exactly strResource exists.
    ''' </summary>
    Private Function SQLTableExists(ByVal ObjSqlconnection As Object, ByRef strResource As String) As Boolean
        Dim strQry As String
        Dim blnRetVal As Boolean
        Dim rstTemp As Object = Nothing
        rstTemp = CreateObject("ADODB.Recordset")
        ' Unlike CheckSQLTablesEx, this is an exact name match with no error handling, so a
        ' failing query raises to the caller.
        strQry = "Select count(*) as FldCount from sys.objects where name = " & Quotes(strResource)
        rstTemp = ObjSqlconnection.Execute(strQry)
        If rstTemp.state Then
            If rstTemp("FldCount").Value = 0 Then
                blnRetVal = False
            Else
                If rstTemp("FldCount").Value > 0 Then
                    blnRetVal = True
                End If
            End If
        End If
        ' The recordset is released through CloseRecordsetEx before the result is returned.
        CloseRecordsetEx(rstTemp)
        SQLTableExists = blnRetVal
    End Function
End Class
