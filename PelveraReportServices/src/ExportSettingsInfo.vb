Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary>
''' Plain holder with no checks: every setter stores its value as given, and unset members keep the
''' .NET defaults of Nothing, 0, False or Date.MinValue.
''' </summary>
Public Class ExportSettingsInfo
    ''' <summary>
    ''' Keep a track of the no. of records available/unavailable in the allowed nos. for an eval copy 
    ''' </summary>
    Public Property EvalRecordInfo() As Integer
        Get
            Return m_EvalRecordInfo
        End Get
        Set(value As Integer)
            m_EvalRecordInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0 until a caller assigns it.
    ''' </summary>
    Private m_EvalRecordInfo As Integer
    ''' <summary>
    ''' Holds a value of the maximum no. of records allowed for the evaluation copy 
    ''' </summary>
    Public Property MaxEvalRecordCount() As Integer
        Get
            Return m_MaxEvalRecordCount
        End Get
        Set(value As Integer)
            m_MaxEvalRecordCount = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here compares this limit with EvalRecordInfo or IsEval, and zero or negative values
    ''' are stored as they are.
    ''' </summary>
    Private m_MaxEvalRecordCount As Integer
    ''' <summary>
    ''' Holds the Report format value
    ''' </summary>
    Public Property ExportFormat() As String
        Get
            Return m_ExportFormat
        End Get
        Set(value As String)
            m_ExportFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Any string is accepted; no list of allowed formats is checked here.
    ''' </summary>
    Private m_ExportFormat As String
    ''' <summary>
    ''' Holds DataGridView component
    ''' </summary>
    Public Property Grd() As DataGridView
        Get
            Return m_Grd
        End Get
        Set(value As DataGridView)
            m_Grd = value
        End Set
    End Property
    ''' <summary>
    ''' Only the reference to the grid is kept, so later edits to the grid's rows or columns are
    ''' seen through this property.
    ''' </summary>
    Private m_Grd As DataGridView
    ''' <summary>
    ''' Holds the current date which will appear in the report header
    ''' </summary>
    Public Property ReportGenerateDate() As String
        Get
            Return m_ReportGenerateDate
        End Get
        Set(value As String)
            m_ReportGenerateDate = value
        End Set
    End Property
    Private m_ReportGenerateDate As String
    ''' <summary>
    ''' Holds the Domain name (If the report is filtered using a domain name, the value will be appear in the report header.)
    ''' </summary>
    Public Property DomainName() As String
        Get
            Return m_DomainName
        End Get
        Set(value As String)
            m_DomainName = value
        End Set
    End Property
    Private m_DomainName As String
    ''' <summary>
    ''' Holds the server name (If the report is generated from a specific computer,the name will be shown in the report header.)
    ''' </summary>
    Public Property ServerName() As String
        Get
            Return m_ServerName
        End Get
        Set(value As String)
            m_ServerName = value
        End Set
    End Property
    Private m_ServerName As String
    ''' <summary>
    ''' The form from which the export options form is invoked
    ''' </summary>
    Public Property ParentForm() As Form
        Get
            Return m_ParentForm
        End Get
        Set(value As Form)
            m_ParentForm = value
        End Set
    End Property
    ''' <summary>
    ''' Keeping this reference holds the form reachable for as long as this settings object is
    ''' reachable.
    ''' </summary>
    Private m_ParentForm As Form
    ''' <summary>
    ''' Holds a string value of the XLS version to determine the size of the data to be exported based on the XLS version 
    ''' </summary>
    Public Property XLSVersion() As String
        Get
            Return m_XLSVersion
        End Get
        Set(value As String)
            m_XLSVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Any string is accepted; no version format is enforced here.
    ''' </summary>
    Private m_XLSVersion As String
    ''' <summary>
    ''' Holds the SQL queries 
    ''' </summary>
    Public Property SQLQueryList() As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Determines if it is possible to export the data to a database
    ''' </summary>
    Public Property IsSQLExportSupported() As Boolean = False
    ''' <summary>
    ''' Contains the report name that will appear in the report header
    ''' </summary>
    Public Property ReportName() As String
        Get
            Return m_ReportName
        End Get
        Set(value As String)
            m_ReportName = value
        End Set
    End Property
    Private m_ReportName As String
    ''' <summary>
    ''' Holds the report application directory 
    ''' </summary>
    Public Property ApplicationDirectoryPath() As String
        Get
            Return m_ApplicationDirectoryPath
        End Get
        Set(value As String)
            m_ApplicationDirectoryPath = value
        End Set
    End Property
    Private m_ApplicationDirectoryPath As String
    ''' <summary>
    ''' Holds the application name 
    ''' </summary>
    Public Property ApplicationName() As String
        Get
            Return m_ApplicationName
        End Get
        Set(value As String)
            m_ApplicationName = value
        End Set
    End Property
    Private m_ApplicationName As String
    ''' <summary>
    ''' Holds the current application version 
    ''' </summary>
    Public Property ApplicationVersion() As String
        Get
            Return m_ApplicationVersion
        End Get
        Set(value As String)
            m_ApplicationVersion = value
        End Set
    End Property
    Private m_ApplicationVersion As String
    ''' <summary>
    ''' Holds the current date and time 
    ''' </summary>
    Public Property CurrentDateTime() As Date
        Get
            Return m_CurrentDateTime
        End Get
        Set(value As Date)
            m_CurrentDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' If never set this stays Date.MinValue; it is kept apart from ReportGenerateDate, which is a
    ''' string and is not derived from it.
    ''' </summary>
    Private m_CurrentDateTime As Date
    ''' <summary>
    ''' Holds the error log file path 
    ''' </summary>
    Public Property ErrorLogFilePath() As String
        Get
            Return m_ErrorLogFilePath
        End Get
        Set(value As String)
            m_ErrorLogFilePath = value
        End Set
    End Property
    Private m_ErrorLogFilePath As String
    ''' <summary>
    ''' Holds the IsEval value that determines if it is an eval copy 
    ''' </summary>
    Public Property IsEval() As Boolean
        Get
            Return m_IsEval
        End Get
        Set(value As Boolean)
            m_IsEval = value
        End Set
    End Property
    Private m_IsEval As Boolean
    ''' <summary>
    ''' Holds the Report header values 
    ''' </summary>
    Public Property ReportHeadervalues() As Dictionary(Of String, String)
        Get
            Return m_ReportHeadervalues
        End Get
        Set(value As Dictionary(Of String, String))
            m_ReportHeadervalues = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike SQLQueryList, which starts as an empty list, this dictionary starts as Nothing, so a
    ''' caller must assign one before adding header entries.
    ''' </summary>
    Private m_ReportHeadervalues As Dictionary(Of String, String)
    ''' <summary>
    ''' Determines if the SQL format to be included or not
    ''' </summary>
    Public Property IncludeSQLFormat() As Boolean
        Get
            Return m_IncludeSQLFormat
        End Get
        Set(value As Boolean)
            m_IncludeSQLFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of IsSQLExportSupported; setting either one leaves the other unchanged.
    ''' </summary>
    Private m_IncludeSQLFormat As Boolean
End Class
