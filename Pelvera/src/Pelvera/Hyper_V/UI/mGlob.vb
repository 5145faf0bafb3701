' Keeps UI-wide state and helpers shared by the Hyper-V forms: a data handler instance, the
' connection manager, the chosen domain profile and domain, a check that required COM components
' can be created, readers of an XML database profile, and readers of rows in a custom property
' settings table. FindDatabase and FindEnumMode each parse the same "Database Details" table and
' use only its first matching row. GetConfigPaneSetting and GetStartupWizardSetting check
' ADConnectionManager.BackEndDatabase to choose between the MDB helpers
' (OpenConnection/OpenRecordSet) and the SQL helpers (OpenDBConnectionEx/OpenRecordsetEx). They
' then scan every row and release the recordset and connection in their Finally block.
Imports VB = Microsoft.VisualBasic
Imports System.IO

Imports Hyper_V_Suite_Reporter_Analyzer
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI

    Partial Public Module mGlob

#Region "     User Defined types"

#Region "     Constants"


        ''' <summary>
        ''' Passed as the source argument to every WriteToLog call in this module, so log entries
        ''' from these helpers share one source name.
        ''' </summary>
        Private Const LogSourceName As String = "HyperVManagementSuite-mMain"

        Public gblnSortColumn2 As Boolean
        Public Const HYPERV_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
        Public Const HYPERV_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"

#End Region

#End Region

#Region " Win32 API's "

        Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal p0 As Integer, ByRef p1 As APPBARDATA) As Integer
        Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
        ''' <summary>
        ''' SHBrowseForFolder returns an item ID list that the shell allocates; the Windows rule is
        ''' to read it with SHGetPathFromIDList and then release it with CoTaskMemFree.
        ''' </summary>
        Public Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)
        Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As Integer

        Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

        Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

        ''' <summary>
        ''' The two SendMessage declarations differ only in the type of lParam, so the compiler
        ''' picks one by whether a String or a Long is passed.
        ''' </summary>
        Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer

        Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer

        Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer

        Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer

        Declare Function ReleaseCapture Lib "user32" () As Integer

        Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
        Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer

#End Region

