' Holds report state shared across the application, and the export and email settings for
' scheduled report tasks. ReportContext is a module, so its properties are process-wide values
' that any caller can read or overwrite, and all of them start as empty strings or False.
' ExportSettings groups one task's export and mail options. Its constructor runs Initialize to
' load the defaults, and Initialize can be called again later to reset the same instance.
Option Strict On
Option Explicit On

Imports Hyper_V_Suite_Common

Namespace App.Scheduling.UI

''' <summary>
''' Nothing here clears these values, so each one keeps whatever the last caller assigned until it
''' is assigned again.
''' </summary>
Module ReportContext

#Region "Structures And Declaration"
    Public Property RDomainName As String = String.Empty
    Private m_strRClusterName As String = String.Empty
    Public Property RHostName As String = String.Empty
    Public Property RVMName As String = String.Empty
    Public Property ReportStatus As String = String.Empty
    Public Property RGeneratedDate As String = String.Empty

    Public Property ReportViewerQuery As String = String.Empty

    Public Property RDBName As String = String.Empty
    Public Property RScanProfileName As String = String.Empty
    Public Property RReportName As String = String.Empty

    Public Property IsCustomized As Boolean = False
    Public Property IsFiltered As Boolean = False

#End Region

End Module

#Region "clsSchedule"
Friend Class ExportSettings
    Public Property IsDirty As Boolean

    Private m_blnIsApplied As Boolean

    Public Property TaskName As String
    Public Property FileName As String

    Public Property ReportTitle As String

    'Holds report criteria description
    Public Property CriteriaDesc As String

    'Holds report name
    Public Property ReportName As String

    'Holds report export path
    Public Property ExportPath As String

    Public Property ExportReport As Boolean

    Public Property ExportFormat As String
    ' Export,Mail Setings
    'Holds Email notification
    Public Property EmailReport As Boolean

    'Holds Email address
    Public Property SentAddress As String
    Public Property FromAddress As String
    Public Property SMTPServer As String
    Public Property EmailFormat As String

    Public Property ReportID As String

    Public Property ApplyExportSettingsTo As String

    Public Property CustomGroupsList As String

    'First Criteria items
    Public Property Criteria1 As String

    'Second Criteria items
    Public Property Criteria2 As String

    Public Property ISZIP As Boolean

    Public Property MailSubject As String
    Public Property MailBody As String
    ''' <summary>
    ''' Initialize runs during construction and sets this to Nothing, so a new instance holds
    ''' Nothing here rather than String.Empty.
    ''' </summary>
    Public Property DisplayName As String = String.Empty

    ''' <summary>
    ''' Initialize leaves these validation properties alone, so they keep their values across a
    ''' reset.
    ''' </summary>
    Public Property ValidationSMTPServer As String = String.Empty

    Public Property ValidationFromAddress As String = String.Empty
    Public Property ValidationToAddress As String = String.Empty
    Public Property ValidationSubject As String = String.Empty
    Public Property ValidationBodyMessage As String = String.Empty

    ''' <summary>
    ''' Turns export on in HTML format, turns email off and sets the text properties to Nothing.
    ''' ISZIP and the Validation properties are not touched, so calling this again keeps their
    ''' current values.
    ''' </summary>
    Public Sub Initialize()
        IsDirty = False

        ExportFormat = "HTML"
        ExportPath = CurrentPath("Export", True)
        ExportReport = True
        m_blnIsApplied = False

        TaskName = Nothing
        ReportName = Nothing
        CriteriaDesc = Nothing
        FileName = Nothing
        ReportTitle = Nothing
        Criteria1 = Nothing
        Criteria2 = Nothing
        CustomGroupsList = Nothing
        ApplyExportSettingsTo = Nothing
        ReportID = Nothing

        EmailReport = False
        SentAddress = Nothing
        FromAddress = Nothing
        SMTPServer = Nothing
        MailBody = Nothing
        MailSubject = Nothing
        DisplayName = Nothing
    End Sub

    Private Sub Class_Initialize_Renamed()
        Initialize()
    End Sub

    ''' <summary>
    ''' Goes through Class_Initialize_Renamed, so every new instance starts with the Initialize
    ''' defaults.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()

    End Sub

End Class
#End Region

End Namespace
