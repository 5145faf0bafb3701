' Makes sure the SQL Server database and tables behind one named resource exist, creating whatever
' the checks report as absent. CheckSQLDBTables maps the resource to a database name with
' SingleSQLDbName and to a table-name part with GetTableResName. It creates the database through
' CreateSQLDatabase when CheckSQLExistence reports it missing. It then opens a connection with
' OpenDBConnectionEx and runs the CREATE TABLE group chosen by the upper-cased resource name. Each
' table name joins ADConnectionManager.GetSQLTablesName, the resource part and a fixed suffix.
' Settings-style resources whose database already exists take an early path that only seeds
' defaults through SeedDefaultSettingsWithRes.
Imports Hyper_V_Suite_Common

Partial Public Class DataHandler
    ''' <summary>
    ''' Returns True on two paths. The first is the early return for FILTER, CUSTOMVIEW,
    ''' CUSTOMREPORT and FAVORITES when their database exists and opens. The second is the end of
    ''' the second Select after the second OpenDBConnectionEx succeeds. It returns the default False
    ''' when CreateSQLDatabase fails, when the second open fails, or when an exception is caught
    ''' before the final True assignment. A resource name that matches no case in the second Select,
    ''' for example REPORTS, still returns True after a successful open, although no table is
    ''' created.
    ''' </summary>
    Public Function CheckSQLDBTables(ByVal AStr_Resource As String) As Boolean
        'To check whether or not the table exists in the res db
        Dim LBoolExists As Boolean, LObjCon As Object = Nothing
        ' These starting values do not decide anything. The True set here is overwritten by
        ' CheckSQLExistence before LBoolExists is first read, and the repeated Nothing on the next
        ' line only restates the declaration.
        LBoolExists = True
        LObjCon = Nothing

        Try

            Dim LStr_DBName As String
            Dim LStr_ResDBName As String = String.Empty

            ' A resource of exactly "." stands for the resource held in GStr_Resource. The
            ' comparison is an exact string match, so no other spelling is replaced. Because the
            ' parameter is ByVal, only this call's copy changes. Every later step, including the
            ' name lookups and both Select Case blocks, works with the replaced value.
            If AStr_Resource = "." Then
                AStr_Resource = GStr_Resource
            End If

            ' The database name is resolved before the existence check. The same LStr_DBName is
            ' then reused for CreateSQLDatabase, for both OpenDBConnectionEx calls and for every
            ' MakeDefaultSQLTablesWithRes call, so all statements for one resource run against one
            ' database.
            LStr_DBName = SingleSQLDbName(AStr_Resource)
            ' LBoolExists now records whether the database was found. It drives two later choices:
            ' whether the first Select may open the database for its shortcut, and whether
            ' CreateSQLDatabase runs. Nothing between here and the creation step sets it back to
            ' False.
            LBoolExists = CheckSQLExistence(LStr_DBName)
            ' LStr_ResDBName is the part placed between ADConnectionManager.GetSQLTablesName and
            ' each fixed suffix. For example, if the prefix were P_ and this part R, the servers
            ' table would be named [P_RtblServers]. The SAVEDPROFILES group is the one case that
            ' leaves this part out of its table names and its guard.
            LStr_ResDBName = GetTableResName(AStr_Resource)

            ' The first Select is a shortcut for resources whose database already exists. Worked
            ' case: for "favorites", UCase gives FAVORITES. If CheckSQLExistence found the
            ' database and the open succeeds, defaults are seeded, the connection is closed and
            ' True is returned without reaching any creation step. Resources not listed here, such
            ' as SCHEDULE, MEMORY or HYPERVMONITOR, skip this block and go straight to the
            ' database and table creation part. Matching is on the upper-cased name, so any casing
            ' of the listed names qualifies.
            Select Case UCase(AStr_Resource)
                Case "FILTER", "CUSTOMVIEW", "CUSTOMREPORT", "FAVORITES", "DOMAINLIST", "SERVERLIST", "SAVEDPROFILES"
                    ' When the database was reported missing, the listed resources do nothing in
                    ' this block, and control passes directly to CreateSQLDatabase below.
                    If LBoolExists = True Then
                        ' The empty Then branch means a failed open simply skips the shortcut.
                        ' LBoolExists stays True, so the database is not recreated. The code then
                        ' tries a second open further down and, if that succeeds, runs the full
                        ' creation group for the resource.
                        If OpenDBConnectionEx(LObjCon, LStr_DBName) = False Then
                        Else
                            ' REPORTS is not among the outer case labels, so only FILTER reaches
                            ' SQLTableExists from this point.
                            If UCase(AStr_Resource) = "FILTER" Or UCase(AStr_Resource) = "REPORTS" Then
                                ' SQLTableExists is called as a statement, so nothing it may
                                ' return changes the flow here; only what it does on the open
                                ' connection matters. It is given the bare resource part, not a
                                ' full table name.
                                SQLTableExists(LObjCon, LStr_ResDBName)
                            End If
                            ' The inner test on LBoolExists cannot be False at this point. The
                            ' enclosing If already required True, and nothing in between changes
                            ' it. For these four resources a successful open therefore always ends
                            ' the call here.
                            If UCase(AStr_Resource) = "FILTER" Or UCase(AStr_Resource) = "CUSTOMVIEW" Or UCase(AStr_Resource) = "CUSTOMREPORT" Or UCase(AStr_Resource) = "FAVORITES" Then
                                If LBoolExists = True Then
                                    ' For these four resources, once the database exists,
                                    ' SeedDefaultSettingsWithRes runs on every call without the prefix check
                                    ' used at the end of the schedule group. On this path the
                                    ' per-table creations in the schedule group are never reached.
                                    ' They run for these resources only when the database was
                                    ' created on this call or the first open failed.
                                    Call SeedDefaultSettingsWithRes(LObjCon, LStr_ResDBName)
                                    ' This is the only close on the shortcut path. The function
                                    ' returns before the final CloseDBConnectionEx, so the
                                    ' late-bound connection is closed with its own Close and the
                                    ' variable is cleared.
                                    LObjCon.Close()
                                    LObjCon = Nothing
                                    ' Worked case for the shortcut: a call with "Filter" on an
                                    ' existing database that opens runs SQLTableExists, then
                                    ' SeedDefaultSettingsWithRes, then closes and returns True
                                    ' here. Database creation, the second open and the final close
                                    ' below are all skipped.
                                    CheckSQLDBTables = True
                                    Exit Function
                                End If
                            End If
                            ' For DOMAINLIST, SERVERLIST and SAVEDPROFILES, the shortcut opens and
                            ' closes an existing database without further work. They then continue
                            ' to the creation part, which opens a fresh connection on the same
                            ' LStr_DBName and runs their guarded group.
                            CloseDBConnectionEx(LObjCon)
                        End If
                    End If
            End Select

            ' LBoolExists is False here only when CheckSQLExistence reported no database, because
            ' the shortcut block never changes it. Worked case: a first FILTER call on a new
            ' database skips the shortcut, creates the database here and then runs the whole
            ' FILTER group below.
            If LBoolExists = False Then
                If CreateSQLDatabase(LStr_DBName) = True Then
                    LBoolExists = True
                Else
                    LBoolExists = False
                    ' When CreateSQLDatabase fails, the function leaves with its default False. No
                    ' connection has been opened on this path, since the shortcut only opens when
                    ' LBoolExists was True, so nothing is left open. Exit Function is not an
                    ' exception, so the Catch block does not run.
                    Exit Function
                End If
            End If

            ' From here on LBoolExists is not read again. The result depends only on the
            ' assignments to CheckSQLDBTables.
            LBoolExists = False

            ' If this open fails, the whole second Select is skipped. CheckSQLDBTables keeps its
            ' default False, and execution falls through to CloseDBConnectionEx.
            If OpenDBConnectionEx(LObjCon, LStr_DBName) = True Then
                ' Most cases guard their group behind one CheckSQLTablesEx call on a name with no
                ' table suffix, only the prefix and resource part. When that call reports True
                ' nothing in the group runs, so a table missing from a group is not recreated on
                ' later calls. SAVEDPROFILES checks a full table name instead. The FILTER group
                ' follows its guarded block with checks on individual tables. Worked case: for
                ' "Evalsettings", UCase gives EVALSETTINGS, and one statement runs when the check
                ' reports False.
                Select Case UCase(AStr_Resource)
                    Case "DOMAINLIST", "SERVERLIST"
                        ' DOMAINLIST and SERVERLIST run the same four statements under one guard.
                        ' Unlike most groups, this one does not call MakeDefaultSQLTablesWithRes,
                        ' so only these four tables are made for them.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            ' Square brackets delimit each table and column name, which lets
                            ' columns such as [Domain Name] contain spaces. The statements run one
                            ' after another on the open connection. If one fails, the Catch block
                            ' ends the call, and the tables created before it remain.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomains]([Domain Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADDomains]([Domain Name] nvarchar(255),[Forest Name] nvarchar(100))", , adExecuteNoRecords)
                            ' In this group tblADServers gets 255-character columns. The other
                            ' groups that create it use nvarchar(25) for Domain Name and
                            ' nvarchar(65) for Host Name, so the table's width depends on which
                            ' resource created it.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(255))", , adExecuteNoRecords)
                        End If

                    ' SCHEDULE appears only in this second Select, so it always comes here after
                    ' the database check. All five resources run the same statements, so they
                    ' build the same table set, differing only in LStr_ResDBName.
                    Case "FILTER", "CUSTOMVIEW", "CUSTOMREPORT", "FAVORITES", "SCHEDULE"
                        ' The guarded block creates the per-VM data tables and calls
                        ' MakeDefaultSQLTablesWithRes. The checks from tblScheduledReports onward
                        ' sit outside the guard and run on every pass through this case.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            ' In this group tblCurrentStatus stores CPU and memory usage as FLOAT.
                            ' The HYPERVMONITOR group creates a table with the same suffix using
                            ' text columns, so the layout under a given resource part follows the
                            ' group that created it.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100), " & vbCrLf & _
                            " [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100), " & vbCrLf & _
                            " [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            ' tblServers here limits Server Type to 15 characters, the same as the
                            ' per-resource groups below. The DOMAINLIST group uses 255.
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            ' This two-column tblDomainSummaryHostsList is created before the
                            ' per-table check on the same suffix further down. Once it exists,
                            ' that later check finds it. The four-column layout with TaskName and
                            ' Report Name is therefore only used when this guarded block was
                            ' skipped and the table was still absent.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            ' tblProfileComputerList ties a profile name and integer type to
                            ' domain and host names. The DOMAINS group and the eleven groups from
                            ' CURRENTSTATUS to VMSETTINGS create the same layout.
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ' This tblADServers uses the narrower 25 and 65-character layout
                            ' shared with the per-resource groups, not the 255-character layout of
                            ' the DOMAINLIST group.
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                    " [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & vbCrLf & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                            " [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20), " & vbCrLf & _
                                            " [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            ' [Status Recorded as on] is typed Date in tblHardDiskACL and
                            ' tblSnapshotsACLInfo here, while most tables use DateTime. The
                            ' SNAPSHOTS group creates tblSnapshotsACLInfo with DateTime, so that
                            ' column's type follows whichever group created the table.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHardDiskACL] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50)," & _
                            "[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] Date)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            ' [Access Type] is only nvarchar(10) in this snapshot ACL table, while
                            ' tblHardDiskACL gives the same column nvarchar(255).
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotsACLInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] Date)", adExecuteNoRecords)

                            ' The snapshot tables from here to tblSnapshotManagementInfo store
                            ' memory, network, replication, processor, integration and management
                            ' values as nvarchar text, unlike the FLOAT columns of tblMemoryStatus
                            ' in this same group.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                            "[Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), " & _
                            "[Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255)," & _
                            "[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                            "[Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            ' tblSnapshotAllInfo keeps whole sections per snapshot in
                            ' nvarchar(max) columns. One row can hold the combined memory,
                            ' processor, integration services and management text for a snapshot
                            ' without a length cap.
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotAllInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , " & _
                                   "[Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            ' tblReplicationInfo keeps Last synchronized at as nvarchar(100) text
                            ' rather than a date type. Only Status Recorded as on is a DateTime.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50), " & vbCrLf & _
                            " [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            ' tblMemoryStatus in this group uses FLOAT for the MB and percentage
                            ' columns. The HYPERVMONITOR group creates the same suffix with
                            ' nvarchar columns and without the (MB) and (%) markers in the column
                            ' names.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), " & vbCrLf & _
                           "[Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(50),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), " & vbCrLf & _
                            "[Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20), " & vbCrLf & _
                            " [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            ' MakeDefaultSQLTablesWithRes runs only inside the guard, after every
                            ' data table above. It receives the database name as well as the
                            ' resource part.
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                        End If

                        ' Each check from here on is independent, so a rerun creates only the
                        ' tables still reported absent, even when the guarded block above was
                        ' skipped. The order among these checks matters only for
                        ' tblHostsCredential, which is checked twice with different layouts.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduledReports") Then
                            ' tblScheduledReports holds export and mail settings next to TaskName
                            ' and Report Name. Flags such as Export nvarchar(1), Email nvarchar(6)
                            ' and Is Zip nvarchar(6) are text columns, not bit, and addresses and
                            ' body use nvarchar(max).
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduledReports]  ([TaskName] nvarchar(255), [Report Name] nvarchar(55), [Export] nvarchar(1), [Export Path] nvarchar(255), [Export Format] nvarchar(25), [File Name] nvarchar(255), [Report Title] nvarchar(255),[Email] nvarchar(6),[Email Format] nvarchar(6),[To Address] nvarchar(max),[From Address] nvarchar(max),[Mail Subject] nvarchar(255),[Mail Body] nvarchar(max),[SMTP Server] nvarchar(50),[Is Zip] nvarchar(6),[Display Name] nvarchar(max))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSchedules") Then
                            ' tblSchedules and most scheduling tables below share a TaskName
                            ' column. No primary key, unique constraint or index is declared in
                            ' these statements, so the schema itself does not reject duplicate
                            ' rows.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSchedules]     ([TaskName] nvarchar(255), [Src Name] nvarchar(255), [RLevel] nvarchar(25), [STab] nvarchar(50), [Option] nvarchar(50), [Host Input Option] Integer)", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduleTaskDetails") Then
                            ' IsHostResource and IsScanProfile are nvarchar(5) text columns, not
                            ' bit, so they hold whatever text the callers write.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduleTaskDetails] ([TaskName] nvarchar(255), [Report Name] nvarchar(100)," & _
                                           "[Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [IsHostResource] nvarchar(5), [IsScanProfile] nvarchar(5))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSelectedHosts") Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSelectedHosts] ([TaskName] nvarchar(255), [Report Name] nvarchar(100)," & _
                                           "[Host Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScanProfile") Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScanProfile] ([TaskName] nvarchar(255), [Report Name] nvarchar(100)," & _
                                           "[ScanProfileName] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduleMain") Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblScheduleMain]  ([TaskName] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        ' tblHostsCredential stores User Name and Password per task, report and
                        ' domain, with IsLocal as an nvarchar(2) text column.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsCredential") Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100)," & _
                                           "[Domain Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255), [IsLocal] nvarchar(2))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblFilter") Then
                            ' Sno is the only Integer in tblFilter. Conditions is nvarchar(max),
                            ' so a filter's condition text has no fixed length limit.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblFilter]([RLevel] nvarchar(255), [Domain Name] nvarchar(255), " & _
                            "[Host Name] nvarchar(255), [STab] nvarchar(255), [Sno] Integer, [Conditions] nvarchar(max))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCustomView") Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCustomView] ([RLevel] nvarchar(255), [Domain Name] nvarchar(255), " & _
                            "[Host Name] nvarchar(255), [STab] nvarchar(255), [SFields] nvarchar(max) )", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblFavorites") Then
                            ' tblFavorites limits Domain Name and Host Name to 25 characters,
                            ' narrower than the 255 used for those columns in most tables, so
                            ' longer names cannot be stored here unchanged.
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblFavorites]([Domain Name] nvarchar(25), [Host Name] nvarchar(25))", , adExecuteNoRecords)
                        End If


                        'Adds tblTipSetting table
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblTipSetting") Then
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblTipSetting] ([ShowTips] nvarchar(1))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblUsefulKeys") Then
                            LObjCon.Execute("create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblUsefulKeys] ([Key Name] nvarchar(255))", , adExecuteNoRecords)
                        End If


                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCustomPropertySettings") Then
                            ' tblCustomPropertySettings stores name and value pairs, each limited
                            ' to 50 characters.
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCustomPropertySettings]       ([Property Name] nvarchar(50), [Property Value] nvarchar(50))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCriteria1") Then
                            ' tblCriteria1, tblCriteria2 and tbltCustomList identify rows by
                            ' TaskName plus ReportID, where most scheduling tables above use
                            ' Report Name.
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCriteria1] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria1] nvarchar (255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCriteria2") Then
                            LObjCon.execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCriteria2] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Criteria2] nvarchar (255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tbltCustomList") Then
                            LObjCon.execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tbltCustomList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), [Nodenvarchar] nvarchar (255), [NodeTag] nvarchar(50))", , adExecuteNoRecords)
                        End If

                        ' tblDomSummaryHostsList and tblDomScanOption are separate tables from
                        ' tblDomainSummaryHostsList and tblDomainScanOption below. Both pairs are
                        ' created with different column sets, so readers and writers must use the
                        ' exact suffix. Domain Name is only 25 characters in this shorter-named
                        ' pair.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomSummaryHostsList") Then
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomSummaryHostsList] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Host Name] nvarchar(25))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomScanOption") Then
                            LObjCon.execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomScanOption] ([TaskName] nvarchar(255),[Domain Name] nvarchar(25), [Option Number] Integer)", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList") Then
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([TaskName] nvarchar(255), [Report Name] nvarchar(80),[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainScanOption") Then
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainScanOption] ([TaskName] nvarchar(255), [Report Name] nvarchar(80), [Domain Name] nvarchar(255), [Scan Option] Integer)", , adExecuteNoRecords)
                        End If

                        ' tblHostsListForObjectEnum records a HostOption integer and a ProfileName
                        ' next to each task and host name.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsListForObjectEnum") Then
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsListForObjectEnum]     ([TaskName] nvarchar(255), [Host Name] nvarchar(255), [Report Name] nvarchar(50), [Enum Object Type] nvarchar(40),[HostOption] Integer,[ProfileName] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSharedFoldersList") Then
                            ' ServerName needs no brackets because it has no space. [Include
                            ' subFolders] is one of the two bit columns created in this method,
                            ' the other being [Obsolete] in the saved-profiles table.
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSharedFoldersList] ([TaskName] nvarchar(255), [ReportID] nvarchar(50), ServerName nvarchar(255), " & _
                                           "[Folder Path] nvarchar(255), [Folder Level] Integer, [Include subFolders] bit,[DomainName] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblAccountsList") Then
                            LObjCon.execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblAccountsList]([TaskName] nvarchar(255), [ReportID] nvarchar(50), ServerName nvarchar(255), " & _
                                           " [Account Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        'The following table is used to store the host input setting of the report (when scheduling a report )
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblReportHostInputSettings") Then
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblReportHostInputSettings] ([Domain Name] nvarchar(255), [TaskName] nvarchar(255), " & _
                                           "[Report Name] nvarchar(55), [Host Input Option] Integer, [Profile Name] nvarchar(150), [Profile Type] Integer)", , adExecuteNoRecords)
                        End If

                        ' tblConfigSettings pairs a server name with an email address, each up to
                        ' 255 characters.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblConfigSettings") Then
                            LObjCon.execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblConfigSettings] ([Server Name] nvarchar(255),[Email Address] nvarchar(255))", , adExecuteNoRecords)
                        End If
                        ' Whenever the tblHostsCredential statement further up has run, this check
                        ' finds the table. This layout, with Host Name in place of Domain Name and
                        ' without IsLocal, therefore comes into effect only if the table is
                        ' otherwise reported absent.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsCredential") Then
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHostsCredential] ([TaskName] nvarchar(255), [Report Name] nvarchar(100)," & _
                                           "[Host Name] nvarchar(255),[User Name] nvarchar(255),[Password] nvarchar(255))", , adExecuteNoRecords)
                        End If

                        ' SeedDefaultSettingsWithRes runs here only when the prefix check, repeated after all
                        ' the creations above, still reports no table. On the shortcut path for
                        ' existing databases it runs without this check.
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            Call SeedDefaultSettingsWithRes(LObjCon, LStr_ResDBName)
                        End If
                    ' DOMAINS calls MakeDefaultSQLTablesWithRes first, before its own four tables,
                    ' while the other groups that call it do so after their tables. It creates
                    ' tblServers with 25 and 65-character Domain Name and Host Name columns and
                    ' creates no tblADServers.
                    Case "DOMAINS"

                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)

                            LObjCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummary] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Attribute] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table  [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                        "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)


                        End If

                    ' EVALSETTINGS creates only tblEvalInfo and does not call
                    ' MakeDefaultSQLTablesWithRes. Domain Name here is capped at 32 characters.
                    Case "EVALSETTINGS"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.Execute("Create Table   [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblEvalInfo] ([Domain Name] nvarchar(32), [Domain DNS Name] nvarchar(255))", , adExecuteNoRecords)
                        End If

                    ' CURRENTSTATUS begins the eleven groups, through VMSETTINGS, that share one
                    ' tail. That tail is tblServers, tblDomainSummaryHostsList and
                    ' tblProfileComputerList, then MakeDefaultSQLTablesWithRes, then tblADServers
                    ' with 25 and 65-character columns. Only the tables in front of that tail
                    ' differ between these groups, and VMSETTINGS has none. This tblCurrentStatus
                    ' uses the same FLOAT layout as the FILTER group.
                    Case "CURRENTSTATUS"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage (%)] FLOAT, [Memory Usage (MB)] FLOAT, [Up Time] nvarchar(100), " & vbCrLf & _
                            " [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100), " & vbCrLf & _
                            " [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            ' MakeDefaultSQLTablesWithRes runs after the three shared tables and
                            ' before tblADServers in every group of this kind. A failure in the
                            ' tblADServers statement therefore comes after the defaults have been
                            ' made, and those stay in place.
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' DVDDRIVE adds only tblVMDVDDriveInfo ahead of the shared tail, with
                    ' Controller and Location as short text and Mounted Media up to 255
                    ' characters.
                    Case "DVDDRIVE"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                    " [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)

                        End If
                    ' INTEGRATIONSERVICES adds only tblIntegerationServices ahead of the shared
                    ' tail, the same suffix and column layout that the FILTER and HYPERVMONITOR
                    ' groups create.
                    Case "INTEGRATIONSERVICES"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & vbCrLf & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' HARDDISK adds tblHardDiskInfo, whose disk sizes are FLOAT gigabyte columns,
                    ' and tblHardDiskACL, whose record column is typed Date rather than DateTime.
                    Case "HARDDISK"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                            " [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20), " & vbCrLf & _
                                            " [Location] nvarchar(255), [Maximum Disk Size (GB)] FLOAT, [Current File Size (GB)] FLOAT, [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHardDiskACL] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(50)," & _
                            "[Hard Disk Name] nvarchar(255), [Location] nvarchar(255), [User Name] nvarchar(255), [Access Type] nvarchar(255), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] Date)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' SNAPSHOTS builds the largest table set of the per-resource groups. It
                    ' creates the snapshot list and its ACL, the shared tables, the six
                    ' per-section snapshot tables and tblSnapshotAllInfo. It calls
                    ' MakeDefaultSQLTablesWithRes only after all of them, leaving just
                    ' tblADServers to follow.
                    Case "SNAPSHOTS"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotsACLInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(255), [Snapshot Name] nvarchar(255), [Snapshot Path] nvarchar(100), [User Name] nvarchar(255), [Access Type] nvarchar(10), [Permission] nvarchar(255), [Is Inherited] nvarchar(10), [Apply To] nvarchar(50) , [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                                    "[Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), " & _
                            "[Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255)," & _
                            "[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                                "[Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotAllInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [Snapshot Name] nvarchar(255), [State] nvarchar(100) , " & _
                            "[Memory] nvarchar(max), [Processor] nvarchar(max), [Integration Services] nvarchar(max), [Management Actions] nvarchar(max), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' REPLICATION adds only tblReplicationInfo ahead of the shared tail. Its
                    ' replication times are text, with only Status Recorded as on typed DateTime.
                    Case "REPLICATION"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' NETWORKING adds tblVMNetworkingStatus and tblAdvancedFeatures ahead of the
                    ' shared tail. The advanced-feature flags are nvarchar(20) text.
                    Case "NETWORKING"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50), " & vbCrLf & _
                            " [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' Worked case for the shared tail: a MEMORY call reaching this case with the
                    ' check reporting False runs six steps in order. These are tblMemoryStatus,
                    ' tblServers, tblDomainSummaryHostsList, tblProfileComputerList,
                    ' MakeDefaultSQLTablesWithRes and tblADServers. A later call on which the
                    ' check reports True runs none of them.
                    Case "MEMORY"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                                " [Startup Memory (MB)] FLOAT, [Dynamic Memory Enabled] nvarchar(10),[Minimum Memory (MB)] FLOAT, [Maximum Memory (MB)] FLOAT, [Assigned Memory (MB)] FLOAT, [Memory Demand (MB)] FLOAT, [Status] nvarchar(50), " & vbCrLf & _
                               "[Memory Buffer (%)] FLOAT, [Memory Weight] FLOAT, [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' SUMMARY adds tblSummaryInfo and tblManagementInfo ahead of the shared tail.
                    ' Created Date is stored as text, and Notes is capped at 50 characters.
                    Case "SUMMARY"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(50),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), " & vbCrLf & _
                            "[Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' PROCESSOR adds tblProcessorInfo, tblNUMATopology and tblConfiguration ahead
                    ' of the shared tail. All their processor, NUMA and clock values are nvarchar
                    ' text, so numeric comparisons on them need a conversion.
                    Case "PROCESSOR"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20), " & vbCrLf & _
                            " [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If
                    ' VMSETTINGS adds no table of its own. Its guard, the three shared tables, the
                    ' defaults and tblADServers are all it gets.
                    Case "VMSETTINGS"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblServers]([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblDomainSummaryHostsList] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProfileComputerList] ([Profile Name] nvarchar(150), [Profile Type] Integer, " & _
                                    "[Domain Name] nvarchar(255), [Host Name] nvarchar(255))", , adExecuteNoRecords)
                            Call MakeDefaultSQLTablesWithRes(LObjCon, LStr_DBName, LStr_ResDBName)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblADServers] ([Domain Name] nvarchar(25), [Host Name] nvarchar(65), [Server Type] nvarchar(15))", , adExecuteNoRecords)
                        End If

                    ' SAVEDPROFILES names its tables without LStr_ResDBName, so the names do not
                    ' vary with the resource part. Its guard checks the full name
                    ' SCPRCOMPtblSavedProfiles rather than the bare prefix. When that table exists
                    ' but SCPRCOMPtblSavedProfileDetails does not, neither is created.
                    Case "SAVEDPROFILES"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles") Then
                            With LObjCon
                                ' These two Execute calls pass only the SQL text, with no further
                                ' arguments, unlike the statements in the other groups. [Version]
                                ' is text, and [Obsolete] is a bit column.
                                .Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")
                                .Execute("Create table [" & ADConnectionManager.GetSQLTablesName & "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
                            End With
                        End If

                    ' HYPERVMONITOR creates many per-VM tables with suffixes also used by the
                    ' FILTER group. It uses text columns in place of FLOAT for CPU, memory and
                    ' disk sizes, and drops the unit markers from column names. It creates no
                    ' tblServers or snapshot ACL table, calls no MakeDefaultSQLTablesWithRes and
                    ' adds no scheduling tables.
                    Case "HYPERVMONITOR"
                        If Not CheckSQLTablesEx(LObjCon, ADConnectionManager.GetSQLTablesName & LStr_ResDBName) Then
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblCurrentStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [CPU Usage] nvarchar(255), [Memory Usage] nvarchar(50), [Up Time] nvarchar(100), " & vbCrLf & _
                            " [Currently Logged on User] nvarchar(100), [User Logged on Since] nvarchar(100), " & vbCrLf & _
                            " [Replication Health] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMDVDDriveInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                    " [State] nvarchar(100), [Controller] nvarchar(50), [Location] nvarchar(50), [Mounted Media] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblIntegerationServices] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [State] nvarchar(100), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & vbCrLf & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            ' [Maximum Disk Size] and [Current File Size] are nvarchar(20) here,
                            ' without the (GB) marker that the FLOAT columns carry in the FILTER
                            ' and HARDDISK groups.
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblHardDiskInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & _
                                            " [State] nvarchar(100), [Hard Disk Name] nvarchar(255), [Format] nvarchar(20), [Type] nvarchar(20), " & vbCrLf & _
                                            " [Location] nvarchar(255), [Maximum Disk Size] nvarchar(20), [Current File Size] nvarchar(20), [Parent Path] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotsInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), [Snapshot Name] nvarchar(255), [Creation Time] nvarchar(50), [Snapshot Path] nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotMemoryInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                            "[Snapshot Name] nvarchar(255), [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50), [Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", , adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotNetworkInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [MAC Address Spoofing] nvarchar(50), [DHCP Guard] nvarchar(50), " & _
                            "[Router Guard] nvarchar(50), [Port Mirroring Mode] nvarchar(100) ,[NIC Teaming] nvarchar(50) , [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotReplicationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255)," & _
                            "[Snapshot Name] nvarchar(255),[Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotProcessorInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Number of Processors]  nvarchar(50), [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotIntegrationInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & _
                            "[Snapshot Name] nvarchar(255), [Operating system shutdown] nvarchar(50), [Time synchronization] nvarchar(50), [Data Exchange] nvarchar(50), " & _
                            " [Heartbeat] nvarchar(50), [Backup (Volume snapshot)] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.Execute("Create Table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSnapshotManagementInfo] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255),[VM Name] nvarchar(255), " & vbCrLf & _
                            "[Snapshot Name] nvarchar(255), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)

                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblReplicationInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Replication Type] nvarchar(100), [Replication State] nvarchar(100), [Replication Health] nvarchar(100), [Current Primary Server] nvarchar(100), [Current Replica Server]  nvarchar(100), [Last synchronized at]  nvarchar(100), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblVMNetworkingStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100), " & vbCrLf & _
                            " [Adapter] nvarchar(255), [Connection] nvarchar(255), [Connection Type] nvarchar(50), [IP Addresses] nvarchar(255), [Status] nvarchar(50), " & vbCrLf & _
                            " [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblAdvancedFeatures] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), " & vbCrLf & _
                            " [MAC address spoofing] nvarchar(20), [DHCP guard] nvarchar(20), [Router guard] nvarchar(20), [Mirroring Mode] nvarchar(50), [NIC Teaming] nvarchar(20), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblMemoryStatus] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255), [State] nvarchar(100)," & vbCrLf & _
                            " [Startup Memory] nvarchar(50), [Dynamic Memory Enabled] nvarchar(50),[Minimum Memory] nvarchar(50), [Maximum Memory] nvarchar(50), [Assigned Memory] nvarchar(50), [Memory Demand] nvarchar(50), [Status] nvarchar(50), " & vbCrLf & "[Memory Buffer] nvarchar(50), [Memory Weight] nvarchar(50), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblSummaryInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Created Date] nvarchar(50), [Clustered] nvarchar(50), [Notes] nvarchar(50),[Heartbeat] nvarchar(50),[Number of Processors] nvarchar(50), " & vbCrLf & _
                            "[Guest Operating System] nvarchar(50), [DNS Name] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblManagementInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Automatic Start Action] nvarchar(100), [Automatic Start Delay] nvarchar(100), [Automatic Stop Action] nvarchar(100),[Smart Paging File Location] nvarchar(255),[Snapshot File Location] nvarchar(255), [System Type] nvarchar(255), [Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblProcessorInfo] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50), [Role] nvarchar(30), [Characteristics] nvarchar(20), [Status] nvarchar(50), [LoadPercentage] nvarchar(20), [CurrentClockSpeed] nvarchar(20), [ExternalBusClockSpeed] nvarchar(20), " & vbCrLf & _
                            " [Virtual machine reserve (Percentage)] nvarchar(20), [Virtual machine limit (Percentage)] nvarchar(20), [Relative weight] nvarchar(20), [Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50),[Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblNUMATopology] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [MaxProcessorsPerNumaNode] nvarchar(30), [MaxNumaNodesPerSocket] nvarchar(30), [MaxMemoryPerNumaNode] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)
                            LObjCon.execute("Create table [" & ADConnectionManager.GetSQLTablesName & LStr_ResDBName & "tblConfiguration] ([Domain Name] nvarchar(255),[Host Name] nvarchar(255), [VM Name] nvarchar(255)," & vbCrLf & _
                            "[State] nvarchar(100), [Number of Processors]  nvarchar(50),[Number of NUMA nodes] nvarchar(50), [Number of Sockets] nvarchar(50), [Processor Compatibility] nvarchar(30),[Status Recorded as on] DateTime)", adExecuteNoRecords)
                        End If

                End Select
                ' True is set only after the second open succeeded and the Select finished without
                ' an exception, whether or not any statement ran.
                CheckSQLDBTables = True
            End If

            ' This close runs on both outcomes of the second open, so it may receive a connection
            ' that never opened. The shortcut path has already returned and never reaches it.
            CloseDBConnectionEx(LObjCon)

        Catch Exp As Exception
            ' Inside a Visual Basic .NET Catch block, the Err object reflects the caught
            ' exception, so Err.Number and Err.Description describe it for the log. Tables created
            ' before the failing statement stay in place. The function returns False when the
            ' failure came before either True assignment.
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckSQLDBTables")
            ' LObjCon may still be Nothing here when the failure came before any open. Otherwise
            ' it holds the connection from the shortcut or from the second open.
            CloseDBConnectionEx(LObjCon)
        End Try

    End Function
End Class
