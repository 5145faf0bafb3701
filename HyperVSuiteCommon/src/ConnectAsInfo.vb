' Holds the settings and state of one connection: domain, host, user name, password, a
' login-canceled flag, connection ID, connection status, and the last error code and text. Callers
' read and write these only through GetInfo and SetInfo, which switch on
' ConnectionManager.ConMGRPropertyEnum and go through the private wrapper properties to the
' fields. Two of those wrappers, the last error code and the last error text, clear their field
' when read, so each stored error is returned once. The constructor sets the defaults, so a new
' instance reports NotConnected with no host or credentials.
Option Strict Off
Imports System.Runtime.InteropServices
''' <summary>
''' The ProgId attribute from InteropServices sets the name COM clients use to create this class,
''' which fits the late-bound Object parameters of GetInfo and SetInfo.
''' </summary>
<ProgId("ConnectAsInfo_NET.ConnectAsInfo")> _
Public Class ConnectAsInfo

    ''' <summary>
    ''' Starts as NotConnected, not Unknown, because InitializeClass sets it there.
    ''' </summary>
    Private ConnectionStatus As ConnectionManager.ConMGRConnectionStatusEnum
    Private DomainName_ As String
    Private HostName_ As String
    Private UserName_ As String
    Private Password_ As String
    Private LoginCanceled As Boolean
    Private ConnectionID_ As String
    ''' <summary>
    ''' Holds the code written by SetInfo until it is read once through mLastError; it is then 0
    ''' again.
    ''' </summary>
    Private LastError As Integer
    Private LastErrorDesc As String

#Region "String Declarations"
    ''' <summary>
    ''' Read-and-clear: the getter returns the stored text and then sets the field to Nothing. A
    ''' second GetInfo call for the description gets Nothing until SetInfo stores new text.
    ''' </summary>
    Private Property mLastErrorDesc() As String
        Get
            mLastErrorDesc = LastErrorDesc
            LastErrorDesc = Nothing

        End Get
        Set(value As String)
            LastErrorDesc = value
        End Set

    End Property
    ''' <summary>
    ''' Same read-and-clear rule as the description. For example, SetInfo stores 5, the first
    ''' GetInfo returns 5, and the next GetInfo returns 0.
    ''' </summary>
    Private Property mLastError() As Integer
        Get
            mLastError = LastError
            LastError = 0
        End Get
        Set(value As Integer)
            LastError = value
        End Set
    End Property
    Private Property mLoginCanceled() As Boolean
        Get
            mLoginCanceled = LoginCanceled
        End Get
        Set(value As Boolean)
            LoginCanceled = value
        End Set
    End Property

    Private Property mDomainName() As String
        Get
            mDomainName = DomainName_
        End Get
        Set(value As String)
            DomainName_ = value
        End Set
    End Property

    Private Property mHostName() As String
        Get
            mHostName = HostName_
        End Get
        Set(value As String)
            HostName_ = value

        End Set
    End Property


    Private Property mUserName() As String
        Get
            mUserName = UserName_

        End Get
        Set(value As String)
            UserName_ = value
        End Set
    End Property

    Private Property mPassword() As String
        Get
            mPassword = Password_

        End Get
        Set(value As String)
            Password_ = value
        End Set
    End Property

    Private Property mConnectionID() As String
        Get
            mConnectionID = ConnectionID_
        End Get
        Set(value As String)
            ConnectionID_ = value
        End Set
    End Property

    Private Property mConnectionStatus() As ConnectionManager.ConMGRConnectionStatusEnum
        Get
            mConnectionStatus = ConnectionStatus
        End Get
        Set(value As ConnectionManager.ConMGRConnectionStatusEnum)
            ConnectionStatus = value
        End Set
    End Property
#End Region

    '---------------------------------------------------------------------
    ' GetInfo 
    '
    ' Returns values from the Methods:
    '---------------------------------------------------------------------
    Public Function GetInfo(ByRef PropertyName As ConnectionManager.ConMGRPropertyEnum) As Object

        ' Stays Nothing for a numeric property value outside the nine enum members, because no
        ' case matches it.
        Dim varPropValue As Object = Nothing

        Select Case PropertyName


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyDomainName

                varPropValue = mDomainName

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyHostName

                varPropValue = mHostName

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyUserName

                varPropValue = mUserName


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyPassword

                varPropValue = mPassword


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionStatus

                ' Returned boxed as the status enum, so callers comparing it with
                ' ConMGRConnectionStatusEnum members get the same numeric values (-1, 0, 1).
                varPropValue = mConnectionStatus


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLoginCanceled

                varPropValue = mLoginCanceled

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionID

                varPropValue = mConnectionID


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionError

                ' Reading this goes through the clearing getter, so asking for the last error
                ' twice does not return the same value twice.
                varPropValue = mLastError


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc

                varPropValue = mLastErrorDesc


        End Select


        GetInfo = varPropValue

    End Function


    '---------------------------------------------------------------------
    ' SetInfo
    '
    ' Sets a value on the given Property
    '---------------------------------------------------------------------
    Public Sub SetInfo(ByRef PropertyName As ConnectionManager.ConMGRPropertyEnum, ByRef varPropValue As Object)


        ' The CStr, CBool, CInt and CType conversions run with no error handler here. A value that
        ' cannot be converted raises an exception to the caller and leaves the field unchanged. A
        ' property number with no matching case is ignored without any effect.
        Select Case PropertyName
            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyDomainName

                mDomainName = CStr(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyHostName

                mHostName = CStr(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyUserName

                mUserName = CStr(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyPassword

                mPassword = CStr(varPropValue)


            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionStatus

                ' An integer such as 1 becomes Connected, and -1 becomes Unknown; with Option
                ' Strict Off, numbers not defined in the enum are also accepted.
                mConnectionStatus = CType(varPropValue, ConnectionManager.ConMGRConnectionStatusEnum)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLoginCanceled

                mLoginCanceled = CBool(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyConnectionID

                mConnectionID = CStr(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionError

                ' Storing a code through the setter does not clear the description; the two values
                ' are kept and read out separately.
                mLastError = CInt(varPropValue)

            Case ConnectionManager.ConMGRPropertyEnum.ConMgrPropertyLastConnectionErrorDesc


                mLastErrorDesc = CStr(varPropValue)

        End Select

    End Sub

    '---------------------------------------------------------------------
    ' Private Initialization routine
    '---------------------------------------------------------------------
    Private Sub InitializeClass()

        '---- SET DEFAULT VALUES -----

        DomainName_ = Nothing
        HostName_ = Nothing
        UserName_ = Nothing
        Password_ = Nothing
        LoginCanceled = False
        ConnectionID_ = Nothing
        ' The string fields are left as Nothing, not empty strings, so GetInfo returns Nothing for
        ' any text that has not been set.
        ConnectionStatus = ConnectionManager.ConMGRConnectionStatusEnum.ConMGRConnectionStatusNotConnected

    End Sub

    '---------------------------------------------------------------------
    ' Constructor initializes the Class
    '---------------------------------------------------------------------
    Sub New()
        '---- INITIALIZE THE CLASS -----
        InitializeClass()

    End Sub

End Class
