Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Runtime.CompilerServices

Imports Pelvera.Common.Logger


<System.Runtime.InteropServices.ProgId("DataHandler_NET.DataHandler")> _
Partial Public Class DataHandler
#Region "Variable declaration"
    ''' <summary>
    ''' this module variable is used to get the domain name 
    ''' </summary>
    Public GStrDomain As String
    ''' <summary>
    ''' this module variable is used to get the host name 
    ''' </summary>
    Public GStrHost As String
    ''' <summary>
    ''' this module variable is used to get the computer name 
    ''' </summary>
    Public GstrVM As String
    ''' <summary>
    ''' this module variable is used to get the tab identity 
    ''' </summary>
    Public GStr_Tab As String
    ''' <summary>
    ''' this module variable is used to get the file name 
    ''' </summary>
    Public GStr_FileName As String
    ''' <summary>
    ''' this module variable is used to get the class object 
    ''' </summary>
    Public GFrm As Object
    ''' <summary>
    ''' this module variable is used to get the export type
    ''' </summary>
    Public Gstr_ExportFormat As String
    ''' <summary>
    ''' this module variable is used to get the export path
    ''' </summary>
    Public Gstr_ExportPath As String
    ''' <summary>
    ''' this module variable is used to find the interactive type
    ''' is local interactive or remote interactive login
    ''' </summary>
    Public GStr_Interactive As String
    ''' <summary>
    ''' this module variable is used to get the grid object
    ''' </summary>
    Public GGrid As Object
    ''' <summary>
    ''' this module variable is used to verify whether the export is done from the compare
    ''' </summary>
    Public IsComparison As Boolean
    ''' <summary>
    ''' this module variable is used to update status label
    ''' </summary>
    Public Processing As Boolean
    ''' <summary>
    ''' this module variable is used to get the selected domain
    ''' </summary>
    Public GstrCustomDomainName As String
    ''' <summary>
    ''' this module variable is used to exported table name
    ''' </summary>
    Public Gstr_TableTimeStamp As String
    ''' <summary>
    ''' this variable is used to define the MODULE_NAME as handler
    ''' </summary>
    Public Const MODULE_NAME As String = "HyperVManagementSuite-Analyzer-DataHandler"
#End Region

    Private mFlag As Boolean
    Private mText As String
    Private Const DEFAULT_COUNT As Int16 = 10
    ''' <summary>
    ''' Backing field for EnumMode; it holds the enum as a plain Integer, and no range check is
    ''' made, so any integer can be stored.
    ''' </summary>
    Private mEnumMode As Integer
    ''' <summary>
    ''' this property variable is used to get the list of account
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Gstr_SelectedAccount() As List(Of String) = New List(Of String)
    ''' <summary>
    ''' this property variable is used to get the enum integral value
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EnumMode() As Integer
        Get
            'return the enum integral value
            Return mEnumMode
        End Get
        Set(ByVal value As Integer)

            'set the enum integral value
            mEnumMode = value
        End Set
    End Property
    ''' <summary>
    ''' this property variable is used to get the host name
    ''' </summary>
    Public Property GStr_Host() As String
        Get
            'return the value of the host
            Return GStrHost
        End Get
        Set(ByVal value As String)

            'set the value for active host
            GStrHost = value
        End Set
    End Property
    ''' <summary>
    ''' this property variable is used to get the domain name
    ''' </summary>
    Public Property GStr_Domain() As String
        Get
            'return the value of the domain
            Return GStrDomain
        End Get
        Set(ByVal value As String)

            'set the value for active domain
            GStrDomain = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the public field GstrVM, so a write through either the field or this property is seen
    ''' by both; the setter does no validation.
    ''' </summary>
    Public Property Gstr_VM() As String
        Get
            'return the value of the virtual computer
            Return GstrVM
        End Get
        Set(ByVal value As String)

            'set the value of the active virtual computer
            GstrVM = value
        End Set
    End Property
    
    ''' <summary>
    ''' The path is not kept in this class; reading and writing go straight through to
    ''' modGlob.GStr_AppPath, so any code that changes that member also changes what this
    ''' property returns.
    ''' </summary>
    Public Property GStr_Path() As String
        Get
            'return the value of the file path
            Return modGlob.GStr_AppPath
        End Get
        Set(ByVal value As String)

            'set the value of the active file path
            modGlob.GStr_AppPath = value
        End Set
    End Property

    ''' <summary>
    ''' Like GStr_Path, the resource name lives in modGlob.GStr_ResourceName rather than in a
    ''' field of this class.
    ''' </summary>
    Public Property GStr_Resource() As String
        Get
            Return modGlob.GStr_ResourceName
        End Get
        Set(ByVal value As String)
            ' The value is stored as given, with no check for Nothing or an empty string, so
            ' callers must pass a usable name.
            modGlob.GStr_ResourceName = value
        End Set
    End Property

End Class
