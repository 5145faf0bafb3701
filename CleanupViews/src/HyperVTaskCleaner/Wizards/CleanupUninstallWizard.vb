' Hosts the cleanup navigator as a Windows Forms wizard. OnLoad builds the navigator with the
' shared settings and the form itself as the finisher, and the Next, Back and Cancel buttons
' forward to it. ViewActivated copies each view's banner text and button support onto the form.
' The Finish button checks for a running application instance, blocks closing and starts the
' cleanup. Finish then navigates to the finish step, stores the uninstall choice, and closes with
' OK.
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.Windows.Application.UI

Imports HyperVTaskCleaner.Flow
Imports CleanupNavigation

Namespace HyperVTaskCleaner.Wizards
Partial Public Class CleanupUninstallWizard
    Implements IWizardFinisher

    ''' <summary>
    ''' The settings object handed to the navigator, read back in Finish for UninstallProduct.
    ''' </summary>
    Dim m_cleanupSettings As CleanupSettings = New CleanupSettings()
    ''' <summary>
    ''' While False, FormClosing cancels every close attempt; it starts True so the wizard can be
    ''' closed before cleanup begins.
    ''' </summary>
    Dim m_allowFormClose As Boolean = True

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

    End Sub

    Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextButton.Click
        Me.Navigator.Navigate("next")
    End Sub

    Private Sub BackButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackButton.Click
        Me.Navigator.Navigate("back")
    End Sub

    Private Sub TaskCancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TaskCancelButton.Click
        If Me.Navigator.CanCancel() = True Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub FinishButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FinishButton.Click

        ' A True result is treated as another instance running: the user is warned, DialogResult
        ' is reset to None so a modal dialog stays open, and no cleanup starts.
        If My.Application.EnsureApplicationInstanceRunning() Then

            MessageBox.Show("Uninstall Wizard is unable to proceed as Hyper-V Management Suite application is running currently. Close all Hyper-V Management Suite application instances and try again.", "Hyper-V Management Suite Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.DialogResult = DialogResult.None

            Exit Sub

        End If

        Try
            ' Cleared before cleanup so the FinishButton click does not close the form. Finish
            ' sets it back to True, as does a failed cleanup.
            m_allowFormClose = False

            CType(Me.Navigator, CleanupNavigator).DoCleanup()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanupUninstallWizard", "FinishButton_Click", ex.Message)
            ' Restoring the flag lets the user close the wizard after a failed start.
            Me.DialogResult = DialogResult.None
            m_allowFormClose = True
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            Me.Navigator = New CleanupNavigator(Me.ContainerPanel, m_cleanupSettings, Me)
            Me.Navigator.StartNavigation()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanupUninstallWizard", "OnLoad", ex.Message)
        Finally
            ' Placed in Finally so the base load still runs when creating or starting the
            ' navigator fails; that failure is only logged.
            MyBase.OnLoad(e)
        End Try

    End Sub

    Private Sub CleanupUninstallWizard_ViewActivated(ByVal sender As Object, ByVal e As ViewActivatedEventArgs) Handles Navigator.ViewActivated
        Me.BannerTitleLabel.Text = e.BannerTitle
        Me.BannerDescriptionLabel.Text = e.BannerDescription

        If (e.View IsNot Nothing) Then
            Dim wizardViewTransition As IWizardViewTransition = e.View
            Me.FinishButton.Enabled = wizardViewTransition.SupportsFinish
            Me.TaskCancelButton.Enabled = wizardViewTransition.SupportsCancel
            Me.BackButton.Enabled = wizardViewTransition.SupportsBack
            Me.NextButton.Enabled = wizardViewTransition.SupportsNext
        Else
            Me.BackButton.Enabled = False
            Me.NextButton.Enabled = False
            Me.FinishButton.Enabled = False
            ' With no view attached, only Cancel stays enabled so the user can still leave.
            Me.TaskCancelButton.Enabled = True
        End If

    End Sub

    Private Sub CleanupUninstallWizard_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not m_allowFormClose Then
            e.Cancel = True
            Exit Sub
        End If

        ' Any result other than OK explicitly allows the close, while an OK close passes with
        ' Cancel left as it was.
        If Me.DialogResult <> Windows.Forms.DialogResult.OK Then
            e.Cancel = False
        End If

    End Sub

    Public Sub [Finish]() Implements IWizardFinisher.Finish
        Try
            ' Navigate reports whether the finish step went through; when it returns False, this
            ' method only resets the cursor.
            If (Me.Navigator.Navigate("finish")) Then
                m_allowFormClose = True
                ' Invoke runs SetUninstallInvoke on the thread that owns the form and waits for
                ' it, so the application flag is set before the dialog closes even if Finish is
                ' called from another thread.
                Me.Invoke(New Wizards.CleanupUninstallWizard.SetUninstallInvokeCallBack(AddressOf Me.SetUninstallInvoke), m_cleanupSettings.UninstallProduct)
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("CleanupUninstallWizard.IWizardClose", "Finish", ex.Message)
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Resets the cursor whether finishing succeeded, failed or was skipped.
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        End Try

    End Sub

    Delegate Sub SetUninstallInvokeCallBack(ByVal uninstallInvoke As Boolean)

    Public Sub SetUninstallInvoke(ByVal uninstallInvoke As Boolean)
        My.Application.UninstallInvoke = uninstallInvoke
    End Sub
End Class
End Namespace