#Region "Variables "
        ''' <summary>
        ''' Created when the module is first used; the readers below call its DbName,
        ''' SingleSQLDbName and GetTableResName with "Filter" to locate the settings database and
        ''' table.
        ''' </summary>
        Public GObj_DataHandler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler
        ''' <summary>
        ''' The domain connections (credentials per domain), made by the splash's Initialize and
        ''' handed to every collector.
        ''' </summary>
        Public gobjConnectionMGR As Hyper_V_Suite_Common.ConnectionManager
        ''' <summary>
        ''' Both backing fields start empty rather than Nothing, so readers of DomainProfileName and
        ''' SelectedDomain get "" before any assignment.
        ''' </summary>
        Private _domainProfileName As String = String.Empty
        Private _selectedDomain As String = String.Empty

        Public Property DomainProfileName() As String
            Get
                Return _domainProfileName
            End Get
            Set(value As String)
                _domainProfileName = value
            End Set
        End Property

        Public Property SelectedDomain() As String
            Get
                Return _selectedDomain
            End Get
            Set(value As String)
                _selectedDomain = value
            End Set
        End Property

#End Region

#Region " Function Get Required Component for Main Form "

        ''' <summary>
        ''' Tries to create an instance of each listed ProgID and returns True only when every
        ''' creation succeeds. When any fails, the collected report is appended to
        ''' HyperVSuiteErrorLog.Log and also shown in a message box.
        ''' </summary>
        Public Function CheckRequiredDlls() As Boolean

            ' Lets CreateObject fail without throwing, so the loop reaches every ProgID and reads
            ' each failure from Err.
            On Error Resume Next

            Dim li_Counter As Short
            Dim li_FileFreeFile As Short
            Dim lobj_Object As Object
            Dim lstr_ERR_List As String
            Dim lblnErrorOcc As Boolean
            Dim larr_DllAndOcx As Object

            larr_DllAndOcx = New Object() { _
                            "ADODB.Connection", _
                            "ADOX.Catalog", _
                            "ADODB.Recordset", _
                            "HyperVSuiteAuditorRPT.ARKStandardReports", _
                            "HyperVSuiteSupport.ARKInfo", _
                            "HyperVDomainScannerHelper.ScanProfileHelper"}
            ' Starts True and is set to False on the first failure, so True here means every
            ' object was created.
            lblnErrorOcc = True

            lstr_ERR_List = _
                    "Date: " & VB.Now & vbNewLine & _
                    "The following dll(s)/ocx(s) not found/not registered properly" & vbNewLine & vbNewLine

            For li_Counter = 0 To UBound(larr_DllAndOcx)
                ' Clearing first keeps an earlier item's error number from marking the next item
                ' as failed.
                Err.Clear()
                lobj_Object = CreateObject(larr_DllAndOcx(li_Counter), "")

                If Err.Number Then
                    lblnErrorOcc = False

                    If larr_DllAndOcx(li_Counter) <> "VSSUserCtrl.VSSProgBar" Then
                        ' The name is cut after its first dot and "dll" is appended; for
                        ' "ADODB.Connection" failing with error 429 the line reads "ADODB.dll -
                        ' 1AD - " followed by the description.
                        lstr_ERR_List = lstr_ERR_List & Left(larr_DllAndOcx(li_Counter), InStr(larr_DllAndOcx(li_Counter), ".")) & "dll - " & Hex(Err.Number) & " - " & Err.Description & vbNewLine

                    Else
                        ' This branch writes the error number in decimal, while the branch above
                        ' writes it in hex.
                        lstr_ERR_List = lstr_ERR_List & Left(larr_DllAndOcx(li_Counter), InStr(larr_DllAndOcx(li_Counter), ".")) & "OCX - " & Err.Number & " - " & Err.Description & vbNewLine
                    End If
                End If
                ' Drops the reference before the next ProgID, so each created instance is held for
                ' only one iteration.
                lobj_Object = Nothing
            Next

            If lblnErrorOcc = False Then
                ' FreeFile returns the next unused file number; appending keeps earlier report
                ' entries in the log file.
                li_FileFreeFile = FreeFile()
                FileOpen(li_FileFreeFile, CurrentPath("HyperVSuiteErrorLog.Log", True), OpenMode.Append)
                PrintLine(li_FileFreeFile, lstr_ERR_List)
                FileClose(li_FileFreeFile)
                MsgBox(lstr_ERR_List, MsgBoxStyle.OkOnly, "HyperVManagementSuite - Error")
            End If

            CheckRequiredDlls = lblnErrorOcc

        End Function

#End Region

        Public ReportTreeView As New System.Windows.Controls.TreeView
        Public ReportTab As New System.Windows.Controls.TabControl
        Public IsFirstTimeLoad As Boolean = False

