Namespace Pelvera.Windows.Application.UI

    ''' <summary>What a wizard view offers: the navigation buttons enabled on it.</summary>
    Public Interface IWizardViewTransition
        ''' <summary>
        ''' A view that does not implement this interface is treated by NavigatorBase as allowing
        ''' cancel and as not validated on back.
        ''' </summary>
        ReadOnly Property SupportsCancel() As Boolean
        ReadOnly Property SupportsFinish() As Boolean
        ReadOnly Property SupportsBack() As Boolean
        ReadOnly Property SupportsNext() As Boolean
        ''' <summary>True when the view is validated and saved also on the way back.</summary>
        ReadOnly Property ValidateOnBack() As Boolean
    End Interface

    Public Interface IProcessStatusUpdatable
        Sub OnProcessStatusUpdate(ByVal statusText As String)
        Sub OnProcessStatusUpdate(ByVal statusText As String, ByVal percentageCompleted As Integer)
        Event ProcessStatusUpdate(ByVal sender As Object, ByVal e As ProcessStatusUpdateEventArgs)
    End Interface

    Public Class ProcessStatusUpdateEventArgs
        Inherits EventArgs

        Private m_StatusText As String
        Private m_PercentageCompleted As Integer

        ''' <summary>
        ''' This constructor leaves PercentageCompleted at 0.
        ''' </summary>
        Public Sub New(ByVal statusText As String)
            m_StatusText = statusText
        End Sub

        Public Sub New(ByVal statusText As String, ByVal percentageCompleted As Integer)
            m_StatusText = statusText
            m_PercentageCompleted = percentageCompleted
        End Sub

        Public ReadOnly Property StatusText() As String
            Get
                Return m_StatusText
            End Get
        End Property

        Public ReadOnly Property PercentageCompleted() As Integer
            Get
                Return m_PercentageCompleted
            End Get
        End Property

    End Class

    Public Class ViewActivatedEventArgs
        Inherits EventArgs

        Private m_View As FormView

        Public Sub New(ByVal view As FormView)
            m_View = view
        End Sub

        Public ReadOnly Property View() As FormView
            Get
                Return m_View
            End Get
        End Property

        Public ReadOnly Property BannerTitle() As String
            Get
                ' A Nothing view, as when ViewOrder starts empty, gives an empty banner.
                Return If(m_View Is Nothing, String.Empty, m_View.Title)
            End Get
        End Property

        Public ReadOnly Property BannerDescription() As String
            Get
                Return If(m_View Is Nothing, String.Empty, m_View.Description)
            End Get
        End Property

    End Class

    ''' <summary>A wizard page, shown by a NavigatorBase in its container panel.</summary>
    Public Class FormView
        Inherits System.Windows.Forms.UserControl

        ''' <summary>
        ''' Attached to this view as its container, so derived views can flag fields when they
        ''' validate.
        ''' </summary>
        Protected FormViewError As New System.Windows.Forms.ErrorProvider

        Private m_Navigator As NavigatorBase

        Public Sub New(ByVal name As String)
            Me.Name = name
            FormViewError.ContainerControl = Me
        End Sub

        Public Property Title() As String = String.Empty
        Public Property Description() As String = String.Empty
        Public Property IsDirty() As Boolean

        ''' <summary>
        ''' Set by the navigator each time it shows the view; it is Nothing before the first
        ''' showing.
        ''' </summary>
        Public Property Navigator() As NavigatorBase
            Get
                Return m_Navigator
            End Get
            Friend Set(ByVal value As NavigatorBase)
                m_Navigator = value
            End Set
        End Property

        ''' <summary>Checks the view's entries before the navigator leaves it.</summary>
        Public Overridable Shadows Function Validate() As Boolean
            ' Shadows the control's own Validate, so the navigator calls this version. The base
            ' accepts every entry, and derived views override it to refuse.
            Return True
        End Function

        ''' <summary>Keeps the view's entries; the view is clean afterwards.</summary>
        Public Overridable Sub Save()
            ' An override that skips this base call leaves IsDirty set.
            IsDirty = False
        End Sub

    End Class

    Public Class ViewOrder
        ''' <summary>
        ''' View names in order. A name listed twice refers to the same view object, because views
        ''' are cached by name.
        ''' </summary>
        Public ReadOnly ViewList As New LinkedList(Of String)
    End Class

    ''' <summary>
    ''' Walks a wizard's views in ViewOrder, creating each view once and showing it in the
    ''' container panel; ViewActivated tells the wizard to update its banner and buttons.
    ''' </summary>
    Public MustInherit Class NavigatorBase

        Public Event ViewActivated(ByVal sender As Object, ByVal e As ViewActivatedEventArgs)

        Private ReadOnly m_ContainerPanel As System.Windows.Forms.Panel
        Private ReadOnly m_ViewOrder As New ViewOrder
        ''' <summary>
        ''' One view per name, created on the first visit and kept, so going back shows the entries
        ''' made earlier.
        ''' </summary>
        Private ReadOnly m_Views As New Dictionary(Of String, FormView)
        ''' <summary>
        ''' Node of the shown view in ViewList. It is Nothing before StartNavigation and when the
        ''' list is empty.
        ''' </summary>
        Private m_CurrentView As LinkedListNode(Of String)

        Public Sub New(ByVal containerPanel As System.Windows.Forms.Panel)
            m_ContainerPanel = containerPanel
        End Sub

        ''' <summary>True when the first view of ViewOrder is a welcome page.</summary>
        Public Property IsWelcomeViewAttached() As Boolean

        Protected ReadOnly Property ViewOrder() As ViewOrder
            Get
                Return m_ViewOrder
            End Get
        End Property

        ''' <summary>Fills ViewOrder.ViewList.</summary>
        Protected MustOverride Sub Initialize()

        Protected MustOverride Function CreateFormView(ByVal viewName As String) As FormView

        Public ReadOnly Property NextViewName() As String
            Get
                ' With views A, B and C and B shown, NextViewName is C and PreviousViewName is A.
                ' At the last view NextViewName is empty.
                If m_CurrentView Is Nothing OrElse m_CurrentView.Next Is Nothing Then Return String.Empty
                Return m_CurrentView.Next.Value
            End Get
        End Property

        Public ReadOnly Property PreviousViewName() As String
            Get
                If m_CurrentView Is Nothing OrElse m_CurrentView.Previous Is Nothing Then Return String.Empty
                Return m_CurrentView.Previous.Value
            End Get
        End Property

        Public Sub StartNavigation()
            ' Both collections are cleared before Initialize refills the list, so a restart drops
            ' the views created earlier and begins again at the first name.
            m_ViewOrder.ViewList.Clear()
            m_Views.Clear()
            Initialize()
            ' An empty list gives a Nothing node: the panel is emptied and ViewActivated carries
            ' no view.
            ActivateView(m_ViewOrder.ViewList.First)
        End Sub

        ''' <summary>
        ''' "next" and "back" move one view (validating and saving the view left, on "back" only when
        ''' it asks for it); "finish" validates and saves the current view. False when the view
        ''' refuses or there is nowhere to go.
        ''' </summary>
        Public Function Navigate(ByVal direction As String) As Boolean
            Dim objView As FormView = CurrentView()
            ' The direction is case-insensitive, so Next and NEXT both work.
            Select Case LCase(direction)
                Case "next"
                    ' Validation comes before the move, so a view that refuses stays shown. At the
                    ' last view, next returns False without validating.
                    If m_CurrentView Is Nothing OrElse m_CurrentView.Next Is Nothing OrElse Not ValidateAndSave(objView) Then Return False
                    ActivateView(m_CurrentView.Next)
                Case "back"
                    If m_CurrentView Is Nothing OrElse m_CurrentView.Previous Is Nothing Then Return False
                    ' Going back validates and saves only views that ask for it through
                    ' ValidateOnBack.
                    If TypeOf objView Is IWizardViewTransition AndAlso CType(objView, IWizardViewTransition).ValidateOnBack AndAlso Not ValidateAndSave(objView) Then Return False
                    ActivateView(m_CurrentView.Previous)
                Case "finish"
                    ' Finish stays on the current view. With no view it returns True.
                    Return ValidateAndSave(objView)
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Public Function CanCancel() As Boolean
            Dim objView As FormView = CurrentView()
            ' Cancel is allowed unless the view implements the interface and says no. With no view
            ' it is allowed.
            Return Not TypeOf objView Is IWizardViewTransition OrElse CType(objView, IWizardViewTransition).SupportsCancel
        End Function

        ''' <summary>Raises ViewActivated again for the view, so the wizard re-reads its state.</summary>
        Public Sub SendInvalidateRequest(ByVal view As FormView)
            RaiseEvent ViewActivated(Me, New ViewActivatedEventArgs(view))
        End Sub

        Private Function CurrentView() As FormView
            If m_CurrentView Is Nothing Then Return Nothing
            ' The indexer relies on ActivateView having stored a view for every node it activated.
            Return m_Views(m_CurrentView.Value)
        End Function

        Private Function ValidateAndSave(ByVal view As FormView) As Boolean
            If view Is Nothing Then Return True
            ' Save runs only after Validate succeeds.
            If Not view.Validate() Then Return False
            view.Save()
            Return True
        End Function

        Private Sub ActivateView(ByVal viewNode As LinkedListNode(Of String))
            Dim objView As FormView = Nothing
            m_CurrentView = viewNode
            If viewNode IsNot Nothing Then
                ' CreateFormView runs once per name until StartNavigation starts over; later
                ' visits reuse the cached view.
                If Not m_Views.TryGetValue(viewNode.Value, objView) Then
                    objView = CreateFormView(viewNode.Value)
                    m_Views(viewNode.Value) = objView
                End If
            End If
            ' Clear only detaches the previous view from the panel, and it stays in m_Views with
            ' its state.
            m_ContainerPanel.Controls.Clear()
            If objView IsNot Nothing Then
                ' The navigator reference is set on every showing, through the setter that is
                ' limited to this assembly.
                objView.Navigator = Me
                objView.Dock = System.Windows.Forms.DockStyle.Fill
                m_ContainerPanel.Controls.Add(objView)
            End If
            ' Raised after the view is in the panel, so handlers find it already in place.
            RaiseEvent ViewActivated(Me, New ViewActivatedEventArgs(objView))
        End Sub

    End Class

End Namespace
