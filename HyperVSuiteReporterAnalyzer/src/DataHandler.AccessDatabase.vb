' Maps resource names to the data file each is stored in, seeds default rows into two settings
' tables, creates the error, status and comparison tables on a connection, and derives a
' collection key from the current resource and tab. The shared GStr_Resource, GStr_Path and
' GStr_Tab values drive these results, and CollectionKey also writes GStr_Tab. Connections and
' recordsets are late-bound ADO objects, and how a recordset is opened depends on whether the back
' end is MDB.
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Drawing.Font
Imports System.Drawing.Color
Imports System.Environment
Imports Hyper_V_Suite_Common
Partial Public Class DataHandler


    ''' <summary>
    ''' Resolves a resource name to a file path by prefixing GStr_Path directly, so GStr_Path needs
    ''' its own trailing separator. Several resources share one file: Filter, CustomView,
    ''' CustomReport, Favorites and Schedule all map to HyperVInfo.src.
    ''' </summary>
    Public Function DbName(Optional ByVal AStr_Resource As String = ".") As String
        ' The "." default stands for the current resource, so a call with no argument uses
        ' GStr_Resource.
        If AStr_Resource = "." Then AStr_Resource = GStr_Resource
        Select Case AStr_Resource
            Case "Filter", "CustomView", "CustomReport", "Favorites", "Schedule"
                DbName = GStr_Path & "HyperVInfo.src"
            Case "DomainList", "ServerList"
                DbName = GStr_Path & "HyperVMain.lst"
            Case "Domains"
                DbName = GStr_Path & "HyperVDom.ark"
            Case "Applications"
                DbName = GStr_Path & "HyperVApplication.ark"
            Case "TempScheduleInfo"
                DbName = GStr_Path & "tmpSchduleInfo.ark"
            Case "Enumerator"
                DbName = GStr_Path & "Enumeration.ark"
            Case "HyperVMonitor"
                DbName = GStr_Path & "HyperVMonitor.lst"
            Case "NetworkConfigurations"
                DbName = GStr_Path & "VMNetConfig.ark"
            Case "Memory"
                DbName = GStr_Path & "VMMemConfig.ark"
            Case "Summary"
                DbName = GStr_Path & "VMSummaryInfo.ark"
            Case "Processor"
                DbName = GStr_Path & "VMProcessorInfo.ark"
            Case "CurrentStatus"
                DbName = GStr_Path & "VMCurrentStatus.ark"
            Case "DVDDrive"
                DbName = GStr_Path & "VMDVDDriveInfo.ark"
            Case "IntegrationServices"
                DbName = GStr_Path & "VMIntegerationServices.ark"
            Case "HardDisk"
                DbName = GStr_Path & "VMHardDiskInfo.ark"
            Case "Snapshots"
                DbName = GStr_Path & "VMSnapshotsInfo.ark"
            Case "Replication"
                DbName = GStr_Path & "VMReplicationInfo.ark"
            Case "Networking"
                DbName = GStr_Path & "VMNetworkingStatus.ark"
            Case "VMSettings"
                DbName = GStr_Path & "VMSettingsInfo.ark"
            ' EvalSettings and any unrecognised name give an empty string rather than raising an
            ' error, so callers must check for it.
            Case "EvalSettings"
                DbName = ""
            Case "SavedProfiles"
                DbName = GStr_Path & "SavedProfiles.dat"
            Case Else
                DbName = ""
        End Select

    End Function

    ''' <summary>
    ''' Inserts default 'Y' settings only when a table is empty, so values already stored are left
    ''' alone.
    ''' </summary>
    Private Sub SeedDefaultSettings(ByRef AObj_Conn As Object)
        Dim LObj_Rs As Object
        LObj_Rs = Nothing
        ' On MDB back ends a forward-only, optimistic-lock ADODB recordset is created here; other
        ' back ends open it through mGlob.OpenRecordsetEx.
        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            LObj_Rs = CreateObject("ADODB.Recordset")
            LObj_Rs.Open("Select * from [tblTipSetting]", AObj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AObj_Conn, LObj_Rs, "Select * from [tblTipSetting]")
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            ' This positional insert supplies one value, so it relies on tblTipSetting having a
            ' single column.
            AObj_Conn.execute("insert into [tblTipSetting] values ('Y')", , adExecuteNoRecords)
        End If

        LObj_Rs.Close()

        If ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
            ' Reuses the recordset object from the first query after it was closed.
            LObj_Rs.Open("Select * from [tblCustomPropertySettings]", AObj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic)
        Else
            mGlob.OpenRecordsetEx(AObj_Conn, LObj_Rs, "Select * from tblCustomPropertySettings")
        End If
        ' All five checks test the same recordset, which is not requeried after an insert. An
        ' empty table therefore receives all five defaults, and a table with any row receives
        ' none.
        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Conn.execute("insert into tblCustomPropertySettings values ('ShowActionPane','Y')", , adExecuteNoRecords)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Conn.execute("insert into tblCustomPropertySettings values ('AutoHideMode','Y')", , adExecuteNoRecords)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Conn.execute("insert into tblCustomPropertySettings values ('ActionPaneAlertMSG','Y')", , adExecuteNoRecords)
        End If

        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Conn.execute("insert into tblCustomPropertySettings values ('ShowConfigPane','Y')", , adExecuteNoRecords)
        End If
        If LObj_Rs.EOF And LObj_Rs.bof Then
            AObj_Conn.execute("insert into tblCustomPropertySettings values ('Startup','Y')", , adExecuteNoRecords)
        End If
        LObj_Rs.Close()
        LObj_Rs = Nothing
    End Sub

    ''' <summary>
    ''' Creates the error log, report status and comparison tables using Access SQL types (Text,
    ''' Long, Memo). Nothing here checks whether these tables already exist.
    ''' </summary>
    Public Sub MakeDefaultTables(ByRef AObj_Cn As Object)
        AObj_Cn.execute("Create Table [tblError] " & _
                    " (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName " & _
                    "Text(255), ErrorMessage Memo)", , adExecuteNoRecords)
        AObj_Cn.execute("Create Table [tblStatus]" & _
                   " (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))", , adExecuteNoRecords)
        ' Value1 to Value6 hold up to six compared values for each property row, and Sno is an
        ' integer column.
        AObj_Cn.execute("Create Table [tblComparison] (Category Text(255), Property Text(255), " & _
            "Value1 Memo, Value2 Memo, Value3 Memo, Value4 Memo, Value5 Memo, Value6 Memo, Sno Integer)", , adExecuteNoRecords)

    End Sub
    ''' <summary>
    ''' Derives the collection key from GStr_Resource, and from GStr_Tab when the resource is
    ''' neither Services nor Applications.
    ''' </summary>
    Public Function CollectionKey() As String
        Select Case GStr_Resource
            Case "Services"
                CollectionKey = "Services"

            Case "Applications"
                ' Writing GStr_Tab here is a side effect that later code will see.
                GStr_Tab = "Applications-Installed"
                CollectionKey = "Applications"
            Case Else
                ' Related tabs are grouped so that they share one key.
                Select Case GStr_Tab
                    Case "Users-General", "Users-Status", "Users-Logon"
                        CollectionKey = "General"
                    Case "Users-User-Groups"
                        CollectionKey = "User-Groups"
                    Case "Users-Group-Members"
                        CollectionKey = "Group-Members"
                    Case "Resources-Shares", "Resources-Disks", "Resources-Others"
                        CollectionKey = "Resources"
                    Case "SystemInfos-Components-Audio Codecs", "SystemInfos-Components-Video Codecs"
                        CollectionKey = "Components-Codecs"
                    Case Else
                        ' The fallback keeps everything after the first hyphen:
                        ' "SystemInfos-Components-Drivers" gives "Components-Drivers". With no
                        ' hyphen, InStr returns 0, so Mid starts at 1 and the whole tab name is
                        ' returned.
                        CollectionKey = Mid(GStr_Tab, InStr(GStr_Tab, "-") + 1)
                End Select
        End Select
    End Function




End Class
