Namespace Services.ThreadStatics
    ''' <summary>
    ''' Gives each thread its own instance of T, made on first use: the pattern of Visual Basic's
    ''' own thread-safe My provider, which AppServices uses for ThisComputer, CurrentUser, AppLog and
    ''' Windows.
    ''' </summary>
    Friend NotInheritable Class ThreadStaticInstance(Of T As New)
        <Global.System.ThreadStatic()> Private Shared m_ThreadStaticValue As T

        Friend ReadOnly Property GetInstance() As T
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                If m_ThreadStaticValue Is Nothing Then m_ThreadStaticValue = New T
                Return m_ThreadStaticValue
            End Get
        End Property
    End Class
End Namespace
