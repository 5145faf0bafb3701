' Holds a scan profile's name, its type and a dirty flag as plain read/write properties, with no
' validation of its own.
Namespace HyperVSuiteDomainScanner
''' <summary>
''' The ProgID attribute gives the name this class is registered under when exposed to COM.
''' </summary>
<System.Runtime.InteropServices.ProgID("ProfileInfo_NET.ProfileInfo")> _
Public Class ProfileInfo

#Region "Variables"

    Private mProfileName As String
    Private mProfileType As ScanProfile.ScanProfileTypeEnum

    Private mError As Integer
    Private mIsDirty As Boolean

#End Region

#Region "Properties"

    Public Property ProfileName() As String
        Get
            ProfileName = mProfileName
        End Get
        Set(ByVal Value As String)
            mProfileName = Value
        End Set
    End Property

    Public Property ProfileType() As ScanProfile.ScanProfileTypeEnum
        Get
            ProfileType = mProfileType
        End Get
        Set(ByVal Value As ScanProfile.ScanProfileTypeEnum)
            mProfileType = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting ProfileName or ProfileType does not change this flag, so callers must set and clear
    ''' it themselves.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            IsDirty = mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            mIsDirty = Value
        End Set
    End Property

#End Region

End Class
End Namespace
