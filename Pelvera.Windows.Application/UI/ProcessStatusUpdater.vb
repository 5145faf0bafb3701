Imports System.Threading
Imports System.Windows.Forms

Namespace Pelvera.Windows.Application.UI

    ''' <summary>
    ''' Runs a named process: StartProcess raises ProcessStart on a worker thread while a progress
    ''' window shows modally, and returns when the handler ends.
    ''' </summary>
    Public Class ProcessStatusUpdater

        Public Event ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs)
        Public Event ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs)

        ''' <summary>
        ''' Set only while StartProcess shows the window and reset to Nothing in its Finally. Other
        ''' threads copy it to a local before using it.
        ''' </summary>
        Private m_StatusForm As ProcessStatusForm
        Private m_Worker As Thread
        Private m_StatusText As String = String.Empty
        Private m_CanCancel As Boolean
        Private m_MarqueeStyle As Boolean
        Private m_ShowProgressBar As Boolean

        Public Sub New(ByVal showProgressBar As Boolean)
            m_ShowProgressBar = showProgressBar
        End Sub

        ''' <summary>The progress window, as owner for dialogs the process shows.</summary>
        Public ReadOnly Property UpdaterUI() As IWin32Window
            Get
                Return m_StatusForm
            End Get
        End Property

        Public Property CanCancel() As Boolean
            Get
                Return m_CanCancel
            End Get
            Set(ByVal value As Boolean)
                m_CanCancel = value
                RefreshStatusForm()
            End Set
        End Property

        Public Property MarqueeStyle() As Boolean
            Get
                Return m_MarqueeStyle
            End Get
            Set(ByVal value As Boolean)
                m_MarqueeStyle = value
                RefreshStatusForm()
            End Set
        End Property

        Public Property ShowProgressBar() As Boolean
            Get
                Return m_ShowProgressBar
            End Get
            Set(ByVal value As Boolean)
                m_ShowProgressBar = value
                RefreshStatusForm()
            End Set
        End Property

        Public Sub StartProcess(ByVal owner As IWin32Window, ByVal processName As String, Optional ByVal argument As Object = Nothing)
            Dim objError As Exception = Nothing
            Dim objForm As New ProcessStatusForm(Me)
            ' Clears any text left over from an earlier run.
            m_StatusText = String.Empty
            m_StatusForm = objForm
            ' The handler runs on this thread. ResetAbort lets an abort from CancelProcess end
            ' quietly, with objError still Nothing, so a cancelled run does not throw. Any other
            ' exception is kept and rethrown on the caller's thread.
            m_Worker = New Thread(Sub()
                                      Try
                                          RaiseEvent ProcessStart(Me, New ProcessStartEventArgs(processName, argument))
                                      Catch ex As ThreadAbortException
                                          Thread.ResetAbort()
                                      Catch ex As Exception
                                          objError = ex
                                      Finally
                                          ' Closing through BeginInvoke runs Close on the UI
                                          ' thread, which ends ShowDialog.
                                          If objForm.IsHandleCreated Then objForm.BeginInvoke(New MethodInvoker(AddressOf objForm.Close))
                                      End Try
                                  End Sub)
            ' A background thread does not keep the process alive, and STA lets the handler use
            ' COM objects and show dialogs.
            m_Worker.IsBackground = True
            m_Worker.SetApartmentState(ApartmentState.STA)
            ' Starting the worker only after Shown means the form's handle exists, so the closing
            ' call and status updates are not skipped.
            AddHandler objForm.Shown, Sub() m_Worker.Start()
            Try
                objForm.ShowDialog(owner)
                ' ShowDialog returns once the form closes. Join then waits for the worker's
                ' Finally before the form is disposed.
                m_Worker.Join()
            Finally
                m_StatusForm = Nothing
                objForm.Dispose()
            End Try
            ' The message is copied, and the original exception is kept as InnerException.
            If objError IsNot Nothing Then Throw New ApplicationException(objError.Message, objError)
        End Sub

        ''' <summary>
        ''' Can be called from the worker thread; the text is stored and the form redraws it
        ''' asynchronously.
        ''' </summary>
        Public Sub OnProcessStatusUpdate(ByVal statusText As String)
            m_StatusText = statusText
            RefreshStatusForm()
        End Sub

        ''' <summary>Ends the running process and closes the progress window.</summary>
        Public Sub CancelProcess()
            Dim objForm As ProcessStatusForm = m_StatusForm
            ' Abort is skipped when this runs on the worker itself, for example from inside the
            ' handler. There only the window is closed, and the handler goes on until it returns.
            If m_Worker IsNot Nothing AndAlso m_Worker.IsAlive AndAlso m_Worker IsNot Thread.CurrentThread Then m_Worker.Abort()
            If objForm IsNot Nothing AndAlso objForm.IsHandleCreated Then objForm.BeginInvoke(New MethodInvoker(AddressOf objForm.Close))
        End Sub

        ''' <summary>The progress window's Cancel button.</summary>
        Friend Sub RequestCancel()
            RaiseEvent ProcessCancel(Me, New ProcessCancelEventArgs())
        End Sub

        Friend ReadOnly Property StatusText() As String
            Get
                Return m_StatusText
            End Get
        End Property

        Private Sub RefreshStatusForm()
            Dim objForm As ProcessStatusForm = m_StatusForm
            ' Updates before the handle exists are skipped, but the form's constructor has already
            ' read the current values.
            If objForm IsNot Nothing AndAlso objForm.IsHandleCreated Then objForm.BeginInvoke(New MethodInvoker(AddressOf objForm.ShowStatus))
        End Sub

    End Class

    Public Class ProcessStartEventArgs
        Inherits EventArgs

        Private m_ProcessName As String
        Private m_Argument As Object

        Public Sub New(ByVal processName As String, ByVal argument As Object)
            m_ProcessName = processName
            m_Argument = argument
        End Sub

        Public ReadOnly Property ProcessName() As String
            Get
                Return m_ProcessName
            End Get
        End Property

        Public ReadOnly Property Argument() As Object
            Get
                Return m_Argument
            End Get
        End Property

    End Class

    Public Class ProcessCancelEventArgs
        Inherits EventArgs
    End Class

End Namespace
