' A wizard page collects uninstall cleanup choices and writes them into the settings object it was
' given. The navigator's next and previous view names decide the available buttons: Finish only
' when no next view exists, Back unless this is the first view. Validate requires at least one of
' two options to be checked, and Save then copies the choices into the settings. Any exception
' while saving is logged, and the base Save still runs.
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Windows.Application.Logging

Namespace CleanupViews
Friend Class CleanupOptionsView
    Inherits FormView

    Implements Pelvera.Windows.Application.UI.IWizardViewTransition

    ''' <summary>
    ''' The settings object is kept so that Save can later write the user's choices into it.
    ''' </summary>
    Friend Sub New(ByVal header As String, ByVal cleanerSettings As HyperVTaskCleaner.CleanupSettings)
        MyBase.New(header)

        'Create the instance variable
        Me.cleanupSettings = cleanerSettings

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public ReadOnly Property SupportsCancel() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsFinish
        Get
            ' Finish and Next are always opposite, because both test the same next view name.
            Return ((Navigator.NextViewName = String.Empty))
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsBack
        Get
            Return ((Navigator.PreviousViewName <> String.Empty))
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsNext
        Get
            Return ((Navigator.NextViewName <> String.Empty))
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.ValidateOnBack
        Get
            ' Going back skips Validate, so the user can leave this page with nothing checked.
            Return False
        End Get
    End Property

    Public Overrides Function Validate() As Boolean
        If (CleanupWorkerFilesOption.Checked Or UninstallNTFSAuditorOption.Checked) Then
            Return True
        Else
            ' With neither box checked, the message is shown and returning False keeps the wizard
            ' on this page.
            MessageBox.Show("Select atleast one cleanup option to proceed", "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
    End Function

    Public Overrides Sub Save()
        Try
            Me.cleanupSettings.CleanupScheduleTasks = CleanupWorkerFilesOption.Checked
            Me.cleanupSettings.CleanupStoredProfiles = False
            Me.cleanupSettings.CleanupWorkerFiles = CleanupWorkerFilesOption.Checked
            Me.cleanupSettings.UninstallProduct = True
            ' Both boxes must be checked. For example, a checked database option with worker-file
            ' cleanup unchecked saves False.
            Me.cleanupSettings.CleanUpEntireDatabase = CleanupWorkerFilesOption.Checked AndAlso CleanEntireDatabaseOption.Checked
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanupOptionsView", "Save", ex.Message)
        Finally
            ' This sits in Finally, so the base Save runs even if setting a property throws.
            MyBase.Save()
        End Try
    End Sub

    Private Sub CleanupOption_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UninstallNTFSAuditorOption.CheckedChanged
        ' This reads the worker-file checkbox's state at the moment the auditor option changes.
        Me.CleanEntireDatabaseOption.Enabled = CleanupWorkerFilesOption.Checked
        Me.IsDirty = True
    End Sub

    Private cleanupSettings As HyperVTaskCleaner.CleanupSettings
End Class
End Namespace
