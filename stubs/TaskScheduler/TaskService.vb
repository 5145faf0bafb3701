' Stand-in for the Windows Task Scheduler 2.0 scripting object "Schedule.Service" (ITaskService,
' ITaskFolder, IRegisteredTask), with the members the framework's JobScheduler and
' ScheduleTaskSettings call. Each registered task is kept as its task XML in
' Tasks\<folder>\<name>.xml under the stand-ins' data folder: the folder the environment variable
' HYPERV_SUITE_STUB_DATA names, else the user's application data. Tasks are not started on their
' triggers here; the runner is started by hand with the task's arguments.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

<ProgId("Schedule.Service")>
Public Class TaskService

    Public Sub Connect(Optional ByVal serverName As Object = Nothing, Optional ByVal user As Object = Nothing, Optional ByVal domain As Object = Nothing, Optional ByVal password As Object = Nothing)
    End Sub

    Public Function GetFolder(ByVal path As String) As TaskFolder
        Dim strFolder As String = Environment.GetEnvironmentVariable("HYPERV_SUITE_STUB_DATA")
        If String.IsNullOrEmpty(strFolder) Then strFolder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HyperVSuiteStandIns")
        strFolder = IO.Path.Combine(strFolder, "Tasks" & path.Replace("\", "/"))
        Directory.CreateDirectory(strFolder)
        Return New TaskFolder(strFolder)
    End Function

End Class

Public Class TaskFolder

    Private ReadOnly m_Folder As String

    Friend Sub New(ByVal folder As String)
        m_Folder = folder
    End Sub

    Private Function TaskFile(ByVal name As String) As String
        Return Path.Combine(m_Folder, name & ".xml")
    End Function

    Public Function GetTask(ByVal name As String) As RegisteredTask
        If Not File.Exists(TaskFile(name)) Then Throw New FileNotFoundException("The system cannot find the file specified.", name)
        Return New RegisteredTask(name, File.ReadAllText(TaskFile(name)))
    End Function

    Public Function GetTasks(ByVal flags As Integer) As List(Of RegisteredTask)
        Dim lstTasks As New List(Of RegisteredTask)
        For Each strFile As String In Directory.GetFiles(m_Folder, "*.xml")
            lstTasks.Add(GetTask(Path.GetFileNameWithoutExtension(strFile)))
        Next
        Return lstTasks
    End Function

    ''' <summary>Creates or replaces the task; the account and password are not kept here.</summary>
    Public Function RegisterTask(ByVal path As String, ByVal xmlText As String, ByVal flags As Integer, ByVal userId As Object, ByVal password As Object, ByVal logonType As Integer, Optional ByVal sddl As Object = Nothing) As RegisteredTask
        Dim objDocument As New XmlDocument
        objDocument.LoadXml(xmlText)
        File.WriteAllText(TaskFile(path), objDocument.OuterXml)
        Return GetTask(path)
    End Function

    Public Sub DeleteTask(ByVal name As String, ByVal flags As Integer)
        GetTask(name)
        File.Delete(TaskFile(name))
    End Sub

End Class

Public Class RegisteredTask

    Private Const TASK_STATE_READY As Integer = 3
    Private Const TASK_STATE_RUNNING As Integer = 4

    Private ReadOnly m_Name As String
    Private ReadOnly m_Xml As String

    Friend Sub New(ByVal name As String, ByVal xmlText As String)
        m_Name = name
        m_Xml = xmlText
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Xml() As String
        Get
            Return m_Xml
        End Get
    End Property

    ''' <summary>Running while a process runs the task's program with the task's arguments.</summary>
    Public ReadOnly Property State() As Integer
        Get
            Dim objDocument As New XmlDocument
            objDocument.LoadXml(m_Xml)
            Dim objCommand As XmlNode = objDocument.SelectSingleNode("//*[local-name()='Exec']/*[local-name()='Command']")
            Dim objArguments As XmlNode = objDocument.SelectSingleNode("//*[local-name()='Exec']/*[local-name()='Arguments']")
            If objCommand Is Nothing OrElse objCommand.InnerText.Trim() = String.Empty Then Return TASK_STATE_READY
            Dim strProgram As String = Path.GetFileName(objCommand.InnerText.Replace("\", "/"))
            Dim strArguments As String = If(objArguments Is Nothing, String.Empty, objArguments.InnerText.Trim(""""c))
            For Each strProcess As String In Directory.GetDirectories("/proc")
                Dim strCommandLine As String = String.Empty
                Try
                    strCommandLine = File.ReadAllText(Path.Combine(strProcess, "cmdline"))
                Catch ex As Exception
                End Try
                If strCommandLine.Contains(strProgram) AndAlso strCommandLine.Contains(strArguments) Then Return TASK_STATE_RUNNING
            Next
            Return TASK_STATE_READY
        End Get
    End Property

End Class