#Region "Get DataBase file path"

        ''' <summary>
        ''' Reads the XML profile into a DataSet and fills the ByRef outputs from the first
        ''' "Database Details" row whose DATABASE value passes the filter. It returns that database
        ''' value, or "" when the file is missing, holds no tables, has no matching row, or parsing
        ''' fails. Outputs are not touched when no row matches.
        ''' </summary>
        Public Function FindDatabase(FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String, ByRef IsMUltipleDb As Boolean) As [String]

            Dim strdatabase As String = String.Empty
            Dim GO_DatabasePathProfile As New DataSet("DATABASEPROFILE")

            Try
                If File.Exists(FilePath) Then

                    GO_DatabasePathProfile.ReadXml(FilePath)

                    If GO_DatabasePathProfile.Tables.Count > 0 Then

                        Dim rows As DataRow() = GO_DatabasePathProfile.Tables("Database Details").[Select]("[DATABASE]" & "<>" & Quotes(""))

                        For Each LO_Row As DataRow In rows
                            strdatabase = LO_Row("DATABASE").ToString()
                            ' CBool accepts only text such as "True" or "False"; any other text
                            ' throws into the Catch. strdatabase is already set by then, so the
                            ' name is still returned while the later outputs keep their old
                            ' values.
                            blnIsWindows = CBool(LO_Row("Iswindows").ToString())
                            strSQLServerName = LO_Row("SQLServerName").ToString()
                            strSQlServerUserName = LO_Row("SQLServerUserName").ToString()
                            ' More than five columns is taken to mean the
                            ' IsSingleDatabaseSupported column is present. A profile with five
                            ' columns leaves IsMUltipleDb at True.
                            If GO_DatabasePathProfile.Tables("Database Details").Columns.Count > 5 Then
                                IsMUltipleDb = CBool(LO_Row("IsSingleDatabaseSupported").ToString())
                            Else
                                IsMUltipleDb = True
                            End If
                            Exit For
                        Next
                    End If
                End If

            Catch exp As Exception
                ' Err.Number and Err.Description are filled from the caught exception by the
                ' Visual Basic runtime, so the log gets that exception's details.
                WriteToLog(Err.Number, Err.Description, LogSourceName, "FindDatabase")
            End Try

            Return strdatabase

        End Function

        ''' <summary>
        ''' Reads the same profile table as FindDatabase but takes only EnumMode from the first
        ''' matching row. It returns True only after EnumMode has been assigned. A missing file, a
        ''' missing column or a failed conversion returns False.
        ''' </summary>
        Public Function FindEnumMode(FilePath As String, ByRef EnumMode As Integer) As Boolean

            Dim strdatabase As String = String.Empty
            Dim GO_DatabasePathProfile As New DataSet("DATABASEPROFILE")
            Dim _IsExist As Boolean = False

            Try
                If File.Exists(FilePath) Then

                    GO_DatabasePathProfile.ReadXml(FilePath)

                    If GO_DatabasePathProfile.Tables.Count > 0 Then

                        Dim rows As DataRow() = GO_DatabasePathProfile.Tables("Database Details").[Select]("[DATABASE]" & "<>" & Quotes(""))

                        For Each LO_Row As DataRow In rows
                            strdatabase = LO_Row("DATABASE").ToString()
                            ' The cell is converted implicitly to Integer. A non-numeric value
                            ' throws before _IsExist is set, so the function returns False.
                            EnumMode = LO_Row("EnumMode")
                            _IsExist = True
                            Exit For
                        Next
                    End If
                End If

            Catch exp As Exception
                WriteToLog(Err.Number, Err.Description, LogSourceName, "FindEnumMode")
            End Try

            Return _IsExist

        End Function


        ''' <summary>
        ''' No return type is declared, so the Boolean result is returned as Object. A server name
        ''' is always required. Windows authentication needs nothing more. SQL authentication needs
        ''' both a user name and a password, so ("SRV", False, "sa", "") returns False.
        ''' </summary>
        Public Function IsValidDBInputs(Servername As String, IsWindows As Boolean, Username As String, password As String)

            Dim _result As Boolean = False

            Try

                If String.IsNullOrEmpty(Servername) Then

                Else

                    If IsWindows = False Then

                        If String.IsNullOrEmpty(Username) Then

                        Else
                            If String.IsNullOrEmpty(password) Then

                            Else
                                _result = True
                            End If
                        End If
                    Else
                        _result = True

                    End If

                End If

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, LogSourceName, "IsValidDBInputs")

            End Try

            Return _result

        End Function

#End Region

