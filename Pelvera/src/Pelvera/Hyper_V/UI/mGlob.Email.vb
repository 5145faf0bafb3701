' Holds four UI helpers: one emails a report built from a query, two map internal tab names to SQL
' table names and to display captions, and one builds a "Favorites" scan profile. Emailing builds
' a Mailer, adds report headers, then opens one of two send dialogs, chosen by
' ADConnectionManager.BackEndDatabase, and on success saves the SMTP server and sender through
' StoreConfigSettings. The profile helper reads host names from tblFavorites in the HyperVInfo.src
' file, hands them to HyperVSuiteDomainScanner.ScanProfile, and empties the table with Zap only
' after the profile is created. Every routine here sends errors to WriteToLog and returns a
' fallback value instead of raising them.
Imports System.Data.SqlClient
Imports Pelvera.DirectoryServices
Imports System.Data.OleDb
Imports Pelvera.Management.Reports
Imports Microsoft.Win32
Imports Pelvera.Windows.Application
Imports Pelvera.Hyper_V.Windows.Management
Imports Pelvera.Common
Imports System.ComponentModel
Imports Hyper_V_Suite_Common

Imports System.Runtime.InteropServices


Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

    ''' <summary>
    ''' Returns True once the send dialog closes without an exception, even if the user sent
    ''' nothing, and False on an exception. It also returns False when ISEmpty reports the query
    ''' empty, because Exit Function still runs the Finally block, which copies the still-False
    ''' blnValue.
    ''' </summary>
    Public Function EmailReportViewerDataEXUpdated(ByVal strReportName As String, ByVal strQuery As String, ByVal strDBFullPath As String, Optional ByVal FieldDisplayName As String = "", Optional ByVal strDomainName As String = "", Optional ByVal strHostName As String = "", Optional ByVal isregistryreport As Boolean = False, Optional ByVal IsPermissionReport As Boolean = False, Optional ByVal ReportGeneratedDate As String = Nothing, Optional ByVal StrHostMachine As String = Nothing, Optional ByVal FrmVmSettings As Boolean = False) As Boolean
        Dim IsEditionEvaluation As Boolean
        Dim blnValue As Boolean
        Dim shtMailOption As Integer
        Dim LastDBConnectedServerName As String = String.Empty, LastDBConnectedUseName As String = String.Empty
        Dim ValueDictionary As Dictionary(Of String, String)
        Dim m_Mailer As Mailer

        Try

            ' This evaluation flag is passed to the Mailer constructor.
            If gVssEvalType = VSSEvalType.VssEvalTypeEval Then IsEditionEvaluation = True Else IsEditionEvaluation = False
            Dim temp_Report_Name As String = strReportName
            If ISEmpty(strQuery) Then Exit Function
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' Characters that a file name cannot hold are replaced by "_".
            If temp_Report_Name.Contains("/") Or temp_Report_Name.Contains("\") Or temp_Report_Name.Contains("|") Or temp_Report_Name.Contains("<") Or temp_Report_Name.Contains(">") Or temp_Report_Name.Contains("*") Or temp_Report_Name.Contains("?") Or temp_Report_Name.Contains(":") Or temp_Report_Name.Contains("""") Then
                temp_Report_Name = temp_Report_Name.Replace("/", "_")
                temp_Report_Name = temp_Report_Name.Replace("\", "_")
                temp_Report_Name = temp_Report_Name.Replace("|", "_")
                temp_Report_Name = temp_Report_Name.Replace("<", "_")
                temp_Report_Name = temp_Report_Name.Replace(">", "_")
                temp_Report_Name = temp_Report_Name.Replace("*", "_")
                temp_Report_Name = temp_Report_Name.Replace("?", "_")
                temp_Report_Name = temp_Report_Name.Replace(":", "_")
                temp_Report_Name = temp_Report_Name.Replace("""", "_")
            End If
            ' LastDBConnectedServerName and LastDBConnectedUseName start empty and are handed,
            ' after this call, to the Mailer constructor.
            GetPreviousSettings(LastDBConnectedServerName, LastDBConnectedUseName)
            ' The Mailer gets the file-safe name; its working folder and error log both come from
            ' CurrentPath.
            m_Mailer = New Mailer("Hyper-V Management Suite", "HyperVManagementSuite", "1.0", temp_Report_Name, CurrentPath("", True), CurrentPath("HyperVSuiteErrorLog.Log", True), IsEditionEvaluation, 10, LastDBConnectedServerName, LastDBConnectedUseName)
            ' By this point ':' and '/' have already become '_', so only '=' changes here. For
            ' example, "Mem=Low/VM" reaches the Mailer as "Mem=Low_VM" and appears in the header
            ' as "Mem-Low_VM".
            temp_Report_Name = temp_Report_Name.Replace(":", "-")
            temp_Report_Name = temp_Report_Name.Replace("/", "-")
            temp_Report_Name = temp_Report_Name.Replace("=", "-")
            m_Mailer.AddReportHeader("Report Name", temp_Report_Name)

            ' Each optional header is added only when its value is non-empty, and in this order.
            ' The labels keep their trailing spaces.
            If Not String.IsNullOrEmpty(ReportGeneratedDate) Then m_Mailer.AddReportHeader("Generated on", ReportGeneratedDate)
            If Not String.IsNullOrEmpty(strDomainName) Then m_Mailer.AddReportHeader("Domain ", strDomainName)
            If Not String.IsNullOrEmpty(strHostName) Then m_Mailer.AddReportHeader("Server ", strHostName)
            If Not String.IsNullOrEmpty(StrHostMachine) Then m_Mailer.AddReportHeader("Host Machine ", StrHostMachine)

            'Set the background color for VM Settings report
            If FrmVmSettings Then
                ' Keys are report section names and every value is the colour name "Bisque". When
                ' FrmVmSettings is False, ValueDictionary stays Nothing and Nothing is what both
                ' dialogs receive.
                ValueDictionary = New Dictionary(Of String, String)
                With ValueDictionary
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

            ' With the MDB back end, the dialog gets only the database file path. With any other
            ' back end, it also gets the auth mode, server name and credentials held by
            ' ADConnectionManager.
            If (ADConnectionManager.BackEndDatabase = DatabaseOption.MDB) Then
                shtMailOption = m_Mailer.ShowEmailDialogForMDB(strQuery, strDBFullPath, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, ValueDictionary)
            Else
                shtMailOption = m_Mailer.ShowEmailDialog(strQuery, ADConnectionManager.CurrentAuthMode, strDBFullPath, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, ADConnectionManager.SQLServerUserPassword, FrmVmSettings, Nothing, "Attributes", Nothing, Nothing, Nothing, False, ValueDictionary)
            End If
            ' Settings are saved only for dialog results Success or OK, and only when a sender
            ' address was entered.
            If (shtMailOption = EMailStaus.OK Or shtMailOption = EMailStaus.Success) AndAlso Not (String.IsNullOrEmpty(m_Mailer.FromAddress)) Then
                StoreConfigSettings(m_Mailer.SMTPServerName, m_Mailer.FromAddress)
            End If
            ' Reached whatever the dialog returned, so True means only that no exception occurred.
            blnValue = True

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "EmailReportViewerDataExUpdated")
            blnValue = False
        Finally
            ' Finally runs on both the success and the exception path, so the return value is set
            ' exactly once, here.
            m_Mailer = Nothing
            EmailReportViewerDataEXUpdated = blnValue
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-element array holding the bracketed table name for a resource and tab, with a
    ''' prefix from GetSQLTablesPrefixName for the given timestamp. For example, resource "Memory"
    ''' with tab "VM Info-VMMemConfig" gives "[" &amp; prefix &amp; "tblVMMemConfig]". Networking
    ''' and Summary each accept two tab names; every other resource accepts one.
    ''' </summary>
    Public ReadOnly Property GetWMITables(ByVal resourcename As String, ByVal tabname As String, ByVal TimeStampName As String) As String()
        Get
            On Error GoTo Proc_Err
            Dim arrTables As String() = Nothing
            Dim strShortTabName As String
            ' Takes the text after the first '-'. When there is no '-', InStr returns 0 and Mid
            ' starts at 1, so the whole tab name is used.
            strShortTabName = Mid(tabname, InStr(tabname, "-") + 1)
            Select Case resourcename
                Case "NetworkConfigurations"
                    Select Case strShortTabName
                        Case "VMConfiguration"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("NetworkConfigurations", TimeStampName) & "tblVMConfiguration]"}
                    End Select
                    ' If the resource matched but the tab did not, arrTables is still Nothing, so
                    ' Clone raises. The handler then logs the error and the property returns
                    ' Nothing.
                    Return CType(arrTables.Clone(), String())

                Case "Memory"
                    Select Case strShortTabName
                        Case "VMMemConfig"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Memory", TimeStampName) & "tblVMMemConfig]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "CurrentStatus"
                    Select Case strShortTabName
                        Case "VMCurrentStatus"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("CurrentStatus", TimeStampName) & "tblVMCurrentStatus]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "DVDDrive"
                    Select Case strShortTabName
                        Case "VMDVDDriveInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("DVDDrive", TimeStampName) & "tblVMDVDDriveInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "IntegrationServices"
                    Select Case strShortTabName
                        Case "VMIntegerationServicesInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("IntegrationServices", TimeStampName) & "tblIntegerationServices]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "HardDisk"
                    Select Case strShortTabName
                        Case "VMHardDiskInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("HardDisk", TimeStampName) & "tblVMHardDiskInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "Snapshots"
                    Select Case strShortTabName
                        Case "VMSnapshotsInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Snapshots", TimeStampName) & "tblVMSnapshotsInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "Replication"
                    Select Case strShortTabName
                        Case "VMReplicationInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Replication", TimeStampName) & "tblVMReplicationInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "Networking"
                    Select Case strShortTabName
                        Case "VMNetworkingStatus"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Networking", TimeStampName) & "tblVMNetworkingStatus]"}
                        Case "Advanced Features"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Networking", TimeStampName) & "tblAdvancedFeatures]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "Summary"
                    Select Case strShortTabName
                        Case "VMSummaryInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Summary", TimeStampName) & "tblVMSummaryInfo]"}
                        Case "Management"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Summary", TimeStampName) & "tblVMManagementInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

                Case "Processor"
                    Select Case strShortTabName
                        Case "VMProcessorInfo"
                            arrTables = New String() {"[" & GetSQLTablesPrefixName("Processor", TimeStampName) & "tblVMProcessorInfo]"}
                    End Select
                    Return CType(arrTables.Clone(), String())

            End Select
            ' A resource name matching no Case ends here, and the property returns Nothing.
            Exit Property

