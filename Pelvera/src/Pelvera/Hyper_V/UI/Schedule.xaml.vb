' Shows scheduled report tasks as a tree with a root node and one node per task. Selecting the
' root lists every task in a sortable grid; selecting a task node shows that task's schedule,
' account and report rows. Task rows come from the schedule tables through an MDB or a SQL
' connection, chosen on every call by ADConnectionManager.BackEndDatabase, and each name is
' checked against a job scheduler COM object; rows with no matching job are deleted while the tree
' is built. Loading and refresh run VerifyTask to fill the tree, then select the root, whose
' SelectedItemChanged handler fills the grid. The last selected task name and the sort column and
' direction are kept in fields, so Edit and Delete act on that task and a reloaded grid keeps its
' order.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Public Class Schedule
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Header of the column the grid is sorted by, or Nothing before any header click. Column_Click
    ''' uses it to clear the old arrow, and LoadTaskDefault uses it to sort a newly loaded list
    ''' again.
    ''' </summary>
    Dim CurrentSortedColumn As GridViewColumnHeader = Nothing
    ''' <summary>
    ''' Direction used with CurrentSortedColumn; it only has meaning once that header is set.
    ''' </summary>
    Dim currentSortDirection As ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Host that owns the tab this control sits in; CloseButton_Click asks it to close that tab.
    ''' </summary>
    Dim m_frmActions As IActions
    ''' <summary>
    ''' Holds the text of the selected task node, which is the task name. It is not cleared when the
    ''' root is selected again, so Edit and Delete keep using the last task picked.
    ''' </summary>
    Dim strCurrentHostName As String
    ''' <summary>
    ''' One settings object reused for every edit and handed to the Scheduler dialog, which reports
    ''' through IsDirty whether the task was changed.
    ''' </summary>
    Dim gTaskSettings As New ScheduledTask

    ''' <summary>
    ''' Handles clicks on grid column headers. The first click on a column sorts ascending, and each
    ''' later click on the same column flips the direction. For example, clicking Schedule gives
    ''' ascending, clicking it again gives descending, and then clicking TaskName gives ascending on
    ''' TaskName and removes Schedule's arrow.
    ''' </summary>
    Private Sub Column_Click(sender As Object, e As RoutedEventArgs)
        Dim columnHeader As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        ' The padding header fills the space to the right of the last column and has no column to
        ' sort by.
        If columnHeader IsNot Nothing AndAlso columnHeader.Role <> GridViewColumnHeaderRole.Padding Then
            Dim newSortDirection As ListSortDirection
            If columnHeader IsNot CurrentSortedColumn Then
                newSortDirection = ListSortDirection.Ascending
            ElseIf currentSortDirection = ListSortDirection.Ascending Then
                newSortDirection = ListSortDirection.Descending
            Else
                newSortDirection = ListSortDirection.Ascending
            End If
            ' The header text is used as the sort property name, so it has to match a property of
            ' the listed items. A header that is not a string gives Nothing.
            Dim columnName As String = TryCast(columnHeader.Column.Header, String)
            Sort(columnName, newSortDirection)
            If newSortDirection = ListSortDirection.Ascending Then
                columnHeader.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                columnHeader.Column.HeaderTemplate = TryCast(Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If
            ' Only one header shows an arrow at a time, so the previous column's template is reset
            ' when a different column is clicked.
            If CurrentSortedColumn IsNot Nothing AndAlso CurrentSortedColumn IsNot columnHeader Then
                CurrentSortedColumn.Column.HeaderTemplate = Nothing
            End If
            CurrentSortedColumn = columnHeader
            currentSortDirection = newSortDirection
        End If
    End Sub

    ''' <summary>
    ''' Sorts the grid's default collection view by a single key: earlier keys are cleared, so sorts
    ''' never stack. Refresh makes the new order show at once.
    ''' </summary>
    Private Sub Sort(sortBy As String, direction As ListSortDirection)
        Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(DisplayList.ItemsSource)
        dataView.SortDescriptions.Clear()
        Dim sortDescription As New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sortDescription)
        dataView.Refresh()
    End Sub
    ''' <summary>
    ''' The host is kept so the Close button can remove this control's tab later.
    ''' </summary>
    Public Sub New(ByVal action As IActions)
        InitializeComponent()
        m_frmActions = action
    End Sub

    ''' <summary>
    ''' Root selection shows the full task grid. Selecting a node tagged "Task" by AddTask reads the
    ''' task name back from the header's TextBlock and shows that task's details.
    ''' </summary>
    Private Sub TaskTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TaskTree.SelectedItemChanged
        Dim objHeader As StackPanel
        Dim objChild As Object
        If TaskTree.Items.Count >= 1 And TaskTree.SelectedItem Is RootItem Then
            Call LoadTaskDefault()
        ElseIf TaskTree.SelectedItem.Tag = "Task" Then
            objHeader = New StackPanel
            objHeader = CType(TaskTree.SelectedItem.Header, StackPanel)
            ' AddTask puts an Image and then a TextBlock in the header, so the TextBlock's text is
            ' the task name.
            For Each objChild In objHeader.Children
                If objChild.GetType.ToString = "System.Windows.Controls.TextBlock" Then
                    strCurrentHostName = CType(objChild.Text, String)
                End If
            Next
            If Not String.IsNullOrWhiteSpace(strCurrentHostName) Then
                LoadTaskDetails(strCurrentHostName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows one task: LoadTaskProperties fills the schedule and account fields, then the grid is
    ''' swapped for the details panel and the summary list is filled with the task's report rows.
    ''' The MDB or SQL branch chosen here is chosen again at the end, so each recordset and
    ''' connection is closed by the matching helper, recordset first.
    ''' </summary>
    Private Sub LoadTaskDetails(hostName As String)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objMgr As Object = Nothing
        Dim oTaskSummary As SummaryItem
        Dim oTaskSummaries As ObservableCollection(Of SummaryItem)
        Dim strExportFolder As String
        Dim strTaskProperty As String = String.Empty
        Dim blnRSOpened As Boolean
        Me.Cursor = Cursors.Wait

        LoadTaskProperties(hostName)
        DisplayList.Visibility = System.Windows.Visibility.Collapsed
        DetailsGrid.Visibility = System.Windows.Visibility.Visible
        SummaryList.Visibility = System.Windows.Visibility.Visible
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn = CreateObject("ADODB.Connection")
            objRS = CreateObject("ADODB.Recordset")
            OpenConnection(objConn, GObj_DataHandler.DbName("Schedule"))
            blnRSOpened = OpenRecordSet(objRS, "Select Distinct [TaskName], [Report Name], [Export], [Export Path], [Export Format],[Email],[To Address] from [tblScheduledReports]" & _
                          " where TaskName=" & Quotes(hostName) & " order by [Report Name]", objConn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            ' In SQL mode the table name is built from GetSQLTablesName, the table prefix from
            ' GetTableResName and "tblScheduledReports". If the connection fails, blnRSOpened
            ' stays False and the summary list ends up empty.
            If OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Schedule")) = True Then
                strTaskProperty = GObj_DataHandler.GetTableResName("Schedule")
                blnRSOpened = OpenRecordsetEx(objConn, objRS, "Select Distinct [TaskName], [Report Name], [Export], [Export Path], [Export Format],[Email],[To Address] from [" & ADConnectionManager.GetSQLTablesName() & strTaskProperty & "tblScheduledReports]" & _
                                " where TaskName=" & Quotes(hostName) & " order by [Report Name]")
            End If
        End If
        oTaskSummaries = New ObservableCollection(Of SummaryItem)
        ' The blnRSOpened guard is checked first, so objRS is not touched when no recordset was
        ' opened.
        Do While blnRSOpened AndAlso Not objRS.EOF
            oTaskSummary = New SummaryItem
            If Not IsDBNull(objRS("Report Name").value) Then
                oTaskSummary.ReportName = objRS("Report Name").Value
            End If
            ' Export and Email are "Y"/"N" flags; UCase makes "y" count as well. Any other value
            ' leaves the export and email columns empty.
            If UCase(objRS("export").value) = "Y" Then
                oTaskSummary.ExportAs = objRS("export format").value
                ' The folder is the export path plus a subfolder named after the task.
                ' "D:\Exports" and "D:\Exports\" both give "D:\Exports\Nightly" for a task called
                ' Nightly. ExportedFile_Click follows the same rule.
                If Right(objRS("Export Path").value, 1) <> "\" Then
                    strExportFolder = objRS("Export Path").value & "\" & hostName
                Else
                    strExportFolder = objRS("Export Path").value & hostName
                End If
                oTaskSummary.ExportFolder = strExportFolder
            Else
                oTaskSummary.ExportFolder = ""
                oTaskSummary.ExportAs = ""
            End If

            If UCase(objRS("Email").value) = "Y" Then
                oTaskSummary.Email = Nvl(objRS("To Address").value, "")
            Else
                oTaskSummary.Email = ""
            End If
            ' Items equal to one already collected are skipped, so repeated report rows show once.
            If Not oTaskSummaries.Contains(oTaskSummary) Then
                oTaskSummaries.Add(oTaskSummary)
            End If
            objRS.MoveNext()
        Loop
        SummaryList.ItemsSource = oTaskSummaries
        Me.Cursor = Cursors.Arrow
        objMgr = Nothing
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRS, True)
            CloseConnection(objConn)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            CloseRecordsetEx(objRS)
            CloseDBConnectionEx(objConn)
        End If
    End Sub

    ''' <summary>
    ''' Loads task properties
    ''' </summary>
    ''' <param name="strTaskName">Name of the task</param>
    ''' <remarks></remarks>
    Private Sub LoadTaskProperties(ByRef strTaskName As String)
        ' Errors do not stop this routine. Only the error from creating the scheduler object is
        ' checked before the labels are set. A failed job lookup leaves the schedule and run-as
        ' fields as they were.
        On Error Resume Next
        Dim objTask As Object
        Dim objMgr As Object
        Dim objTaskSchedules As Object = Nothing
        Dim objTaskSchedule As Object = Nothing

        objMgr = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        ' Each scheduler object used in this control gets the same handle before any job call.
        objMgr.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskProperties")
            Exit Sub
        End If
        TaskNameLabel.Content = strTaskName
        objTask = objMgr.Job(strTaskName)

        If Err.Number = 0 Then
            objTaskSchedules = objTask.GetSchedules(objTaskSchedule)
            ' Only the first schedule string the job returns is shown.
            ScheduleTextBox.Text = objTaskSchedules(0)
            RunAsLabel.Content = objTask.Account
        End If
        objMgr = Nothing
        objTask = Nothing
    End Sub

    ''' <summary>
    ''' Loads tasks vs schedules details
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadTaskDefault()
        ' Errors do not stop this routine. Within the loop, a row whose task the scheduler cannot
        ' find is skipped without logging, so the grid lists only tasks the scheduler knows about.
        On Error Resume Next
        Dim objConn1 As Object = Nothing
        Dim objMgr As Object = Nothing
        Dim objTask As Object = Nothing
        Dim objRS1 As Object = Nothing
        Dim objTaskSchedules As Object = Nothing
        Dim objTaskSchedule As Object = Nothing
        Dim strRunAs As String
        Dim strTaskname As String
        Dim strSchedule As String
        Dim oScheduleItem As ScheduleItem
        Dim oScheduleItems As ObservableCollection(Of ScheduleItem)
        Dim strTaskString As String = String.Empty
        Dim blnRSOpened As Boolean
        ' Clearing ItemsSource first keeps the grid from showing the previous list while this runs
        ' or if it leaves early.
        DisplayList.ItemsSource = Nothing
        Me.Cursor = Cursors.Wait
        DisplayList.Visibility = System.Windows.Visibility.Visible
        DetailsGrid.Visibility = System.Windows.Visibility.Collapsed
        SummaryList.Visibility = System.Windows.Visibility.Collapsed
        Err.Clear()
        objMgr = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objMgr.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"

        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks - retrieve RunAs")
            Exit Sub
        End If
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn1 = CreateObject("ADODB.Connection")
            objRS1 = CreateObject("ADODB.Recordset")
            OpenConnection(objConn1, GObj_DataHandler.DbName("Schedule"))
            blnRSOpened = OpenRecordSet(objRS1, "Select * From tblScheduleMain", objConn1, _
                          CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            ' Comparison binds tighter than Not, so this is Not (result = False): the branch runs
            ' when the connection opened.
            If Not OpenDBConnectionEx(objConn1, GObj_DataHandler.SingleSQLDbName("Schedule")) = False Then
                strTaskString = GObj_DataHandler.GetTableResName("Schedule")
                blnRSOpened = OpenRecordsetEx(objConn1, objRS1, "Select * From [" & ADConnectionManager.GetSQLTablesName() & strTaskString & "tblScheduleMain]")
            End If

        End If
        oScheduleItems = New ObservableCollection(Of ScheduleItem)
        Do While blnRSOpened AndAlso Not objRS1.EOF
            ' Each row starts with a clear error so a failure from the row before does not make
            ' this row's job lookup look failed.
            Err.Clear()
            Dim blnIsComputerValid As Boolean
            blnIsComputerValid = False
            strRunAs = Nothing
            objTask = objMgr.Job(objRS1("TaskName").value)
            If Err.Number <> 0 Then
                Err.Clear()
            Else
                strTaskname = objRS1("TaskName").Value
                strRunAs = objTask.Account
                If Err.Number <> 0 Then
                    WriteToLog(Err.Number, Err.Description, "frmSchedule", "LoadTaskDetails")
                End If
                objTaskSchedules = objTask.GetSchedules(objTaskSchedule)
                strSchedule = objTaskSchedules(0)
                oScheduleItem = New ScheduleItem
                oScheduleItem.TaskName = strTaskname
                oScheduleItem.Runas = strRunAs
                oScheduleItem.Schedule = strSchedule
                ' This column shows a fixed link text; the task name for the click is taken from
                ' the clicked element's Tag by ExportedFile_Click.
                oScheduleItem.ExportedFiles = "Click here to view"
                oScheduleItems.Add(oScheduleItem)
                strSchedule = ""
            End If
            objRS1.MoveNext()
        Loop
        DisplayList.ItemsSource = oScheduleItems
        ' The new list is sorted again by the last column chosen.
        If CurrentSortedColumn IsNot Nothing Then
            Sort(TryCast(CurrentSortedColumn.Column.Header, String), currentSortDirection)
        End If
        ' The first row is selected so a list that has rows always has a current row.
        If DisplayList.Items.Count >= 1 Then
            DisplayList.Items(0).Selected = True
        End If
        Me.Cursor = Cursors.Arrow
        ' Edit and Delete are enabled only when at least one task is listed.
        EnableCommands(IIf(DisplayList.Items.Count = 0, False, True))

        objMgr = Nothing
        objTask = Nothing
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRS1, True)
            CloseConnection(objConn1)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            CloseRecordsetEx(objRS1)
            CloseDBConnectionEx(objConn1)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the control is first shown. VerifyTask builds the tree, then selecting the root
    ''' raises SelectedItemChanged, which calls LoadTaskDefault. EnableCommands has to run after
    ''' that so it sees the filled grid.
    ''' </summary>
    Private Sub Schedule_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim blnVerifyTask As Boolean
        blnVerifyTask = VerifyTask()
        If blnVerifyTask = False Then
            DetailsGrid.Visibility = System.Windows.Visibility.Collapsed
            SummaryList.Visibility = System.Windows.Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, GStr_MsgCap)
            Exit Sub
        End If
        RootItem.IsSelected = True
        EnableCommands(IIf(DisplayList.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Rebuilds the task nodes under the root from tblScheduleMain. Any row whose task the
    ''' scheduler cannot find has its rows deleted from the main, report and schedule tables, and no
    ''' node is added for it. It returns False only when the scheduler object cannot be created or
    ''' given its handle; errors after that do not stop it.
    ''' </summary>
    Private Function VerifyTask() As Boolean
        On Error Resume Next
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim strTaskString As String = String.Empty
        ' Names already added to the tree. Meeting a name again ends the whole scan, not just that
        ' row, so no rows after the first repeated name are read.
        Dim arrTasks As List(Of String) = New List(Of String)
        Dim blnResult As Boolean
        Dim blnRSOpened As Boolean
        Dim intTaskCounter As Integer
        Dim objMgr As Object
        Dim objTask As Object

        blnResult = True
        Err.Clear()
        objMgr = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objMgr.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            ' Passing 0 to LockWindowUpdate releases any window lock before returning early.
            LockWindowUpdate(0)
            blnResult = False
            WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks1")
            Return blnResult
        End If
        ' Old task nodes are removed first, so each call leaves only the tasks read here.
        RootItem.Items.Clear()
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn = CreateObject("ADODB.Connection")
            objRS = CreateObject("ADODB.Recordset")
            OpenConnection(objConn, GObj_DataHandler.DbName("Schedule"))
            blnRSOpened = OpenRecordSet(objRS, "Select * From tblScheduleMain", objConn, _
                          CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            If Not OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Schedule")) = False Then
                strTaskString = GObj_DataHandler.GetTableResName("Schedule")
                blnRSOpened = OpenRecordsetEx(objConn, objRS, "Select * From [" & ADConnectionManager.GetSQLTablesName() & strTaskString & "tblScheduleMain]")
            End If

        End If
        intTaskCounter = 0
        Do While blnRSOpened AndAlso Not objRS.EOF
            If arrTasks.Contains(objRS("TaskName").Value) Then
                Exit Do
            End If
            Err.Clear()
            objTask = objMgr.Job(objRS("TaskName").value)
            If Err.Number <> 0 Then
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    ' In MDB mode the deletes go to the HyperVInfo.src file found through
                    ' CurrentPath. In SQL mode they go to the same tables with the SQL prefix and
                    ' "Info" in their names.
                    Zap("tblScheduleMain", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(objRS("TaskName")))
                    Zap("tblScheduledReports", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(objRS("TaskName")))
                    Zap("tblSchedules", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(objRS("TaskName").Value))
                ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRS("TaskName")))
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRS("TaskName")))
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblSchedules]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(objRS("TaskName").Value))
                End If
            Else
                Err.Clear()
                ' Leading and trailing spaces are trimmed from the name shown in the tree, while
                ' the untrimmed value is kept for the repeat check.
                AddTask(RootItem, Trim(objRS("TaskName").Value))
                arrTasks.Add(objRS("TaskName").Value)

                If Err.Number <> 0 Then
                    WriteToLog(Err.Number, Err.Description, "frmSchedule", "FillTreeWithTasks-2")
                End If
            End If
            objRS.MoveNext()
        Loop
        ' Item 0 is the root, so expanding it shows the task nodes just added.
        If TaskTree.Items.Count > 0 Then
            TaskTree.Items(0).Expand()
        End If
        objTask = Nothing
        objMgr = Nothing
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRS, True)
            CloseConnection(objConn)
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            CloseRecordsetEx(objRS)
            CloseDBConnectionEx(objConn)
        End If

        Return blnResult
    End Function

    ''' <summary>
    ''' Adds one task node under the given parent. Its header holds an icon and then the name in a
    ''' TextBlock, and its Tag is "Task"; TaskTree_SelectedItemChanged needs both to recognise the
    ''' node and read its name. If anything throws, the node is not added and the error is dropped.
    ''' </summary>
    Private Sub AddTask(ByVal parentTasknode As TreeViewItem, ByVal stringName As String)
        Dim subTaskNode As New TreeViewItem
        Dim tbTextLabel As New TextBlock
        Dim spInnerstack As New StackPanel
        Try
            spInnerstack = New StackPanel
            Dim ImgTask As System.Windows.Controls.Image
            spInnerstack.Orientation = Orientation.Horizontal

            tbTextLabel = New TextBlock()
            ImgTask = New System.Windows.Controls.Image()
            Dim uriSource2 As Uri = New Uri("/Images/computers.png", UriKind.Relative)
            ImgTask.Source = New BitmapImage(uriSource2)
            ImgTask.Height = 15.0
            spInnerstack.Children.Add(ImgTask)
            tbTextLabel.Text = stringName
            tbTextLabel.Margin = New Thickness(4, 0, 0, 0)
            spInnerstack.Children.Add(tbTextLabel)

            subTaskNode = New TreeViewItem()
            subTaskNode.Header = spInnerstack
            subTaskNode.Tag = "Task"

            subTaskNode.Margin = New Thickness(4)
            parentTasknode.Items.Add(subTaskNode)
        Catch ex As Exception
            subTaskNode = Nothing
            tbTextLabel = Nothing
            spInnerstack = Nothing

            Exit Sub
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.Click
        ' The control has to be placed directly in a TabItem, since its Parent is cast to one.
        m_frmActions.CloseTab(CType(Parent, TabItem))
    End Sub

    ''' <summary>
    ''' Opens the Scheduler dialog in edit mode for the selected task and reloads that task's
    ''' details if the dialog marks the settings dirty. Any error jumps to the handler, which logs
    ''' it.
    ''' </summary>
    Private Sub EditTaskButton_Click(sender As Object, e As RoutedEventArgs) Handles EditTaskButton.Click
        On Error GoTo Err_Handler
        Dim strLTaskName As String
        If Not strCurrentHostName = "" Then
            strLTaskName = strCurrentHostName
        Else
            Exit Sub
        End If

        ' IIf evaluates both database-name lookups before picking one. TaskExportFormat is a
        ' property passed ByRef, so VB copies the value UpdateTaskSettings assigns back into it on
        ' return.
        UpdateTaskSettings(strLTaskName, IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, GObj_DataHandler.DbName("Schedule"), GObj_DataHandler.SingleSQLDbName("Schedule")), gTaskSettings.TaskExportFormat, GObj_DataHandler.GetTableResName("Schedule"))
        Call gTaskSettings.Initialize()
        gTaskSettings.Mode = "Edit"
        gTaskSettings.TaskName = strLTaskName
        Dim frmScheduler As New Scheduler()
        frmScheduler.gTaskSettings = gTaskSettings
        ' ShowDialog blocks until the dialog closes, so IsDirty below already reflects the user's
        ' changes.
        frmScheduler.ShowDialog()
        frmScheduler = Nothing
        If gTaskSettings.IsDirty = True Then
            If Not strCurrentHostName = "" Then
                Call LoadTaskDetails(strCurrentHostName)
            Else
                Call LoadTaskDefault()
            End If
        End If
        Exit Sub
