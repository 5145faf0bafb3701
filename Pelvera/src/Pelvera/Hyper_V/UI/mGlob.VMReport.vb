' Builds or reloads a per-VM Hyper-V report for the resource selected in the shared
' GObj_DataHandler, and hands the result to that handler's form GFrm. For the listed resources it
' first looks in tblStatus for a stored report on the current tab. When a stored report exists, it
' reads the stored date and status instead of collecting; when none exists, it forces a fresh
' collection. A collector object from CreateObjectForHyperVManager does the work, after it is
' given the handler, the connection manager, the enumeration mode and the domain credentials. The
' outcome is written as letter flags on GFrm.Tag and copied into ReportContext, and the host the
' call started with is restored on exit.
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

    ''' <summary>
    ''' ShowDialog and ABForced are ByVal, so reassigning them only affects this call.
    ''' ReportGenerated and ReportStatus are outputs, filled either from tblStatus or by Collect.
    ''' Because of On Error Resume Next, a failing statement is skipped and execution continues with
    ''' the next line, so a failed query or call leaves the earlier values in place.
    ''' </summary>
    Public Sub GenerateReportForVM(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        On Error Resume Next
        Dim Handle As Integer
        Dim iScanOption As Short
        Dim NotError As Boolean
        ' StrComputer keeps the host from entry so GStr_Host can be put back at the end.
        Dim StrComputer As String

        Dim strResource As String
        Dim strCustomDomainName As String
        Dim objCollector As Object
        Dim strCollectionKey As String
        StrComputer = ""
        Dim IsForced As Boolean
        Dim RetStr As String
        RetStr = ""
        Dim strScanProfileName As String
        strScanProfileName = ""

        With GObj_DataHandler
            ' Returning here is harmless because GStr_Host has not been touched yet.
            If .GFrm Is Nothing Then Exit Sub
            StrComputer = .GStr_Host

            ' The window handle goes only to the six-argument Collect calls below.
            Handle = .GFrm.Handle.ToInt32

            If Not ShowDialog And (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or _
                .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings") Then
                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings" Then
                    ' The collection key is the tab text after its first dash. For example,
                    ' "VM-Memory" gives "Memory". With no dash, InStr returns 0, so Mid starts at
                    ' 1 and the whole tab text is used.
                    strCollectionKey = Mid(.GStr_Tab, InStr(.GStr_Tab, "-") + 1)
                    Dim strStatusQuery As String
                    strStatusQuery = ""
                    Dim strStatusDateQuery As String
                    strStatusDateQuery = ""
                    ' Only the MDB and SQL backends set the queries; the SQL form brackets the
                    ' table name.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        strStatusQuery = "Select ReportStatus from tblStatus Where Src=" & Quotes(.Gstr_VM) & " And ReportName = " & Quotes(strCollectionKey)
                        strStatusDateQuery = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(.Gstr_VM) & " And ReportName = " & Quotes(strCollectionKey)
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        strStatusQuery = "Select ReportStatus from [tblStatus] Where Src=" & Quotes(.Gstr_VM) & " And ReportName = " & Quotes(strCollectionKey)
                        strStatusDateQuery = "Select ReportStatus,ReportDate from [tblStatus] Where Src=" & Quotes(.Gstr_VM) & " And ReportName = " & Quotes(strCollectionKey)
                    End If
                    ' ShowDialog becomes True exactly when no stored status row exists for this VM
                    ' and key. That value then decides whether the resource is forced at the
                    ' branch below.
                    ShowDialog = Not HasData(strStatusQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)))
                    If Not ShowDialog Then
                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            ' Both branches make the same call; the stored date and status come
                            ' back through ReportGenerated and ReportStatus.
                            GetReportStatusWithTableName(strStatusDateQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strStatusDateQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        End If
                    End If
                End If
            End If

            strCustomDomainName = GObj_DataHandler.GstrCustomDomainName
            Dim blnIsLocal As Boolean = False

            ' If binding options are not found, no collector is created and NotError keeps its
            ' default False. In that case the form's report fields and flags are left unchanged.
            If ADConnectionManager.GetBindingOptions(strCustomDomainName, blnIsLocal, Nothing) Then
                ' The eleven listed resources are forced only when no stored report was found.
                ' VMSettings falls to the ElseIf and is forced every time. Forcing also sets
                ' ABForced, which is then passed on to Collect.
                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "HardDisk" Or _
                    .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication") And ShowDialog Then
                    .GFrm.Refresh()
                    IsForced = True
                    ABForced = True
                ElseIf .GStr_Resource = "VMSettings" Then
                    .GFrm.Refresh()
                    IsForced = True
                    ABForced = True
                End If
                ' Redraw of the form stays locked until LockWindowUpdate(0) after collection or at
                ' ReleaseWindow.
                LockWindowUpdate(.GFrm.Handle.ToInt32)
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Dim mBITerminateConsole As Boolean
                mBITerminateConsole = False
                System.Windows.Forms.Application.DoEvents()
                If mBITerminateConsole Then GoTo ReleaseWindow
                strResource = .GStr_Resource

                ' The C, V and F flags are cleared here so the checks after collection can add
                ' them again from this run's result.
                .GFrm.Tag = Replace(.GFrm.Tag, "C", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "V", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "F", "")

                ' objCollector is late-bound, so its members are resolved at run time.
                objCollector = CreateObjectForHyperVManager(strResource)

                objCollector.GObj_DataHandler = GObj_DataHandler

                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or _
                    .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Then
                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    Dim strDomain1 As String
                    strDomain1 = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode

                    ' Snapshots under Active Directory enumeration first refreshes the domain's
                    ' computer list and clears stale rows when the domain has no servers.
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory And .GStr_Resource = "Snapshots" Then
                        If Not .GFrm.IsCancelled Then
                            Dim strTablePrefix As String
                            strTablePrefix = ""

                            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                                ' Only the SQL backend uses a table prefix. For the file backend,
                                ' strTablePrefix stays empty.
                                strTablePrefix = CStr(GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp))
                            End If

                            Dim computersExist As Boolean
                            ' The database argument follows the backend: the per-resource MDB file
                            ' or the single SQL database.
                            computersExist = ADConnectionManager.CollectADComputersInDomain(strDomain1, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), strTablePrefix)

                            If computersExist = False Then
                                If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                                    Dim strServersQuery As String
                                    ' Single quotes in the domain name are doubled so they stay
                                    ' inside the SQL string literal.
                                    strServersQuery = "Select * from [" + strTablePrefix + "tblADServers] where [Domain Name]='" + Replace(strDomain1, "'", "''") + "'"
                                    ' Cleanup runs only when tblADServers holds no rows for the
                                    ' domain, checked in HyperVMain.lst for MDB or the main SQL
                                    ' database.
                                    If Not HasData(strServersQuery, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())) Then
                                        Dim arrJunkTables() As String
                                        arrJunkTables = GetWMITables(.GStr_Resource, .GStr_Tab, "")

                                        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                                            Dim tableName As String

                                            ' Each WMI table of this resource and tab loses its
                                            ' rows for the domain, and the domain's tblStatus row
                                            ' for this collection key is removed as well.
                                            For Each tableName In arrJunkTables
                                                ZapSQLTable(tableName, .SingleSQLDbName("."), "[Domain Name]=" + Quotes(.GStr_Domain))
                                            Next

                                            ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey()))
                                        Else
                                            Dim tableName As String

                                            For Each tableName In arrJunkTables
                                                Zap(tableName, .DbName("."), "[Domain Name]=" + Quotes(.GStr_Domain))
                                            Next

                                            Zap("tblStatus", .DbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey()))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Dim strLogonDomain As String
                    strLogonDomain = strDomain1

                    Dim strUserName As String = objCollector.ConnectAsUserName
                    Dim strPassword As String = objCollector.ConnectAsUserPassword
                    ' The lookup receives the collector's current name and password and may
                    ' replace them for the logon domain. The result is then written back to the
                    ' collector.
                    ADConnectionManager.GetUserNamePasswordForDomain(strLogonDomain, strUserName, strPassword)
                    objCollector.ConnectAsUserPassword = strPassword
                    objCollector.ConnectAsUserName = strUserName

                    NotError = True
                    ' A forced run collects fresh data. Otherwise RetStr takes the stored status
                    ' that was read earlier, and NotError stays True so the flags and form fields
                    ' below are still set.
                    If IsForced Then
                        NotError = False
                        NotError = objCollector.Collect(RetStr, ABForced, Handle, iScanOption, strScanProfileName, ReportGenerated)
                    Else
                        RetStr = ReportStatus
                    End If
                    ' This condition is true only for an unforced run whose form was cancelled.
                    ' For example, IsForced False and IsCancelled True gives Not (False OrElse
                    ' False), which is True.
                    If Not (IsForced OrElse Not .GFrm.IsCancelled) Then
                        If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                            Dim strServersQuery As String
                            ' The prefix is taken with an empty timestamp and is used for both
                            ' backends.
                            strServersQuery = "Select * from [" & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where [Domain Name]='" & Replace(strDomain1, "'", "''") & "'"
                            Dim strFile As String = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))
                            If Not HasData(strServersQuery, strFile) Then
                                Dim arrJunktables() As String
                                arrJunktables = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                                    Dim tableName As String
                                    For Each tableName In arrJunktables
                                        Zap(tableName, .DbName("."), "[Domain Name]=" + Quotes(.GStr_Domain))
                                    Next
                                    Zap("tblStatus", .DbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey()))
                                Else
                                    Dim tableName As String
                                    For Each tableName In arrJunktables
                                        ZapSQLTable(tableName, .SingleSQLDbName("."), "[Domain Name]=" + Quotes(.GStr_Domain))
                                    Next
                                    ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" + Quotes(.GStr_Domain) + " And ReportName=" + Quotes(.CollectionKey()))
                                End If
                            End If
                        End If
                    End If
                ' IsForced is always True here, because VMSettings is never in the list tested
                ' earlier and so always takes the ElseIf that forces it.
                ElseIf .GStr_Resource = "VMSettings" Then
                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    Dim strDomain1 As String
                    strDomain1 = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    Dim strLogonDomain As String

                    strLogonDomain = strDomain1

                    Dim strUserName As String = objCollector.ConnectAsUserName
                    Dim strPassword As String = objCollector.ConnectAsUserPassword
                    ADConnectionManager.GetUserNamePasswordForDomain(strLogonDomain, strUserName, strPassword)
                    objCollector.ConnectAsUserPassword = strPassword
                    objCollector.ConnectAsUserName = strUserName

                    NotError = True

                    If IsForced Then
                        NotError = False
                        NotError = objCollector.Collect(RetStr, ABForced, Handle, iScanOption, strScanProfileName, ReportGenerated)
                    Else
                        RetStr = ReportStatus
                    End If

                Else
                    ' All other resources use the three-argument Collect, with no credentials set
                    ' and ABForced as the caller passed it.
                    NotError = objCollector.Collect(RetStr, ABForced, ReportGenerated)
                End If


            End If

            ' Redraw is unlocked before the form is updated. DoEvents then lets pending paint
            ' messages run.
            LockWindowUpdate(0)

            System.Windows.Forms.Application.DoEvents()

            If NotError Then
                ' C marks a cancelled run only for resources outside the listed set. D, V and F
                ' are added for any resource.
                If Not (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots") Then
                    If RetStr = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If

                If RetStr = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If

                If objCollector.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If

                If objCollector.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If

                ' ReportContext.IsCustomized and IsFiltered are overwritten on every successful
                ' run, so they always match the latest collector.
                If objCollector.IsCustomized Then
                    Global.App.Scheduling.UI.ReportContext.IsCustomized = True
                Else
                    Global.App.Scheduling.UI.ReportContext.IsCustomized = False
                End If


                If objCollector.IsFiltered Then
                    Global.App.Scheduling.UI.ReportContext.IsFiltered = True
                Else
                    Global.App.Scheduling.UI.ReportContext.IsFiltered = False
                End If

                ' The report viewer gets the collector's query, the database that matches the
                ' backend, and the report date from either stored status or Collect.
                .GFrm.ReportViewerSQLQuery = objCollector.Query
                .GFrm.ReportDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = (ReportGenerated)
            End If

            ' The handler reference is cleared before the collector is released.
            objCollector.GObj_DataHandler = Nothing
            objCollector = Nothing

            .GFrm.Enabled = True

            ' StrComputer holds the host the call started with, so the host is restored here and
            ' again after ReleaseWindow.
            If .GStr_Resource = "Events" Then .GStr_Host = StrComputer

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End With

' Reached by falling through or by the GoTo above. Redraw is unlocked again and GStr_Host is
' reset, so the host ends equal to its value at entry.
ReleaseWindow:
        LockWindowUpdate(0)

        GObj_DataHandler.GStr_Host = StrComputer

    End Sub

End Module
End Namespace
