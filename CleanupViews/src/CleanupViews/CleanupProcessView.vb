Imports System.IO

Imports Pelvera.Windows.Application.UI
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.Windows.Application.Text
Imports Pelvera.Windows.Management
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Resources
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Database
Imports Pelvera.Windows.Application.Schedule
Namespace CleanupViews
Friend Class CleanupProcessView

    Inherits FormView

    Implements IWizardViewTransition, IProcessStatusUpdatable


    Private objCleanupSettings As HyperVTaskCleaner.CleanupSettings

    Private objUninstaller As HyperVTaskCleaner.Flow.IWizardFinisher

    ''' <summary>
    ''' All three flags start True, so Cancel, Finish and Back are available until Start runs. Start
    ''' clears them all, and DoCleanup sets only blnFinishButton back to True. Cancel and Back
    ''' therefore stay unavailable after cleanup.
    ''' </summary>
    Private blnCancelButton As Boolean = True        'enables the Cancel button
    Private blnFinishButton As Boolean = True 'enables the Finish button
    Private blnBackButton As Boolean = True 'enables the Back button

    ''' <summary>
    ''' Constructor of the cleanup process view
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="cleanupSettings"></param>
    ''' <param name="uninstallerInstance"></param>
    Friend Sub New(ByVal title As String, ByVal cleanupSettings As HyperVTaskCleaner.CleanupSettings, ByVal uninstallerInstance As HyperVTaskCleaner.Flow.IWizardFinisher)
        MyBase.New(title)
        objCleanupSettings = cleanupSettings
        objUninstaller = uninstallerInstance
        InitializeComponent()
    End Sub

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return blnCancelButton
        End Get
    End Property


    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            Return blnFinishButton
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return blnBackButton
        End Get
    End Property

    ''' <summary>
    ''' This is the last page, so Next is never offered.
    ''' </summary>
    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Starts the cleanup process
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()

        Try

            ' The flags are cleared before the invalidate request, so the navigator reads the new
            ' Supports* values and disables the buttons before the worker thread starts. Refresh
            ' paints the progress bar before any work begins.
            ProcessProgress.Visible = True
            blnCancelButton = False
            blnFinishButton = False
            blnBackButton = False
            Navigator.SendInvalidateRequest(Me)
            Refresh()

            'Begin a seperate thread for the cleanup process
            Dim myThread As New System.Threading.Thread(AddressOf DoCleanup)
            ' DoCleanup and every status update it raises run on this new thread. The Catch below
            ' covers only the setup up to this point; exceptions inside DoCleanup do not reach it.
            myThread.Start()

        Catch ex As Exception
            Dim strMessage As String = String.Empty

            If ex.InnerException IsNot Nothing Then
                strMessage = vbNewLine + vbNewLine + ex.InnerException.Message
            End If

            MessageBox.Show(ex.Message + strMessage, "Hyper-V Management Suite Uninstall Wizard", _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Does the cleanup process in this function.
    ''' Deletes all the scheduled tasks
    ''' Deletes all the entries from profile information and stored user profiles
    ''' Removes all the files/executables/shortcuts/links etc; if user selects the option cleanup worker files
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DoCleanup()
        Try
            'Get the Database Information from the settings XML File
            Dim blnSuccess As Boolean
            Dim RetVal As Boolean = GetDatabaseInfo()
            Dim blnSecondSuccess As Boolean
            'Proceed only if the Database Information was found
            If RetVal = True Then
                'Cleans the Scheduled Tasks From Database
                blnSuccess = CleanScheduledTasks()
                'Cleans the Stored User Profiles Information
                blnSecondSuccess = CleanStoredUserProfiles()
                'If the stored user profiles were cleaned then cleaning worker file and directory
                If blnSecondSuccess = True Then
                    'Cleans the Task Entries like Desktop Shortcuts/Start Menu/Programs Files and Other files
                    CleanTaskEntries()
                End If
            End If
        Catch ex As Exception
            Throw New ApplicationException("Could not complete the cleanup process", ex)
        Finally
            ' Finish is re-enabled and the uninstaller finished on every path, including when the
            ' database information was missing or a step threw. The flag is set before Finish is
            ' called.
            blnFinishButton = True
            objUninstaller.Finish()
        End Try
    End Sub
    ''' <summary>
    ''' Cleans the scheduled tasks using SQL Database
    ''' </summary>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>

    Public Function CleanScheduledTasksSQL() As Boolean

        'Create the Function Return Value & Initializes it as "True" by Default
        Dim blnReturnValue As Boolean = True
        Dim objJobScheduler As Object
        Dim dtTempDataTable As DataTable = Nothing
        Dim objDataRow As DataRow = Nothing
        Dim strTaskName As String = String.Empty

        'Initialize the SQL Connection & SQL Table Query [String] to Empty
        Dim SqlCn As System.Data.SqlClient.SqlConnection = Nothing
        Dim SqlDataAdapter As System.Data.SqlClient.SqlDataAdapter = Nothing
        Dim DS As DataSet = Nothing
        Dim strDatabaseName As String = Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName


        Try

            If OpenSQLConnection(SqlCn, strDatabaseName) = True Then
                If objCleanupSettings.CleanupScheduleTasks = True Or objCleanupSettings.CleanupWorkerFiles = True Then
                    OnProcessStatusUpdate("Cleaning up scheduled tasks...")


                    'Get the Scheduled Tasks from the InfotblScheduleMain Table
                    SqlDataAdapter = New SqlClient.SqlDataAdapter("Select * From [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & "InfotblScheduleMain]", SqlCn)
                    DS = New DataSet

                    SqlDataAdapter.Fill(DS, "ResultTable")
                    If DS.Tables("ResultTable").Rows.Count > 0 Then
                        'and enumerate the table entries and assign them to data row variable
                        dtTempDataTable = DS.Tables("ResultTable")
                        ' The late-bound scheduler object is created only when there are rows, and
                        ' its ScheduleHandle is set before any DeleteTask call.
                        objJobScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
                        objJobScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

                        ' Each row has its own Try, so one failed deletion is logged, the result
                        ' is set to False, and the loop continues. Tasks that are missing or
                        ' running are skipped without counting as failures.
                        For Each objDataRow In dtTempDataTable.Rows
                            'Tries to Delete Scheduled Tasks from OS Created Based on Records Returned from DataBase
                            'If Any Task is Running it does not delete that task
                            Try
                                'Assign Task Name from Database Result Set
                                strTaskName = objDataRow("TaskName").ToString

                                'Check For Task Existance and Check if Task is Currently Running
                                If Not String.IsNullOrEmpty(strTaskName) AndAlso _
                                   ScheduleTaskSettings.IsTaskExists(strTaskName, False) = True AndAlso _
                                   ScheduleTaskSettings.IsTaskRunning(strTaskName) = False Then

                                    'Delete The Scheduled Task if Task Does not Currently Running
                                    OnProcessStatusUpdate(String.Format("Deleting scheduled task '{0}'", strTaskName))
                                    objJobScheduler.DeleteTask(strTaskName)
                                End If
                            Catch ex As Exception
                                blnReturnValue = False
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanScheduledTasks", strTaskName, ex.Message)
                            End Try
                        Next
                    End If
                End If
            End If

            'Close The SQL Datbase Connection
            CloseSQLConnection(SqlCn)

        Catch ex As Exception
            blnReturnValue = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanScheduledTasks", ex.Message)
        Finally

            'Dispose the Data Objects
            If dtTempDataTable IsNot Nothing Then dtTempDataTable.Dispose()
            dtTempDataTable = Nothing
            DS = Nothing
            SqlDataAdapter = Nothing
            ' The second close is a no-op after a normal run, because CloseSQLConnection acts only
            ' on an open connection. On the exception path it is the call that closes the
            ' connection.
            CloseSQLConnection(SqlCn)
        End Try
        'Return the Value
        Return blnReturnValue
    End Function
   

    ''' <summary>
    ''' Cleans the stored user profiles
    ''' </summary>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Function CleanStoredUserProfiles() As Boolean


        'Create the Function Return Value & Initializes it as "True" by Default
        Dim blnReturnValue As Boolean = True

        'Create & Initialize the Variables that will be used in the Function
        Dim strProfiles As New List(Of String)
        Dim strProfile As String
        Try
            If objCleanupSettings.CleanupScheduleTasks = True Or objCleanupSettings.CleanupWorkerFiles = True Then

                'Display The Process Status to the User
                OnProcessStatusUpdate("Deleting stored user profiles...")

                'Retrieve All the Stored User Profiles
                strProfiles = Hyper_V_Suite_Common.ProfileManagment.GetProfiles()

                'Loop the List & Try to Delete the Profile 
                For Each strProfile In strProfiles
                    Try
                        OnProcessStatusUpdate(String.Format("Deleting stored user profile {0}'", strProfile))
                        ' The existence check means a profile with no stored credential is skipped
                        ' rather than counted as a failure.
                        If StoredCredential.Exists(strProfile, StoredCredentialType.GenericCredential) Then StoredCredential.Delete(strProfile, StoredCredentialType.GenericCredential)
                    Catch ex As Exception
                        blnReturnValue = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanStoredUserProfiles", strProfile, ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            blnReturnValue = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanStoredUserProfiles", ex.Message)
        Finally
            strProfiles = Nothing
        End Try

        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Deletes all the task entries like desktop shortcuts ,start menu shortcuts, Installation directory  and registry.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CleanTaskEntries()
        ' Everything below sits in one Try. The first delete that throws stops the rest of the
        ' file and folder removal, and only a log entry records it.
        If objCleanupSettings.CleanupWorkerFiles = True Then
            Try

                OnProcessStatusUpdate("Deleting Report settings information...")

                Dim FilePath As String
                'Gets the report settings folder
                FilePath = Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration

                'Deletes the HyperVInfo.src file inside the Common App data
                If File.Exists(FilePath & "\HyperVInfo.src") Then File.Delete(FilePath & "\HyperVInfo.src")

                'Deletes the Error log textfile inside the common  App data
                If File.Exists(FilePath & "\HyperVSuiteErrorLog.Log") Then File.Delete(FilePath & "\HyperVSuiteErrorLog.Log")

                If Directory.Exists(FilePath) Then
                    Dim strFile As String

                    'Deletes the HyperVSuite.mdb file inside the Common App data
                    For Each strFile In Directory.GetFiles(FilePath, "*.mdb")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.ark file inside the Common App data
                    For Each strFile In Directory.GetFiles(FilePath, "*.ark")
                        File.Delete(strFile)
                    Next

                    'Deletes the HyperVInfo.src file inside the Common App data
                    For Each strFile In Directory.GetFiles(FilePath, "*.src")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.lst file inside the Common App data
                    For Each strFile In Directory.GetFiles(FilePath, "*.lst")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.dat file inside the Common App data
                    For Each strFile In Directory.GetFiles(FilePath, "*.dat")
                        File.Delete(strFile)
                    Next
                    For Each strFile In Directory.GetFiles(FilePath, "*.csv")
                        File.Delete(strFile)
                    Next

                    ' This removes every remaining top-level file, including any not matched by
                    ' the extension passes above.
                    For Each strFile In Directory.GetFiles(FilePath, "*")
                        File.Delete(strFile)
                    Next
                    Dim objFolder As String
                    Dim subFldersName As String
                    ' The AllDirectories list is taken once, before the loop, and holds nested
                    ' paths too. Once a parent is deleted recursively, its children later in the
                    ' same list are already gone, which is why every use below checks
                    ' Directory.Exists first.
                    For Each objFolder In Directory.GetDirectories(FilePath, "*", SearchOption.AllDirectories)
                        If Directory.Exists(objFolder) Then
                            For Each subFldersName In Directory.GetDirectories(objFolder, "*", SearchOption.AllDirectories)
                                If Directory.Exists(subFldersName) Then
                                    For Each singleFile As String In Directory.GetFiles(subFldersName, "*")
                                        File.Delete(singleFile)
                                    Next
                                End If
                                If Directory.Exists(subFldersName) Then Directory.Delete(subFldersName, True)
                            Next
                        End If

                        If Directory.Exists(objFolder) Then
                            For Each singleFile As String In Directory.GetFiles(objFolder, "*")
                                File.Delete(singleFile)
                            Next
                        End If

                        If Directory.Exists(objFolder) Then Directory.Delete(objFolder, True)

                    Next

                    ' This is a fresh snapshot of whatever survived the pass above. The Exists
                    ' check is still needed, because a recursive delete of one entry removes
                    ' entries listed after it.
                    For Each objFolder In Directory.GetDirectories(FilePath, "*", SearchOption.AllDirectories)
                        If Directory.Exists(objFolder) Then
                            Directory.Delete(objFolder, True)
                        End If
                    Next

                    For Each objFolder In Directory.GetDirectories(FilePath, "*", SearchOption.AllDirectories)
                        Directory.Delete(objFolder, True)
                    Next

                End If

                If Directory.Exists(Hyper_V_Suite_Common.mGlob.CommonAppDataPath) = True Then
                    Dim strFile As String

                    'Deletes the HyperVSuite.mdb file inside the Common App data
                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.mdb")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.ark file inside the Common App data
                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.ark")
                        File.Delete(strFile)
                    Next

                    'Deletes the HyperVInfo.src file inside the Common App data
                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.src")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.lst file inside the Common App data
                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.lst")
                        File.Delete(strFile)
                    Next

                    'Deletes the Messages.dat file inside the Common App data
                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.dat")
                        File.Delete(strFile)
                    Next

                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*.csv")
                        File.Delete(strFile)
                    Next

                    For Each strFile In Directory.GetFiles(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*")
                        File.Delete(strFile)
                    Next

                    Dim strSubfolder As String

                    'Remove all the Sub Folders
                    For Each strSubfolder In Directory.GetDirectories(Hyper_V_Suite_Common.mGlob.CommonAppDataPath, "*", SearchOption.AllDirectories)
                        If Directory.Exists(strSubfolder) Then Directory.Delete(strSubfolder, True)
                    Next

                End If
                ' Directory.Delete without the recursive flag succeeds only on an empty folder, so
                ' it depends on the clearing above.
                If Directory.Exists(Hyper_V_Suite_Common.mGlob.CommonAppDataPath) = True Then

                    'Remove the Common Application Data Folder
                    Directory.Delete(Hyper_V_Suite_Common.mGlob.CommonAppDataPath)
                End If

                ' This is also non-recursive, so FilePath is removed only if the passes above
                ' emptied it.
                If Directory.Exists(FilePath) Then Directory.Delete(FilePath)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanTaskEntries", ex.Message)
            Finally
                ' This runs whether or not deletion succeeded. It leaves the process's current
                ' directory on the Desktop rather than on a folder that may have just been
                ' removed.
                System.Environment.CurrentDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Cleans the scheduled tasks using Access DataBase
    ''' </summary>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Function CleanScheduledTasks() As Boolean

        'Create the Function Return Value & Initializes it as "True" by Default
        Dim blnReturnValue As Boolean = True
        Dim objJobScheduler As Object
        'Create & Initialize the Variables that will be used in the Function
        Dim OleDbAdapter As OleDbDataAdapter

        'Initialize the Access Connection & Access Table Query [String] to Empty
        Dim AccessDBCn As OleDbConnection = Nothing
        Dim strQuery As String = String.Empty
        Dim DS As DataSet = Nothing
        Dim dtTempDataTable As DataTable = Nothing
        Dim dtrDatarow As DataRow = Nothing
        Dim strTaskName As String = String.Empty

        ' The Jet database is the HyperVInfo.src file in the configuration folder.
        ' CleanTaskEntries deletes that file later, so this method must run before it, as
        ' DoCleanup arranges.
        Dim DatabasePath As String = Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration & "\HyperVInfo.src"


        Try
            'This Function Create a Connection to the AccessDB (MDB File) & Returns Value as a Boolean
            If OpenOLEDBConnection(AccessDBCn, DatabasePath) = True Then
                If objCleanupSettings.CleanupScheduleTasks = True Or objCleanupSettings.CleanupWorkerFiles = True Then
                    'Display The Process Status to the User
                    OnProcessStatusUpdate("Cleaning up scheduled tasks...")

                    'Retrieve the Scheduled Task Records from the "tblScheduleMain" Table in the MDB Connected Database
                    OleDbAdapter = New OleDbDataAdapter("Select * From tblScheduleMain", AccessDBCn)

                    DS = New DataSet

                    OleDbAdapter.Fill(DS, "ResultTable")

                    If DS.Tables("ResultTable").Rows.Count > 0 Then
                        dtTempDataTable = DS.Tables("ResultTable")
                        objJobScheduler = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
                        objJobScheduler.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

                        For Each dtrDatarow In dtTempDataTable.Rows
                            Try
                                strTaskName = dtrDatarow("TaskName").ToString

                                If Not String.IsNullOrEmpty(strTaskName) AndAlso _
                                   ScheduleTaskSettings.IsTaskExists(strTaskName, False) = True AndAlso _
                                   ScheduleTaskSettings.IsTaskRunning(strTaskName) = False Then
                                    'Delete The Scheduled Task
                                    OnProcessStatusUpdate(String.Format("Deleting scheduled task '{0}'", strTaskName))
                                    objJobScheduler.DeleteTask(strTaskName)
                                End If
                            Catch ex As Exception
                                blnReturnValue = False
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanScheduledTasks", strTaskName, ex.Message)
                            End Try
                        Next

                    End If
                    ' The SQL Server cleanup is reached only from here. It runs only when the
                    ' Access file opened and a cleanup option is set. Its outcome does not affect
                    ' this method's return value.
                    CleanSQlRelatedDetails()
                End If
            End If

        Catch ex As Exception
            blnReturnValue = False
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanScheduledTasks", ex.Message)
        Finally

            'Close The Access Datbase Connection
            If AccessDBCn.State <> ConnectionState.Closed Then
                AccessDBCn.Close()

                AccessDBCn = Nothing
            End If

            'Dispose OleDbDataAdapter
            If dtTempDataTable IsNot Nothing Then dtTempDataTable.Dispose()
            dtTempDataTable = Nothing
            DS = Nothing
            OleDbAdapter = Nothing

        End Try

        'Return the Value
        Return blnReturnValue

    End Function

    Public Function CheckSQLExistence(ByVal SQLDBName As String) As Boolean
        Dim Cmd As Object
        Dim SQLCount As Integer = 0
        Dim SqlCn As New SqlClient.SqlConnection
        Dim strSQL As String = String.Empty
        Dim strDatabasePath As String = String.Empty
        Dim strVersion As String = String.Empty
        Cmd = Nothing
        SQLCount = 0
        strDatabasePath = String.Empty
        CheckSQLExistence = False
        Try
            strSQL = "Select count(*) from sys.databases where name= @name"
            ' The connection is opened with SQLDBName as its catalog. If that database does not
            ' exist, the open fails and the function returns False without running the count.
            If OpenSQLConnection(SqlCn, SQLDBName) = True Then
                Cmd = New SqlClient.SqlCommand(strSQL, SqlCn)
                ' A Nothing name is sent as an empty string so the parameter always carries a
                ' value.
                Cmd.Parameters.AddWithValue("@name", If(SQLDBName, String.Empty))
                ' The count comes back as an Object and is converted to Integer. Any count above
                ' zero means the name exists.
                SQLCount = Cmd.ExecuteScalar
                If SQLCount > 0 Then
                    CheckSQLExistence = True
                Else
                    CheckSQLExistence = False
                End If
            End If
        Catch SQLEx As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanSQLExistence", SQLEx.Message)
            CloseSQLConnection(SqlCn)
        Finally
            CloseSQLConnection(SqlCn)
            Cmd = Nothing
            SqlCn = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The order matters. Scheduled tasks are read from the SQL schedule table before any table is
    ''' dropped. Then the computer-prefixed tables are dropped, then the per-machine database. The
    ''' shared database is dropped last, and only on request. For example, on computer HOST1 the
    ''' per-machine database is HyperVManagementSuite-HOST1.
    ''' </summary>
    Public Sub CleanSQlRelatedDetails()
        Dim blnCleanUpEntireDatabase As Boolean = False
        Try
            CleanScheduledTasksSQL()
            DeleteCurrentInstallationTables()
            blnCleanUpEntireDatabase = objCleanupSettings.CleanUpEntireDatabase
            For Each strDBName As String In New String() {"HyperVManagementSuite"}
                If DoesDatabaseExist(strDBName & "-" & My.Computer.Name) Then
                    DeleteDataBase(strDBName & "-" & My.Computer.Name)
                End If

                ' The shared database is dropped only when CleanUpEntireDatabase is set, and only
                ' if it exists.
                If blnCleanUpEntireDatabase AndAlso DoesDatabaseExist(strDBName) Then DeleteDataBase(strDBName)
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CleanSQLDetails", ex.Message)
        End Try

    End Sub


#Region "Process Status Events"

    ''' <summary>
    ''' Handles process status update event
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents updatableObject As IProcessStatusUpdatable = Me

    ''' <summary>
    ''' Raises process status update event
    ''' </summary>
    ''' <param name="statusText"></param>
    ''' <remarks></remarks>
    Public Overloads Sub OnProcessStatusUpdate(ByVal statusText As String) Implements IProcessStatusUpdatable.OnProcessStatusUpdate
        ' The event is handled by UpdateProcessStatus through the updatableObject field, which
        ' refers to this same instance. The handler is entered on whichever thread raised the
        ' event and passes the update to the form's own thread when needed.
        RaiseEvent ProcessStatusUpdate(Me, New ProcessStatusUpdateEventArgs(statusText))
    End Sub

    ''' <summary>
    ''' Raises process status update event
    ''' </summary>
    ''' <param name="statusText"></param>
    ''' <param name="percentageCompleted"></param>
    ''' <remarks></remarks>
    Public Overloads Sub OnProcessStatusUpdate(ByVal statusText As String, ByVal percentageCompleted As Integer) Implements IProcessStatusUpdatable.OnProcessStatusUpdate
        RaiseEvent ProcessStatusUpdate(Me, New ProcessStatusUpdateEventArgs(statusText, percentageCompleted))
    End Sub

    ''' <summary>
    ''' Raised when there is a process status update
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ProcessStatusUpdate(ByVal sender As Object, ByVal e As ProcessStatusUpdateEventArgs) Implements IProcessStatusUpdatable.ProcessStatusUpdate

    ''' <summary>
    ''' Updates process status
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UpdateProcessStatus(ByVal sender As Object, ByVal e As ProcessStatusUpdateEventArgs) Handles updatableObject.ProcessStatusUpdate
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Object, ProcessStatusUpdateEventArgs)(AddressOf UpdateProcessStatus), sender, e)
            Return
        End If
        ProcessLabel.Text = e.StatusText
        ProcessLabel.Refresh()
        ' The bar uses the Marquee style, so the animation runs regardless of the percentage
        ' passed here.
        ProcessProgress.Value = e.PercentageCompleted
    End Sub

