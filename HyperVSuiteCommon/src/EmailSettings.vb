''' <summary>
''' Holds the SMTP server name and sender address for outgoing email as two plain string properties,
''' each backed by a private field with no checks; both start as Nothing.
''' </summary>
Public Class EmailSettings
    Public Property SMTPServer() As String
        Get
            Return _SMTPServer
        End Get
        Set(ByVal value As String)
            _SMTPServer = value
        End Set
    End Property
    Dim _SMTPServer As String
    Public Property FromAddress() As String
        Get
            Return _FromAddress
        End Get
        Set(ByVal value As String)
            _FromAddress = value
        End Set
    End Property
    Dim _FromAddress As String
End Class
