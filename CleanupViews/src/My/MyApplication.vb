Imports Pelvera.Windows.Application.Logging
Imports System.Threading
Imports System.IO
Imports System.Diagnostics.Process
Imports Database

Namespace My
Partial Friend Class MyApplication

#Region "Declarations"

    Private mObjErrHandlerWriter As IErrorLogWriter
    ''' <summary>
    ''' The shutdown handler runs the uninstall only when this is True. It starts False, so closing
    ''' the wizard otherwise removes nothing.
    ''' </summary>
    Friend _uninstallConfirmed As Boolean = False

    ''' <summary>
    ''' Set by the wizard when it finishes: whether the shutdown handler runs the uninstall.
    ''' </summary>
    Friend WriteOnly Property UninstallInvoke As Boolean
        Set(ByVal value As Boolean)
            _uninstallConfirmed = value
        End Set
    End Property

#End Region

#Region "Application Shutdown"

    Private Sub HandleShutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shutdown

        If _uninstallConfirmed Then
            Try

                ' Start is Process.Start through the Imports and returns without waiting, so the
                ' steps below run while MsiExec may still be working. /qb- shows basic progress
                ' with no closing dialog.
                Start("MsiExec.exe", "/uninstall {9F8813C2-61C0-43E2-9A83-07B72CD6C7E7} /qb-")

                ' Removing the log file and shortcut is best effort once MsiExec has started.
                Try

                If System.IO.File.Exists(Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration() & "\HyperVSuiteErrorLog.txt") Then

                    ' Close the writer before deleting a file in its log folder.
                    Pelvera.Windows.Application.Logging.ErrorLog.CloseErrorLogWriter(mObjErrHandlerWriter)
                    System.IO.File.Delete(Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration() & "\HyperVSuiteErrorLog.txt")

                End If


                ' The shortcut name carries the version, so a shortcut saved under another
                ' version's name is left in place.
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & DatabaseHelper.PRODUCT_VERSION_SHORTCUT) Then

                    System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & DatabaseHelper.PRODUCT_VERSION_SHORTCUT)

                End If

                Catch
                End Try

            Catch ex As Exception

                ' An exception from starting MsiExec lands here; a failed file deletion afterwards
                ' does not.
                MessageBox.Show("Hyper-V Management Suite Uninstall Wizard is unable to invoke Windows Installer program to remove Hyper-V Management Suite application" & vbCrLf & vbCrLf & ex.Message & "Please uninstall Hyper-V Management Suite application manually using 'Add/Remove programs' applet available in the Control Panel", "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' Opening Programs and Features is best effort; a failure there is ignored.
                Try
                    System.Diagnostics.Process.Start("control.exe", "appwiz.cpl")
                Catch
                End Try

                Exit Sub

            End Try
        End If
    End Sub

#End Region

#Region "Application Startup"

    Private Sub HandleStartup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

        ' Relative paths from here on resolve against the user's desktop.
        Environment.CurrentDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

        ' Sends exceptions on the UI thread to OnThreadException instead of the default Windows
        ' Forms dialog.
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnThreadException

        Control.CheckForIllegalCrossThreadCalls = False

        System.Windows.Forms.Application.EnableVisualStyles()

        ' Reading the application version info
        CreateApplicationVersionFile()

        ' Creating connections to Logging Services
        Dim blnLoggingInitialized As Boolean = InitializeErrorLogging()

        ' Logging must be ready before the instance check below, which writes to
        ' ErrorLog.ActiveErrorLogWriter when it fails. Without a writer the wizard stops with no
        ' message shown.
        If Not blnLoggingInitialized Then

            e.Cancel = True

            Exit Sub

        End If

        ' Is application instance running at present?
        If (EnsureApplicationInstanceRunning()) Then

            ' Shown also when the process list could not be read, since the check then reports
            ' True.
            MessageBox.Show("Uninstall Wizard is unable to proceed as Hyper-V Management Suite application is running currently. Close all Hyper-V Management Suite application instances and try again.", "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            e.Cancel = True

            Exit Sub

        End If

    End Sub

#End Region

#Region "Application Version Info"

    Private Sub CreateApplicationVersionFile()

        Dim VersionInfo As FileVersionInfo = Nothing

        Try

            VersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)

        Catch e As Exception

            VersionInfo = Nothing

        End Try

    End Sub

#End Region

#Region "Logging Functions"

    '-------------------------------------------------------------------------------------'
    ' Function Name         :   InitializeErrorLogging
    ' Inputs                :   
    ' Outputs               :   Boolean
    ' Function Description  :   Function initializes all error handlers prerequistes
    '-------------------------------------------------------------------------------------'
    Private Function InitializeErrorLogging() As Boolean

        Try

            ' Define and put values to Error Handler Class properties
            mObjErrHandlerWriter = ErrorLog.CreateErrorLogWriter(LogFileType.XMLFile)
            mObjErrHandlerWriter.ProductName = "HyperVManagementSuite"
            mObjErrHandlerWriter.ProductLongName = "Hyper-V Management Suite"
            mObjErrHandlerWriter.ProductVersion = DatabaseHelper.PRODUCT_VERSION_NUMBER
            ' This is the same folder the shutdown handler checks for the log file to delete.
            mObjErrHandlerWriter.ErrorLogPath = Hyper_V_Suite_Common.mGlob.RetrieveDataFromConfiguration()

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

#End Region

#Region "Ensure Application Instance Already Running"

    '-------------------------------------------------------------------------------------'
    ' Inputs                    :   None
    ' Outputs                   :   Boolean
    ' Function Description      :   This function enumerates through the current processes running
    '                               at the moment and if any process is found with the name of
    '                               the application then True is returned, else False is returned
    '-------------------------------------------------------------------------------------'
    Public Function EnsureApplicationInstanceRunning() As Boolean

        ' Local Variables
        Dim blnIsAppRunning As Boolean = False
        Dim isProcess As Process() = Nothing

        Try

            ' The name is matched without the .exe extension; an empty array means no instance is
            ' running.
            isProcess = GetProcessesByName("Hyper-VManagementSuite")
            If Not (isProcess Is Nothing) Then

                If (isProcess.Length > 0) Then

                    blnIsAppRunning = True

                End If

            End If

        Catch ioe As InvalidOperationException

            ' If processes cannot be listed, assume the suite is running so the uninstall is
            ' refused.
            blnIsAppRunning = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", ioe.Message)

        Catch exc As Exception

            blnIsAppRunning = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", exc.Message)

        End Try

        Return blnIsAppRunning

    End Function


#End Region

#Region "Thread Exception Handler"

    '-------------------------------------------------------------------------------------'
    ' Procedure Name         :   OnThreadException	
    ' Inputs                 :   Object, ThreadExceptionEventArgs
    ' Outputs                :  	
    ' Function Description   :   This event gets raised, when an uncaught exception is
    '                            thrown on a Windows Forms thread. Though it will not resolve
    '                            the exception but will handle the same and will display
    '                            the same to the users.
    '-------------------------------------------------------------------------------------'
    Private Sub OnThreadException(ByVal sender As Object, _
                    ByVal e As ThreadExceptionEventArgs)

        Dim objExp As Exception

        ' Errors inside the handler are swallowed so it cannot throw again, and the application
        ' keeps running afterwards.
        Try

            objExp = e.Exception

            ' code to display exceptions on screen
            MessageBox.Show("The following error occurred: " & vbCrLf & vbCrLf & objExp.Message, "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            If Not (ErrorLog.ActiveErrorLogWriter Is Nothing) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnThreadException", objExp)
            End If

        Catch ex As Exception
            'do nothing
        End Try

    End Sub

#End Region

#Region "Unhandled Exception"

    Private Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

        Dim objExp As Exception

        ' The application still exits afterwards, since e.ExitApplication is left at its default
        ' of True.
        Try

            objExp = e.Exception

            'code starts here to display exceptions on screen
            MessageBox.Show("An unhandled exception occurred: " & vbCrLf & vbCrLf & objExp.Message, "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            If Not (ErrorLog.ActiveErrorLogWriter Is Nothing) Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnUnhandledException", objExp)
            End If

            'code ends here

        Catch ex As Exception
            'do nothing
        End Try

    End Sub

#End Region

End Class
End Namespace
