' Loads or refreshes the Hyper-V report for the host or domain held in the shared
' GObj_DataHandler, then publishes the result on that handler's form. GenerateReportForHost first
' looks for a cached row for the selected report in tblStatus, in Access or SQL Server depending
' on the backend; if there is no row, the report is collected fresh. It then creates the
' late-bound collector for the selected resource and gives it the connection manager, enumeration
' mode and domain credentials. Next it either calls Collect or reuses the cached status. On
' success it sets letter flags on the form's Tag, copies the customized and filtered state to
' ReportContext, and passes the query, database and report date to the form's viewer.
Imports Pelvera.Windows.Application
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Xml.XPath
Imports System.Windows.Forms
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Smo.Agent
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Data
Imports System.Data.Odbc
Imports System.Management
Imports System.Management.Instrumentation
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.EnterpriseServices
Imports Microsoft.Win32
Imports RibbonControlsLibrary
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports My.Resources
Imports SystemFonts = System.Drawing.SystemFonts
Imports System.Security
Imports Hyper_V_Suite_Common
Imports Pelvera.Common.Logging
Imports Pelvera.Common.Logging.VSSLogModel
Imports System.Data.Common
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Pelvera.Win32
Imports App.Scheduling.UI


Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob
    ''' <summary>
    ''' ReportGenerated and ReportStatus are filled either from the cached tblStatus row or by
    ''' Collect. A False ShowDialog means existing data should be reused if present, and the
    ''' parameter is reassigned below.
    ''' </summary>
    Public Sub GenerateReportForHost(ABForced As Boolean, ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        ' Any failing statement, including the late-bound calls on objCollector, is skipped and
        ' execution goes on with the next line, so the host restore at the end is still reached
        ' after errors.
        On Error Resume Next
        Dim fProceed As Boolean, fSucceed As Boolean, fDone As Boolean
        Dim lHndl As Integer, iScanOption As Short
        Dim sResource As String
        Dim sCollectionKey As String, sStatusQuery As String
        Dim sDomain As String, objCollector As Object
        Dim sOut As String = ""
        Dim sHost As String = ""
        Dim sScanProfileName As String = "", sSrcForSearch As String
        Dim sStatusDateQuery As String
        Dim vaArrOsTables() As String
        Dim sWmiTable As String, sOsTable As String

        With GObj_DataHandler
            ' Without a form there is nothing to report into, and GStr_Host is left as it was.
            If .GFrm Is Nothing Then Exit Sub
            ' Kept so GStr_Host can be put back to its entry value at the end, whatever happens
            ' during collection.
            sHost = .GStr_Host

            ' This handle is passed to the longer Collect overload as the window handle.
            lHndl = .GFrm.Handle.ToInt32


            'Check Report Status first
            If ShowDialog = False And (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings") Then
                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings" Then
                    ' The collection key is the tab text after the first dash; for example,
                    ' "Host-Memory" gives "Memory". A tab with no dash gives the whole text,
                    ' because InStr returns 0 and Mid then starts at 1.
                    sCollectionKey = Mid(.GStr_Tab, InStr(.GStr_Tab, "-") + 1)
                    sStatusQuery = String.Empty
                    sStatusDateQuery = String.Empty
                    ' In Access the plain tblStatus in the resource's database is queried. In SQL
                    ' Server the table name is built from the shared table name plus the resource
                    ' prefix.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        ' The first query only tests whether a row exists; the second also returns
                        ' ReportDate for the ByRef outputs.
                        sStatusQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(.GStr_Host) & " And ReportName = " & Quotes(sCollectionKey)
                        sStatusDateQuery = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(.GStr_Host) & " And ReportName = " & Quotes(sCollectionKey)
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        sStatusQuery = "Select ReportStatus from [" & ADConnectionManager.GetSQLTablesName() & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(.GStr_Host) & " And ReportName = " & Quotes(sCollectionKey)
                        sStatusDateQuery = "Select ReportStatus,ReportDate from [" & ADConnectionManager.GetSQLTablesName() & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblStatus] Where Src=" & Quotes(.GStr_Host) & " And ReportName = " & Quotes(sCollectionKey)
                    End If
                    ' With no status row, ShowDialog flips to True, which below sets fProceed for
                    ' the listed resources, so a report never collected is gathered instead of
                    ' read from the cache.
                    ShowDialog = Not HasData(sStatusQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)))


                    ' When a row exists, ReportGenerated and ReportStatus are filled from it; if
                    ' no collection runs later, ReportStatus becomes the outcome in sOut.
                    If ShowDialog = False Then
                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            GetReportStatusWithTableName(sStatusDateQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(sStatusDateQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        End If
                    End If
                End If
            End If

            Dim sCustomDomainName As String = GObj_DataHandler.GstrCustomDomainName
            Dim bIsLocal As Boolean = False
            ' Collection runs only when binding options resolve for the custom domain; otherwise
            ' fSucceed stays False and only the unlock and host restore run.
            If ADConnectionManager.GetBindingOptions(sCustomDomainName, bIsLocal, Nothing) Then
                ' fProceed decides whether Collect runs: for these eleven resources only when
                ' ShowDialog is True, for VMSettings always.
                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication") And ShowDialog = True Then
                    .GFrm.Refresh()
                    fProceed = True
                ElseIf .GStr_Resource = "VMSettings" Then
                    .GFrm.Refresh()
                    fProceed = True
                End If

                ' Freezes redraw of the form during collection; it is released by
                ' LockWindowUpdate(0) after this block and again at Functionexit.
                LockWindowUpdate(.GFrm.Handle.ToInt32())
                Cursor.Current = Cursors.WaitCursor
                fDone = False
                ' Lets pending window messages, such as painting the wait cursor, run before the
                ' collection blocks the UI thread.
                System.Windows.Forms.Application.DoEvents()
                If fDone = True Then
                    GoTo Functionexit
                End If

                sDomain = IIf(Len(.GStr_Domain) = 0, .GStr_Host, .GStr_Domain)
                sResource = .GStr_Resource

                'Set the params prior to show the report 
                With .GFrm
                    ' Strips the C, V and F flags left on Tag by an earlier run, so the flags
                    ' added after a successful collection reflect only this run; for example,
                    ' "CVF" becomes empty.
                    .Tag = Replace(CStr(.Tag), "C", "", 1, -1, CompareMethod.Binary)
                    .Tag = Replace(CStr(.Tag), "V", "", 1, -1, CompareMethod.Binary)
                    .Tag = Replace(CStr(.Tag), "F", "", 1, -1, CompareMethod.Binary)
                End With
                ' objCollector is typed Object, so every member used below is resolved at run time
                ' on whatever CreateObjectForHyperVManager returns for sResource.
                objCollector = CreateObjectForHyperVManager(sResource) 'Create oject of respective resources
                objCollector.GObj_DataHandler = GObj_DataHandler
                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Then
                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    sSrcForSearch = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    ' Only Snapshots under Active Directory enumeration refreshes the domain's
                    ' computer list in tblADServers before collecting.
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory And .GStr_Resource = "Snapshots" Then
                        If Not .GFrm.IsCancelled Then
                            Dim strSQLTableNamePrefix As String = String.Empty
                            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                                ' The SQL prefix here includes the table timestamp; in Access the
                                ' prefix stays empty.
                                strSQLTableNamePrefix = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp) 'ex: orgName_HyperVMain_
                            End If
                            Dim bResult As Boolean = ADConnectionManager.CollectADComputersInDomain(sSrcForSearch, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), strSQLTableNamePrefix)
                            If Not bResult Then
                                If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                                    Dim strSql_,
                                        strDB As String
                                    ' Single quotes in the domain name are doubled so the literal
                                    ' stays valid; for example, O'Neil becomes O''Neil.
                                    strSql_ = "Select * from [" & strSQLTableNamePrefix & "tblADServers] where [Domain Name]='" & Replace(sSrcForSearch, "'", "''") & "'"
                                    strDB = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName)
                                    ' If enumeration failed and no computer rows exist for the
                                    ' domain, this domain's rows in each WMI table and its status
                                    ' row are deleted, so no stale report remains for it.
                                    If HasData(strSql_, strDB) = False Then
                                        vaArrOsTables = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                                            For Each sOsTable In vaArrOsTables
                                                ZapSQLTable(sOsTable, .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                            Next
                                            ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                        Else
                                            For Each sOsTable In vaArrOsTables
                                                Zap(sOsTable, .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                            Next
                                            Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                    ' The domain's credentials are written into the collector's ConnectAs
                    ' properties before Collect uses them.
                    ADConnectionManager.GetUserNamePasswordForDomain(sSrcForSearch, objCollector.ConnectAsUserName, objCollector.ConnectAsUserPassword)
                    ' Preset to True so that reusing the cached status still counts as success,
                    ' and the form still receives query, database and date below.
                    fSucceed = True
                    If fProceed = True Then
                        ' Cleared first so that if Collect raises an error, which On Error Resume
                        ' Next skips, fSucceed stays False and the form is not updated.
                        fSucceed = False
                        fSucceed = objCollector.Collect(sOut, ABForced, lHndl, iScanOption, sScanProfileName, ReportGenerated)
                    Else
                        ' When no collection runs, the cached status read from tblStatus becomes
                        ' the outcome.
                        sOut = ReportStatus
                    End If

                    ' Same stale-data cleanup for a cancelled form when no collection ran. Here
                    ' the tblADServers lookup uses the prefix without a timestamp, and in SQL
                    ' Server it uses the single SQL database.
                    If Not fProceed AndAlso .GFrm.IsCancelled Then
                        If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                            Dim sql_,
                                db As String
                            sql_ = "Select * from [" & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where [Domain Name]='" & Replace(sSrcForSearch, "'", "''") & "'"
                            db = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))
                            If HasData(sql_, db) = False Then
                                vaArrOsTables = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                                    For Each sWmiTable In vaArrOsTables
                                        Zap(sWmiTable, .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                    Next
                                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                Else
                                    For Each sWmiTable In vaArrOsTables
                                        ZapSQLTable(sWmiTable, .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                    Next
                                    ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                End If
                            End If
                        End If
                    End If

                ' VMSettings skips the Active Directory refresh and the cancellation cleanup;
                ' fProceed is always True for it, so Collect always runs.
                ElseIf .GStr_Resource = "VMSettings" Then

                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    sSrcForSearch = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    ADConnectionManager.GetUserNamePasswordForDomain(sSrcForSearch, objCollector.ConnectAsUserName, objCollector.ConnectAsUserPassword)
                    fSucceed = True
                    If fProceed = True Then
                        fSucceed = False
                        fSucceed = objCollector.Collect(sOut, ABForced, lHndl, iScanOption, sScanProfileName, ReportGenerated)
                    Else
                        sOut = ReportStatus
                    End If
                Else
                    ' Other resources use the shorter Collect overload, without the window handle,
                    ' scan option or scan profile name.
                    fSucceed = objCollector.Collect(sOut, ABForced, ReportGenerated)
                End If

            End If
            ' Releases the redraw lock even when the binding options could not be resolved.
            LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()

            If fSucceed Then

                ' The C flag for a "Canceled" outcome is set only for resources outside the eleven
                ' listed, such as VMSettings.
                If Not (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking") Then

                    If sOut = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If

                If sOut = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If

                ' V and F mark a customized and a filtered report. They were stripped above, so a
                ' previous run's flags do not carry over.
                If objCollector.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If

                If objCollector.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If


                ' ReportContext mirrors the same customized and filtered state that the V and F
                ' flags record on Tag.
                If objCollector.IsCustomized Then
                    ReportContext.IsCustomized = True
                Else
                    ReportContext.IsCustomized = False
                End If

                If objCollector.IsFiltered Then
                    ReportContext.IsFiltered = True
                Else
                    ReportContext.IsFiltered = False
                End If
                ' The viewer gets the collector's query, the database matching the backend, and
                ' the date from ReportGenerated, whether cached or set by Collect.
                .GFrm.ReportViewerSQLQuery = objCollector.Query
                .GFrm.ReportDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = ReportGenerated


            End If

            ' The collector's link to the shared data handler is cleared before the collector
            ' itself is released.
            objCollector.GObj_DataHandler = Nothing
            objCollector = Nothing
            .GFrm.Enabled = True
            ' For Events the host is restored here as well as at Functionexit.
            If .GStr_Resource = "Events" Then .GStr_Host = sHost
            Cursor.Current = Cursors.Default
        End With

' Reached from the early jump and at the normal end; both paths release the redraw lock and
' restore GStr_Host to its value on entry.
Functionexit:
        LockWindowUpdate(0)
        GObj_DataHandler.GStr_Host = sHost
    End Sub

End Module
End Namespace
