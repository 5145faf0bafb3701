Option Strict Off
Option Explicit On

Partial Public Class DataHandler
	
	''' <summary>
	''' Makes sure the database for the named resource is ready. An existing settings database
	''' (Filter, CustomView, CustomReport, Favorites or Schedule) is passed to SeedDefaultSettings and kept, and an
	''' existing DomainList or ServerList file is kept as it is. Any
	''' other name, or a missing file, gets a new file with the tables that name needs. Returns
	''' False when CreateMDB, the open or any table creation fails.
	''' </summary>
	Public Function CheckDb(ByVal AStr_Resource As String) As Boolean
		
		' Every error goes to ErrHandler, which sets the result to False and resumes at the next
		' statement, so a failing step never stops the steps after it.
		On Error GoTo ErrHandler
		' Holds a late-bound ADODB connection. It is created on the reuse path for an existing
		' file or after CreateMDB for a new one. Every Create Table and seed call goes through it,
		' so all statements in one call act on the single file that DbName returns for the
		' resolved resource.
		Dim LObj_Conn As Object
		
		' "." stands for the current resource held in GStr_Resource. The parameter is ByVal, so
		' the caller's string is not changed.
		If AStr_Resource = "." Then
			' From here on, every DbName call below receives the concrete resource name. The file
			' that is checked, opened and created is the one DbName maps to the current
			' GStr_Resource.
			AStr_Resource = GStr_Resource
		End If
		
		' Set before the reuse branch so that its early Exit Function reports success.
		CheckDb = True
		
		' Only these seven names can reach the reuse check. Every other name always goes on to
		' create a new file.
		Select Case AStr_Resource
			' DbName maps all five settings names to the same HyperVInfo.src file, and DomainList
			' and ServerList to the same HyperVMain.lst file. Testing any one of the five
			' therefore tests one shared file, and the same holds for the two list names.
			Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule", "DomainList", "ServerList"
				' Dir returns the file name when the file exists and an empty string when it does
				' not. With Option Strict Off, a nonzero length is read as True.
				If Len(Trim(Dir(DbName(AStr_Resource), FileAttribute.Normal))) Then
					' CreateObject builds the connection through COM at run time. If it fails,
					' ErrHandler sets False and resumes at the Open. That Open then fails too,
					' because LObj_Conn is still Nothing.
					LObj_Conn = CreateObject("ADODB.Connection")
					' The Jet 4.0 provider is only available to 32-bit processes. The same
					' connection string is used for the new file below.
					LObj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbName(AStr_Resource))
					
					' Splits the seven names again. The five settings names are seeded before
					' returning. Only DomainList and ServerList can reach the Case Else, because
					' the outer Select admits no other name.
					Select Case AStr_Resource
						Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
							' Repeats the existence test of the enclosing If. When it fails,
							' neither Exit Function below runs, and control leaves both Select
							' blocks and continues to the creation path.
							If Len(Trim(Dir(DbName(AStr_Resource), FileAttribute.Normal))) Then
								' An existing settings file is handed to SeedDefaultSettings and the function
								' returns. None of the Create Table statements below run against
								' it. A failed seed does not fail the check.
								On Error Resume Next
								' SeedDefaultSettings has no handler of its own, so an error
								' inside it is caught by the Resume Next in force here. Execution
								' continues after this call and the rest of the seed is skipped.
								' For example, if its first recordset open fails, neither of its
								' tables receives a row.
								SeedDefaultSettings(LObj_Conn)
								' Restores the function's own handler before Close, so a Close
								' failure makes the result False instead of being ignored.
								On Error GoTo ErrHandler
								
								' If Close fails, ErrHandler sets False and resumes at the next
								' line. The Exit Function below still runs, so the caller gets
								' False even though the file was kept. The same happens when the
								' Open above failed, because Close on a connection that never
								' opened raises in turn.
								LObj_Conn.Close()
								LObj_Conn = Nothing
								' Returns the True set before the Select unless an error outside
								' the seed call set it to False. No Create Table runs on this
								' path.
								Exit Function
							End If
						' Only DomainList and ServerList arrive here. The file is opened and
						' closed with no statement run against it, so its tables and rows stay as
						' found.
						Case Else
							' An existing DomainList or ServerList file is kept as it is.
							LObj_Conn.Close()
							LObj_Conn = Nothing
							' A list file that exists but cannot be opened also ends here. The
							' failed Open and the failed Close each pass through ErrHandler, so
							' the result is False.
							Exit Function
					End Select
				End If
			' Any other name lands here and goes straight to creation. So does any of the seven
			' names whose file is missing, and in that case the reuse branch never created a
			' connection.
			Case Else
		End Select
		
		' A CreateMDB failure is reported as False.
		CheckDb = False
		
		' Tables are only created after CreateMDB reports success for this path.
		If Not modGlob.CreateMDB(DbName(AStr_Resource)) Then Exit Function
		' Nothing after this line sets the result back to True. Any later pass through ErrHandler
		' therefore makes the final result False, although the statements after the failing one
		' still run.
		CheckDb = True
		
		' A fresh connection object, opened below on the file CreateMDB has just made for this
		' resource.
		LObj_Conn = CreateObject("ADODB.Connection")
		LObj_Conn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DbName(AStr_Resource))
		
		' A name with no case here still gets a file from CreateMDB but no tables, and the
		' function returns True.
		Select Case AStr_Resource
			' Each of the five settings names builds the full settings schema in the one shared
			' file, whichever name was passed. For example, CheckDb("Schedule") on a missing file
			' also creates tblFilter, tblCustomView and tblFavorites.
			Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
				' In the Options argument, &H80 is adExecuteNoRecords, so ADO builds no recordset
				' for these DDL statements.
				LObj_Conn.execute("Create Table [tblFilter]        ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [Sno] Integer, [Conditions] Memo)", , adExecuteNoRecords)
				' tblCustomView shares the four leading columns of tblFilter: RLevel, Domain Name,
				' Host Name and STab. It keeps its field list in a single Memo column, so that
				' list is not held to the 255-character limit of the Text columns.
				LObj_Conn.execute("Create Table [tblCustomView]    ([RLevel] Text(255), [Domain Name] Text(255), [Host Name] Text(255), [STab] Text(255), [SFields] Memo )", , adExecuteNoRecords)
				
				' Domain and host names here are limited to 25 characters, narrower than the 255
				' used in the schedule tables. Jet rejects longer values on insert.
				LObj_Conn.execute("Create Table [tblFavorites]     ([Domain Name] Text(25), [Host Name] Text(25))", , adExecuteNoRecords)
				
				' Export and Print are Text(1), so Jet rejects any longer flag.
				' tblScheduledReports below repeats the export and mail columns with the same
				' widths but has no Print or Printer column.
				LObj_Conn.execute("Create Table [tblScheduleMast]  ([TaskName] Text(255), [Src Name] Text(255), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [Print] Text(1), [Printer] Text(255), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo)", , adExecuteNoRecords)
				
				' SeedDefaultSettings inserts rows such as ('ShowActionPane','Y') here with no
				' column list, so the values fill columns by position. The table must keep exactly
				' these two columns, in this order, for those inserts to work. It is created ahead
				' of the seed call below, which opens it.
				LObj_Conn.execute("Create Table [tblCustomPropertySettings]       ([Property Name] Text(50), [Property Value] Text(50))", , adExecuteNoRecords)
				LObj_Conn.execute("create table [tblUsefulKeys] ([Key Name] Text(255))", , adExecuteNoRecords)
				' tblCriteria1, tblCriteria2 and tbltCustomList share the pair of TaskName and a
				' 50-character ReportID. tblAccountsList below uses the same pair.
				LObj_Conn.execute("Create table tblCriteria1 (TaskName Text(255), ReportID Text(50), [Criteria1] Text (255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table tblCriteria2 (TaskName Text(255), ReportID Text(50), [Criteria2] Text (255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table tbltCustomList (TaskName Text(255), ReportID Text(50), [NodeText] Text (255), [NodeTag] Text(50))", , adExecuteNoRecords)
				
				' tblDomSummaryHostsList and tblDomScanOption cap domain and host names at 25
				' characters. The similarly named tblDomainSummaryHostsList and
				' tblDomainScanOption below allow 255. The names differ, so all four tables exist
				' side by side in the file.
				LObj_Conn.execute("Create table tblDomSummaryHostsList (TaskName Text(255),[Domain Name] Text(25), [Host Name] Text(25))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table tblDomScanOption (TaskName Text(255),[Domain Name] Text(25), [Option Number] Integer)", , adExecuteNoRecords)
				
				' This table shares its name with the two-column host list in the report databases
				' but adds TaskName and Report Name. Rows are laid out differently in the two
				' kinds of file.
				LObj_Conn.execute("Create table tblDomainSummaryHostsList ([TaskName] Text(255), [Report Name] Text(80),[Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				' tblDomainScanOption keeps its Integer in [Scan Option], while tblDomScanOption
				' above names it [Option Number]. A query written for one table cannot reuse the
				' other's column name.
				LObj_Conn.execute("Create table tblDomainScanOption ([TaskName] Text(255), [Report Name] Text(80), [Domain Name] Text(255), [Scan Option] Integer)", , adExecuteNoRecords)
				
				' [Report Name] is Text(50) here, the narrowest width any task table in this file
				' gives it. A 60-character report name fits tblDomainScanOption (80) and
				' tblScheduleTaskDetails (100), but this table and the Text(55) tables reject it.
				LObj_Conn.execute("Create Table [tblHostsListForObjectEnum]     ([TaskName] Text(255), [Host Name] Text(255), [Report Name] Text(50), [Enum Object Type] Text(40),[HostOption] Number,[ProfileName] text(255))", , adExecuteNoRecords)
				
				LObj_Conn.execute("Create Table [tblAccountsList]        ([TaskName] Text(255), ReportID Text(50), ServerName TEXT(255),  [Account Name] TEXT(255))", , adExecuteNoRecords)
				' [Report Name] Text(55) matches tblScheduledReports below. [Profile Name]
				' Text(150) matches the profile columns of tblProfileComputerList and
				' tblSavedProfiles.
				LObj_Conn.execute("Create table [tblReportHostInputSettings] ([Domain Name] Text(255), [TaskName] Text(255), [Report Name] Text(55), [Host Input Option] Number, [Profile Name] Text(150), [Profile Type] Number)", , adExecuteNoRecords)
				
				' On a new file, SeedDefaultSettings runs before the tables below exist, so whatever it does
				' cannot touch them. On the reuse path above it runs on the whole existing file
				' instead. As there, a failed seed does not fail the check.
				On Error Resume Next
				SeedDefaultSettings(LObj_Conn)
				On Error GoTo ErrHandler
				
				' Each row has room for seven key columns for one report name and category.
				LObj_Conn.execute("Create table [tblPrimaryKeyList] ([Report Name] Text(255),[Report Category] Text(255),[Key1] Text(255),[Key2] Text(255),[Key3] Text(255),[Key4] Text(255),[Key5] Text(255),[Key6] Text(255),[Key7] Text(255))", , adExecuteNoRecords)
				' Archive date and time are stored as Text(255) rather than Date, so SQL compares
				' and sorts them as strings.
				LObj_Conn.execute("Create table [tblArchiveList] ([ArchiveName] Text(255),[ReportName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportCategory] Text(255),[ArchivedDate] Text(255),[ArchivedTime] Text(255))", , adExecuteNoRecords)
				' tblArchiveHistory repeats the tblArchiveList columns in a different order and
				' without the date and time columns. An INSERT ... SELECT * between the two tables
				' would not line up.
				LObj_Conn.execute("Create table [tblArchiveHistory] ([ArchiveName] Text(255),[ServerReportName] Text(255),[ExportPath] Text(255),[ReportName] Text(255),[ReportCategory] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblConfigSettings] ([Server Name] Text(255),[Email Address] Text(255))", , adExecuteNoRecords)
				
				' Extends the export and mail columns of tblScheduleMast with a second set
				' prefixed Vald (SMTP server, body, subject, from and to), plus the six-character
				' CanValidate and SkipCollection columns.
				LObj_Conn.execute("Create Table [tblScheduledReports]  ([TaskName] Text(255), [Report Name] Text(55), [Export] Text(1), [Export Path] Text(255), [Export Format] Text(25), [File Name] Text(255), [Report Title] Text(255),[Email] text(6),[Email Format] text(6),[To Address] memo,[From Address] memo,[Mail Subject] Text(255),[Mail Body] memo,[SMTP Server] text(50),[Is Zip] text(6),[Display Name] memo,[CanValidate] Text(6),[SkipCollection] Text(6),[ValdSMTPServer] Text(50),[ValdMailBody] memo,[ValdMailSubject] Text(255),[ValdFromAddress] memo,[ValdToAddress] memo)", , adExecuteNoRecords)
				
				' RLevel is Text(25) and STab is Text(50) here, narrower than the 255 used for the
				' same column names in tblFilter and tblCustomView. A longer value copied from
				' those tables is rejected here.
				LObj_Conn.execute("Create Table [tblSchedules]     ([TaskName] Text(255), [Src Name] Text(255), [RLevel] Text(25), [STab] Text(50), [Option] Text(50), [Host Input Option] Number)", , adExecuteNoRecords)
				' IsHostResource and IsScanProfile are Text(5), which holds at most five
				' characters, for example "False".
				LObj_Conn.execute("Create Table [tblScheduleTaskDetails] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [IsHostResource] Text(5), [IsScanProfile] Text(5))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblHostsCredential] ([TaskName] Text(255), [Report Name] Text(100),[Domain Name] Text(255),[User Name] Text(255),[Password] Text(255), [IsLocal] Text(2))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblScanProfile] ([TaskName] Text(255), [Report Name] Text(100),[ScanProfileName] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblScheduleMain]  ([TaskName] Text(255))", , adExecuteNoRecords)
			' The list database uses 25-character domain names and 65-character host names. Values
			' copied in from the 255-character columns of the report tables must fit these widths.
			Case "DomainList", "ServerList"
				' Both domain tables in the list file cap the domain name at 25 characters.
				' tblADDomains adds a 100-character forest name.
				LObj_Conn.execute("Create Table [tblDomains]       ([Domain Name] Text(25))", , adExecuteNoRecords)
				' tblServers and tblADServers in this file have identical columns, so rows can
				' move between them with INSERT ... SELECT *. Either table rejects a host name
				' longer than 65 characters.
				LObj_Conn.execute("Create Table [tblServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblADDomains]       ([Domain Name] Text(25),[Forest Name] Text(100))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			' Unlike the report cases below, Domains calls MakeDefaultTables before creating its
			' own tables. If a table made there shares a name with one created here, the later
			' Create Table fails and the handler skips it.
			Case "Domains"
				' MakeDefaultTables creates tblError, tblStatus and tblComparison. None of these
				' shares a name with the four tables below, so on a new file all seven tables are
				' created.
				MakeDefaultTables(LObj_Conn)
				LObj_Conn.execute("Create Table [tblDomainSummary] ([Domain Name] Text(255), [Host Name] Text(255), [Attribute] Text(255))", , adExecuteNoRecords)
				' This copy has the two-column layout used in the report files, not the
				' four-column one in the settings file.
				LObj_Conn.execute("Create table tblDomainSummaryHostsList ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				' In the Domains file tblServers keeps the 25 and 65 widths of the list file, not
				' the 255 used by the report files.
				LObj_Conn.execute("Create Table [tblServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
			Case "EvalSettings"
				' Domain Name is Text(32) here but Text(255) in tblEvalComputerInfo. A
				' 40-character domain name fits the second table and is rejected by the first.
				LObj_Conn.execute("Create Table [tblEvalInfo] ([Domain Name] Text(32), [Domain DNS Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblEvalComputerInfo] ([Domain Name] Text(255), [Server Name] Text(255))", , adExecuteNoRecords)
			' Each report case follows one pattern: its report tables, then the shared host tables
			' (tblServers, tblDomainSummaryHostsList, tblProfileComputerList), then
			' MakeDefaultTables, then tblADServers. In these files tblServers uses 255-character
			' names, while tblADServers keeps the 25 and 65 widths of the list database.
			Case "CurrentStatus"
				' [Status Recorded as on] is the only Date column. CPU and memory usage are
				' Double, and the uptime and logon columns are Text(100).
				LObj_Conn.execute("Create table [tblCurrentStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				' MakeDefaultTables has no handler. If one of its Create Table statements fails,
				' the error reaches ErrHandler here and execution resumes at the next line of this
				' function, so the rest of its tables are skipped and the result is False.
				MakeDefaultTables(LObj_Conn)
				
				' Created after MakeDefaultTables, so a failure inside that call does not stop
				' this table from being created.
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "DVDDrive"
				' Controller and Location are Text(50), while Mounted Media allows 255 characters.
				LObj_Conn.execute("Create table [tblVMDVDDriveInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "IntegrationServices"
				' The table name keeps the spelling "Integeration", the same spelling DbName uses
				' for this resource's file name and the HyperVMonitor case repeats. Queries must
				' use this spelling exactly.
				LObj_Conn.execute("Create table [tblIntegerationServices] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			' Here [State] in tblHardDiskInfo is Text(50). The HyperVMonitor copy of the same
			' table uses Text(255), so the two schemas differ.
			Case "HardDisk"
				LObj_Conn.execute("Create table [tblHardDiskInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				' Repeats the disk key columns, including State at Text(50), and adds user, access
				' type, permission, inheritance and apply-to columns.
				LObj_Conn.execute("Create table [tblHardDiskACL] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(50),[Hard Disk Name] Text(255), [Location] Text(255), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			' Snapshots is the only case that creates tblSnapshotsACLInfo and the memo-based
			' tblSnapshotAllInfo.
			Case "Snapshots"
				' Snapshot Path is Text(100) in both snapshot tables that have it, so a longer
				' path is rejected even though Location columns in the disk tables allow 255.
				LObj_Conn.execute("Create table [tblSnapshotsInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblSnapshotsACLInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Snapshot Path] Text(100), [User Name] Text(255), [Access Type] Text(10), [Permission] Text(255), [Is Inherited] Text(10), [Apply To] Text(50) , [Status Recorded as on] Date)", adExecuteNoRecords)
				' In this case the shared host tables come between the snapshot tables. Order does
				' not matter, because none of these statements depends on a table created earlier.
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				' The memory settings here are Text(50), not the DOUBLE used in tblMemoryStatus,
				' so their values are stored and compared as text.
				LObj_Conn.execute("Create Table [tblSnapshotMemoryInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotNetworkInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotReplicationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotProcessorInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotIntegrationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotManagementInfo] ([Domain Name] Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , adExecuteNoRecords)
				' Keeps memory, processor, integration services and management actions in one Memo
				' column each, rather than in separate typed columns.
				LObj_Conn.execute("Create Table [tblSnapshotAllInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Memory] memo, [Processor] memo,[Integration Services] memo,[Management Actions] memo,[Status Recorded as on] Date)", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "Replication"
				' State is Text(100) here, against Text(50) in the report-file tblHardDiskInfo and
				' Text(255) in the other report tables.
				LObj_Conn.execute("Create table [tblReplicationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "Networking"
				LObj_Conn.execute("Create table [tblVMNetworkingStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				' tblAdvancedFeatures has no State column. Its spoofing, guard and NIC Teaming
				' columns are Text(20), narrower than the Text(50) used for the same settings in
				' tblSnapshotNetworkInfo.
				LObj_Conn.execute("Create table [tblAdvancedFeatures] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "Memory"
				' The memory figures are DOUBLE, so SQL sums and comparisons on them work on
				' numbers. Only Dynamic Memory Enabled and Status are text.
				LObj_Conn.execute("Create table [tblMemoryStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "Summary"
				' Number of Processors is Text(50) here, as it is in tblProcessorInfo and
				' tblConfiguration. Processor counts are therefore stored as text throughout.
				LObj_Conn.execute("Create table [tblSummaryInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(50),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblManagementInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			Case "Processor"
				' Load, clock speeds, reserve, limit and weight are all text columns. Number of
				' NUMA nodes and Number of Sockets appear both here and in tblConfiguration.
				LObj_Conn.execute("Create table [tblProcessorInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblNUMATopology] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblConfiguration] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			' VMSettings creates no report table of its own. It gets only the shared host tables,
			' the MakeDefaultTables tables and tblADServers.
			Case "VMSettings"
				LObj_Conn.execute("Create Table [tblServers]([Domain Name] Text(255), [Host Name] Text(255), [Server Type] Text(15))", , adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblDomainSummaryHostsList] ([Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblProfileComputerList] ([Profile Name] Text(150), [Profile Type] Number, [Domain Name] Text(255), [Host Name] Text(255))", , adExecuteNoRecords)
				
				MakeDefaultTables(LObj_Conn)
				
				LObj_Conn.execute("Create Table [tblADServers]       ([Domain Name] Text(25), [Host Name] Text(65), [Server Type] Text(15))", , adExecuteNoRecords)
			' SavedProfiles gets none of the shared host tables and no MakeDefaultTables call.
			Case "SavedProfiles"
				' YesNo is the Jet boolean type. These two calls pass no Options argument, unlike
				' the other Create Table calls.
				LObj_Conn.Execute("Create table [tblSavedProfiles] ([Profile Name] Text(150), [Profile Type] Number, [Version] Text(20), [Obsolete] YesNo)")
				' Shares the Profile Name and Profile Type pair with tblSavedProfiles. It records
				' OS Type Mask as a Number alongside the host columns.
				LObj_Conn.Execute("Create table [tblSavedProfileDetails] ([Profile Name] Text(150), [Profile Type] Number, [OS Type Mask] Number, [Domain Name] Text(255), [Host Name] Text(255), [IP Address] Text(100), [Data Source] Text(255))")
			' HyperVMonitor puts the per-VM report tables together in one file. It creates no
			' tblServers, host list, profile, tblADServers or default tables. It also omits
			' tblHardDiskACL, tblSnapshotsACLInfo and tblSnapshotAllInfo.
			Case "HyperVMonitor"
				' Every table here repeats its definition from the per-resource cases above,
				' except that tblHardDiskInfo's State is wider. A column change to a report table
				' must be made in both places to keep the two schemas the same.
				LObj_Conn.execute("Create table [tblCurrentStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [CPU Usage (%)] Double, [Memory Usage (MB)] Double, [Up Time] Text(100), [Currently Logged on User] Text(100), [User Logged on Since] Text(100),  [Replication Health] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblVMDVDDriveInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Controller] Text(50), [Location] Text(50), [Mounted Media] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblIntegerationServices] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblHardDiskInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Hard Disk Name] Text(255), [Format] Text(20), [Type] Text(20), [Location] Text(255), [Maximum Disk Size (GB)] Double, [Current File Size (GB)] Double, [Parent Path] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblSnapshotsInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Snapshot Name] Text(255), [Creation Time] Text(50), [Snapshot Path] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotMemoryInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255), [Startup Memory] Text(50), [Dynamic Memory Enabled] Text(50),[Minimum Memory] Text(50), [Maximum Memory] Text(50), [Memory Buffer] Text(50), [Memory Weight] Text(50), [Status Recorded as on] Date)", , adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotNetworkInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[Snapshot Name] Text(255),[Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [MAC Address Spoofing] Text(50) , [DHCP Guard] Text(50) , [Router Guard] Text(50) , [Port Mirroring Mode] Text(100), [NIC Teaming] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotReplicationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotProcessorInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Number of Processors] Text(50), [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotIntegrationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [Snapshot Name] Text(255),[Operating system shutdown] Text(50), [Time synchronization] Text(50), [Data Exchange] Text(50),  [Heartbeat] Text(50), [Backup (Volume snapshot)] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create Table [tblSnapshotManagementInfo] ([Domain Name] Text(255), [Host Name] Text(255) , [VM Name] Text(255), [Snapshot Name] Text(255),[Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", , adExecuteNoRecords)
				
				LObj_Conn.execute("Create table [tblReplicationInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(100), [Replication Type] Text(100), [Replication State] Text(100), [Replication Health] Text(100), [Current Primary Server] Text(100), [Current Replica Server] Text(100), [Last synchronized at] Text(100), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblVMNetworkingStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Adapter] Text(255), [Connection] Text(255), [Connection Type] Text(50), [IP Addresses] Text(255), [Status] Text(50), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblAdvancedFeatures] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [MAC address spoofing] Text(20), [DHCP guard] Text(20), [Router guard] Text(20), [Mirroring Mode] Text(50), [NIC Teaming] Text(20), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblMemoryStatus] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] DOUBLE, [Dynamic Memory Enabled] Text(10),[Minimum Memory (MB)] DOUBLE, [Maximum Memory (MB)] DOUBLE, [Assigned Memory (MB)] DOUBLE, [Memory Demand (MB)] DOUBLE, [Status] Text(50), [Memory Buffer (%)] DOUBLE, [Memory Weight] DOUBLE, [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblSummaryInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Created Date] Text(50), [Clustered] Text(50), [Notes] Text(50),[Heartbeat] Text(50),[Number of Processors] Text(50), [Guest Operating System] Text(50), [DNS Name] Text(255),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblManagementInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Automatic Start Action] Text(100), [Automatic Start Delay] Text(100), [Automatic Stop Action] Text(100),[Smart Paging File Location] Text(255),[Snapshot File Location] Text(255), [System Type] Text(255), [Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblProcessorInfo] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [Number of Processors] Text(50), [Role] Text(30), [Characteristics] Text(20), [Status] Text(50), [LoadPercentage] Text(20), [CurrentClockSpeed] Text(20), [ExternalBusClockSpeed] Text(20),  [Virtual machine reserve (Percentage)] Text(20), [Virtual machine limit (Percentage)] Text(20), [Relative weight] Text(20), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblNUMATopology] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255),[State] Text(255), [MaxProcessorsPerNumaNode] Text(30), [MaxNumaNodesPerSocket] Text(30), [MaxMemoryPerNumaNode] Text(30),[Status Recorded as on] Date)", adExecuteNoRecords)
				LObj_Conn.execute("Create table [tblConfiguration] ([Domain Name] Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255),[Number of Processors] Text(50), [Number of NUMA nodes] Text(50), [Number of Sockets] Text(50), [Processor Compatibility] Text(30),[Status Recorded as on] Date)", adExecuteNoRecords)
		End Select
		
		' Reached even when statements above failed, because the handler resumes after each error.
		LObj_Conn.Close()
		' Without this exit, a successful run would fall into ErrHandler and set the result to
		' False.
		Exit Function
		
' Err.Description is read, the result is set to False, and Resume Next continues with the
' statement after the one that failed. For example, if Open fails, every Execute after it fails
' too and the function returns False.
ErrHandler: 
		Dim LStr_Err As String
		LStr_Err = Err.Description
		' A False result does not mean nothing was made. For example, if one Create Table fails,
		' every statement after it still runs and its tables still exist.
		CheckDb = False
		' Errors inside the SeedDefaultSettings calls never reach here, because Resume Next is in
		' force around those calls.
		Resume Next
		
	End Function
	
End Class
