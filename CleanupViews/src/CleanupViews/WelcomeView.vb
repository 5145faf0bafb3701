' Supplies a wizard page that keeps the shared cleanup settings and reports which navigation
' buttons apply. Cancel is always allowed, while Next and Finish exclude each other: Finish is
' offered only when the navigator has no next view name, and Next only when it has one.
Imports Pelvera.Windows.Application.UI
Imports HyperVTaskCleaner

Namespace CleanupViews
Friend Class WelcomeView : Inherits FormView : Implements IWizardViewTransition
#Region "Fields & Properties"
    Private mCleanupSettings As CleanupSettings
#End Region

#Region "Constructors"
    Friend Sub New(ByVal pName As String, ByVal pCleanupSettings As CleanupSettings)
        MyBase.New(pName)
        ' Stored before InitializeComponents runs, so the settings are already set if component
        ' setup reads them.
        mCleanupSettings = pCleanupSettings
        InitializeComponents()
    End Sub
#End Region

#Region "IWizardViewTransition Implementation"
    Public ReadOnly Property SupportsCancel() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsFinish
        Get
            Return Navigator.NextViewName = String.Empty
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsBack
        Get
            ' Back is offered only when a previous view name exists; an empty name marks the first
            ' page.
            Return Not (Navigator.PreviousViewName = String.Empty)
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.SupportsNext
        Get
            Return Not (Navigator.NextViewName = String.Empty)
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements Pelvera.Windows.Application.UI.IWizardViewTransition.ValidateOnBack
        Get
            ' Going back skips validation, so unfinished input on this page never blocks a return.
            Return False
        End Get
    End Property
#End Region

End Class
End Namespace