#Region "Read Config Pane"

        ''' <summary>
        ''' Opens the "Filter" database on the current backend and scans every
        ''' tblCustomPropertySettings row. The ShowConfigPane value goes to strShowActionPane and
        ''' the EnumMode value to strAutoHideMode. It returns True when at least one row was read,
        ''' even if neither name matched.
        ''' </summary>
        Public Function GetConfigPaneSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "") As Boolean

            Dim bRet As Boolean
            Dim lobj_Connection, lobj_RecordSet As Object
            Dim blnRecOpen As Boolean
            Dim lblnConnected As Boolean
            lobj_Connection = Nothing
            lobj_RecordSet = Nothing
            blnRecOpen = False
            lblnConnected = False


            Try

                ' Only the MDB path creates the ADODB objects here; the SQL path leaves them to
                ' OpenDBConnectionEx and OpenRecordsetEx.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                    lobj_Connection = CreateObject("ADODB.Connection", "")
                    lobj_RecordSet = CreateObject("ADODB.Recordset", "")
                    lblnConnected = OpenConnection(lobj_Connection, GObj_DataHandler.DbName("Filter"))
                Else

                    lblnConnected = OpenDBConnectionEx(lobj_Connection, GObj_DataHandler.SingleSQLDbName("Filter"))

                End If

                If lblnConnected Then
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        blnRecOpen = OpenRecordSet(lobj_RecordSet, "Select * from tblCustomPropertySettings", lobj_Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)

                    Else
                        ' The SQL table name is GetSQLTablesName(), then
                        ' GetTableResName("Filter"), then "tblCustomPropertySettings", all inside
                        ' one pair of brackets.
                        blnRecOpen = OpenRecordsetEx(lobj_Connection, lobj_RecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")

                    End If
                    If blnRecOpen Then
                        Do While Not lobj_RecordSet.EOF()

                            ' Names other than the two cases are skipped. If a name appears in
                            ' more than one row, the last row's value is the one kept.
                            Select Case lobj_RecordSet("Property Name").Value

                                Case "ShowConfigPane"
                                    strShowActionPane = lobj_RecordSet("Property Value").Value

                                Case "EnumMode"

                                    strAutoHideMode = lobj_RecordSet("Property Value").Value

                            End Select
                            lobj_RecordSet.MoveNext()
                            ' Set on each row read, so an empty recordset leaves bRet False.
                            bRet = True
                        Loop

                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            CloseRecordset(lobj_RecordSet, True)
                        Else
                            CloseRecordsetEx(lobj_RecordSet)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(lobj_Connection)
                    Else
                        CloseDBConnectionEx(lobj_Connection)
                    End If
                End If

            Catch exp As Exception

                ' The exception is neither logged nor rethrown; callers only see False, and any
                ' output already assigned keeps its value.
                bRet = False
            Finally

                ' Finally runs on every path, so the close helpers run here even after the inline
                ' close above has already run on the success path.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(lobj_RecordSet, True)
                Else
                    CloseRecordsetEx(lobj_RecordSet)
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(lobj_Connection)
                Else
                    CloseDBConnectionEx(lobj_Connection)
                End If
            End Try

            Return bRet
        End Function

        ''' <summary>
        ''' Follows the same open, scan and close sequence as GetConfigPaneSetting, but reads only
        ''' the "Startup" property into strShowActionPane. strAutoHideMode is never assigned, so it
        ''' keeps whatever value the caller passed in.
        ''' </summary>
        Public Function GetStartupWizardSetting(Optional ByRef strShowActionPane As String = "", Optional ByRef strAutoHideMode As String = "") As Boolean

            Dim bRet As Boolean
            Dim lobj_Connection, lobj_RecordSet As Object
            Dim blnRecOpen As Boolean
            Dim lblnConnected As Boolean
            lobj_Connection = Nothing
            lobj_RecordSet = Nothing
            blnRecOpen = False
            lblnConnected = False


            Try

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                    lobj_Connection = CreateObject("ADODB.Connection", "")
                    lobj_RecordSet = CreateObject("ADODB.Recordset", "")
                    lblnConnected = OpenConnection(lobj_Connection, GObj_DataHandler.DbName("Filter"))
                Else

                    lblnConnected = OpenDBConnectionEx(lobj_Connection, GObj_DataHandler.SingleSQLDbName("Filter"))

                End If

                If lblnConnected Then
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        blnRecOpen = OpenRecordSet(lobj_RecordSet, "Select * from tblCustomPropertySettings", lobj_Connection, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)

                    Else
                        blnRecOpen = OpenRecordsetEx(lobj_Connection, lobj_RecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & GObj_DataHandler.GetTableResName("Filter") & "tblCustomPropertySettings]")

                    End If
                    If blnRecOpen Then
                        Do While Not lobj_RecordSet.EOF()

                            Select Case lobj_RecordSet("Property Name").Value

                                Case "Startup"
                                    strShowActionPane = lobj_RecordSet("Property Value").Value

                            End Select
                            lobj_RecordSet.MoveNext()
                            ' As in GetConfigPaneSetting, True means at least one row was read,
                            ' not that a "Startup" row was found.
                            bRet = True
                        Loop

                        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                            CloseRecordset(lobj_RecordSet, True)
                        Else
                            CloseRecordsetEx(lobj_RecordSet)
                        End If

                    End If
                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseConnection(lobj_Connection)
                    Else
                        CloseDBConnectionEx(lobj_Connection)
                    End If
                End If

            Catch exp As Exception

                ' Exceptions are swallowed here as well; the Finally block below still releases
                ' the recordset and connection.
                bRet = False
            Finally

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(lobj_RecordSet, True)
                Else
                    CloseRecordsetEx(lobj_RecordSet)
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(lobj_Connection)
                Else
                    CloseDBConnectionEx(lobj_Connection)
                End If
            End Try

            Return bRet
        End Function
#End Region

    End Module

End Namespace
