' Counts table rows through ADO, works out where the product keeps its user data, moves or copies
' settings when that data folder changes, shows the licensing About dialog, and checks over WMI
' whether a computer is a Hyper-V host. RetrieveDataFromConfiguration supplies the folder that
' RefreshConfigurationData stores in CommonUserDataPath. onappdatafolderchange saves the new
' location, refreshes that path, and then hands the old and new folders to
' CopyDirectoryRecursively, recording the old folder in strOldFolder. IsHostingComputerSystem
' calls GetWindowsVersion first, because the reported version decides which virtualization WMI
' namespace it connects to.
Imports System
Imports System.Management
Imports System.Environment
Imports ProductConfiguration
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.DirectoryServices.AccountManagement
Imports Hyper_V_Suite_Common.Dialogs
Imports ZalvaVik

Partial Public Module mGlob

    Private appDataFolderChangeHandler As Vss_LicEvaluation.AppDataFolderChangeCallback
    Private licenseActivatedHandler As Vss_LicEvaluation.LicenseActivatedCallback

    ''' <summary>
    ''' Returns the row count of strTableName, or 0 when the connection cannot be opened or no row
    ''' comes back, and -1 after any runtime error. The MDB backend uses late-bound ADODB objects
    ''' with OpenConnection/CloseRecordset; every other backend uses the Ex helper family, and each
    ''' path closes its objects with the matching helpers.
    ''' </summary>
    Public Function GetRecordCount(ByVal strTableName As String, ByVal strDatabase As String, ByVal strCondition As String) As Integer

        ' Any runtime error jumps to L1, which logs it, sets -1 and resumes at L0, so the cleanup
        ' below still runs.
        On Error GoTo L1
        Dim vobjConnection = Nothing
        Dim vobjRecordSet = Nothing
        Dim intCount As Integer

        intCount = 0

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

            vobjConnection = CreateObject("ADODB.Connection")
            vobjRecordSet = CreateObject("ADODB.RecordSet")

            If OpenConnection(vobjConnection, strDatabase) Then

                ' strCondition is appended as raw SQL after " Where ". For example, table "Hosts"
                ' with condition "Id=3" gives "Select distinct count(*) as Field1 from Hosts Where
                ' Id=3", and an empty condition leaves out the Where clause entirely.
                vobjRecordSet = vobjConnection.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))

                If Not vobjRecordSet Is Nothing Then
                    With vobjRecordSet
                        ' A nonzero State means the recordset is open. The count is read and the
                        ' recordset closed only in that case.
                        If .State Then
                            If Not .EOF Then
                                intCount = .Fields("Field1").Value
                            End If
                            CloseRecordset(vobjRecordSet, True)
                        End If
                    End With
                End If
                CloseConnection(vobjConnection)
            End If

        Else

            If OpenDBConnectionEx(vobjConnection, strDatabase) Then

                vobjRecordSet = vobjConnection.Execute("Select distinct count(*) as Field1 from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""))

                If Not vobjRecordSet Is Nothing Then
                    With vobjRecordSet
                        If .State Then
                            If Not .EOF Then
                                intCount = .Fields("Field1").Value
                            End If
                            CloseRecordsetEx(vobjRecordSet)
                        End If
                    End With
                End If
                CloseDBConnectionEx(vobjConnection)
            End If

        End If

' Reached both after normal completion and through Resume L0 after an error, so whichever objects
' are still referenced are closed with the helpers that match the current backend.
L0: GetRecordCount = intCount
        If Not vobjConnection Is Nothing Then

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                CloseConnection(vobjConnection)
            Else
                CloseDBConnectionEx(vobjConnection)
            End If

        End If

        If Not vobjRecordSet Is Nothing Then

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                CloseRecordset(vobjRecordSet, True)
            Else
                CloseRecordsetEx(vobjRecordSet)
            End If

        End If
        Exit Function
L1:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetRecordCount")
        intCount = -1
        Resume L0
    End Function

    ''' <summary>
    ''' When the configuration file exists, uses its CommonAppPath and adds the product folder
    ''' unless the path already ends with it. For example, "D:\Data" becomes "D:\Data\Hyper-V
    ''' Management Suite", while "D:\Data\hyper-v management suite" is kept as is because the check
    ''' ignores case. Without the file it uses the common documents folder. Any exception falls back
    ''' to the current user's My Documents plus the product folder.
    ''' </summary>
    Public Function RetrieveDataFromConfiguration() As String

        Dim dataFolder As String = String.Empty
        Dim strErr As String = String.Empty

        Try
            If File.Exists(ConfigurationFilePath) = True Then

                ConfigurationManager.Deserialize()

                If ConfigurationManager.ProductConfig.CommonAppPath.EndsWith("Hyper-V Management Suite", StringComparison.InvariantCultureIgnoreCase) Then

                    dataFolder = ConfigurationManager.ProductConfig.CommonAppPath
                Else
                    dataFolder = Path.Combine(ConfigurationManager.ProductConfig.CommonAppPath, "Hyper-V Management Suite")
                End If

            Else

                ' A capacity of 300 characters is above MAX_PATH (260), which is the size
                ' SHGetFolderPath can write into this buffer.
                Dim strPath As New StringBuilder(300)

                ' 0 is SHGFP_TYPE_CURRENT (retrieve folder's current path).
                Const CSIDL_COMMON_DOCUMENTS As Integer = 46

                Dim lngFlag As Integer = CSIDL_COMMON_DOCUMENTS
                SHGetFolderPath(IntPtr.Zero, lngFlag, IntPtr.Zero, 0, strPath)

                dataFolder = Path.Combine(strPath.ToString(), "Hyper-V Management Suite")

            End If

        Catch ex As Exception
            strErr = ex.Message
            dataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Hyper-V Management Suite")
        End Try

        RetrieveDataFromConfiguration = dataFolder

    End Function

    ''' <summary>
    ''' Builds a path under the ProgramData value from the install state. With IncludeBackSlash it
    ''' inserts "\" only when the base lacks one, so "C:\PD" and "C:\PD\" both give "C:\PD\a.mdb"
    ''' for "a.mdb". Without it the two parts are joined raw, giving "C:\PDa.mdb".
    ''' </summary>
    Public Function CurrentPathNew(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String

        If IncludeBackSlash = True Then
            CurrentPathNew = RetrieveDataFromInstallState("ProgramData") & IIf(Right(RetrieveDataFromInstallState("ProgramData"), 1) <> "\", "\", "") & AStr_FileName
        Else
            CurrentPathNew = RetrieveDataFromInstallState("ProgramData") & AStr_FileName
        End If
    End Function

    ''' <summary>
    ''' Must run after any change to the configuration, so that CommonUserDataPath matches what
    ''' RetrieveDataFromConfiguration now reads.
    ''' </summary>
    Public Sub RefreshConfigurationData()

        CommonUserDataPath = RetrieveDataFromConfiguration()

    End Sub

    ''' <summary>
    ''' Callback for an application data folder change. It saves the new location, recomputes
    ''' CommonUserDataPath, makes sure that folder exists and makes it the current directory, and
    ''' then offers to carry the old settings across. Any exception is shown to the user instead of
    ''' being propagated.
    ''' </summary>
    Private Sub onappdatafolderchange(ByVal oldlocation As String, ByVal newlocation As String)

        Try
            ConfigurationManager.ProductConfig.CommonAppPath = newlocation

            ' Serialize has to come before RefreshConfigurationData. The refresh deserializes the
            ' file again when it exists, so refreshing first would reload the old path.
            ConfigurationManager.Serialize()

            RefreshConfigurationData()

            If Directory.Exists(CommonUserDataPath) = False Then
                Directory.CreateDirectory(CommonUserDataPath)
            End If

            Environment.CurrentDirectory = CommonUserDataPath

            Dim newConfigDirectory As New System.IO.DirectoryInfo(CommonUserDataPath)
            Dim oldConfigDirectory As New System.IO.DirectoryInfo(oldlocation)

            ' The trailing backslash stops "C:\Data2" from counting as inside "C:\Data". If the
            ' old folder is "C:\A\Hyper-V Management Suite" and the new one is "C:\A\Hyper-V
            ' Management Suite\Sub", this is True, so no copy starts into a folder inside the
            ' source.
            Dim isNewConfigSubDir As Boolean = newConfigDirectory.FullName.StartsWith(oldConfigDirectory.FullName & "\")

            ' Settings are copied or moved only when the location really changes, compared
            ' case-insensitively, the new path does not lie inside the old one, and the old path
            ' ends in the product folder. This keeps an unrelated parent folder from being copied
            ' wholesale.
            If String.Compare(oldConfigDirectory.FullName, newConfigDirectory.FullName, StringComparison.InvariantCultureIgnoreCase) <> 0 AndAlso Not isNewConfigSubDir AndAlso oldlocation.EndsWith("\Hyper-V Management Suite", StringComparison.InvariantCultureIgnoreCase) Then

                Dim CopySettingsDlg As New SettingsCopierConfirmationDialog

                Dim result As DialogResult = New DialogResult
                result = CopySettingsDlg.ShowDialog()

                ' Set whether the user confirms or cancels, so it marks only that a qualifying
                ' location change happened.
                blnIsPathChanged = True

                ' OK copies or moves according to the option chosen in the dialog. Any other
                ' result only creates an empty Settings folder at the new location.
                If (result = Windows.Forms.DialogResult.OK) Then
                    Dim blnIsMove As Boolean = (CopySettingsDlg.SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.MoveSettings)
                    strOldFolder = oldConfigDirectory.FullName
                    CopyDirectoryRecursively(oldConfigDirectory, newConfigDirectory, blnIsMove)
                Else
                    System.IO.Directory.CreateDirectory(CommonUserDataPath & "\Settings")
                End If

            Else
                WriteToLog(0, "Move or Copy operation not triggered", "Common", "onappdatafolderchange")
            End If

        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("The following error has occurred on changing Application Data Folder: " & vbCrLf & vbCrLf & ex.Message, "Hyper-V Management Suite", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    Private Sub OnLicenseActivated(ByVal lflags As Vss_LicEvaluation.CReturn)

        Try

            Dim value As Integer = lflags

            Select Case value
                Case EvalTypeEnum.Eval, EvalTypeEnum.NFR, EvalTypeEnum.Corporate

            End Select
        Catch ex As Exception
            WriteToLog(0, ex.Message, "Common", "OnLicenseActivated")
        End Try


    End Sub

    ''' <summary>
    ''' Opens the product web page with the shell's default handler. If the launch fails, the error
    ''' is shown in a message box and not thrown.
    ''' </summary>
    Private Sub onproductupgrade(ByVal donotshowagain As Boolean)
        Try
            System.Diagnostics.Process.Start("http://www.pelvera.com")
        Catch e As Exception
            MessageBox.Show(e.Message, "OnProductUpgrade", MessageBoxButtons.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Holds the full path of the folder that settings were last copied or moved from.
    ''' onappdatafolderchange sets it just before CopyDirectoryRecursively runs.
    ''' </summary>
    Dim strOldFolder As String

    ''' <summary>
    ''' Handles the files at this level first, then creates each subdirectory under the target and
    ''' recurses into it. When moving, it then deletes the source only if it is now empty. Because
    ''' children are processed before their parent, a fully emptied tree is deleted from the bottom
    ''' up. Errors on single files or subdirectories are logged and skipped, so the rest of the copy
    ''' continues.
    ''' </summary>
    Private Sub CopyDirectoryRecursively(source As DirectoryInfo, target As DirectoryInfo, Optional ByVal Move As Boolean = False)

        Try

            If Move = True Then
                For Each fi As FileInfo In source.GetFiles()
                    Try
                        fi.MoveTo(Path.Combine(target.FullName, fi.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common-CopyDirectoryRecursively", "MoveFiles")
                    End Try
                Next
            Else
                For Each fi As FileInfo In source.GetFiles()
                    Try
                        ' CopyTo is called without overwrite, so a file that already exists at the
                        ' target throws. The exception is logged and the existing file is kept;
                        ' MoveTo behaves the same way for existing names.
                        fi.CopyTo(Path.Combine(target.FullName, fi.Name))
                    Catch ex As Exception
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-CopyFiles")
                    End Try
                Next
            End If

            For Each SubDir As DirectoryInfo In source.GetDirectories
                Try
                    CopyDirectoryRecursively(SubDir, target.CreateSubdirectory(SubDir.Name), Move)
                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively -Recursive")
                End Try
            Next

            ' A source folder that still holds anything, such as a file that failed to move, is
            ' left in place and only a log entry is written.
            If Move = True Then
                ' Try Deletion
                Try
                    Dim directoryNames() As String = Directory.GetDirectories(source.FullName)

                    If directoryNames.Length = 0 Then
                        Dim fileNames() As String = Directory.GetFiles(source.FullName)
                        If fileNames.Length = 0 Then
                            source.Delete()
                        Else
                            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                        End If
                    Else
                        WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory-The directory still contains some sub-directories")
                    End If

                Catch ex As Exception
                    WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively-Delete empty directory")
                End Try
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to copy existing settings to the new location due to the following error" & vbCrLf & vbCrLf & ex.Message, "Hyper-V Management Suite", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            WriteToLog(Err.Number, Err.Description, "Common", "CopyDirectoryRecursively")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when at least one process named "Hyper-V Management Suite" is found, without
    ''' any ".exe" suffix. Any exception also returns True, so an error is treated as "running".
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean

        Dim runningProcesses() As Process
        Dim blnIsRunning As Boolean = False
        runningProcesses = Nothing

        Try
            runningProcesses = Process.GetProcessesByName("Hyper-V Management Suite")

            If runningProcesses IsNot Nothing AndAlso runningProcesses.Length > 0 Then
                blnIsRunning = True
            Else
                runningProcesses = Nothing
                runningProcesses = Process.GetProcessesByName("Hyper-V Management Suite")

                If runningProcesses IsNot Nothing AndAlso runningProcesses.Length > 0 Then
                    blnIsRunning = True
                End If
            End If

        Catch ex As InvalidOperationException
            blnIsRunning = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        Catch ex As Exception
            blnIsRunning = True
            WriteToLog(Err.Number, Err.Description, "Common", "EnsureApplicationInstanceRunning")
        End Try

        EnsureApplicationInstanceRunning = blnIsRunning

    End Function

    Public Sub ShowAboutDialog(ByVal parent As Form, ByVal productLogo As Bitmap, Optional ByVal loadAtStartup As Boolean = False)
        Dim vobjevaluation As Vss_LicEvaluation = Nothing

        Try

            vobjevaluation = New Vss_LicEvaluation()

            If ((vobjevaluation IsNot Nothing)) Then

                vobjevaluation.SetAppPath(CommonApplicationPath)
                vobjevaluation.ProductLongName = "Hyper-V Management Suite"
                vobjevaluation.ProductShortName = "HyperVManagementSuite"
                vobjevaluation.ProductVersion = VersionNumber
                vobjevaluation.SetCopyrightString(mGlob.CopyRight)
                vobjevaluation.SetProductTitle(DefaultCaption, False)

                Dim eval_type As EvalTypeEnum = gVssEvalType

                vobjevaluation.ShowAboutDialog(parent, loadAtStartup, productLogo, ProgramFilePath("", True), CommonAppDataPath, CommonUserDataPath, "HyperVManagementSuite", False, _appDataFolderChangeCallback, _licenseActivatedCallback)
                CheckEval(False)

                vobjevaluation = Nothing
            Else
                MessageBox.Show("Unable to create evaluation component", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to create evaluation component", GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Connects to the computer's virtualization WMI namespace and returns True when an
    ''' Msvm_ComputerSystem whose ElementName equals the computer name has the Caption "Hosting
    ''' Computer System". Any failure is logged with the computer name and returns False.
    ''' </summary>
    Public Function IsHostingComputerSystem(ByVal strComputerName As String, ByVal strUserName As String, ByVal strPassword As String, Optional ByVal strDomainName As String = "") As Boolean

        Dim blnIsHostingComputer As Boolean = False
        Dim computerSystemCollection As ManagementObjectCollection = Nothing
        Dim wmiPath As ManagementPath = Nothing
        Dim wmiScope As ManagementScope = Nothing
        Dim strOSVersion As String = String.Empty

        Try

            ' Only when both credentials are blank and a domain is given does it ask
            ' ADConnectionManager for credentials for that domain.
            If String.IsNullOrWhiteSpace(strUserName) And String.IsNullOrWhiteSpace(strPassword) AndAlso Not String.IsNullOrWhiteSpace(strDomainName) Then
                ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, strUserName, strPassword)
            End If

            Dim connectionOption As New ConnectionOptions
            connectionOption.Username = strUserName
            connectionOption.Password = strPassword

            strOSVersion = GetWindowsVersion(strComputerName, strUserName, strPassword)

            ' For the local machine the scope is built without ConnectionOptions, because WMI
            ' rejects explicit user credentials on local connections.
            If String.Equals(strComputerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then

                ' Versions 6.0 and 6.1 use the root\virtualization namespace; every other value,
                ' including an empty string after a failed version lookup, uses
                ' root\virtualization\v2.
                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    wmiScope = New ManagementScope("\\" & strComputerName & "\root\virtualization")
                Else
                    wmiScope = New ManagementScope("\\" & strComputerName & "\root\virtualization\v2")
                End If

            Else

                If strOSVersion.StartsWith("6.0") Or strOSVersion.StartsWith("6.1") Then
                    wmiPath = New ManagementPath("\\" & strComputerName & "\root\virtualization")
                    wmiScope = New ManagementScope(wmiPath, connectionOption)
                Else
                    wmiPath = New ManagementPath("\\" & strComputerName & "\root\virtualization\v2")
                    wmiScope = New ManagementScope(wmiPath, connectionOption)
                End If


            End If

            wmiScope.Connect()

            ' Backslashes and single quotes are escaped for WQL, so the name "O'Host" is matched
            ' as ElementName='O\'Host'.
            Dim wmiQuery As New ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" & If(strComputerName, String.Empty).Replace("\", "\\").Replace("'", "\'") & "'")
            Using wmiSearcher As New ManagementObjectSearcher(wmiScope, wmiQuery)
                computerSystemCollection = wmiSearcher.Get()

                Using computerSystemCollection
                    For Each wmiObject As ManagementObject In computerSystemCollection

                        Using wmiObject
                            If (wmiObject("Caption") = "Hosting Computer System") Then
                                Return True
                            End If
                        End Using

                    Next
                End Using
            End Using

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description & " - " & strComputerName, "mGlob", "IsHostingComputerSystem")
            blnIsHostingComputer = False
        End Try

        Return blnIsHostingComputer

    End Function

    ''' <summary>
    ''' Opens root\cimv2 through WMIOpenObjectEx, queries Win32_OperatingSystem and returns the
    ''' Version of the last row read. It returns an empty string when the connection fails or no row
    ''' comes back. Exceptions are swallowed, and whatever value was set so far is returned.
    ''' </summary>
    Public Function GetWindowsVersion(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String

        Dim strSystem As String
        Dim strVersion As String
        Dim objLocalRecordSet = Nothing

        Dim objLocalConnection = Nothing
        Dim objLocalError = Nothing

        strVersion = String.Empty
        strSystem = String.Empty

        Try

            If WMIOpenObjectEx(strHostName, "root\cimv2", strUserName, strPassword, objLocalConnection, objLocalError) Then

                objLocalRecordSet = objLocalConnection.ExecQuery("SELECT * FROM Win32_OperatingSystem")

                If Not objLocalRecordSet Is Nothing Then

                    If objLocalRecordSet.Count > 0 Then

                        For Each objLocalItem In objLocalRecordSet

                            ' Reset for each row, so a DBNull Version makes the result Nothing
                            ' rather than an empty string.
                            strVersion = Nothing

                            Err.Clear()
                            If Not IsDBNull(objLocalItem.Version) Then
                                strVersion = objLocalItem.Version
                            End If
                            If Err.Number <> 0 Then
                                WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetOSInfo-Version")
                            End If

                            strSystem = Nothing

                            Err.Clear()
                            If Not IsDBNull(objLocalItem.Caption) Then
                                strSystem = objLocalItem.Caption
                            End If
                            If Err.Number <> 0 Then
                                WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "GetOSInfo-Operating System")
                            End If

                        Next

                    Else
                        WriteToLog(-1, "No Operating System information available or WMI returned an error.", "HyperVManagementSuite-Common-mGlob", "GetWindowsVersion")
                    End If

                End If

            Else
                If Not IsNothing(objLocalError) Then
                    ' As used here, element 0 of the error data is the number and element 1 is the
                    ' description.
                    WriteToLog(objLocalError(0), objLocalError(1) & vbTab & "Connect to computer", "HyperVManagementSuite-Common-mGlob", "GetWindowsVersion")
                End If

            End If

        Catch ex As Exception

        Finally

            objLocalConnection = Nothing
            objLocalError = Nothing
            objLocalRecordSet = Nothing

        End Try

        GetWindowsVersion = strVersion
    End Function

End Module
