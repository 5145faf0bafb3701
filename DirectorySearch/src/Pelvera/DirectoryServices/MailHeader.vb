Namespace Pelvera.DirectoryServices
    ''' <summary>
    ''' One report header (name and value) that Mailer hands on to the exporter as a line at the top of the report.
    ''' </summary>
    Public Class MailHeader
        Public Sub New(ByVal HeaderName As String, ByVal HeaderValue As String)
            m_headerName = HeaderName
            m_headerValue = HeaderValue
        End Sub

        Public ReadOnly Property Header_Name() As String
            Get
                Return m_headerName
            End Get
        End Property

        Public ReadOnly Property Header_Value() As String
            Get
                Return m_headerValue
            End Get
        End Property

        Private m_headerName As String
        Private m_headerValue As String
    End Class
End Namespace
