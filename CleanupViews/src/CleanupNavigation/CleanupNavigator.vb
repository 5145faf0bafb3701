' Runs a three-step cleanup wizard inside a host panel: Initialize registers the view names
' Welcome, CleanupOptions and CleanupProcess in that order, and CreateFormView builds each view
' from its name when asked. Every view gets the same settings object, and the process view is kept
' in a field so DoCleanup can start it, so DoCleanup relies on CreateFormView having built that
' view first.
Imports CleanupViews
Imports HyperVTaskCleaner.Flow

Imports Pelvera.Windows.Application.Logging
Imports Pelvera.Windows.Application.UI

Namespace CleanupNavigation
Class CleanupNavigator
    Inherits NavigatorBase

    ''' <summary>
    ''' One settings instance shared by every view this navigator creates, so all views see the same
    ''' values.
    ''' </summary>
    Private settings As HyperVTaskCleaner.CleanupSettings
    Private m_CleanupProcessView As CleanupProcessView
    Private m_wizardClose As IWizardFinisher

    Public Sub New(ByVal containerPanel As System.Windows.Forms.Panel, ByVal settings As HyperVTaskCleaner.CleanupSettings, ByVal wizardClose As IWizardFinisher)

        MyBase.New(containerPanel)
        MyBase.IsWelcomeViewAttached = True
        Me.settings = settings
        Me.m_wizardClose = wizardClose
    End Sub

    Protected Overrides Sub Initialize()
        ' Initializes the UI order
        ViewOrder.ViewList.AddLast("Welcome")
        ViewOrder.ViewList.AddLast("CleanupOptions")
        ViewOrder.ViewList.AddLast("CleanupProcess")

    End Sub
    Protected Overrides Function CreateFormView(ByVal viewName As String) As FormView

        Dim task As FormView = Nothing
        Select Case viewName
            Case "Welcome"
                task = New WelcomeView(viewName, Me.settings)
            Case "CleanupOptions"
                task = New CleanupOptionsView(viewName, Me.settings)
            Case "CleanupProcess"
                m_CleanupProcessView = New CleanupProcessView(viewName, Me.settings, m_wizardClose)
                task = m_CleanupProcessView
        End Select
        Return task
    End Function


    ''' <summary>
    ''' Any exception from starting the process view is logged under the names shown and not
    ''' rethrown, so callers never see it.
    ''' </summary>
    Public Sub DoCleanup()
        Try
            m_CleanupProcessView.Start()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DefaultNavigator", "DoCleanup", ex.Message)
        End Try

    End Sub


End Class

End Namespace