Proc_Err:
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "GetWMITables")
        End Get
    End Property

    ''' <summary>
    ''' Replaces everything before the first '-' with "VM Info". For example, "Memory-VMMemConfig"
    ''' becomes "VM Info-VMMemConfig". A blank name, a name without '-', or any error returns the
    ''' input unchanged.
    ''' </summary>
    Public Function GetDisplayTabNameFromInternalTabName(ByVal strTabName As String) As String
        On Error GoTo Proc_Err
        Dim shtPos As Short
        Dim strTmp, strShortTabCaption As String
        GetDisplayTabNameFromInternalTabName = strTabName

        If Not (ISEmpty(Trim(strTabName))) Then
            shtPos = InStr(strTabName, "-")
            ' A non-zero position counts as True, so this branch runs only when a '-' exists.
            If shtPos Then
                strTmp = Mid(strTabName, 1, shtPos - 1) : strShortTabCaption = Mid(strTabName, shtPos + 1)
                GetDisplayTabNameFromInternalTabName = "VM Info-" & strShortTabCaption
            End If
        End If
Proc_Exit:
        Exit Function
Proc_Err:
        WriteToLog(Err.Number, Err.Description, "mGlob", "GetDisplayTabNameFromInternalTabName")
        GetDisplayTabNameFromInternalTabName = strTabName
        Resume Proc_Exit

    End Function

    ''' <summary>
    ''' Creates scan profile from favorites
    ''' </summary>
    ''' <returns>True if success</returns>
    ''' <remarks></remarks>
    Public Function CreateScanProfileFromFavorites() As Boolean
        ' The result stays False unless a profile is actually created. An empty tblFavorites, a
        ' failed connection, a failed Initialize or an error each return False, and in every one
        ' of these cases the favorites table is left as it was.
        On Error GoTo Proc_Err
        Dim shtCnt As Integer
        Dim ScanProfile As HyperVSuiteDomainScanner.ScanProfile
        Dim strLogfilePath, strDBFullPath As String
        Dim obj_Conn, obj_Rs As Object
        Dim arrScanProfile As String() = Nothing
        obj_Conn = Nothing
        obj_Rs = Nothing
        CreateScanProfileFromFavorites = False

        Dim bValue As Boolean = False

        Dim result As Boolean = False

        strDBFullPath = CurrentPath("HyperVInfo.src", True)

        obj_Conn = CreateObject("ADODB.Connection")
        If OpenConnection(obj_Conn, strDBFullPath) Then
            obj_Rs = CreateObject("ADODB.Recordset")
            ' A client-side cursor makes RecordCount accurate, and the ReDim below depends on that
            ' count to size the array.
            obj_Rs.CursorLocation = 3 'ADODB.CursorLocationEnum.adUseClient
            If OpenRecordSet(obj_Rs, "SELECT [Host Name] from [tblFavorites]", obj_Conn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) = True Then
                If Not obj_Rs.EOF Then
                    ' Sized to the row count, so three favorites fill indices 0 to 2. bValue is
                    ' set only when at least one row exists, and it gates both the profile
                    ' creation and the array release.
                    ReDim arrScanProfile(obj_Rs.recordcount - 1)
                    bValue = True
                    shtCnt = 0
                End If

                Do While Not obj_Rs.EOF
                    arrScanProfile(shtCnt) = obj_Rs("Host Name").Value
                    shtCnt = shtCnt + 1
                    obj_Rs.MoveNext()
                Loop

            End If
        End If
        If bValue Then
            ScanProfile = New HyperVSuiteDomainScanner.ScanProfile

            ' Initialize receives the application folder, the error log path and a version string.
            ' If it fails, result stays False.
            If ScanProfile.Initialize(CurrentPath(Nothing, True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") Then
                ' Creates a new profile named "Favorites" of the selected-computer-list type from
                ' the collected host names.
                result = ScanProfile.CreateProfileFromComputerList("Favorites", HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, HyperVSuiteDomainScanner.ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew, arrScanProfile)
            End If
            ' Zap runs only when the profile was created.
            If result Then Zap("tblFavorites", strDBFullPath)

        End If

Proc_Exit:
        ' Both the normal path and the error path, through Resume Proc_Exit, pass here, so the
        ' connection and recordset are closed either way.
        CloseConnection(obj_Conn)
        CloseRecordset(obj_Rs)

        ScanProfile = Nothing
        If bValue Then arrScanProfile = Nothing
        CreateScanProfileFromFavorites = result
        Exit Function

Proc_Err:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "CreateScanProfileFromFavorites")
        Resume Proc_Exit
    End Function


End Module
End Namespace
