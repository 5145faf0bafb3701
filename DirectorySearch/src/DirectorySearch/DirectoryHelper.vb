Imports System.DirectoryServices
Imports System.IO
Imports System.IO.Packaging
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Pelvera.DirectoryServices
Namespace DirectorySearch
Module DirectoryHelper
    ''' <summary>
    ''' Prefix written before the function name on every log line produced by this module.
    ''' </summary>
    Private Const ModuleName As String = "Pelvera.DirectoryServices.Common"
    Public Const NT_FORMAT As Int16 = 0
    Public Const AD_FORMAT As Int16 = 1
    ''' <summary>
    ''' Written by ZipFilesAndFolders with the folder of the item being added. Being module-level,
    ''' it keeps the last item's folder after that call returns.
    ''' </summary>
    Dim _strFolderPath As String
    Public gProductLongName As String
    Public gProductShortName As String
    ''' <summary>
    ''' Log path used by the directory, filter and validation helpers. The export and zip helpers
    ''' take their own log path parameter instead.
    ''' </summary>
    Public gErrorLogFileName As String

#Region "OPEN DIRECTORY SEARCHER"
    ''' <summary>
    ''' Creates a searcher rooted at objDirectoryEntry and hands it back through the ByRef argument.
    ''' Returns True when all settings were applied, and False after logging otherwise. No search
    ''' runs here; the caller runs it later with the returned searcher.
    ''' </summary>
    Public Function OpenDirectorySearcher(ByVal objDirectoryEntry As DirectoryEntry, ByVal SearchScopeMode As SearchScope, ByVal PropertiesToLoad() As String, ByVal FilterString As String, ByRef objDirectorySearcher As DirectorySearcher) As Boolean
        Try
            objDirectorySearcher = New DirectorySearcher(objDirectoryEntry)
            With objDirectorySearcher
                .SearchScope = SearchScopeMode
                ' Appends the requested attribute names to the searcher's list. An empty array
                ' leaves the list empty, and then the searcher returns all attributes.
                .PropertiesToLoad.AddRange(PropertiesToLoad)
                ' A non-zero PageSize turns on paged searching, so large result sets come back in
                ' pages of up to 1000 entries instead of stopping at the server's size limit.
                .PageSize = 1000
                .Filter = FilterString
            End With
            Return True
        Catch ex As Exception
            WriteToLogFile(ModuleName, "OpenDirectorySearcher", ex.Message, gErrorLogFileName)
            Return False
        End Try
    End Function
#End Region

#Region "OPENDIRECTORYENTRYOBJECT"
    ''' <summary>
    ''' Builds a DirectoryEntry for ADsPath and returns it ByRef. A null or empty path returns False
    ''' without logging. Constructing a DirectoryEntry does not contact the server; binding happens
    ''' on first property access. So True only means the object was created, and bad paths or
    ''' credentials surface later, as in GetDefalutNamingContextEX.
    ''' </summary>
    Public Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As AuthenticationTypes, ByRef objDirectoryEntry As DirectoryEntry) As Boolean
        Try
            If Not String.IsNullOrEmpty(ADsPath) Then
                ' In Visual Basic a Nothing string equals "", so a null user name also takes this
                ' branch. The entry then uses the process's own credentials, and
                ' AuthenticationMode is not applied.
                If strUserName = "" Then
                    objDirectoryEntry = New DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                Return True
            End If
        Catch ex As Exception
            ' The log line records the path and user name but not the password. Err.Description
            ' carries the message of the exception just caught.
            WriteToLogFile(ModuleName, "OpenDirectoryEntryObject  Binding to the object path '" & ADsPath & "' using credential '" & strUserName & "'", Err.Description, gErrorLogFileName)
            Return False
        End Try
        ' Reached only when ADsPath is null or empty.
        Return False
    End Function
#End Region