Err_Handler:
        WriteToLog(Err.Number, Err.Description, "frmSchedule", "cmdEditServ_Click")
    End Sub

    ''' <summary>
    ''' Reads the export format of the named task into strExpFrmt. strTaskName1 is the table prefix
    ''' placed in front of tblScheduledReports in SQL mode, and strProfileDBName is the database or
    ''' file to open. If the connection or recordset fails, strExpFrmt keeps its value.
    ''' </summary>
    Private Function UpdateTaskSettings(ByRef strTaskName As String, ByRef strProfileDBName As String, ByRef strExpFrmt As String, ByVal strTaskName1 As String) As Boolean
        Dim blnConnectionOpened As Boolean
        Dim objRSTaskSetting As Object = Nothing
        Dim objConnProfile As Object = Nothing
        Dim blnRSOpened As Boolean
        blnConnectionOpened = False
        blnRSOpened = False
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConnProfile = CreateObject("ADODB.Connection")
            blnConnectionOpened = OpenConnection(objConnProfile, strProfileDBName)
        Else
            blnConnectionOpened = OpenDBConnectionEx(objConnProfile, strProfileDBName)
        End If
        If blnConnectionOpened = True Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objRSTaskSetting = CreateObject("ADODB.Recordset")
                blnRSOpened = OpenRecordSet(objRSTaskSetting, "Select [Export Format] from [tblScheduledReports] where taskname=" & Quotes(strTaskName), objConnProfile, _
                                     CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)

            Else
                blnRSOpened = OpenRecordsetEx(objConnProfile, objRSTaskSetting, "Select [Export Format] from [" & ADConnectionManager.GetSQLTablesName() & strTaskName1 & "tblScheduledReports] where taskname=" & Quotes(strTaskName))
            End If

            If blnRSOpened = True Then
                ' Only the first row's format is taken, although the task may list several
                ' reports; a task with no report rows keeps its format.
                If Not objRSTaskSetting.EOF Then strExpFrmt = objRSTaskSetting("Export Format").value
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRSTaskSetting, True)
                Else
                    CloseRecordsetEx(objRSTaskSetting)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConnProfile)
            Else
                CloseDBConnectionEx(objConnProfile)
            End If
        End If
        objRSTaskSetting = Nothing
        Return UpdateTaskSettings
    End Function

    ''' <summary>
    ''' Deletes the selected task after a Yes/No prompt that defaults to No. It then rebuilds the
    ''' tree and selects the root, which reloads the grid, and removes the task's hosts from
    ''' Schedules.XML.
    ''' </summary>
    Private Sub DeleteTaskButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteTaskButton.Click
        ' Check whether the User has selected a task
        If Not ISEmpty(strCurrentHostName) Then
            If MsgBox("Are you sure you want to delete the task '" & strCurrentHostName & "'?", vbQuestion + vbYesNo + vbDefaultButton2, GStr_MsgCap) = vbNo Then
                Exit Sub
            End If
            ' Delete the respective scheduled task
            DeleteScheduleTask(strCurrentHostName)
            ' Reload TVW
            VerifyTask()
            ' After VerifyTask, item 0 is the root again, so this selection shows the full task
            ' list.
            TaskTree.Items(0).IsSelected = True
            'Delete Hosts in the respective deleted tasks which is present in the Schedules.XML file under Scheduler folder
            RemoveFromTaskXML(CurrentPath("Schedules.XML", True), strCurrentHostName)
        End If
        ' Edit and Delete stay enabled only while the tree still has task nodes.
        EnableCommands(IIf(RootItem.Items.Count = 0, False, True))
    End Sub

    ''' <summary>
    ''' Removes the job from the scheduler and then deletes its rows from the six schedule tables.
    ''' An error from the scheduler is cleared and ignored, so the table rows are deleted even when
    ''' the job could not be removed.
    ''' </summary>
    Private Sub DeleteScheduleTask(ByRef strTaskName As String)
        ' Variable Declarations
        On Error Resume Next
        Dim objMgr As Object
        Dim dgvSchListview As GridView = DetailsGridView
        objMgr = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        objMgr.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        objMgr.DeleteTask(strTaskName)
        If Err.Number <> 0 Then
            Err.Clear()
        End If

        objMgr = Nothing
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            Zap("tblScheduleMain", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(strTaskName))
            Zap("tblSchedules", CurrentPath("HyperVInfo.src", True), "[TaskName]=" & Quotes(strTaskName))
            Zap("tblScheduledReports", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(strTaskName))
            Zap("tblScheduleTaskDetails", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(strTaskName))
            Zap("tblHostsCredential", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(strTaskName))
            Zap("tblScanProfile", CurrentPath("HyperVInfo.src", True), "[TaskName] = " & Quotes(strTaskName))
        Else
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduleMain]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(strTaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblSchedules]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(strTaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduledReports]", ADConnectionManager.GetSQLDBName(), "[TaskName] = " & Quotes(strTaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScheduleTaskDetails]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(strTaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblHostsCredential]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(strTaskName))
            ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "InfotblScanProfile]", ADConnectionManager.GetSQLDBName(), "[TaskName]=" & Quotes(strTaskName))
        End If
        dgvSchListview = Nothing
        ' This runs before the caller reloads the grid, so it reflects the rows listed before the
        ' delete.
        EnableCommands(IIf(DisplayList.Items.Count = 0, False, True))
        objMgr = Nothing
    End Sub
    ''' <summary>
    ''' Fires on clicking of Exported Files for a Task;
    ''' opens the task's export folder.
    ''' </summary>
    ''' <param name="sender">Object that initiated this sub</param>
    ''' <param name="e">Event data; its source carries the task name in Tag</param>
    ''' <remarks></remarks>
    Private Sub ExportedFile_Click(sender As Object, e As RoutedEventArgs)
        Dim strFldName As String
        Dim strExportFolder As String
        strFldName = e.Source.Tag
        strExportFolder = ReadExportFolder(strFldName)
        If Len(Trim(strExportFolder)) > 0 Then
            If Right(strExportFolder, 1) <> "\" Then
                strExportFolder = strExportFolder & "\" & strFldName
            Else
                strExportFolder = strExportFolder & strFldName
            End If
            ShellExecutePath(strExportFolder)
        End If
    End Sub

    ''' <summary>
    ''' Opens a folder in the shell, or warns when Dir finds no folder or hidden folder at that
    ''' path. Any error, such as an unreachable location, is logged and reported instead of thrown.
    ''' </summary>
    Private Sub ShellExecutePath(ByRef strPath As String)
        On Error GoTo Err_Handler
        If Len(Dir(strPath, vbDirectory Or vbHidden)) = 0 Then
            MsgBox("Unable to locate the export directory:" & vbCrLf & strPath & vbCrLf & "The task may not have run yet.", vbExclamation, GStr_MsgCap)

        Else
            Call System.Diagnostics.Process.Start(strPath)
        End If
        Exit Sub
