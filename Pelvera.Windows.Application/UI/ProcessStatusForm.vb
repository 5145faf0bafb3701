Imports System.Drawing
Imports System.Windows.Forms

Namespace Pelvera.Windows.Application.UI

    ''' <summary>
    ''' The progress window of ProcessStatusUpdater: status text, a progress bar and Cancel.
    ''' </summary>
    Friend Class ProcessStatusForm
        Inherits Form

        Private ReadOnly m_Updater As ProcessStatusUpdater
        Private ReadOnly StatusLabel As New Label
        Private ReadOnly StatusProgress As New ProgressBar
        Private WithEvents CancelProcessButton As New Button

        ''' <summary>
        ''' Built on the caller's thread by StartProcess before the dialog opens. ShowStatus at the
        ''' end makes the first paint show the updater's current settings.
        ''' </summary>
        Friend Sub New(ByVal updater As ProcessStatusUpdater)
            m_Updater = updater
            Me.Text = "Please wait"
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            ' With no control box there is no close button. The Cancel button only raises
            ' ProcessCancel, so closing is left to the updater.
            Me.ControlBox = False
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.ClientSize = New Size(400, 100)
            StatusLabel.SetBounds(12, 12, 376, 30)
            StatusProgress.SetBounds(12, 46, 376, 18)
            StatusProgress.MarqueeAnimationSpeed = 30
            CancelProcessButton.SetBounds(313, 70, 75, 23)
            CancelProcessButton.Text = "&Cancel"
            Me.Controls.AddRange(New Control() {StatusLabel, StatusProgress, CancelProcessButton})
            ShowStatus()
        End Sub

        ''' <summary>
        ''' Runs on the UI thread, queued by the updater through BeginInvoke whenever the text or a
        ''' setting changes.
        ''' </summary>
        Friend Sub ShowStatus()
            StatusLabel.Text = m_Updater.StatusText
            StatusProgress.Visible = m_Updater.ShowProgressBar
            StatusProgress.Style = If(m_Updater.MarqueeStyle, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
            CancelProcessButton.Visible = m_Updater.CanCancel
        End Sub

        Private Sub CancelProcessButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelProcessButton.Click
            ' Only raises the event; the window stays open until the updater closes it.
            m_Updater.RequestCancel()
        End Sub

    End Class

End Namespace
