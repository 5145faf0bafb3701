' Supplies WPF-style My services in the Services namespace: lazily created Computer, User and Log
' objects, plus a Windows collection of default window instances. The module is compiled only when
' the project's _MyType is not Empty. mGlob uses ThisComputer for Network.Ping. Default windows
' are built through MyForms.Create__Instance__, which stops a window from reaching its own default
' instance from inside its constructor.
#If _MyType <> "Empty" Then

Namespace Services
    ''' <summary>
    ''' Module used to define the properties that are available for WPF specific elements.
    '''</summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module AppServices
        ''' <summary>
        ''' Each provider creates its object on the first GetInstance call and returns that object
        ''' afterwards.
        ''' </summary>
        Private s_Computer As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private s_Windows As New Global.My.MyProject.ThreadSafeObjectProvider(Of MyForms)
        Private s_Log As New Global.My.MyProject.ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns the Global.Pelvera.Hyper_V.UI.Application object for this application
        '''</summary>
        Friend ReadOnly Property CurrentApplication() As Global.Pelvera.Hyper_V.UI.Application
            Get
                ' The cast fails if the running Application is not
                ' Pelvera.Hyper_V.UI.Application.
                Return CType(Global.System.Windows.Application.Current, Global.Pelvera.Hyper_V.UI.Application)
            End Get
        End Property

        Friend ReadOnly Property ThisComputer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance
            End Get
        End Property

        Friend ReadOnly Property CurrentUser() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance
            End Get
        End Property

        Friend ReadOnly Property AppLog() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance
            End Get
        End Property

        Friend ReadOnly Property Windows() As MyForms
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance
            End Get
        End Property

        ''' <summary>
        ''' MyGroupCollection makes the compiler add a property to MyForms for each Window type in
        ''' the project. Its getter passes the backing field to Create__Instance__, and assigning
        ''' Nothing calls Dispose__Instance__.
        ''' </summary>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyForms
            ''' <summary>
            ''' Holds the window types under construction on this thread. ThreadStatic gives each
            ''' thread its own set, so creations on different threads do not trip the guard.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                ' An existing instance is returned as is; only a missing one is constructed.
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Finding T already in the set means T's constructor is asking for its own
                        ' default instance, which would otherwise recurse without end.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                End If
                Return Instance
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Clears the caller's backing field through ByRef, so the next access creates a
                ' new window; nothing else is done to the old window here.
                instance = Nothing
            End Sub

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides only hide the inherited members from the editor and return the base
            ''' results.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Function GetFormsType() As Global.System.Type
                Return GetType(MyForms)
            End Function

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class
    End Module
End Namespace

#End If
