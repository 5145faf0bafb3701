' Writes scheduled tasks through a late-bound COM job scheduler, and fills WPF tree views from
' named scan profiles. SaveTask creates or opens a task by name, sets its account, program,
' schedule and repeat data, and saves it; failure comes back as a False result and, for a failed
' save, a message box. The scan-profile functions each create a ScanProfile, initialize it with
' the current path and an error log path, and read a domain or computer list into a List or into
' TreeViewItems. LoadDomainsForProfile clears the tree and sets the shared Processing flag and the
' wait cursor, and resets both on exit. GetDomainsData stores a tree node and domain name, then
' hands itself to a modal progress dialog as its data collector; PrepareReport fills that node and
' closes the dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob
    ''' <summary>
    ''' strMode "Create" adds the task before editing it; any other value opens an existing task of
    ''' that name. ATaskInfo supplies every setting, and m_lScheduleType picks which of its fields
    ''' are used.
    ''' </summary>
    Public Function SaveTask(ByRef strMode As String, ByRef ATaskInfo As ScheduleInfo) As Boolean
        ' Errors never stop the function. Only the Err checks after CreateObject, AddTask and the
        ' final save turn a failure into a False result; errors from the account, program and
        ' schedule steps go unchecked.
        On Error Resume Next
        Dim blnReturn As Boolean = True

        Dim objScheduleMgr As Object
        Dim objJob As Object
        Dim objScheduleInfo As Object

        Dim strTemp As String
        Dim varTempVar2 As Object
        Dim varTempVar3 As Integer
        Dim varTempVar5 As Integer
        Dim varTempVar4 As Object
        Dim varTempVar6 As Object

        Err.Clear()
        ' If the class cannot be created, the error is logged, the cursor is reset and False is
        ' returned before any task is touched.
        objScheduleMgr = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
        If Err.Number <> 0 Then
            WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            blnReturn = False
            Exit Function
        End If

        With objScheduleMgr
            .ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
            If strMode = "Create" Then
                strTemp = ATaskInfo.m_strTaskName
                .AddTask(ATaskInfo.m_strTaskName)
                If Err.Number <> 0 Then
                    WriteToLog(Err.Number, Err.Description, "ModGlob", "SaveTask")
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                    blnReturn = False
                    Exit Function
                End If
            End If

            ' Both modes open the task through EditTask, so in Create mode the task added just
            ' above is opened right away.
            objJob = .EditTask(ATaskInfo.m_strTaskName)
            If ATaskInfo.m_strRunAs <> "" Then
                ' Account and password are written only when a run-as name is present and the
                ' password is neither "." nor blank; otherwise no account data is sent to the job.
                If Not (ATaskInfo.m_strPassword = ".") And Len(Trim(ATaskInfo.m_strPassword)) > 0 Then
                    objJob.Account = ATaskInfo.m_strRunAs
                    strTemp = ATaskInfo.m_strRunAs
                    objJob.Password = ATaskInfo.m_strPassword
                    strTemp = ATaskInfo.m_strPassword
                End If
            End If

            ' Program path and parameters are written for any mode other than "Edit", and for an
            ' Edit whose task was re-created. A plain Edit does not rewrite them.
            If Not (strMode = "Edit") Or ATaskInfo.m_blnIsReCreated = True Then
                'HyperVManagementSuiteSchedule.exe is an application name
                objJob.ApplicationName = ProgramFilePath("HyperVManagementSuiteSchedule.exe", True)
                objJob.Parameters = ATaskInfo.m_strTaskParameters ' Pass Parameter
            End If

            Err.Clear()
            ' Schedule index 1 is the one edited; every setting below goes to that schedule
            ' object.
            objScheduleInfo = objJob.EditSchedule(1)
            ' Types 0 to 3 set day, week, monthly-by-date and monthly-by-weekday data; 4 to 6 set
            ' only the type number; 7 also sets idle time. Example: type 3 passes m_lWeekDays
            ' first, then m_lRunWeek, then the month selection, which differs from the field
            ' order.
            Select Case ATaskInfo.m_lScheduleType
                Case 0
                    objScheduleInfo.SetDaysInterval(ATaskInfo.m_varvnInterval)
                    varTempVar2 = ATaskInfo.m_varvnInterval
                Case 1
                    objScheduleInfo.SetWeekInfo(ATaskInfo.m_varvnInterval, ATaskInfo.m_varvmsMax)
                    varTempVar2 = ATaskInfo.m_varvnInterval
                    varTempVar4 = ATaskInfo.m_varvmsMax
                Case 2
                    ' varTempVar3 is an Integer, so the interval is converted to Integer before it
                    ' reaches SetMonthlyDateInfo.
                    varTempVar3 = ATaskInfo.m_varvnInterval
                    varTempVar4 = ATaskInfo.m_varMonthsSel
                    objScheduleInfo.SetMonthlyDateInfo(varTempVar3, varTempVar4)
                Case 3
                    varTempVar3 = ATaskInfo.m_lRunWeek
                    varTempVar5 = ATaskInfo.m_lWeekDays
                    varTempVar6 = ATaskInfo.m_varMonthsSel
                    objScheduleInfo.SetMonthlyDOWInfo(varTempVar5, varTempVar3, varTempVar6)
                Case 4
                    objScheduleInfo.ScheduleType = 4
                Case 5
                    objScheduleInfo.ScheduleType = 5
                Case 6
                    objScheduleInfo.ScheduleType = 6
                Case 7
                    objScheduleInfo.ScheduleType = 7
                    varTempVar3 = ATaskInfo.m_varvnInterval
                    ' The same interval value is passed as both idle-time arguments.
                    objJob.SetTaskIdleTime(varTempVar3, varTempVar3)
            End Select

            ' Only types 0 to 4 get start date, start time, end date and repeat settings. Types 5,
            ' 6 and 7 skip this block entirely.
            Select Case ATaskInfo.m_lScheduleType
                Case 0, 1, 2, 3, 4
                    ' The "G" format under the invariant culture gives month/day/year with a
                    ' 24-hour time, whatever the user's regional settings are.
                    strTemp = ATaskInfo.m_strStartDate.ToString("G", Globalization.CultureInfo.InvariantCulture)
                    objScheduleInfo.StartDate = strTemp
                    strTemp = ATaskInfo.m_strStartTime
                    objScheduleInfo.StartTime = strTemp

                    If ATaskInfo.m_blnEndDate = True Then
                        strTemp = ATaskInfo.m_strEndDate.ToString("G", Globalization.CultureInfo.InvariantCulture)
                        objScheduleInfo.EndDate = strTemp
                    Else
                        ' With no end date chosen, an empty string is written for EndDate.
                        objScheduleInfo.EndDate = ""
                    End If

                    If ATaskInfo.m_blnRepeat = True Then
                        objScheduleInfo.SetRepeatTask(ATaskInfo.m_varRepeatDur, ATaskInfo.m_varRepeatCnt, ATaskInfo.m_lRepeatFlag)
                        varTempVar2 = ATaskInfo.m_varRepeatDur
                        varTempVar4 = ATaskInfo.m_varRepeatCnt
                        varTempVar3 = ATaskInfo.m_lRepeatFlag
                        objScheduleInfo.SetRepeatTask(varTempVar2, varTempVar4, varTempVar3)
                    Else
                        ' When repeating is off, zero duration, zero count and zero flag are
                        ' passed.
                        objScheduleInfo.SetRepeatTask(0, 0, 0)
                    End If
            End Select

            ' Err is cleared first, so only an error from the save itself triggers the message.
            ' The message mentions account information for any save error.
            Err.Clear()
            .SaveTask()
            If Err.Number <> 0 Then
                blnReturn = False
                If strMode = "Create" Then
                    MsgBox("The new task has been created, but may not run because the account information could not be set." & vbCrLf & _
                            "The specific error is:" & vbCrLf & Err.Description & vbCrLf, MsgBoxStyle.Exclamation, GStr_MsgCap)
                Else
                    MsgBox("The task may not run because the account information could not be set." & vbCrLf & _
                            "The specific error is:" & vbCrLf & Err.Description & vbCrLf, MsgBoxStyle.Exclamation, GStr_MsgCap)
                End If
            End If
        End With
        ' The late-bound references are released before the normal return.
        objScheduleMgr = Nothing
        objJob = Nothing
        objScheduleInfo = Nothing
        Return blnReturn
    End Function

    ''' <summary>
    ''' Appends every domain of the named profile to the caller's list and returns that same list.
    ''' An empty or Nothing profile name, a failed Initialize, a failed lookup or a Nothing result
    ''' leaves the list as it was. Existing entries are kept and duplicates are not filtered.
    ''' </summary>
    Public Function ApplyScanProfile(ByRef lstdomain As List(Of String), ByVal strCurrentScanProfileName As String) As Object
        Dim blnReturn As Boolean
        Dim varScanProfileList As Object = Nothing
        Dim varScanProfileMgr As Object = Nothing
        Dim index As Integer

        blnReturn = False
        Dim objScan As New HyperVSuiteDomainScanner.ScanProfile
        If String.IsNullOrEmpty(strCurrentScanProfileName) = False Then
            With objScan
                If .Initialize(CurrentPath("", True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
                    If .GetProfileDomainList(strCurrentScanProfileName, varScanProfileList, varScanProfileMgr) = True Then
                        If Not (IsNothing(varScanProfileList)) Then
                            ' The result is read as a zero-based array. For three domains UBound
                            ' is 2, so indices 0, 1 and 2 are appended in order.
                            For index = 0 To UBound(varScanProfileList)
                                lstdomain.Add(varScanProfileList(index))
                            Next
                        End If
                    End If
                End If
            End With
        End If
        Return lstdomain
    End Function

    ''' <summary>
    ''' Adds one node under ATRee for each computer that GetComputerListForScanProfile returns for
    ''' the given profile and domain.
    ''' </summary>
    Public Function LoadHostComputersForScanProfile(ByRef ATRee As TreeViewItem, ByVal scanProfileName As String, ByVal strDomain As String) As Object
        Dim i As Integer
        Dim blnReturn As Boolean
        Dim varScanProfileList As Object = Nothing
        Dim varScanProfileMgr As Object = Nothing

        blnReturn = False
        Dim objDomainTree As New TreeViewItem
        Dim objHostTree As TreeViewItem
        varScanProfileList = New List(Of String)
        Dim objScanProfile As New HyperVSuiteDomainScanner.ScanProfile
        ' Load domains based on the scan profile
        With objScanProfile
            If .Initialize(CurrentPath("", True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
                GetComputerListForScanProfile(scanProfileName, strDomain, varScanProfileList, varScanProfileMgr)
                If Not (IsNothing(varScanProfileList)) Then
                    For i = 0 To UBound(varScanProfileList)
                        Dim objPanelItem As New StackPanel
                        objPanelItem.Orientation = Orientation.Horizontal

                        Dim objLabelItem As New TextBlock

                        objPanelItem = New StackPanel
                        objPanelItem.Orientation = Orientation.Horizontal

                        objLabelItem = New TextBlock

                        Dim objImage As New Image()
                        ' The image comes from a relative pack URI. Setting only the height lets
                        ' WPF scale the width from the image's aspect ratio.
                        objImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/Images/computers.png", UriKind.Relative))
                        objImage.Height = 15
                        objPanelItem.Children.Add(objImage)
                        objLabelItem.Text = varScanProfileList(i)
                        objPanelItem.Children.Add(objLabelItem)

                        objDomainTree = New TreeViewItem
                        objHostTree = New TreeViewItem
                        objDomainTree.Header = objPanelItem
                        ' "HOST" is the marker stored in each computer node's Tag.
                        objDomainTree.Tag = "HOST"
                        ' The empty child item makes WPF draw an expander on each host node even
                        ' though it has no real children yet.
                        objDomainTree.Items.Add(objHostTree)
                        objDomainTree.Margin = New Thickness(4)
                        ATRee.Items.Add(objDomainTree)
                    Next
                End If
            End If
        End With
        If Not (IsNothing(varScanProfileList)) Then
            varScanProfileList = Nothing
        End If
        LoadHostComputersForScanProfile = blnReturn
    End Function

    ''' <summary>
    ''' Profile names are compared case-insensitively: "Default" and "DEFAULT" count as the same
    ''' unless blnForceRefreshProfile is True. On a change, the new name is returned through
    ''' strAppliedProfileName and set on the late-bound source window; otherwise, or when the tree
    ''' is Nothing, strAppliedProfileName stays "". The result is True unless an error is raised,
    ''' such as the window having no ScanProfileName member; that error is logged and False is
    ''' returned.
    ''' </summary>
    Public Function ApplyScanProfileToTree(ByRef objSourceWindow As Object, ByRef objTreeview As TreeView, ByVal strCurrentScanProfileName As String, ByVal strNewScanProfileName As String, ByVal blnForceRefreshProfile As Boolean, ByRef strAppliedProfileName As String) As Boolean
        On Error GoTo RTE
        strAppliedProfileName = ""
        Dim blnChecked As Boolean = False
        Dim blnReturn As Boolean = False

        If Not objTreeview Is Nothing Then
            ' If cboscanprofile is modified
            If UCase(strCurrentScanProfileName) <> UCase(strNewScanProfileName) Or blnForceRefreshProfile = True Then
                strAppliedProfileName = strNewScanProfileName
                objSourceWindow.ScanProfileName = strAppliedProfileName
                blnChecked = True
            End If
        End If

        blnReturn = True

ExitPoint:
        ApplyScanProfileToTree = blnReturn
        Exit Function

RTE:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "ApplyScanProfileToTree")
        Resume ExitPoint
    End Function


    Public Function LoadDomainsForProfile(ByVal strProfileName As String, ByRef objTreeview As TreeView, ByVal blnLoadOnlyDomains As Boolean, Optional ByVal blnAddRootNode As Boolean = True, Optional ByVal strNodeImage As String = "computers") As Boolean
        On Error GoTo RTE
        Dim blnReturn As Boolean
        Dim ANode As System.Windows.Forms.TreeNode = Nothing

        blnReturn = False

        ' The wait cursor and the Processing flag are set here. ExitPoint restores both and calls
        ' LockWindowUpdate(0), and it is reached on success and after any error.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Processing = True
        ' The tree is cleared before loading, so a failed load leaves it empty.
        objTreeview.Items.Clear()
        blnReturn = LoadProfileDomainsIntoTree(strProfileName, objTreeview, blnLoadOnlyDomains, blnAddRootNode, strNodeImage)

ExitPoint:
        LockWindowUpdate(0)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        LoadDomainsForProfile = blnReturn
        Processing = False
        Exit Function

RTE:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "LoadDomainsForProfile")
        Resume ExitPoint
    End Function

    ''' <summary>
    ''' Returns True only when Initialize succeeds, GetProfileDomainList succeeds and the list it
    ''' returns is not Nothing. Any raised error is logged, and False is returned through ExitPoint.
    ''' </summary>
    Private Function LoadProfileDomainsIntoTree(ByVal strProfileName As String, ByRef objTreeview As TreeView, ByVal blnLoadOnlyDomains As Boolean, ByVal blnAddRootNode As Boolean, ByVal strNodeImage As String) As Boolean
        On Error GoTo RTE
        Dim blnReturn As Boolean
        Dim index As Integer
        Dim objScanProfile As HyperVSuiteDomainScanner.ScanProfile
        Dim varScanProfileList As Object = Nothing
        Dim varScanProfileMgr As Object = Nothing

        blnReturn = False
        objScanProfile = New HyperVSuiteDomainScanner.ScanProfile
        With objScanProfile
            If .Initialize(CurrentPath("", True), CurrentPath("HyperVSuiteErrorLog.Log", True), "1.0") = True Then
                If .GetProfileDomainList(strProfileName, varScanProfileList, varScanProfileMgr) = True Then
                    If Not (IsNothing(varScanProfileList)) Then
                        For index = 0 To UBound(varScanProfileList)
                        Next
                        blnReturn = True
                    End If
                End If
            End If
        End With

ExitPoint:
        If Not (IsNothing(varScanProfileList)) Then
            varScanProfileList = Nothing
        End If
        objScanProfile = Nothing
        LoadProfileDomainsIntoTree = blnReturn
        Exit Function

RTE:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "LoadProfileDomainList")
        blnReturn = False
        Resume ExitPoint
    End Function

#Region "Fetch Domain Computers"
    Partial Public Class GetDomainsData
        ''' <summary>
        ''' WithEvents lets this class handle events raised by the progress dialog.
        ''' </summary>
        Private WithEvents objProcessingDlg As ProgressDialog
        Private _treeViewItem As TreeViewItem
        Private _domainName As String

        ''' <summary>
        ''' The domain name and tree node must be stored in the fields before ShowDialog, because
        ''' PrepareReport reads them while the modal dialog is open. The node field is cleared once
        ''' the dialog returns. A marquee bar is used because no progress count is reported, and the
        ''' cancel button is shown but disabled.
        ''' </summary>
        Public Function CollectData(ByRef ATreeView As TreeViewItem, ByRef DomainName As String) As Object
            _treeViewItem = New TreeViewItem
            _domainName = DomainName
            _treeViewItem = ATreeView
            objProcessingDlg = New ProgressDialog()
            Dim pdlg As New frmProgressDialog
            objProcessingDlg.DialogObject = pdlg
            pdlg.ProgressIndicator.Style = System.Windows.Forms.ProgressBarStyle.Marquee
            objProcessingDlg.DataCollectorObject = Me

            objProcessingDlg.IsScheduleMode = False
            objProcessingDlg.ShowCancelButton(True)
            objProcessingDlg.CancelButtonEnabled = False
            objProcessingDlg.ShowDialog()
            _treeViewItem = Nothing
        End Function

        ''' <summary>
        ''' Relies on CollectData having set _treeViewItem and _domainName. It disables cancel,
        ''' fills the node for that domain, and then closes the dialog, which lets ShowDialog in
        ''' CollectData return.
        ''' </summary>
        Public Sub PrepareReport()
            objProcessingDlg.EnableCancelButton(False)
            PopulateDomainNodes(_treeViewItem, _domainName)
            objProcessingDlg.CloseDialog()
        End Sub

    End Class
#End Region

End Module
End Namespace