Err_Handler:
        WriteToLog(Err.Number, Err.Description, "frmSchedule", "OpenExportFolder")
        MsgBox("The export folder " & Quotes(strPath) & " refers to a location that is unavailable.", vbExclamation, GStr_MsgCap)

    End Sub

    ''' <summary>
    ''' Returns the export path stored for the task, or Nothing when the connection, the recordset
    ''' or the row is missing. With no ORDER BY, a task whose reports have different paths may
    ''' return any one of them.
    ''' </summary>
    Private Function ReadExportFolder(ByRef strExpTaskName As String) As String
        Dim blnConnectionOpen As Boolean
        Dim objConn As Object
        Dim objRS As Object
        Dim blnRSOpened As Boolean
        Dim strGetName As String = Nothing
        Dim strTaskString As String = String.Empty
        objConn = Nothing
        objRS = Nothing
        blnConnectionOpen = False
        blnRSOpened = False
        strGetName = Nothing

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn = CreateObject("ADODB.Connection")
            blnConnectionOpen = OpenConnection(objConn, GObj_DataHandler.DbName("Schedule"))
        ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            blnConnectionOpen = OpenDBConnectionEx(objConn, GObj_DataHandler.SingleSQLDbName("Schedule"))
            strTaskString = GObj_DataHandler.GetTableResName("Schedule")
        End If
        If blnConnectionOpen = True Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                objRS = CreateObject("ADODB.Recordset")
                blnRSOpened = OpenRecordSet(objRS, "Select distinct [Export Path] from tblScheduledReports Where TaskName = " & Quotes(strExpTaskName), objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                blnRSOpened = OpenRecordsetEx(objConn, objRS, "Select distinct [Export Path] from [" & ADConnectionManager.GetSQLTablesName() & strTaskString & "tblScheduledReports] Where TaskName = " & Quotes(strExpTaskName))
            End If
            If blnRSOpened = True Then
                If Not objRS.EOF Then
                    strGetName = objRS("Export Path").value
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRS, True)
                Else
                    CloseRecordsetEx(objRS)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End If
        Return strGetName
    End Function

    ''' <summary>
    ''' Edit and Delete always switch on and off together.
    ''' </summary>
    Private Sub EnableCommands(Optional ByVal blnEnable As Boolean = True)
        EditTaskButton.IsEnabled = blnEnable
        DeleteTaskButton.IsEnabled = blnEnable
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch and selects the root, in the same order as Schedule_Loaded.
    ''' On failure it hides the details and shows the same message.
    ''' </summary>
    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs) Handles RefreshButton.Click
        RootItem.Items.Clear()
        If VerifyTask() = False Then
            DetailsGrid.Visibility = System.Windows.Visibility.Collapsed
            SummaryList.Visibility = System.Windows.Visibility.Collapsed
            MsgBox("Unable to load Scheduled Tasks for '" & Environ("COMPUTERNAME") & "'", MsgBoxStyle.Information, GStr_MsgCap)
            Exit Sub
        End If
        RootItem.IsSelected = True
        EnableCommands(IIf(DisplayList.Items.Count = 0, False, True))
    End Sub

End Class
End Namespace
