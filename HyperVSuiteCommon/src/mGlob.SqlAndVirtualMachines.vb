' Provides the shared database and Hyper-V WMI helpers of the mGlob module. GetDomainList can
' clear the domain and server tables for the current enumeration mode. If the domain table is then
' empty, it asks a late-bound COM object or ADConnectionManager to fill it again. The SQL helpers
' build connection strings from the same ADConnectionManager settings (backend, auth mode, server,
' credentials). Each opener is paired with its closer: OpenDBConnectionEx with
' CloseDBConnectionEx, and OpenSQLConnection with CloseSQLConnection. The WMI functions query
' Msvm_ComputerSystem to translate between a VM's display name (ElementName) and its identifier
' (Name), or to list a host's VMs.
Option Explicit On

Imports Microsoft.Win32
Imports System.Text

Imports ZalvaVik
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports WinPelvera


Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Collections

Imports System.Management

Partial Public Module mGlob
#Region "Database Queries"

    ' Added to get Domainlist form MDB.


#End Region

    ''' <summary>
    ''' This function will read to correct database table based on informtion specified.
    ''' </summary>
    ''' <param name="strDatabasePathName">Name of the database</param>
    ''' <param name="blnRefreshList">Refresh with the latest list from APDB</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDomainList(ByVal strDatabasePathName As String, ByVal blnRefreshList As Boolean) As Boolean
        ' Any runtime error jumps to err_Renamed, which logs it, closes any recordset and
        ' connection opened here, and resumes at exit_Renamed. The function then keeps whatever
        ' return value it had, normally False.
        On Error GoTo err_Renamed

        Dim strQuery As String = String.Empty
        ' The result is True only when the domain table was found empty and a repopulation was
        ' started. An already populated table leaves the result False.
        GetDomainList = False
        ' domdb and domrs start as Nothing, before any statement that can fail, so the error
        ' handler can test and close them safely.
        Dim domdb As Object = Nothing
        Dim domrs As Object = Nothing
        Dim objDetectRoot As Object
        ' Has to be returned during error condition, hence outside.

        If Not (ISEmpty(strDatabasePathName)) Then
            ' A refresh clears both the domains table and the servers table of the active
            ' enumeration mode. The HasData check below then finds the domains table empty and
            ' repopulates it.
            If blnRefreshList Then

                ' MDB uses plain table names through Zap. SQL builds bracketed names from the
                ' GetSQLTablesName prefix; for example, a prefix "P" in browser mode gives
                ' "[PMainDBtblDomains]".
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then ' Delimiting other than SQL DB.
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        Call Zap("tblDomains", strDatabasePathName)
                        Call Zap("tblServers", strDatabasePathName)
                    Else
                        Call Zap("tblADDomains", strDatabasePathName)
                        Call Zap("tblADServers", strDatabasePathName)
                    End If
                Else
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]", strDatabasePathName)
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblServers]", strDatabasePathName)
                    Else
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]", strDatabasePathName)
                        Call ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", strDatabasePathName)
                    End If
                End If
            End If


            ' The query reads the same domains table that the refresh step cleared, so a refresh
            ' always leads to the empty-table branch below.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then ' Delimiting other than SQL DB.
                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    strQuery = NTFS_MDB_DOMAIN_QUERY
                Else
                    strQuery = "Select * from [tblADDomains]"
                End If
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then ' This is to check SQL restriction.
                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains]"
                Else
                    strQuery = "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADDomains]"
                End If
            End If


            ' Repopulation happens only when the query returns no rows. Existing data is left
            ' untouched.
            If Not (HasData(strQuery, strDatabasePathName)) Then
                ' Late binding means these property and method names are resolved only at run
                ' time; a misspelling fails there and is caught by the error handler.
                objDetectRoot = CreateObject("HyperVSuiteSupport.ARKInfo")
                objDetectRoot.ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then ' Delimiting other than SQL DB.
                    objDetectRoot.IsMDB = True
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then ' This is to check SQL restriction.
                    objDetectRoot.IsMDB = False
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        ' The condition 1=2 matches no rows, so the recordset carries only the
                        ' table's columns. It is handed to the COM object for browser-mode SQL
                        ' filling. If it cannot be opened, the function leaves early and returns
                        ' False.
                        If Not (GetSQLRecordSet(domdb, domrs, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & "MainDBtblDomains] where 1=2")) Then
                            Exit Function
                        Else
                            objDetectRoot.rsSQLConnct = domrs
                        End If
                    End If
                End If
                ' Browser-service mode fills the table through the COM object. Any other mode
                ' delegates to ADConnectionManager.ShowStatusForDomainEnumeration.
                If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                    objDetectRoot.GetDomainList(strDatabasePathName)
                Else
                    ADConnectionManager.ShowStatusForDomainEnumeration()
                End If

                ' Specific to SQL operation.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then ' This is to check SQL restriction.
                    ' Only the browser-mode SQL path opened domdb and domrs above, so only that
                    ' path closes them here.
                    If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
                        Call CloseRecordsetEx(domrs)
                        Call CloseDBConnectionEx(domdb)
                    End If
                End If
                GetDomainList = True
            End If

        End If

exit_Renamed:
        ' Releases the COM object reference on both the normal and the error exit.
        objDetectRoot = Nothing

        Exit Function

err_Renamed:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetDomainList")
        ' domrs is checked here, while CloseDBConnectionEx tests domdb for Nothing itself.
        If domrs IsNot Nothing Then Call CloseRecordsetEx(domrs)
        Call CloseDBConnectionEx(domdb)
        Resume exit_Renamed

    End Function

    ''' <summary>
    ''' Searches for a backslash starting at position 3, which skips the leading "\\". For
    ''' "\\SRV01\share" the backslash is at 8, so Mid(path, 3, 5) gives "SRV01". "\\SRV01" alone has
    ''' no later backslash, so the function returns False and strComputerName is left unchanged.
    ''' </summary>
    Public Function GetComputerNameFromUncPath(ByVal strUncpath As String, ByRef strComputerName As String) As Boolean
        Dim sServerNamePosition As Short
        sServerNamePosition = CShort(InStr(3, strUncpath, "\"))
        If sServerNamePosition > 0 Then
            strComputerName = Mid(strUncpath, 3, sServerNamePosition - 3)
            GetComputerNameFromUncPath = True
        End If
exit_Renamed:
        Exit Function
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetServerNameFromUncPath")
        GetComputerNameFromUncPath = False
        Resume exit_Renamed
    End Function


    ''' <summary>
    ''' To verify whether string is null or empty. 
    ''' </summary>
    ''' <param name="strName">string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ISEmpty(ByVal strName As String) As Boolean
        'If the string can be scanned after trim, then the string is not null.
        If Trim(strName) = "" Then
            ' VB's Trim turns Nothing into an empty string, so a Nothing argument counts as empty,
            ' just like "" or "   ".
            ISEmpty = True
        Else
            ISEmpty = False
        End If
    End Function


    ''' <summary>
    ''' Chooses the conversion from ConversionEnum and returns Nothing for an unmatched value. A
    ''' Nothing input throws on the case conversions.
    ''' </summary>
    Private Function ConvertString(ByVal s As String, ByVal conversionType As ConversionEnum) As String
        If conversionType = ConversionEnum.TOLowerCase Then
            Return s.ToLower()
        ElseIf conversionType = ConversionEnum.ToUpperCase Then
            Return s.ToUpper()
        ElseIf conversionType = ConversionEnum.ToUnicode Then
            Dim b As Byte() = Encoding.Unicode.GetBytes(s)
            Dim toBytes As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.[Default], System.Text.Encoding.Unicode, b)
            Return Encoding.Unicode.GetString(toBytes)
        ElseIf conversionType = ConversionEnum.FromUniCode Then
            ' Encodes with code page 1252, one byte per character, then reads those bytes as
            ' UTF-16. Each pair of input characters becomes one output character.
            Dim toBytes As Byte() = Encoding.GetEncoding(1252).GetBytes(s)
            Return Encoding.Unicode.GetString(toBytes)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value stored under propertyName in the installer's .InstallState file beside the
    ''' executable. If the file or key is missing, or reading fails, it returns a default folder
    ''' under CommonApplicationData. A description of the failure is kept only in strData.
    ''' </summary>
    Public Function RetrieveDataFromInstallState(propertyName As String) As String

        Dim strData As String = String.Empty
        Dim strCQDataPath As String = String.Empty
        Dim strInstallStateFilePath As String = String.Empty
        Dim blnIsPropertyInstalled As Boolean
        Try
            strData = String.Empty
            ' The default is set first so that every path that finds no value returns it.
            strCQDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\Hyper-V Management Suite")

            strInstallStateFilePath = Path.Combine(Application.StartupPath, "HyperVManagementSuiteInstaller.InstallState")

            ' Check the installed state tree in the installation directory
            If File.Exists(strInstallStateFilePath) Then

                Dim fs As Stream = Nothing
                Dim sf As SoapFormatter = Nothing
                Dim savedStatesHashtable As Hashtable = Nothing
                blnIsPropertyInstalled = False

                Try
                    ' FileShare.None makes the open fail while another process holds the file. The
                    ' inner Catch handles that and falls back to the default path.
                    fs = New FileStream(strInstallStateFilePath, FileMode.Open, FileAccess.Read, FileShare.None)
                    sf = New SoapFormatter()
                    ' The installer state is a SOAP-serialized Hashtable. Nested installer states
                    ' are kept under "_reserved_nestedSavedStates" as an array of dictionaries,
                    ' and the first dictionary holding the key wins because of Exit For.
                    savedStatesHashtable = DirectCast(sf.Deserialize(fs), Hashtable)

                    If Not (savedStatesHashtable Is Nothing) And savedStatesHashtable.ContainsKey("_reserved_nestedSavedStates") Then
                        Dim collection As IDictionary() = DirectCast(savedStatesHashtable("_reserved_nestedSavedStates"), IDictionary())

                        If Not (collection Is Nothing) Then
                            For Each savedState As IDictionary In collection
                                If savedState.Contains(propertyName) Then
                                    strCQDataPath = savedState(propertyName).ToString()
                                    blnIsPropertyInstalled = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' When no nested state had the key, strCQDataPath still holds the default set
                    ' at the start.
                    If blnIsPropertyInstalled = False Then
                        strData = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", strInstallStateFilePath, propertyName)
                    End If
                Catch InnerExp As Exception
                    strData = InnerExp.Message
                    ' The default is restored because a failure may happen after strCQDataPath was
                    ' already changed.
                    strCQDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\Hyper-V Management Suite")
                Finally
                    ' Finally closes the stream on success and on failure, so the file is not left
                    ' locked.
                    If fs IsNot Nothing Then
                        fs.Close()
                        fs = Nothing
                    End If
                    sf = Nothing
                    savedStatesHashtable = Nothing
                End Try
            Else
                strData = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", strInstallStateFilePath)
                strCQDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\Hyper-V Management Suite")
            End If
        Catch Exp As Exception
            strData = Exp.Message
            strCQDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\Hyper-V Management Suite")
        End Try
        RetrieveDataFromInstallState = strCQDataPath
    End Function



    ''' <summary>
    ''' Builds a SQL table name as the GetSQLTablesName prefix, then TimeStamp, then a suffix chosen
    ''' by report name. For example, prefix "P", TimeStamp "T1" and "Memory" give "PT1VMMemConfig".
    ''' An unknown report adds no suffix. The function is declared without a return type, so it
    ''' returns Object. It returns "" when the backend is not SQL or when an exception is logged.
    ''' </summary>
    Public Function GetSQLTablesPrefixName(ByVal ReportName As String, ByVal TimeStamp As String)

        Dim strTableSQlName As String = String.Empty
        Dim strTablePrefix As String = String.Empty


        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                Select Case ReportName
                    Case "NetworkConfigurations"
                        strTablePrefix = "VMNetConfig"
                    Case "Memory"
                        strTablePrefix = "VMMemConfig"
                    Case "CurrentStatus"
                        strTablePrefix = "VMCurrentStatus"
                    Case "IntegrationServices"
                        strTablePrefix = "VMIntegerationServicesInfo"
                    Case "HardDisk"
                        strTablePrefix = "VMHardDiskInfo"
                    Case "Snapshots"
                        strTablePrefix = "VMSnapshotsInfo"
                    Case "Networking"
                        strTablePrefix = "VMNetworkingStatus"
                    Case "Replication"
                        strTablePrefix = "VMReplicationInfo"
                    Case "Summary"
                        strTablePrefix = "VMSummaryInfo"
                    Case "Processor"
                        strTablePrefix = "VMProcessorInfo"
                    Case "EnvironmentInfos"
                        strTablePrefix = "SystemEnvironInfo"
                    Case "DVDDrive"
                        strTablePrefix = "VMDVDDriveInfo"
                    Case "Domains"
                        strTablePrefix = DOM_DB
                    Case "Enumerator"
                        strTablePrefix = ENUMERATOR_DB
                    Case Else
                        strTablePrefix = ""
                End Select

                ' Scheduled runs replace every report suffix with "Info", so "Memory" in the
                ' example above gives "PT1Info".
                If IsSchedule = True Then
                    strTablePrefix = "Info"
                End If

                strTableSQlName = CStr(ADConnectionManager.GetSQLTablesName() & TimeStamp & IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.SQL, strTablePrefix, ""))
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetReportsSQLTablesPrefixName")
        End Try

        GetSQLTablesPrefixName = strTableSQlName
    End Function

    ''' <summary>
    ''' Escapes a value for use inside a single-quoted WQL string literal.
    ''' </summary>
    Private Function EscapeWqlString(ByVal strValue As String) As String
        ' Nothing passes through unchanged. Backslashes are escaped before quotes, so the
        ' backslash added for each quote is not doubled again: O'B\X becomes O\'B\\X.
        If strValue Is Nothing Then Return Nothing
        Return strValue.Replace("\", "\\").Replace("'", "\'")
    End Function

    Public Function VirtualMachineGUID(ByVal strVMName As String, ByVal msc As System.Management.ManagementScope) As String
        VirtualMachineGUID = String.Empty
        Try

            ' ElementName is the VM's display name, and the function returns that VM's Name
            ' property. If several VMs share the display name, the last one enumerated wins. No
            ' match, or an error that is logged, returns "".
            Dim objQuery As New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" + EscapeWqlString(strVMName) + "'")
            Dim objSearcher As New ManagementObjectSearcher(msc, objQuery)
            Dim objResults As ManagementObjectCollection
            objResults = objSearcher.Get()

            For Each moReturn As Management.ManagementObject In objResults
                VirtualMachineGUID = moReturn.GetPropertyValue("Name").ToString()
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "VirtualMachineGUID")
        End Try

    End Function

    Public Function GetVirtualMachineNameFromGUID(ByVal GUID As String, ByVal msc As ManagementScope) As String
        GetVirtualMachineNameFromGUID = String.Empty
        Try

            ' This is the reverse lookup: it matches on Name and returns ElementName. The last
            ' match wins, and no match or a logged error returns "".
            Dim objQuery As New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where Name='" + EscapeWqlString(GUID) + "'")
            Dim objSearcher As New ManagementObjectSearcher(msc, objQuery)
            Dim objResults As ManagementObjectCollection
            objResults = objSearcher.Get()

            For Each moReturn As Management.ManagementObject In objResults
                GetVirtualMachineNameFromGUID = moReturn.GetPropertyValue("ElementName").ToString()
            Next

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetVirtualMachineNameFromGUID")
        End Try


    End Function

    ''' <summary>
    ''' Returns the display names of a host's VMs and never returns Nothing. On any failure the
    ''' error is logged and the names gathered so far, possibly none, are returned.
    ''' </summary>
    Public Function GetVMList(ByVal strComp As String, ByVal strUser As String, ByVal strPwd As String) As List(Of String)

        Dim vmNames As List(Of String) = New List(Of String)()

        Dim sPath As ManagementPath = Nothing
        Dim scope As ManagementScope = Nothing
        Try
            Dim options As ConnectionOptions = New ConnectionOptions()
            options.Username = strUser
            options.Password = strPwd

            ' WMI rejects explicit credentials on a local connection, so the local machine gets a
            ' scope without ConnectionOptions. A remote host gets the user name and password.
            If String.Equals(strComp, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                Dim sWinVersion As String = GetWindowsVersion(strComp, strUser, strPwd)

                ' Windows versions starting with "6.0" or "6.1" use the older root\virtualization
                ' namespace. Every later version uses root\virtualization\v2.
                If sWinVersion.StartsWith("6.0") Or sWinVersion.StartsWith("6.1") Then
                    scope = New ManagementScope("\\" & strComp & "\root\virtualization")
                Else
                    scope = New ManagementScope("\\" & strComp & "\root\virtualization\v2")
                End If
            Else
                Dim sWinVersion As String = GetWindowsVersion(strComp, strUser, strPwd)

                If sWinVersion.StartsWith("6.0") Or sWinVersion.StartsWith("6.1") Then
                    sPath = New Management.ManagementPath("\\" & strComp & "\root\virtualization")
                Else
                    sPath = New Management.ManagementPath("\\" & strComp & "\root\virtualization\v2")
                End If

                scope = New ManagementScope(sPath, options)
            End If
            scope.Connect()

            Dim computerSystemClass As Management.ManagementClass = New Management.ManagementClass("Msvm_ComputerSystem")
            computerSystemClass.Scope = scope

            Dim mObjectCollection As Management.ManagementObjectCollection
            mObjectCollection = computerSystemClass.GetInstances
            If mObjectCollection.Count <> 0 Then
                For Each computerSystem As Management.ManagementObject In computerSystemClass.GetInstances()
                    ' Msvm_ComputerSystem also returns the host itself, with the caption "Hosting
                    ' Computer System". Skipping it leaves only the VMs.
                    If Not computerSystem("Caption") = "Hosting Computer System" Then
                        vmNames.Add(computerSystem("ElementName").ToString())
                    End If
                Next
            End If

        Catch exp As Exception
            WriteToLog(Err.Number, strComp & Space(3) & exp.Message, "VMSettingReport", "GetVMState")
        Finally
        End Try
        Return vmNames
    End Function

    ''' <summary>
    ''' To verify the existence of the SQL Server. 
    ''' </summary>
    ''' <param name="strServerName">Server Name</param>
    ''' <param name="DatabaseName">Database Name</param>
    ''' <param name="iAuthMode">Authentication mode. 0 imples Windows authentication and 1 implies SQL password</param>
    ''' <param name="strUserName">Name of the SQL user account</param>
    ''' <param name="strPassword">Password of the SQL account</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckSQLExistence(ByVal strServerName As String, ByVal DatabaseName As String, Optional ByVal iAuthMode As Integer = 0, Optional ByVal strUserName As String = Nothing, Optional ByVal strPassword As String = Nothing) As Boolean
        ' Tests reachability by opening and closing an ADO connection to the Master catalog on
        ' strServerName. On failure it logs the error, shows a message box with the error number
        ' and text, and returns False.
        Dim errno2 As Integer
        Dim errdesc2 As String
        Dim objConnection As Object
        Dim strConnectionString As String = String.Empty
        Dim strSQLCatalog As String = String.Empty

        CheckSQLExistence = False
        objConnection = Nothing


        Try
            objConnection = CreateObject("ADODB.Connection")
            ' iAuthMode is compared with the AuthenticationMode values. A value matching neither
            ' leaves the connection string unset before the open is attempted.
            If iAuthMode = AuthenticationMode.SQLAuthentication Then 'If Authentication mode is SQL password
                objConnection.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master;User ID=" & strUserName & ";Password=" & strPassword
            ElseIf iAuthMode = AuthenticationMode.WindowsAuthentication Then 'If Authentication mode is Windows
                objConnection.ConnectionString = "Provider=sqloledb;Data Source=" & strServerName & ";Initial Catalog=Master;Integrated Security=SSPI"
            End If
            objConnection.open()
            objConnection.Close()
            CheckSQLExistence = True
        Catch exp As Exception
            errno2 = Err.Number
            errdesc2 = Err.Description
            CheckSQLExistence = False
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CheckSQLExistence")
            MessageBox.Show("Error occured while opening connection " + vbNewLine & errno2 & vbNewLine & errdesc2, "HyperVManagementSuite", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Function

    ''' <summary>
    ''' Opens an ADO.NET SqlConnection to strDatabaseName using the server and credentials from
    ''' ADConnectionManager. It does nothing and returns False unless the backend is SQL. The caller
    ''' owns the open connection and should release it with CloseSQLConnection.
    ''' </summary>
    Public Function OpenSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean

        ' ** Function :- OpenSQLConnection
        ' ** Params   :- objConnectionObject - Connection object that receives the opened connection.
        ' **             strDatabaseName - Name of the database to connect to.
        ' ** Returns  :- Boolean
        ' ** Called   :- All the classes and form module that uses SQL database.
        ' ** Calls    :- WriteToLog
        ' ** Remarks  :- This function opens data connection object that would be used for data 
        ' **             manipulation and extraction in SQL database.

        Dim strConnectionString As String = String.Empty ' Retains the connection string information.


        OpenSQLConnection = False

        Try

            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                ' This member is called to open No SQL database instance
                If ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                    ' Constructs the connection string to open SQL Server authentication based database
                    strConnectionString = "Data Source=" & ADConnectionManager.SQLServerName _
                                            & ";Initial Catalog=" & strDatabaseName _
                                            & ";User ID=" & ADConnectionManager.SQLServerUserName _
                                            & ";Password=" & ADConnectionManager.SQLServerUserPassword
                ElseIf ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                    ' Constructs the connection string to open windows authentication based database
                    strConnectionString = "Data Source=" & ADConnectionManager.SQLServerName _
                                            & ";Initial Catalog=" & strDatabaseName _
                                            & ";Integrated Security=SSPI"
                End If
                ' Make sure we set our connection object to an initial object 
                objConnectionObject = New SqlConnection(strConnectionString)
                ' If Open throws, the caller's reference still points to the new, unopened
                ' SqlConnection, and the function returns False.
                objConnectionObject.Open()
                OpenSQLConnection = (True)
            End If
        Catch exl As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "OpenSQLConnection")
            OpenSQLConnection = False
        Finally

        End Try

    End Function

    ' ** Function      :- CloseSQLConnection
    ' ** Params        :- objConnectionObject - The SQL connection to be closed.
    ' **                 SetNothing - Releases the connection object when True.
    ' ** Returns       :- Boolean
    ' ** Called        :- All the classes and form module that uses No SQL database.
    ' ** Calls         :- WriteToLog
    ' ** Remarks       :- This method is used to close the SQL connection , if it is alive.
    Public Function CloseSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean
        ' Returns True only when it actually closed an open connection. A Nothing or
        ' already-closed connection returns False.
        CloseSQLConnection = False

        Try
            ' Call the pre-req methods to close the open recordset and connection

            If objConnectionObject IsNot Nothing Then
                If objConnectionObject.State = ConnectionState.Open Then
                    objConnectionObject.Close()
                    CloseSQLConnection = True
                End If
            End If

        Catch el As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CloseSQLConnection")
            CloseSQLConnection = False
        Finally
            ' This runs in Finally and the parameter is ByRef, so SetNothing clears the caller's
            ' variable even when the close fails.
            If SetNothing Then
                objConnectionObject = Nothing
            End If
        End Try

    End Function

    ' ** Function      :- ZapSQLTable
    ' ** Params        :- 
    ' **                 Astr_TableName -String that has the name of the table to be deleted.
    ' **                 Astr_DbName - String that has the name of the database.
    ' **                 astrCondition -String that has condition to be validated if needed.
    ' ** Returns       :- Boolean
    ' ** Called        :- From multiple form and modules that has the role of diligent database queries.
    ' ** Calls         :- OpenDBConnectionEx, CloseDBConnectionEx
    ' ** Remarks       :- This method opens conncection with the database specified and executes delete query that 
    ' **                 would delete the contents of the table in the Database (SQL) specified.
    Public Function ZapSQLTable(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean

        ' Deletes rows through a late-bound ADO connection from OpenDBConnectionEx, treating
        ' Astr_DbName as the catalog. A non-empty condition adds a WHERE clause: ("[T]", "DB",
        ' "ID=5") runs "Delete from [T] Where ID=5". An empty condition empties the table. It
        ' returns False when the connection cannot be opened, for example when the backend is not
        ' SQL.
        Dim objDBSrc As Object
        ZapSQLTable = False
        objDBSrc = Nothing


        Try
            If OpenDBConnectionEx(objDBSrc, Astr_DbName) Then

                ' adExecuteNoRecords tells ADO the command returns no rows, so no recordset is
                ' built.
                objDBSrc.Execute("Delete from " & Astr_TableName _
                                    & IIf(Len(astrCondition) > 0, " Where " & astrCondition, "") _
                                    , , adExecuteNoRecords)
                ZapSQLTable = True
            End If
            ' The connection is closed on the success path and again in Catch, so an exception
            ' from Execute still releases it.
            CloseDBConnectionEx(objDBSrc)

        Catch exl As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "ZapSQLTable")
            CloseDBConnectionEx(objDBSrc)

        End Try

    End Function

    ' ** Function      :- OpenDBConnectionEx
    ' ** Params        :- 
    ' **                 objCnSrc - Object that would be ref and val containing database connection
    ' **                 strDestDBId - String that contains the name of the Database . 
    ' ** Returns       :- Boolean
    ' ** Called        :- All the classes and form module that uses database.
    ' ** Remarks       :- This method is to open the database connection based on the database type.

    Public Function OpenDBConnectionEx(ByRef objCnSrc As Object, ByVal strDestDBId As String) As Boolean

        Dim strErrDesc As String
        Dim strConnectionString As String = String.Empty
        Dim strSQLCatalog As String = String.Empty
        Dim iErrNumber As Integer

        OpenDBConnectionEx = False
        ' The ByRef argument is reset first, so a non-SQL backend hands the caller Nothing
        ' together with False.
        objCnSrc = Nothing

        Dim exh As Exception
        Try
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                objCnSrc = CreateObject("ADODB.Connection")
                If ADConnectionManager.CurrentAuthMode = AuthenticationMode.SQLAuthentication Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & ADConnectionManager.SQLServerName _
                                                        & ";Initial Catalog=" & strDestDBId _
                                                        & ";User ID=" & ADConnectionManager.SQLServerUserName _
                                                        & ";Password=" & ADConnectionManager.SQLServerUserPassword
                ElseIf ADConnectionManager.CurrentAuthMode = AuthenticationMode.WindowsAuthentication Then
                    objCnSrc.ConnectionString = "Provider=sqloledb;Data Source=" & ADConnectionManager.SQLServerName _
                                                    & ";Initial Catalog=" & strDestDBId & ";Integrated Security=SSPI"
                End If
                ' If open fails, objCnSrc keeps the unopened ADO object. CloseDBConnectionEx
                ' checks its state before closing, so callers can still pass it there.
                objCnSrc.open()
                OpenDBConnectionEx = True
            End If
        Catch exh
            iErrNumber = Err.Number
            strErrDesc = Err.Description
            OpenDBConnectionEx = False
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "OpenDBConnectionEx")
        End Try
    End Function


    ' ** Function      :- CloseDBConnectionEx
    ' ** Params        :- objCnSrc - The database connection to be closed.
    ' ** Returns       :- None
    ' ** Called        :- All the classes and form module that uses database.
    ' ** Calls         :- WriteToLog
    ' ** Remarks       :- This method is to close the connection opened in the function OpenDBConnectionEx
    Public Sub CloseDBConnectionEx(ByRef objCnSrc As Object)
        ' Acts only when the backend is SQL. An MDB connection passed in is left untouched.
        On Error GoTo err_Renamed
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            Err.Clear()
            If objCnSrc IsNot Nothing Then
                Err.Clear()
                ' State 1 is ADO's adStateOpen, so Close is called only on an open connection.
                If objCnSrc.state = 1 Then
                    objCnSrc.Close()
                End If
                Err.Clear()
                objCnSrc = Nothing
            End If
        End If
        Exit Sub
err_Renamed:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CloseDBConnectionEx")
        ' Resume Next continues after the failing statement. A failed Close therefore still
        ' reaches the line that sets the caller's reference to Nothing.
        Resume Next
    End Sub

End Module