#Region "WRITE_TO_LOG_FILE"
    ''' <summary>
    ''' Appends one line per call: the timestamp, three spaces, module-function, a tab, then the
    ''' message. Example: ("M", "F", "boom", path) writes "&lt;now&gt;   M-F&lt;TAB&gt;boom", and
    ''' with ErrorNumber 5 it writes "&lt;now&gt;   M-F&lt;TAB&gt;5&lt;TAB&gt;boom". A failure to
    ''' write is reported in a modal warning box captioned gProductShortName instead of being
    ''' thrown, so the calling thread waits until the box is dismissed.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal strModuleName As String, ByVal strFunctionName As String, ByVal strErrorMessage As String, ByVal ErrLogFileName As String, Optional ByVal ErrorNumber As Long = 0)
        Try
            Dim objStreamWriter As StreamWriter
            Try
                ' AppendText creates the file when it does not exist, but the containing folder
                ' must already exist.
                objStreamWriter = File.AppendText(ErrLogFileName)
                If ErrorNumber = 0 Then
                    objStreamWriter.WriteLine(Now.ToString & Space(3) & strModuleName & "-" & strFunctionName & vbTab & strErrorMessage)
                Else
                    objStreamWriter.WriteLine(Now.ToString & Space(3) & strModuleName & "-" & strFunctionName & vbTab & ErrorNumber & vbTab & strErrorMessage)
                End If
                objStreamWriter.Flush()
                objStreamWriter.Close()
            Catch ex As Exception
                MessageBox.Show("Error occurred while writing to log file: " & vbCrLf & ex.Message, gProductShortName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        Finally

        End Try
    End Sub
#End Region

#Region "GET_DEFAULT_NAMING_CONTEXT"
    Private Function GetDefalutNamingContextEX(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String) As String
        Dim strReturn As String = String.Empty
        Dim strRootDSEPath As String = String.Empty
        Dim obj_DirectoryEntry As DirectoryEntry = Nothing
        Try
            If String.IsNullOrEmpty(ServerName) Then
                strRootDSEPath = "LDAP://rootDSE"
            Else
                strRootDSEPath = "LDAP://" & ServerName & "/rootDSE"
            End If
            ' Secure authentication is requested, but with an empty UserName
            ' OpenDirectoryEntryObject ignores it and binds with the process's defaults.
            If OpenDirectoryEntryObject(strRootDSEPath, UserName, Password, AuthenticationTypes.Secure, obj_DirectoryEntry) Then
                ' This first property read performs the actual bind, so wrong credentials or an
                ' unreachable server throw here and are logged below.
                strReturn = obj_DirectoryEntry.Properties("defaultNamingContext")(0).ToString
                If Not String.IsNullOrEmpty(strReturn) Then
                    If String.IsNullOrEmpty(ServerName) Then
                        strRootDSEPath = "LDAP://" & strReturn
                    Else
                        strRootDSEPath = "LDAP://" & ServerName & "/" & strReturn
                    End If
                    ' Releases the rootDSE binding once its value has been copied into the
                    ' returned path.
                    obj_DirectoryEntry.Close()
                    obj_DirectoryEntry = Nothing
                End If
            End If
        Catch ex As Exception
            WriteToLogFile(ModuleName, "GetDefalutNamingContextEX", ex.Message, gErrorLogFileName)
        Finally
            ' Assigning to the function name inside Finally sets the return value on both the
            ' success path and the caught-exception path.
            GetDefalutNamingContextEX = strRootDSEPath
        End Try
    End Function

    Public Function GetDefalutNamingContext(ByVal ServerName As String) As String
        ' On Error Resume Next means any error escaping the call leaves the result as Nothing
        ' instead of propagating.
        On Error Resume Next
        GetDefalutNamingContext = GetDefalutNamingContextEX(ServerName, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Same as the one-argument overload, but binds rootDSE with explicit credentials; an empty
    ''' UserName falls back to the process's credentials.
    ''' </summary>
    Public Function GetDefalutNamingContext(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String) As String
        On Error Resume Next
        GetDefalutNamingContext = GetDefalutNamingContextEX(ServerName, UserName, Password)
    End Function
#End Region

#Region "GET_LDAP_FILTER_STRING"
    ''' <summary>
    ''' Maps a class name to an LDAP filter. With Specification "AD" it uses plain directory
    ''' classes. With any other Specification it uses mail-recipient classes, told apart by the
    ''' presence of mailnickname, homeMDB and msExchHomeServerName. Returns an empty string only
    ''' when an exception occurs.
    ''' </summary>
    Public Function GetLDAPFilterString(ByVal RecipientObjectClassName As String, ByVal Specification As String) As String
        Dim strFilterString As String = String.Empty
        Try
            If Specification = "AD" Then
                ' String.Compare without an ignore-case flag is case-sensitive, so "User" does not
                ' match here and falls through to the all-classes filter.
                If String.Compare(RecipientObjectClassName, "user") = 0 Then
                    strFilterString = "(&(objectCategory=person)(objectClass=user))"
                ElseIf String.Compare(RecipientObjectClassName, "computer") = 0 Then
                    strFilterString = "(objectCategory=computer)"
                ElseIf String.Compare(RecipientObjectClassName, "group") = 0 Then
                    strFilterString = "(objectCategory=group)"
                ElseIf String.Compare(RecipientObjectClassName, "contact") = 0 Then
                    strFilterString = "(&(objectCategory=person)(objectClass=contact))"
                ElseIf String.Compare(RecipientObjectClassName, "organizationalUnit") = 0 Then
                    strFilterString = "(objectClass=organizationalUnit)"
                ElseIf String.Compare(RecipientObjectClassName, "built-in security group") = 0 Then
                    ' Selects groups by a bitwise test on groupType. ConstructCombinedFilter uses
                    ' the same literal, so the two must be changed together.
                    strFilterString = "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=2147483649))"
                ElseIf RecipientObjectClassName.Contains("|") Then
                    Dim blnValidated As Boolean = ValidateCombinedFilter(RecipientObjectClassName)
                    Dim CombinedFilterString As String = ConstructCombinedFilter(RecipientObjectClassName)
                    ' Falls back to the all-classes filter when the list has no letters at all
                    ' (for example "||"), or when no token is recognised (for example "foo|bar"),
                    ' because ConstructCombinedFilter then returns empty.
                    If blnValidated AndAlso Not String.IsNullOrEmpty(CombinedFilterString) Then
                        strFilterString = CombinedFilterString
                    Else
                        strFilterString = "(|(&(objectCategory=person)(objectClass=user))(objectCategory=computer)(objectCategory=group)(&(objectCategory=person)(objectClass=contact))(objectClass=organizationalUnit))"
                    End If
                Else
                    ' Unknown or empty names get an OR of the five basic categories. The built-in
                    ' security group filter is not part of it.
                    strFilterString = "(|(&(objectCategory=person)(objectClass=user))(objectCategory=computer)(objectCategory=group)(&(objectCategory=person)(objectClass=contact))(objectClass=organizationalUnit))"
                End If
            Else
                ' Recipient names here are compared ignoring case, so "mailbox-enabled user" also
                ' matches.
                If String.Compare(RecipientObjectClassName, "Mailbox-Enabled User", True) = 0 Then
                    ' Mailbox-enabled users are person/user objects that have either homeMDB or
                    ' msExchHomeServerName set.
                    strFilterString = "(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))"
                ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled User", True) = 0 Then
                    ' Mail-enabled users have a mailnickname but neither mailbox attribute, which
                    ' keeps them disjoint from the mailbox-enabled filter above.
                    strFilterString = "(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
                ElseIf String.Compare(RecipientObjectClassName, "Mail-Enabled Group", True) = 0 Then
                    strFilterString = "(&(mailnickname=*)(|(&(objectCategory=group)(!(homeMDB=*))(!(msExchHomeServerName=*)))))"
                ElseIf String.Compare(RecipientObjectClassName, "Contact", True) = 0 Then
                    strFilterString = "(&(objectCategory=person)(objectClass=contact))"
                ElseIf String.Compare(RecipientObjectClassName, "Public Folder") = 0 Then
                    strFilterString = "(&(objectCategory=publicFolder)(objectClass=publicFolder)(|(homeMDB=*)(msExchHomeServerName=*)))"
                Else
                    ' The catch-all requires a mailnickname and accepts any of the recipient kinds
                    ' listed above, including groups and public folders.
                    strFilterString = "(&(&(&(mailnickname=*)(|(&(objectCategory=person)(objectClass=user)(!(homeMDB=*))(!(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=user)(|(homeMDB=*)(msExchHomeServerName=*)))(&(objectCategory=person)(objectClass=contact))(objectCategory=group)(objectCategory=publicFolder)))))"
                End If
            End If
            GetLDAPFilterString = strFilterString
        Catch ex As Exception
            WriteToLogFile(ModuleName, "GetLDAPFilterString", ex.Message, gErrorLogFileName)
            GetLDAPFilterString = String.Empty
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Checks for a valid e-mail address
    ''' </summary>
    Friend Function IsValidMailAddress(ByVal emailaddress As String) As Boolean
        Dim blnIsValidMail As Boolean = False
        Dim strValidationExpressions() As String = New String() {}
        Try
            'regular expression to check e-mail addresses
            Dim Emailexpress As String = "^" & _
                  "(?("")("".+?""@)|(([0-9a-zA-Z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-zA-Z])@))" & _
                  "(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,6}))$"
            blnIsValidMail = Regex.IsMatch(emailaddress, Emailexpress)
        Catch ex As Exception
            WriteToLogFile(ModuleName, "IsValidMailAddress", ex.Message, gErrorLogFileName)
            blnIsValidMail = False
        Finally
            IsValidMailAddress = blnIsValidMail
        End Try
    End Function

    ''' <summary>
    ''' Runs a SQL Server report export without showing a viewer. It builds the header dictionary,
    ''' makes sure the timestamp folder exists, counts the export query's columns, constructs a
    ''' ScheduleExporter with that count, runs ScheduleReportExportSQL with the highlight options,
    ''' then finishes with EndCustomExportprocess and Legends. objCustomFormat is passed to the
    ''' constructor and both later calls. The return value is True once EndCustomExportprocess
    ''' completes.
    ''' </summary>
    Public Function ShowReportViewerInNonInteractiveMode(ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal strProductLongName As String, ByVal strProductShortVersion As String, ByVal strProductShortName As String, ByVal strErrorLogFileName As String, ByVal strExportPath As String, ByVal strReportName As String, ByVal IsEval As Boolean, ByVal EvalCount As Integer, ByVal ReportHeaders As List(Of MailHeader), ByVal strExportQuery As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal strDataBaseName As String, ByVal sqlServerName As String, ByVal sqluserName As String, ByVal sqluserPassword As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "") As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim ReportData As Dictionary(Of String, String) = Nothing
            Dim objReportExporter As Pelvera.ReportServices.ScheduleExporter = Nothing
            Dim objCustomFormat As Object = Nothing
            Dim dsRetrieve As DataSet = New DataSet()
            Dim Container As String = ""

            ReportData = New Dictionary(Of String, String)
            ' Header names become dictionary keys. A duplicate Header_Name makes Add throw, which
            ' the outer Catch turns into a False return before any export runs.
            If ReportHeaders IsNot Nothing Then
                For Each header As MailHeader In ReportHeaders
                    With ReportData
                        .Add(header.Header_Name, header.Header_Value)
                    End With
                Next
            End If
            Try
                If Not (IO.Directory.Exists(strTimeStampFolderPath)) Then
                    IO.Directory.CreateDirectory(strTimeStampFolderPath)
                End If
                ' The column count comes back as Object. A Nothing result from a failed query
                ' converts to 0 here, and the exporter is then constructed with zero columns.
                Dim strNoOfColumnsinExportQuery As Integer = QueryExecuteNonQuerySQL(strExportQuery, strDataBaseName, sqlServerName, AuthenticationMode, sqluserName, sqluserPassword)
                objReportExporter = New Pelvera.ReportServices.ScheduleExporter(strProductLongName, strProductShortName, strProductShortVersion, strTimeStampFolderPath, strErrorLogFileName, IsEval, strReportName, DateTime.Now.ToString, strExportFormat, objCustomFormat, ReportData, EvalCount, strNoOfColumnsinExportQuery)
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode-objReportExporter", ex.Message, strErrorLogFileName)
            End Try
            ' An exception from the export is only logged, so EndCustomExportprocess still runs
            ' and the method can still return True.
            Try
                objReportExporter.ScheduleReportExportSQL(objCustomFormat, strExportQuery, strDataBaseName, sqlServerName, AuthenticationMode, sqluserName, sqluserPassword, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            End Try
            ' When the exporter could not be constructed above, this call throws, and the outer
            ' Catch returns False.
            objReportExporter.EndCustomExportprocess(objCustomFormat, Legends)
            blnReturn = True
            ' Restores the default cursor after the export.
            Windows.Forms.Cursor.Current = Cursors.Default
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            blnReturn = False
        Finally
            ShowReportViewerInNonInteractiveMode = blnReturn
        End Try
    End Function

    ''' <summary>
    ''' Exports from a single Access file. With a non-empty lstQuery, every query feeds the same
    ''' objCustomFormat and only the first query's columns are counted. With an empty lstQuery,
    ''' strExportQuery is used.
    ''' </summary>
    Public Function ShowReportViewerInNonInteractiveModeUsingMDB(ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal strProductLongName As String, ByVal strProductShortVersion As String, ByVal strProductShortName As String, ByVal strErrorLogFileName As String, ByVal strExportPath As String, ByVal strReportName As String, ByVal IsEval As Boolean, ByVal EvalCount As Integer, ByVal ReportHeaders As List(Of MailHeader), ByVal strExportQuery As String, ByVal strMDBFileName As String, Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim ReportData As Dictionary(Of String, String) = Nothing
            Dim objReportExporter As Pelvera.ReportServices.ScheduleExporter = Nothing
            Dim objCustomFormat As Object = Nothing
            Dim dsRetrieve As DataSet = New DataSet()

            ReportData = New Dictionary(Of String, String)
            If ReportHeaders IsNot Nothing Then
                For Each header As MailHeader In ReportHeaders
                    With ReportData
                        .Add(header.Header_Name, header.Header_Value)
                    End With
                Next
            End If
            Try
                If Not (IO.Directory.Exists(strTimeStampFolderPath)) Then
                    IO.Directory.CreateDirectory(strTimeStampFolderPath)
                End If
                Dim strNoOfColumnsinExportQuery As Integer
                ' Only the first query's columns are counted. When lstQuery is Nothing, no branch
                ' assigns the count, so the exporter receives the Integer default of 0.
                If Not lstQuery Is Nothing Then
                    If lstQuery.Count <> 0 Then
                        strNoOfColumnsinExportQuery = QueryExecuteNonQueryMDB(strMDBFileName, lstQuery(0))
                    Else
                        strNoOfColumnsinExportQuery = QueryExecuteNonQueryMDB(strMDBFileName, strExportQuery)
                    End If
                End If
                objReportExporter = New Pelvera.ReportServices.ScheduleExporter(strProductLongName, strProductShortName, strProductShortVersion, strTimeStampFolderPath, strErrorLogFileName, IsEval, strReportName, DateTime.Now.ToString, strExportFormat, objCustomFormat, ReportData, EvalCount, strNoOfColumnsinExportQuery)
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode-objReportExporter", ex.Message, strErrorLogFileName)
            End Try

            Try
                If Not lstQuery Is Nothing Then
                    If lstQuery.Count <> 0 Then
                        ' Queries run in list order, all against the same objCustomFormat.
                        For Each Query As String In lstQuery
                            objReportExporter.ScheduleReportExportMDB(objCustomFormat, strMDBFileName, Query, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        Next
                    Else
                        objReportExporter.ScheduleReportExportMDB(objCustomFormat, strMDBFileName, strExportQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                    End If
                Else
                    objReportExporter.ScheduleReportExportMDB(objCustomFormat, strMDBFileName, strExportQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                End If
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            End Try
            ' Finishing and the True return happen even when the export loop above was interrupted
            ' and logged.
            objReportExporter.EndCustomExportprocess(objCustomFormat, Legends)
            blnReturn = True
            Windows.Forms.Cursor.Current = Cursors.Default
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            blnReturn = False
        Finally
            ShowReportViewerInNonInteractiveModeUsingMDB = blnReturn
        End Try
    End Function

    ''' <summary>
    ''' Exports from several Access files into one output. Files run in list order, and for each
    ''' file every query in lstQuery runs, or strExportQuery alone when lstQuery is null or empty.
    ''' Example: 2 files with 3 queries give 6 export calls against the same objCustomFormat.
    ''' Columns are counted from the first file and the first query only.
    ''' </summary>
    Public Function ShowReportViewerInNonInteractiveModeUsingMDB(ByVal strTimeStampFolderPath As String, ByVal strExportFormat As String, ByVal strProductLongName As String, ByVal strProductShortVersion As String, ByVal strProductShortName As String, ByVal strErrorLogFileName As String, ByVal strExportPath As String, ByVal strReportName As String, ByVal IsEval As Boolean, ByVal EvalCount As Integer, ByVal ReportHeaders As List(Of MailHeader), ByVal strExportQuery As String, ByVal lstMDBFiles As List(Of String), Optional ByVal IsHighlightNeeded As Boolean = False, Optional ByVal ItemstoHighlightwithColor As Dictionary(Of String, String) = Nothing, Optional ByVal Columnkey As String = "", Optional ByVal ItemstoHiglight As List(Of String) = Nothing, Optional ByVal PermissionstoHighlight As List(Of String) = Nothing, Optional ByVal AccounttoHighlight As List(Of String) = Nothing, Optional ByVal IsCompareACLs As Boolean = False, Optional ByVal ItemstoHighlightwithBackColor As Dictionary(Of String, String) = Nothing, Optional ByVal ColumnName As String = "", Optional ByVal Legends As String = "", Optional ByVal lstQuery As List(Of String) = Nothing) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim ReportData As Dictionary(Of String, String) = Nothing
            Dim objReportExporter As Pelvera.ReportServices.ScheduleExporter = Nothing
            Dim objCustomFormat As Object = Nothing
            Dim dsRetrieve As DataSet = New DataSet()

            ReportData = New Dictionary(Of String, String)
            If ReportHeaders IsNot Nothing Then
                For Each header As MailHeader In ReportHeaders
                    With ReportData
                        .Add(header.Header_Name, header.Header_Value)
                    End With
                Next
            End If
            Try
                If Not (IO.Directory.Exists(strTimeStampFolderPath)) Then
                    IO.Directory.CreateDirectory(strTimeStampFolderPath)
                End If
                Dim strNoOfColumnsinExportQuery As Integer
                ' AndAlso stops before Count is read, so a Nothing lstQuery falls to the
                ' strExportQuery branch. An empty or Nothing lstMDBFiles makes the indexing here
                ' throw; the exporter is then never built, and the method ends in the outer Catch
                ' returning False.
                If Not lstQuery Is Nothing AndAlso lstQuery.Count <> 0 Then
                    strNoOfColumnsinExportQuery = QueryExecuteNonQueryMDB(lstMDBFiles(0), lstQuery(0))
                Else
                    strNoOfColumnsinExportQuery = QueryExecuteNonQueryMDB(lstMDBFiles(0), strExportQuery)
                End If
                objReportExporter = New Pelvera.ReportServices.ScheduleExporter(strProductLongName, strProductShortName, strProductShortVersion, strTimeStampFolderPath, strErrorLogFileName, IsEval, strReportName, DateTime.Now.ToString, strExportFormat, objCustomFormat, ReportData, EvalCount, strNoOfColumnsinExportQuery)
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode-objReportExporter", ex.Message, strErrorLogFileName)
            End Try

            Try
                ' The exception handler wraps the whole loop, so one failing file or query stops
                ' the remaining files and queries too.
                For Each MDBFile As String In lstMDBFiles
                    If Not lstQuery Is Nothing Then
                        If lstQuery.Count <> 0 Then
                            For Each Query As String In lstQuery
                                objReportExporter.ScheduleReportExportMDB(objCustomFormat, MDBFile, Query, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                            Next
                        Else
                            objReportExporter.ScheduleReportExportMDB(objCustomFormat, MDBFile, strExportQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                        End If
                    Else
                        objReportExporter.ScheduleReportExportMDB(objCustomFormat, MDBFile, strExportQuery, IsHighlightNeeded, ItemstoHighlightwithColor, Columnkey, ItemstoHiglight, PermissionstoHighlight, AccounttoHighlight, IsCompareACLs, ItemstoHighlightwithBackColor, ColumnName)
                    End If
                Next
            Catch ex As Exception
                WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            End Try
            objReportExporter.EndCustomExportprocess(objCustomFormat, Legends)
            blnReturn = True
            Windows.Forms.Cursor.Current = Cursors.Default
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ShowReportViewerInNonInteractiveMode", ex.Message, strErrorLogFileName)
            blnReturn = False
        Finally
            ShowReportViewerInNonInteractiveModeUsingMDB = blnReturn
        End Try
    End Function

    ''' <summary>
    ''' Opens the Access file through OLE DB and executes the query as a reader only to read
    ''' FieldCount. No rows are read. Example: "SELECT a, b, c FROM T" returns 3. Any failure is
    ''' swallowed without logging and returns 0, which is the default of intReturn.
    ''' </summary>
    Private Function QueryExecuteNonQueryMDB(ByVal strMDBFileName As String, ByVal strQuery As String) As Int16
        Dim intReturn As Int16
        Try
            Dim strConnectionString As String
            Dim objCommand As OleDbCommand
            Dim intFieldCount As Integer
            Dim objConnection As OleDbConnection = New OleDbConnection()
            objCommand = New OleDbCommand()
            Dim objReader As OleDbDataReader
            Dim lstColumns As List(Of String) = New List(Of String)
            strConnectionString = String.Empty
            intFieldCount = 0
            ' The file path is placed straight into the connection string.
            strConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & strMDBFileName & ";"
            objConnection.ConnectionString = strConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = strQuery
            objCommand.CommandType = CommandType.Text
            objReader = objCommand.ExecuteReader()
            intFieldCount = objReader.FieldCount
            ' CShort overflows above 32767 columns; the exception is swallowed and the result is
            ' 0.
            intReturn = CShort(intFieldCount)
            objReader.Close()
            objConnection.Close()
        Catch ex As Exception
        End Try
        Return intReturn
    End Function

    ''' <summary>
    ''' Returns the query's column count as a boxed Integer, or Nothing on any failure, without
    ''' logging. The server name, authentication mode and credentials are read from mGlob, not from
    ''' the parameters of the same meaning. So mGlob must be set before calling, and only strQuery
    ''' and strDataBaseName come from the arguments.
    ''' </summary>
    Private Function QueryExecuteNonQuerySQL(ByVal strQuery As String, ByVal strDataBaseName As String, ByVal sqlServerName As String, ByVal AuthenticationMode As Pelvera.ReportServices.mGlob.AuthenticationMode, ByVal sqluserName As String, ByVal sqluserPassword As String) As Object
        Dim objReturn As Object = Nothing
        Dim objCommand As SqlCommand
        Dim objConnection As SqlConnection
        Dim intFieldCount As Integer
        Dim strConnectionString As String
        Dim lstColumns As Object
        Dim objReader As SqlDataReader
        Try
            objReader = Nothing
            strConnectionString = String.Empty
            objCommand = New SqlCommand()
            objConnection = New SqlConnection()
            lstColumns = New List(Of String)
            intFieldCount = 0
            ' SQL authentication puts the user ID and password from mGlob into the connection
            ' string. Every other mode uses Windows integrated security (SSPI).
            If Pelvera.ReportServices.mGlob.CurrentAuthMode = Pelvera.ReportServices.mGlob.AuthenticationMode.SQLAuthentication Then
                strConnectionString = "Data Source=" & Pelvera.ReportServices.mGlob.strSQLServerName & ";Initial Catalog=" & strDataBaseName & ";User ID=" & Pelvera.ReportServices.mGlob.strSQLServerUserName & ";Password=" & Pelvera.ReportServices.mGlob.strSQLServerUserPassword
            Else
                strConnectionString = "Data Source=" & Pelvera.ReportServices.mGlob.strSQLServerName & ";Initial Catalog=" & strDataBaseName & ";Integrated Security=SSPI"
            End If
            objConnection = New SqlConnection(strConnectionString)
            objConnection.Open()
            objCommand = New SqlCommand()
            objCommand.Connection = objConnection
            objCommand.CommandText = strQuery
            objReader = objCommand.ExecuteReader()
            intFieldCount = objReader.FieldCount
            objReturn = intFieldCount
        Catch ex As Exception
        Finally
            ' The reader is closed before its connection, whether the query succeeded or failed.
            If objReader IsNot Nothing Then objReader.Close()
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Adds a file, or every file under a folder, recursively. Files are added before subfolders
    ''' are visited. Each part is named by the bare file name with no folder prefix, so the package
    ''' is flat. Example: "a\x.txt" and "a\b\x.txt" both map to "/x.txt", and the subfolder's copy
    ''' replaces the first because AddFileToZip deletes an existing part first.
    ''' </summary>
    Private Sub AddFilesAndFolder(ByVal strPath As String, ByVal objPackage As Package, ByVal strErrorLogFileName As String)
        Dim strFileName As String = ""
        Dim strFile, strDirectory As String
        Try
            If IO.Directory.Exists(strPath) Then
                If IO.Directory.GetFiles(strPath).Length > 0 Then
                    For Each strFile In IO.Directory.GetFiles(strPath)
                        strFileName = Path.GetFileName(strFile)
                        AddFileToZip(strFileName, strFile, objPackage, strErrorLogFileName)
                    Next
                End If
                If IO.Directory.GetDirectories(strPath).Length > 0 Then
                    For Each strDirectory In IO.Directory.GetDirectories(strPath)
                        AddFilesAndFolder(strDirectory, objPackage, strErrorLogFileName)
                    Next
                End If
            ElseIf File.Exists(strPath) Then
                strFileName = Path.GetFileName(strPath)
                AddFileToZip(strFileName, strPath, objPackage, strErrorLogFileName)
            End If
        Catch ex As Exception
            WriteToLogFile(ModuleName, "AddFilesAndFolder", ex.Message, strErrorLogFileName)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one file into the package as a part. The name has spaces turned into underscores and
    ''' becomes a part URI, for example "my report.pdf" becomes "/my_report.pdf". An existing part
    ''' with that URI is replaced. The content type follows the extension, and the whole file is
    ''' read into memory before being copied into the part stream. Failures are logged, and the
    ''' caller continues with the next file.
    ''' </summary>
    Private Sub AddFileToZip(ByVal strFileName As String, ByVal strFilePath As String, ByVal objPackage As Package, ByVal strErrorLogFileName As String)
        Dim strContentType As String
        Dim strPartName As String = ""
        strContentType = ""
        Dim bytContent() As Byte
        Dim objPackagePart As PackagePart
        Dim objPartUri As Uri
        Try
            If strFileName.Contains("") Then
                ' Part URIs cannot contain raw spaces, so "my report.pdf" becomes "my_report.pdf".
                strPartName = strFileName.Replace(" ", "_")
            Else
                strPartName = strFileName
            End If
            objPartUri = PackUriHelper.CreatePartUri(New Uri(strPartName, UriKind.Relative))
            ' Package.CreatePart rejects a URI that already exists, so the old part is deleted
            ' first; the last file added under a name wins.
            If objPackage.PartExists(objPartUri) Then
                objPackage.DeletePart(objPartUri)
            End If
            strContentType = "application/zip"
            ' The extension is lowercased first, so ".PDF" matches ".pdf". Extensions not listed
            ' get application/octet-stream.
            Select Case Path.GetExtension(strFilePath).ToLower()
                Case ".xml"
                    strContentType = "text/xml"
                Case ".txt"
                    strContentType = "text/plain"
                Case ".rtf"
                    strContentType = "application/rtf"
                Case ".gif"
                    strContentType = "image/gif"
                Case ".jpeg"
                    strContentType = "image/jpeg"
                Case ".tiff"
                    strContentType = "image/tiff"
                Case ".pdf"
                    strContentType = "application/pdf"
                ' These extensions keep the application/zip default set just above.
                Case ".doc", ".docx", ".ppt"
                Case ".xlsx"
                    strContentType = "text/richtext"
                Case Else
                    strContentType = "application/octet-stream"
            End Select
            objPackagePart = objPackage.CreatePart(objPartUri, strContentType, CompressionOption.Normal)
            bytContent = File.ReadAllBytes(strFilePath)
            Using objPartStream As Stream = objPackagePart.GetStream()
                ' Using closes the part stream so the bytes are committed before the package is
                ' flushed.
                objPartStream.Write(bytContent, 0, bytContent.Length)
            End Using
        Catch ex As Exception
            WriteToLogFile(ModuleName, "AddFileToZip", ex.Message, strErrorLogFileName)
        End Try
    End Sub

    ''' <summary>
    ''' Zips a semicolon-separated list of files and folders, for example "C:\r\a.csv;C:\r\out",
    ''' into zipFilePath. Returns True only after the package has been flushed and closed; any
    ''' exception is logged and gives False. Entries that are neither a file nor a folder are
    ''' skipped without a log line.
    ''' </summary>
    Public Function ZipFilesAndFolders(ByVal itemToZip As String, ByVal zipFilePath As String, ByVal strErrorLogFileName As String) As Boolean
        Dim chrSeparator As Char = ";"c
        Dim objFileInfo As FileInfo
        Dim objPackage As Package
        Dim blnReturn As Boolean
        Dim strItem As String
        Try
            blnReturn = False
            If Not String.IsNullOrEmpty(zipFilePath) Then
                Try
                    If File.Exists(zipFilePath) Then
                        ' OpenOrCreate would otherwise open the old package and add to it.
                        ' Deleting first makes the output hold only this run's items; a failed
                        ' delete is logged, and existing parts are then replaced by name.
                        File.Delete(zipFilePath)
                    End If
                Catch ex As Exception
                    WriteToLogFile(ModuleName, "ZipFilesAndFolders", ex.Message, strErrorLogFileName)
                End Try
            End If
            objPackage = Package.Open(zipFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            ' Empty segments, for example from a trailing ";", pass neither Exists test and are
            ' skipped.
            For Each strItem In itemToZip.Split(chrSeparator)
                If IO.Directory.Exists(strItem) Then
                    _strFolderPath = strItem
                    AddFilesAndFolder(strItem, objPackage, strErrorLogFileName)
                ElseIf File.Exists(strItem) Then
                    objFileInfo = New FileInfo(strItem)
                    _strFolderPath = objFileInfo.Directory.FullName
                    AddFilesAndFolder(strItem, objPackage, strErrorLogFileName)
                End If
            Next
            blnReturn = True
            objPackage.Flush()
            objPackage.Close()
        Catch ex As Exception
            blnReturn = False
            WriteToLogFile(ModuleName, "ZipFilesAndFolders", ex.Message, strErrorLogFileName)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns True as soon as any letter is found. It checks only that some letter is present, not
    ''' that the tokens are known class names, so "u|1" passes. A Nothing input throws on Length, is
    ''' logged and gives False.
    ''' </summary>
    Public Function ValidateCombinedFilter(ByVal CombinedString As String) As Boolean
        Dim intLength, intIndex As Integer
        Try
            intLength = CombinedString.Length
            For intIndex = 0 To intLength - 1
                If Char.IsLetter(CombinedString, intIndex) Then
                    Return True
                End If
            Next
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ValidateCombinedFilter", ex.Message, gErrorLogFileName)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Splits on "|", drops empty tokens, and appends one filter fragment per recognised token in
    ''' input order inside an OR. Example: "user||group" gives
    ''' "(|(&amp;(objectCategory=person)(objectClass=user))(objectCategory=group))". Unknown tokens
    ''' are ignored, and a repeated token adds its fragment again. If nothing matched, the method
    ''' logs "wrong filter passed" and returns an empty string.
    ''' </summary>
    Public Function ConstructCombinedFilter(ByVal CombinedFilter As String) As String
        Dim arrFilters() As String
        Dim lstFilters As List(Of String)
        Dim strBuiltInGroupFilter, strFilter, strComputerFilter, strContactFilter, strGroupFilter, strOUFilter, strUserFilter As String
        Try
            CombinedFilter.Trim()
            arrFilters = CombinedFilter.Split("|"c)
            lstFilters = New List(Of String)
            For Each strItem As String In arrFilters
                ' Tokens are kept exactly as split, including surrounding spaces, so in "user|
                ' group" only "user" is recognised.
                If Not String.IsNullOrEmpty(strItem) Then
                    lstFilters.Add(strItem)
                End If
            Next
            strUserFilter = "(&(objectCategory=person)(objectClass=user))"
            strComputerFilter = "(objectCategory=computer)"
            strGroupFilter = "(objectCategory=group)"
            strContactFilter = "(&(objectCategory=person)(objectClass=contact))"
            strOUFilter = "(objectClass=organizationalUnit)"
            strBuiltInGroupFilter = "(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=2147483649))"
            strFilter = "(|"
            For Each strObjectClass As String In lstFilters
                If strObjectClass = "user" Then
                    strFilter &= strUserFilter
                End If
                If strObjectClass = "contact" Then
                    strFilter &= strContactFilter
                End If
                If strObjectClass = "computer" Then
                    strFilter &= strComputerFilter
                End If
                If strObjectClass = "group" Then
                    strFilter &= strGroupFilter
                End If
                If strObjectClass = "organizationalUnit" Then
                    strFilter &= strOUFilter
                End If
                If strObjectClass = "built-in security group" Then
                    strFilter &= strBuiltInGroupFilter
                End If
            Next
            ' The string still equals the bare opener only when no token matched; in that case no
            ' closing parenthesis is added and the result is empty.
            If strFilter <> "(|" Then
                strFilter &= ")"
            Else
                WriteToLogFile(ModuleName, "ConstructCombinedFilter", "wrong filter passed", gErrorLogFileName)
                strFilter = String.Empty
            End If
            ConstructCombinedFilter = strFilter
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ConstructCombinedFilter", ex.Message, gErrorLogFileName)
            ConstructCombinedFilter = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Lowercases the whole string, then uppercases its first character. The result is written back
    ''' into the ByRef argument and also returned. Example: "hELLO wORLD" becomes "Hello world".
    ''' Leading whitespace is kept, so the first character may be a space that stays unchanged. A
    ''' null or empty input is returned as it is.
    ''' </summary>
    Public Function ConvertFirstLetterToCapital(ByRef strWord As String) As String
        Try
            Dim strTemp As String = strWord
            If Not String.IsNullOrEmpty(strTemp) Then
                strTemp.Trim()
                strTemp = strTemp.ToLower()
                Dim chrFirst As Char = strTemp(0)
                chrFirst = Char.ToUpper(chrFirst)
                ' Removes the original first character so the uppercased one can be put in front
                ' of the rest.
                strTemp = strTemp.Remove(0, 1)
                strWord = CStr(chrFirst) & strTemp
            End If
            ConvertFirstLetterToCapital = strWord
        Catch ex As Exception
            WriteToLogFile(ModuleName, "ConvertFirstLetterToCapital", ex.Message, gErrorLogFileName)
            ConvertFirstLetterToCapital = String.Empty
        End Try
    End Function
End Module
End Namespace
