' Adds two shared helpers to ADConnectionManager. One opens a WMI namespace on a host through the
' late-bound scripting locator and sets impersonation on the result. The other turns the reply
' from IsHostAvailable into a yes or no reachability answer. Two property-bag classes follow, one
' holding the choices for a selected connection and one for a forest connection.
Imports Pelvera.Windows.Management.ActiveDirectory
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Windows.Forms

Partial Public Class ADConnectionManager
    ''' <summary>
    ''' The parameters are a grid and the cell values for one row. A delegate of this type can be
    ''' passed to Control.Invoke so the grid is updated on its own thread.
    ''' </summary>
    Delegate Sub AddGridViewRowCallBack(ByVal ContentGrid As DataGridView, ByVal values As Object())

    ''' <summary>
    ''' Connects to strWMINameSpace on strHostName and returns True unless an error is recorded. On
    ''' failure, varErrorInfo becomes a two-element array holding the error number at index 0 and
    ''' the description at index 1. On success, objBindedObjectReference holds the services object
    ''' that ConnectServer returned.
    ''' </summary>
    Public Shared Function WMIOpenObjectEx(ByVal strHostName As String, ByVal strWMINameSpace As String, ByVal strUserName As String, ByVal strPassword As String, _
                                         ByRef objBindedObjectReference As Object, ByRef varErrorInfo As Object) As Boolean

        On Error Resume Next

        Dim intErrorNumber As Integer

        Dim strErrorDescription As String
        Dim blnResult As Boolean, objLocator As Object
        ' Starts as True; only the error branches below set it to False.
        WMIOpenObjectEx = True

        '//create the Locator object for WMI

        objLocator = CreateObject("WbemScripting.SWbemLocator")

        If Not objLocator Is Nothing Then
            'Call the ConnectServer method for the systems WMI connection
            Err.Clear()

            objBindedObjectReference = objLocator.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            ' Only for this specific error code, the connection is retried with the server
            ' argument left out and no user or password, which targets the local computer.
            If Err.Number = -2147217308 Then
                Err.Clear()
                objBindedObjectReference = objLocator.ConnectServer(, strWMINameSpace, Nothing, Nothing)
            End If
            ' This runs after the retry as well, so a failed retry is reported with the retry's
            ' error.
            If Err.Number <> 0 Then
                intErrorNumber = Err.Number
                strErrorDescription = Err.Description
                ReDim varErrorInfo(1)
                varErrorInfo(0) = intErrorNumber
                varErrorInfo(1) = strErrorDescription
                WMIOpenObjectEx = False
            End If

            '//Set Impersonation Level
            If Not objBindedObjectReference Is Nothing Then
                ' This runs whenever a reference is present, including after an error has been
                ' recorded.
                objBindedObjectReference.Security_.ImpersonationLevel = 3
            End If

        Else
            ' Resume Next has already absorbed the CreateObject failure, so Err still holds its
            ' number and description for the caller.
            ReDim varErrorInfo(1)
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
            WMIOpenObjectEx = False
        End If
        blnResult = WMIOpenObjectEx
        Return blnResult

    End Function

    ''' <summary>
    ''' Returns False only when IsHostAvailable returns True with a reply status above 0. Any other
    ''' result counts as available. For example, True with status 0 gives True, True with status 5
    ''' gives False, and a False result gives True. An exception is swallowed and leaves the
    ''' default, False.
    ''' </summary>
    Public Shared Function IsComputerAvailable(strHostName As String) As Boolean

        Dim iReplyStatus As Integer

        Dim bResult As Boolean
        Dim iReplyTime As Object = Nothing

        Try
            bResult = IsHostAvailable(strHostName, iReplyStatus, iReplyTime)

            If bResult AndAlso iReplyStatus > 0 Then
                IsComputerAvailable = False
            Else
                IsComputerAvailable = True
            End If
        Catch ex As Exception

        Finally
            ' Resetting the locals in Finally has no effect on the value already assigned to the
            ' function.
            iReplyStatus = 0
            iReplyTime = Nothing
            bResult = Nothing
        End Try
    End Function


End Class
'=========================================================================================
' A structure class For storing info of the selected connection
'=========================================================================================
''' <summary>
''' A structure class For storing info of the selected connection
''' </summary>
''' <remarks></remarks>
Public Class ConnectionSelInfo
    ''' <summary>
    ''' UserName starts as an empty string, while DomainName and DCName start as Nothing. Code that
    ''' reads them should allow for both.
    ''' </summary>
    Private _UserName As String = String.Empty
    Private _SelectDomain As Boolean
    ''' <summary>
    ''' Connect starts as False until a caller sets it.
    ''' </summary>
    Private _Connect As Boolean = False
    Private _EnterDomainName As Boolean
    Private _StoreApplet As Boolean
    Private _OperationMode As Integer
    Private _DomainName As String
    Private _DCName As String

    Public Property DCName() As String
        Get
            DCName = _DCName
        End Get
        Set(ByVal value As String)
            _DCName = value
        End Set
    End Property

    Public Property DomainName() As String
        Get
            DomainName = _DomainName
        End Get
        Set(ByVal Value As String)
            _DomainName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            UserName = _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property

    Public Property SelectDomain() As Boolean
        Get
            SelectDomain = _SelectDomain
        End Get
        Set(ByVal Value As Boolean)
            _SelectDomain = Value
        End Set
    End Property

    Public Property EnterDomainName() As Boolean
        Get
            EnterDomainName = _EnterDomainName
        End Get
        Set(ByVal Value As Boolean)
            _EnterDomainName = Value
        End Set
    End Property

    Public Property StoreApplet() As Boolean
        Get
            StoreApplet = _StoreApplet
        End Get
        Set(ByVal Value As Boolean)
            _StoreApplet = Value
        End Set
    End Property

    Public Property OperationMode() As Integer
        Get
            OperationMode = _OperationMode
        End Get
        Set(ByVal Value As Integer)
            _OperationMode = Value
        End Set
    End Property

    Public Property Connect() As Boolean
        Get
            Connect = _Connect
        End Get
        Set(ByVal Value As Boolean)
            _Connect = Value
        End Set
    End Property

End Class
'=========================================================================================
' A structure class For storing info of the selected connection to forest
'=========================================================================================
Public Class ForestConnectSelInfo
    ''' <summary>
    ''' Both string fields start as empty strings, unlike ConnectionSelInfo, where DCName starts as
    ''' Nothing.
    ''' </summary>
    Private _DCName As String = String.Empty
    Private _UserName As String = String.Empty
    Private _OperationMode As Integer
    ''' <summary>
    ''' Starts as False, so a new selection does not ask for a connection until Connect is set.
    ''' </summary>
    Private _Connect As Boolean = False
    Private _StoreApplet As Boolean

    Public Property DCName() As String
        Get
            DCName = _DCName
        End Get
        Set(ByVal Value As String)
            _DCName = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            UserName = _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property
    Public Property StoreApplet() As Boolean
        Get
            StoreApplet = _StoreApplet
        End Get
        Set(ByVal Value As Boolean)
            _StoreApplet = Value
        End Set
    End Property

    Public Property OperationMode() As Integer
        Get
            OperationMode = _OperationMode
        End Get
        Set(ByVal Value As Integer)
            _OperationMode = Value
        End Set
    End Property
    Public Property Connect() As Boolean
        Get
            Connect = _Connect
        End Get
        Set(ByVal Value As Boolean)
            _Connect = Value
        End Set
    End Property
End Class
