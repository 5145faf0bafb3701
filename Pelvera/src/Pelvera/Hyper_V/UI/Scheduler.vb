' Three data holders for scheduled tasks: ScheduleItem is a bare row of four strings,
' ScheduledTask keeps a task's name, mode, type, export format and report flags behind properties,
' and ScheduleInfo exposes public fields for a schedule's timing, repetition and credentials.
' ScheduledTask and ScheduleInfo each put their state into a reset condition from the constructor,
' through a private initializer that calls a reset routine. None of these types validates or
' interprets the values; they only carry them between other code.
Imports System.Windows.Forms
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Namespace Pelvera.Hyper_V.UI
#Region "SHADOW CLASSES"
''' <summary>
''' Auto-implemented string properties with no initializers, so each stays Nothing until a caller
''' assigns it.
''' </summary>
Public Class ScheduleItem
    Public Property TaskName As String
    Public Property Runas As String
    Public Property Schedule As String
    Public Property ExportedFiles As String
End Class
Public Class ScheduledTask
    Private m_strTaskName As String
    Private m_strMode As String
    Private m_blnIsDirty As Boolean
    Private m_TaskType As mGlob.TaskTypeEnum
    Private m_blnHasCustomData As Boolean
    Private m_blnExportReportNow As Boolean
    Private m_blnTaskError As Boolean
    Private m_blnUsersListSelection As Boolean
    Private m_blnSharesListSelection As Boolean
    Private m_strTaskExportFormat As String
    ''' <summary>
    ''' Sets every Boolean flag to False, the task type to TaskTypeUnknown and the name and mode to
    ''' Nothing, but leaves the export format as it was, so calling it later keeps any format
    ''' already chosen.
    ''' </summary>
    Public Sub Initialize()
        m_blnTaskError = False
        m_strTaskName = Nothing
        m_strMode = Nothing
        m_blnIsDirty = False
        m_TaskType = mGlob.TaskTypeEnum.TaskTypeUnknown
        m_blnHasCustomData = False
        m_blnExportReportNow = False
        m_blnUsersListSelection = False
        m_blnSharesListSelection = False
    End Sub
    Public Property TaskType() As mGlob.TaskTypeEnum
        Get
            Return m_TaskType
        End Get
        Set(ByVal mTaskType As mGlob.TaskTypeEnum)
            m_TaskType = mTaskType
        End Set
    End Property
    Public Property TaskName() As String
        Get
            Return m_strTaskName
        End Get
        Set(ByVal mTaskName As String)
            m_strTaskName = mTaskName
        End Set
    End Property
    Public Property TaskExportFormat() As String
        Get
            Return m_strTaskExportFormat
        End Get
        Set(ByVal mTaskFormat As String)
            m_strTaskExportFormat = mTaskFormat
        End Set
    End Property
    Public Property Mode() As String
        Get
            Return m_strMode
        End Get
        Set(ByVal mMode As String)
            m_strMode = mMode
        End Set
    End Property
    ''' <summary>
    ''' The setter only stores the value; nothing in this class sets it automatically when other
    ''' properties change.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            Return m_blnIsDirty
        End Get
        Set(ByVal mIsDirty As Boolean)

            m_blnIsDirty = mIsDirty
        End Set
    End Property
    Public Property TaskError() As Boolean
        Get
            Return m_blnTaskError
        End Get
        Set(ByVal mTaskError As Boolean)
            m_blnTaskError = mTaskError
        End Set
    End Property
    Public Property ExportReportNow() As Boolean
        Get
            Return m_blnExportReportNow
        End Get
        Set(ByVal m_val As Boolean)
            m_blnExportReportNow = m_val
        End Set
    End Property
    'If true then connect should be enabled
    Public Property HasCustomData() As Boolean
        Get
            Return m_blnHasCustomData
        End Get
        Set(ByVal m_val As Boolean)
            m_blnHasCustomData = m_val
        End Set

    End Property
    ''' <summary>
    ''' This flag and the shares flag below are independent stored Booleans with no logic tying them
    ''' to TaskType or to each other.
    ''' </summary>
    Public Property HasReportRequiringUsersListSelection() As Boolean
        Get
            Return m_blnUsersListSelection
        End Get
        Set(ByVal m_val As Boolean)
            m_blnUsersListSelection = m_val
        End Set
    End Property
    Public Property HasReportRequiringSharesListSelection() As Boolean
        Get
            Return m_blnSharesListSelection
        End Get
        Set(ByVal m_val As Boolean)
            m_blnSharesListSelection = m_val
        End Set
    End Property
    Private Sub Class_Initialize_Renamed()
        Initialize()
    End Sub
    ''' <summary>
    ''' Initialize runs after these assignments and sets Mode to Nothing, so a new instance ends
    ''' with Mode as Nothing, while the export format keeps String.Empty.
    ''' </summary>
    Public Sub New()
        'looks like the default value can be set only from here
        m_strMode = "Create"
        m_strTaskExportFormat = String.Empty
        Class_Initialize_Renamed()
    End Sub
End Class

''' <summary>
''' State is held in public fields read and written directly, with no properties or checks; the
''' Object-typed fields can hold any value and are Nothing after a reset.
''' </summary>
Public Class ScheduleInfo
    Public m_strTaskName As String
    Public m_varMonthsSel As Object
    ''' <summary>
    ''' Declared as a Date, like the end date, so it holds a date value rather than text.
    ''' </summary>
    Public m_strStartDate As Date
    Public m_blnEndDate As Boolean
    Public m_strEndDate As Date
    Public m_blnRepeat As Boolean
    Public m_varRepeatCnt As Object
    Public m_varRepeatDur As Object
    Public m_lRepeatFlag As Integer
    Public m_strPassword As String
    Public m_strRunAs As String
    Public m_strStartTime As String
    Public m_lScheduleType As Integer
    Public m_varvnInterval As Object
    Public m_varvmsMax As Object
    Public m_lRunWeek As Integer
    Public m_lWeekDays As Integer
    Public m_blnIsReCreated As Boolean
    Public m_strTaskParameters As String

    ''' <summary>
    ''' Declared without an access modifier, so it is Public and can return an existing instance to
    ''' defaults for reuse as well as run from the constructor.
    ''' </summary>
    Sub Reset_Renamed()
        m_strTaskName = ""
        m_varMonthsSel = Nothing
        ' Both dates take the current clock time, so instances reset at different moments differ
        ' here, and the end date only matters together with the end-date flag.
        m_strStartDate = DateTime.Now
        m_blnEndDate = False
        m_strEndDate = DateTime.Now
        m_blnRepeat = False
        m_varRepeatCnt = Nothing
        m_varRepeatDur = Nothing
        m_lRepeatFlag = 0
        m_strPassword = ""
        m_strRunAs = ""
        m_strStartTime = ""
        m_lScheduleType = 0
        m_varvnInterval = Nothing
        m_varvmsMax = Nothing
        m_lRunWeek = 0
        m_lWeekDays = 0
        m_blnIsReCreated = False
        m_strTaskParameters = ""
    End Sub
    Private Sub Class_Initialize_Renamed()
        Reset_Renamed()
    End Sub
    ''' <summary>
    ''' Runs the reset through the private initializer, so every field holds its reset value from
    ''' construction on.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
#End Region
End Namespace
