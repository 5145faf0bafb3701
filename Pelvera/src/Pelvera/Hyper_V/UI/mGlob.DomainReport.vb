' Runs the domain report for the current Hyper-V resource held in GObj_DataHandler and hands the
' result to the report form it owns. It first looks in tblStatus to see whether a stored run
' exists, then creates a late-bound collector for the resource and gives it the connection
' manager, enumeration mode and domain credentials. Before collecting, it enumerates Active
' Directory computers and clears stale rows when that enumeration yields nothing. Afterwards it
' records the outcome as letters in the form's Tag and in ReportContext, and passes the viewer
' query, database name and report date to the form.
Imports Pelvera.Windows.Management
Imports Microsoft.Win32
Imports Hyper_V_Suite_Common
Imports App.Scheduling.UI

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob
    ''' <summary>
    ''' ReportGenerated and ReportStatus are ByRef outputs, filled either from the stored tblStatus
    ''' row or by the collector. ABForced and ShowDialog are ByVal, so changes made here affect only
    ''' this call.
    ''' </summary>
    Public Sub ShowReport(ByVal ABForced As Boolean, ByVal ShowDialog As Boolean, ByRef ReportGenerated As String, ByRef ReportStatus As String)
        ' Any failing statement is skipped and execution goes on to the next one, so a failed
        ' query or late-bound call leaves its variables at their defaults rather than stopping the
        ' report.
        On Error Resume Next

        Dim blnCollected As Boolean, blnBindingFound As Boolean
        Dim lHndl As Integer, iScanOption As Int16
        Dim ResourceA As String
        Dim SourceTab As String = ""
        Dim strStatus As String = ""
        Dim strScanProfileName As String = ""
        Dim sHostname As String = ""
        Dim objCollector As Object
        Dim blnIsLocal As Boolean
        Dim CustomDomainName As String
        Dim ADCs() As String

        Dim ADCs1() As String
        Dim QueryString As String
        Dim ADComputerTableName As String
        Dim strDomain As String
        Dim ReportEnumResult As Boolean
        Dim EnumCols As String

        With GObj_DataHandler
            ' Without a report form nothing runs, and the ByRef outputs keep whatever the caller
            ' passed in.
            If .GFrm Is Nothing Then
                Exit Sub
            Else
                ' The form handle is kept as an Integer because it is later passed to the extended
                ' Collect call.
                lHndl = .GFrm.Handle.ToInt32
                ' The starting host is saved so that the Finish block can write it back to
                ' GStr_Host.
                sHostname = .GStr_Host
            End If
            ''Commented as Remote Computer Dialog box appearing for these reports
            If ShowDialog = False And (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings") Then
                If .GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "VMSettings" Then

                    ' Takes the text after the first dash of the tab name, for example
                    ' "Inventory-Memory" gives "Memory". With no dash, InStr returns 0 and Mid
                    ' starts at 1, so the whole tab name is kept.
                    SourceTab = Mid(.GStr_Tab, InStr(.GStr_Tab, "-", vbBinaryCompare) + 1)
                    Dim strTableExistanceCheck As String = String.Empty
                    Dim strTableExistanceCheck_Status As String = String.Empty
                    ' The two back ends differ only in the brackets around tblStatus. The second
                    ' query also reads ReportDate so that the stored date can be returned.
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        strTableExistanceCheck = "Select ReportStatus from tblStatus Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(SourceTab)
                        strTableExistanceCheck_Status = "Select ReportStatus,ReportDate from tblStatus Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(SourceTab)
                    ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                        strTableExistanceCheck = "Select ReportStatus from [tblStatus] Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(SourceTab)
                        strTableExistanceCheck_Status = "Select ReportStatus,ReportDate from [tblStatus] Where Src=" & Quotes(.GStr_Domain) & " And ReportName = " & Quotes(SourceTab)
                    End If

                    ' ShowDialog becomes True when no tblStatus row matches this domain and
                    ' report. The MDB back end looks in DbName and SQL looks in SingleSQLDbName
                    ' for the resource.
                    ShowDialog = Not (HasData(strTableExistanceCheck, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource))))
                    ' When a stored status exists, its status and date are copied into the ByRef
                    ' outputs. Both branches make the same call.
                    If ShowDialog = False Then
                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            GetReportStatusWithTableName(strTableExistanceCheck_Status, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        Else
                            GetReportStatusWithTableName(strTableExistanceCheck_Status, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), ReportGenerated, ReportStatus)
                        End If
                    End If
                End If
            End If
            ' GetBindingOptions also fills blnIsLocal through its ByRef argument. Everything up to
            ' the End If depends on it returning True.
            CustomDomainName = GObj_DataHandler.GstrCustomDomainName
            ' Collection runs only when binding options are found. Otherwise blnCollected stays False and
            ' the report window is not updated.
            If ADConnectionManager.GetBindingOptions(CustomDomainName, blnIsLocal, Nothing) Then
                .GFrm.Refresh()
                blnBindingFound = True
                ' Forcing ABForced here makes every Collect call below run a fresh collection.
                ABForced = True
                ' Locking window updates on the form stops repainting during collection. The lock
                ' is released after collection and again at Finish.
                LockWindowUpdate(.GFrm.Handle.ToInt32)
                Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                Dim Cancel As Boolean
                Cancel = False
                System.Windows.Forms.Application.DoEvents()
                'When the value of cancel becomes True then SQL Exception is raised so Skip the rest 
                If Cancel Then
                    GoTo Finish
                End If
                ResourceA = .GStr_Resource
                'to avoid starting of thread.
                .GFrm.Tag = Replace(.GFrm.Tag, "C", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "V", "")
                .GFrm.Tag = Replace(.GFrm.Tag, "F", "")

                ' The collector is declared As Object, so every member used on it below is
                ' resolved late at run time.
                objCollector = CreateObjectForHyperVManager(ResourceA)
                objCollector.GObj_DataHandler = GObj_DataHandler
                ' These eleven resources go through Active Directory enumeration and the extended
                ' Collect call. VMSettings has its own branch, and all other resources use the
                ' short Collect call.
                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking" Or .GStr_Resource = "Replication") Then
                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    strDomain = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                        ' A form that is already cancelled skips enumeration but still reaches the
                        ' Collect call below.
                        If (Not (.GFrm.IsCancelled)) Then
                            EnumCols = String.Empty
                            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                                ' On SQL, EnumCols becomes a table-name prefix built from the
                                ' resource and timestamp. On MDB it stays empty, so tblADServers
                                ' is used without a prefix.
                                EnumCols = GetSQLTablesPrefixName(.GStr_Resource, .Gstr_TableTimeStamp)
                            End If
                            ' When enumeration fails and tblADServers has no rows for the domain,
                            ' each WMI table for the resource and the tblStatus row for this
                            ' collection key are zapped for the domain. This stops an earlier
                            ' run's data being shown for it.
                            ReportEnumResult = ADConnectionManager.CollectADComputersInDomain(strDomain, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, .DbName(.GStr_Resource), .SingleSQLDbName(.GStr_Resource)), EnumCols)
                            If ReportEnumResult = False Then
                                If ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
                                    QueryString = "Select * from [" & EnumCols & "tblADServers] where [Domain Name]='" & strDomain & "'"
                                    ' MDB checks the HyperVMain.lst file in the current path,
                                    ' while SQL checks the database returned by GetSQLDBName.
                                    If Not HasData(QueryString, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())) Then

                                        ADCs = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                        If (ADConnectionManager.BackEndDatabase = DatabaseOption.SQL) Then
                                            For Each ADComputerTableName In ADCs
                                                ZapSQLTable(ADComputerTableName, .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                            Next
                                            ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                        Else
                                            For Each ADComputerTableName In ADCs
                                                Zap(ADComputerTableName, .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                            Next
                                            Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' The stored credentials for the domain are written into the collector's
                    ' ConnectAsUserName and ConnectAsUserPassword.
                    ADConnectionManager.GetUserNamePasswordForDomain(strDomain, objCollector.ConnectAsUserName, objCollector.ConnectAsUserPassword)
                    blnCollected = True
                    ' blnBindingFound was set True above, so Collect runs here and fills strStatus with
                    ' the outcome.
                    If blnBindingFound Then
                        blnCollected = False
                        ' The extended Collect call gets the form handle, and iScanOption and
                        ' strScanProfileName at their initial values. It returns success and sets
                        ' strStatus and ReportGenerated.
                        blnCollected = objCollector.Collect(strStatus, ABForced, lHndl, iScanOption, strScanProfileName, ReportGenerated)
                    Else
                        strStatus = ReportStatus
                    End If
                    If Not blnBindingFound AndAlso .GFrm.IsCancelled Then
                        If (ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory) Then
                            ' EnumCols is reused here to hold a full query, with the prefix built
                            ' from an empty timestamp.
                            EnumCols = "Select * from [" & GetSQLTablesPrefixName(.GStr_Resource, "") & "tblADServers] where [Domain Name]='" & strDomain & "'"
                            If Not HasData(EnumCols, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), .SingleSQLDbName("."))) Then
                                ADCs1 = GetWMITables(.GStr_Resource, .GStr_Tab, "")
                                If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                                    For Each ADComputerTableName In ADCs1
                                        Zap(ADComputerTableName, .DbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                    Next
                                    Zap("tblStatus", .DbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                Else
                                    For Each ADComputerTableName In ADCs1
                                        ZapSQLTable(ADComputerTableName, .SingleSQLDbName("."), "[Domain Name]=" & Quotes(.GStr_Domain))
                                    Next
                                    ZapSQLTable("tblStatus", .SingleSQLDbName("."), "Src=" & Quotes(.GStr_Domain) & " And ReportName=" & Quotes(.CollectionKey()))
                                End If
                            End If
                        End If
                    End If
                ElseIf (.GStr_Resource = "VMSettings") Then
                    objCollector.ConnectionMGRObject = gobjConnectionMGR
                    strDomain = GObj_DataHandler.GStr_Domain
                    objCollector.EnumMode = ADConnectionManager.EnumerationMode
                    ADConnectionManager.GetUserNamePasswordForDomain(strDomain, objCollector.ConnectAsUserName, objCollector.ConnectAsUserPassword)
                    blnCollected = True
                    If blnBindingFound Then
                        blnCollected = False
                        blnCollected = objCollector.Collect(strStatus, ABForced, lHndl, iScanOption, strScanProfileName, ReportGenerated)
                    Else
                        strStatus = ReportStatus
                    End If

                Else

                    ' All other resources use the short Collect call, with no form handle and no
                    ' domain credentials.
                    blnCollected = objCollector.Collect(strStatus, ABForced, ReportGenerated)

                End If
            End If
            ' The lock is released before the results are handled, and DoEvents lets the repaints
            ' that were held back run.
            LockWindowUpdate(0)
            System.Windows.Forms.Application.DoEvents()
            If blnCollected Then
                ' For these eleven resources a "Canceled" status adds no C to the Tag. Only
                ' VMSettings and the other resources are marked with it.
                If (.GStr_Resource = "NetworkConfigurations" Or .GStr_Resource = "DVDDrive" Or .GStr_Resource = "Memory" Or .GStr_Resource = "IntegrationServices" Or .GStr_Resource = "CurrentStatus" Or .GStr_Resource = "HardDisk" Or .GStr_Resource = "Snapshots" Or .GStr_Resource = "Replication" Or .GStr_Resource = "Summary" Or .GStr_Resource = "Processor" Or .GStr_Resource = "Networking") Then
                Else
                    If strStatus = "Canceled" Then
                        .GFrm.Tag = .GFrm.Tag & "C"
                    End If
                End If
                If strStatus = "Done" Then
                    .GFrm.Tag = .GFrm.Tag & "D"
                End If

                If objCollector.IsCustomized Then
                    .GFrm.Tag = .GFrm.Tag & "V"
                End If
                If objCollector.IsFiltered Then
                    .GFrm.Tag = .GFrm.Tag & "F"
                End If

                ' ReportContext mirrors the collector's flags, so the shared context always
                ' matches the most recent collected report.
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
                ' The viewer gets the collector's query, the report database for the active back
                ' end, and the date returned by Collect.
                .GFrm.ReportViewerSQLQuery = objCollector.Query
                .GFrm.ReportDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, GObj_DataHandler.DbName("."), .SingleSQLDbName("."))
                .GFrm.ReportDate = ReportGenerated
            End If
            ' The collector's link to the shared handler is cleared before the collector reference
            ' is dropped.
            objCollector.GObj_DataHandler = Nothing
            objCollector = Nothing
            .GFrm.Enabled = True
            If .GStr_Resource = "Events" Then
                ' sHostname holds the host the call started with, so the host is restored.
                .GStr_Host = sHostname
            End If
            Cursor.Current = System.Windows.Forms.Cursors.Default
        End With
' Reached both by the cancel jump and after normal completion. Both paths release the update lock
' and restore GStr_Host.
Finish:
        ' After normal completion this runs right after the With block, so the lock is released a
        ' second time and GStr_Host is reset for every resource, not only Events.
        LockWindowUpdate(0)
        GObj_DataHandler.GStr_Host = sHostname
        Exit Sub
    End Sub

End Module
End Namespace
