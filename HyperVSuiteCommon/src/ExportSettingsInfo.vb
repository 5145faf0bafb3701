' Holds the settings for one export as plain read-write properties, each backed by a private field
' with no checks, so a getter returns exactly what was last assigned.
Imports System.Collections.Generic
Imports System.Management
Imports System.Windows.Forms

''' <summary>
''' No constructor is declared, so a new instance starts with Nothing in every String, Form and
''' DataGridView member, zero in both Int32 members and False in both Boolean members; only the two
''' query lists start as empty list objects.
''' </summary>
Public Class ExportSettingsInfo

    ''' <summary>
    ''' Any Int32 is accepted, negatives included, and nothing here ties it to MaxEvalRecordCount or
    ''' IsEval, so any limit must be applied by the code that reads these values.
    ''' </summary>
    Public Property EvalRecordInfo() As Int32
        Get
            Return m_EvalRecordInfo

        End Get
        Set(ByVal value As Int32)
            m_EvalRecordInfo = value
        End Set

    End Property

    Private m_EvalRecordInfo As Int32
    Public Property ReportName() As String
        Get
            Return m_ReportName
        End Get
        Set(ByVal value As String)
            m_ReportName = value
        End Set
    End Property

    Private m_ReportName As String
    ''' <summary>
    ''' The path is stored as given, with no check that it exists or ends in a separator.
    ''' </summary>
    Public Property ApplicationDirectoryPath() As String
        Get
            Return m_ApplicationDirectoryPath
        End Get
        Set(ByVal value As String)
            m_ApplicationDirectoryPath = value
        End Set
    End Property

    Private m_ApplicationDirectoryPath As String
    Public Property IsEval() As Boolean
        Get
            Return m_IsEval
        End Get
        Set(ByVal value As Boolean)
            m_IsEval = value
        End Set
    End Property

    Private m_IsEval As Boolean
    Public Property MaxEvalRecordCount() As Int32
        Get
            Return m_MaxEvalRecordCount
        End Get
        Set(ByVal value As Int32)
            m_MaxEvalRecordCount = value
        End Set
    End Property

    Private m_MaxEvalRecordCount As Int32
    ''' <summary>
    ''' Free text, with no set of allowed values enforced; XLSVersion is likewise stored unchecked.
    ''' </summary>
    Public Property ExportFormat() As String
        Get
            Return m_ExportFormat
        End Get
        Set(ByVal value As String)
            m_ExportFormat = value
        End Set
    End Property

    Private m_ExportFormat As String
    ''' <summary>
    ''' The setter stores a reference to the caller's grid, not a copy, so rows read through it
    ''' later reflect the grid as it is at that moment.
    ''' </summary>
    Public Property Grd() As DataGridView
        Get
            Return m_Grd
        End Get
        Set(ByVal value As DataGridView)
            m_Grd = value
        End Set
    End Property

    Private m_Grd As DataGridView
    ''' <summary>
    ''' Kept as a String rather than a date, so its format is whatever the caller supplied.
    ''' </summary>
    Public Property ReportGenerateDate() As String
        Get
            Return m_ReportGenerateDate
        End Get
        Set(ByVal value As String)
            m_ReportGenerateDate = value
        End Set
    End Property

    Private m_ReportGenerateDate As String
    Public Property DomainName() As String
        Get
            Return m_DomainName
        End Get
        Set(ByVal value As String)
            m_DomainName = value
        End Set
    End Property

    Private m_DomainName As String
    Public Property ServerName() As String
        Get
            Return m_ServerName
        End Get
        Set(ByVal value As String)
            m_ServerName = value
        End Set
    End Property

    Private m_ServerName As String
    ''' <summary>
    ''' Like Grd, this keeps a reference to the live form object.
    ''' </summary>
    Public Property ParentForm() As Form
        Get
            Return m_ParentForm
        End Get
        Set(ByVal value As Form)
            m_ParentForm = value
        End Set
    End Property

    Private m_ParentForm As Form
    Public Property XLSVersion() As String
        Get
            Return m_XLSVersion
        End Get
        Set(ByVal value As String)
            m_XLSVersion = value
        End Set
    End Property

    Private m_XLSVersion As String

    'SQL Export Related Variables
    Public Property SQLQueryList() As List(Of String)
        Get
            Return m_SQLQueryList
        End Get
        Set(ByVal value As List(Of String))
            m_SQLQueryList = value
        End Set
    End Property

    ''' <summary>
    ''' Starting with an empty list lets callers Add queries at once; the setter swaps in a
    ''' different list object, so references to the previous list stop reflecting this property.
    ''' </summary>
    Private m_SQLQueryList As List(Of String) = New List(Of String)()
    Public Property SQLQueryListExpEmail() As List(Of String)
        Get
            Return m_SQLQueryListExpEmail
        End Get
        Set(ByVal value As List(Of String))
            m_SQLQueryListExpEmail = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from SQLQueryList and initialised the same way, so the two lists never share
    ''' entries unless a caller assigns the same list to both.
    ''' </summary>
    Private m_SQLQueryListExpEmail As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Property IsSQLExportSupported
    ''' </summary>
    Public Property IsSQLExportSupported() As Boolean
        Get
            Return m_IsSQLExportSupported
        End Get
        Set(ByVal value As Boolean)
            m_IsSQLExportSupported = value
        End Set
    End Property

    ''' <summary>
    ''' SQL export therefore stays off until a caller sets this to True.
    ''' </summary>
    Private m_IsSQLExportSupported As Boolean = False
    ''' <summary>
    ''' SQLHost - Displayed in Export Page.
    ''' </summary>
    Public Property HostName() As String
        Get
            Return m_HostName
        End Get
        Set(ByVal value As String)
            m_HostName = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ServerName; neither value is derived from the other here.
    ''' </summary>
    Private m_HostName As String

End Class
