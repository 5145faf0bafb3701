Namespace HyperVSuiteDomainScanner
Partial Public Class ScanProfile
    ''' <summary>
    ''' WindowsAuthentication is 0 and SQLAuthentication is 1.
    ''' </summary>
    Enum AuthenticationMode
        WindowsAuthentication
        SQLAuthentication
    End Enum
End Class
End Namespace