#End Region

#Region "CleanupSQLEntries"


    ''' <summary>
    ''' Failures return False without logging. If Open throws, dbConnection still holds the unopened
    ''' connection.
    ''' </summary>
    Public Function OpenOLEDBConnection(ByRef dbConnection As OleDbConnection, ByVal DataSource As String) As Boolean
        Dim blnReturnValue As Boolean = False
        Try
            dbConnection = New OleDb.OleDbConnection("Provider = Microsoft.jet.oledb.4.0; data source = " & DataSource)
            dbConnection.Open()
            blnReturnValue = True
        Catch ex As Exception
            blnReturnValue = False
        End Try
        Return blnReturnValue
    End Function

    Public Function GetDatabaseInfo() As Boolean

        Dim strFilePath As String = String.Empty

        'TO COMBINE THE TWO PATHS TO GET THE DATABASE INFORMATION XML FROM THE CURRENT USER DATA PATH
        strFilePath = IO.Path.Combine(Hyper_V_Suite_Common.mGlob.CommonUserDataPath, "Settings")
        strFilePath = IO.Path.Combine(strFilePath, "SQLServerDetails.xml")
        Dim blnSuccess As Boolean = False
        ' blnSuccess is always False at this point, so this block always runs.
        If (Not blnSuccess) Then
            'IF THE DATABASE INFORMATION XML IS AVAILABLE THEN PROCCEED FURTHER
            Try
                'IF THE XML FILE NOT AVALIABLE THEN LOG THAT THE XML FILE DOES NOT EXIST
                If Len(Dir(strFilePath)) = 0 Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "FindDatabase", "Error", "Could not find the Schedule database information(XML).")
                    Exit Function
                Else
                    Dim isWindows As Boolean
                    'IF THE XML FILE IS AVALIABLE THEN FIND DATABASE AND SUBSEQUENT INFORMATION
                    isWindows = False
                    ' This reads the file from CurrentPath("Settings", True), while the existence
                    ' check above uses CommonUserDataPath. Both paths must lead to the same
                    ' settings file.
                    Dim strDB As String = FindDatabase(Path.Combine(Hyper_V_Suite_Common.mGlob.CurrentPath("Settings", True), "SQLServerDetails.xml"), isWindows, _
                                                       Hyper_V_Suite_Common.ADConnectionManager.SQLServerName, Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName)
                    ' Any value other than "MDB" selects the SQL backend, including the empty
                    ' string FindDatabase returns when it finds no usable row.
                    Select Case strDB
                        Case "MDB"
                            Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB
                        Case Else
                            Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL
                    End Select
                    ' This is True once the file was read, even if no database row was found.
                    blnSuccess = True
                    'THIS BLOCK IS EXECUTED ONLY IF THE AUTHENTICATION MODE IS FOUND TO BE WINDOWS AUTHENTICATION (WINDOWS MODE),
                    'THIS WILL NOT SET THE SQL USERNAME AND PASSWORD.
                    If (isWindows = True) Then
                        Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication
                        'IF THE AUTHENTICATION MODE FOUND TO BE SQL SERVER AUTHENTICATION (MIXEDMODE),THIS WILL SET THE 
                        'SQL USERNAME AND PASSWORD INFORMATION.
                    Else
                        Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication
                        ' In mixed mode the SQL password is looked up by the SQL user name. In
                        ' DoCleanup this runs before CleanStoredUserProfiles.
                        Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword = Hyper_V_Suite_Common.ProfileManagment.GetPasswordForProfile(Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName)
                    End If
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "GetDatabaseInfo", "Error in finding GetDatabaseInfo", ex.Message)
            End Try
        End If
        Return blnSuccess
    End Function

    Public Function FindDatabase(ByVal FilePath As String, ByRef blnIsWindows As Boolean, ByRef strSQLServerName As String, ByRef strSQlServerUserName As String) As String
        Dim DBProfileSet As New DataSet("DATABASEPROFILE")
        Dim dbProfileRows As DataRow()
        Dim strBackEnd As String = String.Empty

        Try
            If File.Exists(FilePath) = False Then Return strBackEnd

            DBProfileSet.ReadXml(FilePath)

            If DBProfileSet.Tables.Count > 0 Then

                dbProfileRows = DBProfileSet.Tables("Database Details").Select("[DATABASE]<>" & StringFormat.Quotes(""))

                ' Only the first matching row is used. When the file is missing or no row matches,
                ' the ByRef outputs keep the values the caller passed in.
                For Each ProfileRow As DataRow In dbProfileRows
                    strBackEnd = ProfileRow("DATABASE").ToString()
                    ' strBackEnd is assigned before CBool. If Iswindows cannot be converted, the
                    ' exception is logged and the backend already read is still returned.
                    blnIsWindows = CBool(ProfileRow("Iswindows").ToString())
                    strSQLServerName = ProfileRow("SQLServerName").ToString()
                    strSQlServerUserName = ProfileRow("SQLServerUserName").ToString()
                    Exit For
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "FindDatabase", "Error in finding database file", ex.Message)
        Finally
            DBProfileSet = Nothing
        End Try

        Return strBackEnd
    End Function

    Public Function OpenSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal strDatabaseName As String = "Master") As Boolean
        Dim blnReturnValue As Boolean = False
        Dim strConnectionString As String = String.Empty

        Try
            ' If the auth mode is neither Mixed nor Windows, the connection string stays empty.
            ' The Open below then fails, and the failure is logged and returned as False.
            If Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication Then
                strConnectionString = "Data Source=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";" &
                                      "Initial Catalog=" & _
                                      strDatabaseName & ";User ID=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName & ";Password=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword
            ElseIf Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication Then
                strConnectionString = "Data Source=" & Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";" & _
                                      "Initial Catalog=" & _
                                      strDatabaseName & ";Integrated Security=SSPI"
            End If


            objConnectionObject = New SqlClient.SqlConnection(strConnectionString)
            objConnectionObject.Open()
            blnReturnValue = True

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "OpenSQLConnection", "Error", Err.Description)
            blnReturnValue = False
        End Try

        Return blnReturnValue
    End Function

    ''' <summary>
    ''' This returns True only when it actually closed an open connection. The caller's variable is
    ''' cleared only when SetNothing is True.
    ''' </summary>
    Public Function CloseSQLConnection(ByRef objConnectionObject As SqlConnection, Optional ByVal SetNothing As Boolean = False) As Boolean
        Dim blnReturnValue As Boolean = False

        Try
            If Not objConnectionObject Is Nothing Then
                If objConnectionObject.State = ConnectionState.Open Then
                    objConnectionObject.Close()
                    blnReturnValue = True
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "CloseSQLConnection", "Error", Err.Description)
            blnReturnValue = False
        Finally
            If SetNothing = True Then objConnectionObject = Nothing
        End Try

        Return blnReturnValue
    End Function

    Public Function DropTaskSQLDatabase(ByVal strDatabase As String) As Boolean
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strSQL As String = String.Empty
        Dim strTableInfo As String
        Try
            strTableInfo = String.Empty
            If DatabaseHelper.OpenDBConnectionEx(objConnection, strDatabase) = True Then
                For Each strTableInfo In New String() {"HyperVManagementSuite"}
                    strSQL = "Select * from sys.databases where name= '" & strTableInfo & "'"
                    If DatabaseHelper.OpenRecordsetEx(objConnection, objRecordSet, strSQL) = True Then
                        While (Not objRecordSet.Eof)
                            Dim strUSQL As String
                            strUSQL = "Use Master Drop database [" & objRecordSet("name").Value & "-" & My.Computer.Name & "]"
                            objConnection.Execute(strUSQL)
                            objRecordSet.MoveNext()
                        End While
                    End If
                    DatabaseHelper.CloseRecordsetEx(objRecordSet)
                Next
            End If
            DatabaseHelper.CloseDBConnectionEx(objConnection)
        Catch exSQL As Exception
        End Try
    End Function

    Public Shared Function NewOpenSQLConnection(ByVal databaseName As String,
                                                ByRef SQLCn As SqlClient.SqlConnection,
                                                Optional ByVal callingFunction As String = "") As Boolean
        Dim blnResult As Boolean = False

        ' Any connection passed in is disposed first, so the ByRef variable always ends up holding
        ' a new connection or the disposed one.
        If SQLCn IsNot Nothing Then SQLCn.Dispose()

        Try

            ' With no server name, or an auth mode that is neither Mixed nor Windows, no
            ' connection is made and the result is False.
            If Not String.IsNullOrEmpty(Hyper_V_Suite_Common.ADConnectionManager.SQLServerName) Then

                If Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication Then
                    SQLCn = New SqlConnection("Data Source=" & _
                                              Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";Initial catalog=" & _
                                              databaseName & ";MultipleActiveResultSets= TRUE;uid=" & _
                                              Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserName & ";pwd=" & _
                                              Hyper_V_Suite_Common.ADConnectionManager.SQLServerUserPassword)
                    SQLCn.Open()
                    blnResult = True
                ElseIf Hyper_V_Suite_Common.ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication Then
                    SQLCn = New SqlConnection("Data Source=" & _
                                              Hyper_V_Suite_Common.ADConnectionManager.SQLServerName & ";Initial catalog=" & _
                                              databaseName & ";MultipleActiveResultSets= TRUE;Integrated Security=True")
                    SQLCn.Open()
                    blnResult = True
                End If
            End If


        Catch ex As Exception
            blnResult = False
        Finally
            NewOpenSQLConnection = blnResult
        End Try
    End Function

    Public Shared Sub CloseNewSQLConnection(ByRef objSQLcon As SqlClient.SqlConnection)
        ' Only an open connection is closed, disposed and set to Nothing. A closed but non-null
        ' connection is left as it is.
        If objSQLcon IsNot Nothing AndAlso objSQLcon.State = ConnectionState.Open Then
            'closing sql connection
            objSQLcon.Close()
            objSQLcon.Dispose()
            objSQLcon = Nothing
        End If
    End Sub

    Public Shared Function DoesDatabaseExist(ByVal databaseName As String) As Boolean
        Dim bresult As Boolean = False
        Dim sqlCmd As SqlClient.SqlCommand
        Dim sqlCn As SqlClient.SqlConnection = Nothing
        Dim dbName As String = String.Empty

        Try

            ' The existence check connects to master, so it works whether or not the named
            ' database exists.
            If NewOpenSQLConnection("master", sqlCn, "DoesDatabaseExist-OpenCn") AndAlso sqlCn IsNot Nothing Then
                If sqlCn.State = ConnectionState.Open Then
                    sqlCmd = New SqlClient.SqlCommand("SELECT name from SYS.DATABASES WHERE name=@name", sqlCn)
                    sqlCmd.Parameters.AddWithValue("@name", If(databaseName, String.Empty))

                    ' ExecuteScalar gives Nothing when no row matches. The IsNullOrEmpty test
                    ' below treats that as not found.
                    dbName = CStr(sqlCmd.ExecuteScalar())

                    sqlCmd.Dispose()

                    ' Names are compared case-insensitively. Any error leaves the result False.
                    If Not String.IsNullOrEmpty(dbName) AndAlso String.Compare(dbName, databaseName, True) = 0 Then
                        bresult = True
                    End If
                End If

                'closing sql connection
                CloseNewSQLConnection(sqlCn)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "DoesDatabaseExist", ex.Message)
        Finally
            CloseNewSQLConnection(sqlCn)
            DoesDatabaseExist = bresult
        End Try
    End Function

    Public Shared Function DeleteDataBase(ByVal databaseName As String) As Boolean
        Dim sqlCmd As SqlClient.SqlCommand
        Dim bresult As Boolean = False
        Dim sqlCn As SqlClient.SqlConnection = Nothing

        sqlCmd = New SqlClient.SqlCommand()
        Try

            ' Connecting requires the database itself to be reachable. If the open fails, nothing
            ' is attempted and False is returned.
            If NewOpenSQLConnection(databaseName, sqlCn, "") AndAlso sqlCn IsNot Nothing AndAlso sqlCn.State = ConnectionState.Open Then

                sqlCmd.Connection = sqlCn

                ' Doubling each closing bracket keeps the name valid inside [ ] quoting. For
                ' example, a]b becomes [a]]b].
                Dim strQuotedName As String = Replace(databaseName, "]", "]]")

                'kindly do not fold the below code,it will disturb the logic or if space problem then do fold
                'as just otherwise do not fold it,it would be better improve readability

                Try
                    ' Setting the database to SINGLE_USER WITH ROLLBACK IMMEDIATE disconnects
                    ' other sessions and rolls back their open transactions, so the DROP below is
                    ' not blocked by them. The USE master prefix moves this command's own session
                    ' out of the database first, since this connection was opened with that
                    ' database as its catalog.
                    sqlCmd.CommandText = "USE master " + "ALTER DATABASE [" + strQuotedName + "] " +
                                         "SET SINGLE_USER " + "WITH ROLLBACK IMMEDIATE"
                    sqlCmd.ExecuteNonQuery()
                Catch ex As Exception
                    'no need to log error,if db not in exclusive use it would give an error here
                End Try

                ' Errors from the ALTER above are ignored. Only a successful DROP sets the result
                ' to True; a DROP failure leaves it False.
                sqlCmd.CommandText = "Use master " + "Drop Database [" + strQuotedName + "]"

                sqlCmd.ExecuteNonQuery()

                bresult = True

            End If

        Catch ex As Exception
        Finally
            sqlCmd = Nothing
            CloseNewSQLConnection(sqlCn)
            DeleteDataBase = bresult
        End Try
    End Function



    Public Function DeleteCurrentInstallationTables() As Boolean
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strSQL As String = String.Empty
        Dim strTableInfo As String
        Try
            For Each strTableInfo In New String() {"HyperVManagementSuite"}
                If DatabaseHelper.OpenDBConnectionEx(objConnection, strTableInfo) = True Then
                    ' Every table in the HyperVManagementSuite database whose name starts with
                    ' this computer's name is dropped.
                    strSQL = "Select * from sys.tables where name like '" & My.Computer.Name & "%'"
                    If DatabaseHelper.OpenRecordsetEx(objConnection, objRecordSet, strSQL) = True Then
                        While (Not objRecordSet.Eof)
                            Dim strUSQL As String
                            strUSQL = "Drop table [" & objRecordSet("name").Value & "]"
                            Try
                                objConnection.Execute(strUSQL)
                            Catch exDrop As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("TaskCleaner.Startup", "DeleteCurrentInstallationTables", strUSQL, exDrop.Message)
                            End Try
                            objRecordSet.MoveNext()
                        End While
                    End If
                    DatabaseHelper.CloseRecordsetEx(objRecordSet)
                End If
                ' The close runs on every iteration, whether or not the open succeeded.
                DatabaseHelper.CloseDBConnectionEx(objConnection)
            Next
        Catch exSQL As Exception
        End Try
    End Function

#End Region

End Class
End Namespace
