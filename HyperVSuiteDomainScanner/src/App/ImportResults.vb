Namespace App
''' <summary>
''' The entries of an imported computer list or IP address list, each with the error found for it
''' (ErrorNumber 0 when there is none). OpenHostInfoEnum starts an enumeration; GetNextHostInfoItem
''' returns the entries in the order they were added and then sets the handle to
''' INVALID_HOSTINFO_HANDLE_VALUE.
''' </summary>
Public Class ImportResults

    Private mItems As New List(Of HostInfoItem)

    Public ReadOnly Property TotalItemsCount() As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property ErrorItemsCount() As Integer
        Get
            Return mItems.FindAll(Function(item) item.ErrorNumber <> 0).Count
        End Get
    End Property

    Public Sub RemoveAll()
        mItems.Clear()
    End Sub

    Public Function AddHost(ByVal strDomainName As String, ByVal strHostName As String, ByVal lErrorNumber As Integer, ByVal strErrorDescription As String) As Boolean
        Return AddIPAddress(Nothing, strDomainName, strHostName, lErrorNumber, strErrorDescription)
    End Function

    Public Function AddIPAddress(ByVal strIPAddress As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal lErrorNumber As Integer, ByVal strErrorDescription As String) As Boolean
        mItems.Add(New HostInfoItem With {.IPAddress = strIPAddress, .DomainName = strDomainName, .HostName = strHostName, .ErrorNumber = lErrorNumber, .ErrorDescription = strErrorDescription})
        Return True
    End Function

    Public Function OpenHostInfoEnum(ByRef iHandle As Short) As Boolean
        iHandle = 0
        Return True
    End Function

    Public Function GetNextHostInfoItem(ByRef iHandle As Short) As HostInfoItem
        If iHandle < 0 Or iHandle >= mItems.Count Then
            iHandle = INVALID_HOSTINFO_HANDLE_VALUE
            Return Nothing
        End If
        iHandle = iHandle + 1
        Return mItems(iHandle - 1)
    End Function

End Class

''' <summary>
''' One imported entry.
''' </summary>
Public Class HostInfoItem
    Public DomainName As String
    Public HostName As String
    Public IPAddress As String
    Public ErrorNumber As Integer
    Public ErrorDescription As String
End Class
End Namespace
