' Runs one-time startup for a WPF desktop app before any window opens. Startup first counts
' running copies of this executable in the current user session and continues only when this is
' the sole copy. It then checks that required DLLs are present and ensures the Export and Settings
' folders exist. It reads SQLServerDetails.xml into the shared ADConnectionManager settings and
' finally runs initialization behind a splash form. Any exception is logged and ends the process.
Imports System.Windows.Application
Imports System.Windows
Imports System.Diagnostics.Process
Imports System.Windows.Forms
Imports ZalvaVik
Imports Hyper_V_Suite_Common
Namespace Pelvera.Hyper_V.UI
Class App
    Inherits System.Windows.Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs)

        Dim vdLic As New Vss_LicEvaluation
        Try
            'Do not remove the code!
            Dim SessionCopies As Integer
            ' Compares by process name and session ID, so copies started by other users on the
            ' same machine are not counted; every returned Process is disposed once counted.
            Using curProc As Process = Process.GetCurrentProcess
                Dim procs() As Process = Process.GetProcessesByName(curProc.ProcessName)
                SessionCopies = (From proc In procs
                                 Where proc.SessionId = curProc.SessionId
                                 Select proc).Count
                For Each p As Process In procs
                    p.Dispose()
                Next
            End Using
            'Prevent other application from running same application at a time.
            If SessionCopies = 1 Then


                ' End terminates the process immediately, with no shutdown events, which is how
                ' each failed check here stops startup.
                If Not mGlob.CheckRequiredDlls() Then
                    End
                End If
                Err.Clear()
                If Err.Number > 0 Or vdLic Is Nothing Then
                    MsgBox("Unable to create evaluation component.", vbCritical, GStr_MsgCap)
                    End
                End If

                If Not System.IO.Directory.Exists(CurrentPath("Export", True)) Then
                    MkDir(CurrentPath("Export", True))
                End If
                If Not System.IO.Directory.Exists(CurrentPath("Settings", True)) Then
                    MkDir(CurrentPath("Settings", True))
                End If
                ' On first run the settings file is created with MDB as the back end, and
                ' IsFirstTimeLoad is set so later code can treat this run as new.
                If Not IO.File.Exists(IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml")) Then
                    CheckandCreateDatabaseSettings(IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), "MDB", False, "", "", ADConnectionManager.EnumerationMode, False, "ShowAll")
                    mGlob.IsFirstTimeLoad = True
                End If
                ' These flags are read only after FindDatabase, so their values come from that
                ' call or stay False.
                Dim bWindowsAuthentication As Boolean = False
                Dim bIsNewDatabase As Boolean = False


                Dim strBackEndDatabase As String = FindDatabase(IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), bWindowsAuthentication, ADConnectionManager.SQLServerName, ADConnectionManager.SQLServerUserName, bIsNewDatabase)

                ' Only the exact string "MDB" selects the MDB back end; any other value, including
                ' an empty one, selects SQL.
                Select Case strBackEndDatabase
                    Case "MDB"
                        ADConnectionManager.BackEndDatabase = DatabaseOption.MDB
                    Case Else
                        ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                End Select
                'Retrieve Database creation mode.
                If bIsNewDatabase Then
                    ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB
                Else
                    ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB
                End If

                ' SQL Server authentication is the only auth mode that loads a stored password;
                ' Windows authentication loads none.
                If Not bWindowsAuthentication Then
                    ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.SQLAuthentication
                    ADConnectionManager.SQLServerUserPassword = ProfileManagment.GetPasswordForProfile(ADConnectionManager.SQLServerUserName)
                Else
                    ADConnectionManager.CurrentAuthMode = Hyper_V_Suite_Common.mGlob.AuthenticationMode.WindowsAuthentication
                End If
                ' With SQL authentication, a missing server name, user name or stored password
                ' sets IsFirstTimeLoad again. For example, if the password lookup returns an empty
                ' string, the run is marked as a first load.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    If Not bWindowsAuthentication AndAlso (String.IsNullOrEmpty(ADConnectionManager.SQLServerName) Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserName) Or String.IsNullOrEmpty(ADConnectionManager.SQLServerUserPassword)) Then
                        mGlob.IsFirstTimeLoad = True
                    End If
                End If

                FindEnumMode(IO.Path.Combine(CurrentPath("Settings", True), "SQLServerDetails.xml"), ADConnectionManager.EnumerationMode)

                ' The splash stays open while the evaluation check, the MDAC check, logging,
                ' initialization and connection loading run in this order, and is closed
                ' afterwards.
                Dim fLogo As New Global.App.Scheduling.UI.frmSplash

                fLogo.Show()

                CheckEval(False)
                fLogo.CheckMDAC()
                WriteToLog(0, "", "", "")
                fLogo.Initialize()
                ReadExistingConnection(IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"))
                ' Setting this to one day before now makes the tree look out of date from the
                ' first check.
                TreeLastRefreshed = DateAdd(DateInterval.Day, -1, Now)

                fLogo.Close()
                fLogo = Nothing
            Else
                End
            End If
        Catch ex As Exception
            ' Logs the error details held in the Err object before ending the process.
            WriteToLog(Err.Number, Err.Description, "Main Startup", "Application startup Event")
            End
        End Try

    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs)

    End Sub


End Class
End Namespace
Namespace Pelvera.Hyper_V.UI
Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Builds a new AssemblyInfo from the executing assembly on each read, so values are not
    ''' cached.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
End Namespace
