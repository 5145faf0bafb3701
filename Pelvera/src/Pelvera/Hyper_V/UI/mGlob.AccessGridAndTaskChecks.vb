' Helpers for the UI forms, covering grid filling, connection closing, scheduled-task name checks
' and date-name lists. FillDGridEx runs a query through OLE DB and binds the result table to a WPF
' ListView, rebuilding the GridView's columns from the result's column captions, then releases the
' connection through CloseOLEDBConnection. The task checks create a late-bound scheduler object by
' ProgID and set its ScheduleHandle. They then either look a name up with Job, where an error
' means no such job, or scan the names GetTasks returns. Failed checks show a message box
' captioned with GStr_MsgCap.
Imports System.Data.OleDb
Imports Pelvera.Windows.Application
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Partial Public Module mGlob

    Public Sub FillDGridEx(ByRef lstReport As System.Windows.Controls.ListView, ByRef objGrd As System.Windows.Controls.GridView, _
                           ByRef AStr_Query As String, ByRef AStr_DbFullPath As String, _
                           Optional ByRef AStr_GrdHeader As String = "", _
                           Optional ByRef blnMergeCol2 As Boolean = False, _
                           Optional ByRef blnClearGrid As Boolean = True, _
                           Optional ByVal frmVmSetting As Boolean = False)
        ' Any error jumps to ErrHand, which logs it and resumes at the statement after the failing
        ' one, so a failed open or Fill still reaches the cleanup below.
        On Error GoTo ErrHand
        Dim objDbCommand As OleDbDataAdapter = Nothing
        Dim dbConnection As OleDbConnection = Nothing
        Dim StrSql As String = String.Empty
        Dim objDataset As DataSet = Nothing
        Dim objParam As Object = Nothing
        Dim objValue As Object = New Object
        Dim aobjParams() As String = Nothing
        Dim Index As Integer
        If OpenOLEDBConnection(dbConnection, AStr_DbFullPath) = True Then
            objDbCommand = New OleDbDataAdapter(AStr_Query, dbConnection)
            objDataset = New DataSet

            ' Every later lookup uses the table name ResultTable, so it must match the name given
            ' here.
            objDbCommand.Fill(objDataset, "ResultTable")

            If blnClearGrid = True Then
                lstReport.ItemsSource = Nothing
            End If
            ' With zero rows the columns and binding are left as they were; if blnClearGrid was
            ' True, the list is already empty at this point.
            If objDataset.Tables("ResultTable").Rows.Count > 0 Then

                ' Existing columns of objGrd are removed, then rebuilt from the result. The binding
                ' path is the column caption.
                objGrd.Columns.Clear()
                For Each col As DataColumn In objDataset.Tables("ResultTable").Columns
                    Dim gridCol As New System.Windows.Controls.GridViewColumn
                    gridCol.Header = col.Caption
                    gridCol.DisplayMemberBinding = New System.Windows.Data.Binding(col.Caption)

                    ' frmVmSetting gives each column a fixed width of 100; otherwise the
                    ' GridViewColumn default width applies.
                    If frmVmSetting = True Then
                        gridCol.Width = 100
                    End If
                    objGrd.Columns.Add(gridCol)
                Next
                ' Binding the DefaultView lets each row's fields be reached by the caption-based
                ' bindings built above.
                lstReport.ItemsSource = objDataset.Tables("ResultTable").DefaultView
            End If
            objDbCommand = Nothing
            CloseOLEDBConnection(dbConnection)
            LockWindowUpdate(0)
        End If
        ' This runs whether or not the open succeeded, and can follow the close above;
        ' CloseOLEDBConnection catches any exception such a repeated call raises.
        CloseOLEDBConnection(dbConnection)
        If Not objDbCommand Is Nothing Then
            objDbCommand.Dispose()
            objDbCommand = Nothing
        End If

        If Not objDataset Is Nothing Then
            objDataset.Dispose()
            objDataset = Nothing
        End If
        If Not aobjParams Is Nothing Then aobjParams = Nothing
        Exit Sub
ErrHand:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "mGolb", "FillDGrid")
        LockWindowUpdate(CType(IntPtr.Zero, Integer))
        ' Error 3265 resumes without a second log entry, while any other non-zero error is logged
        ' again under different module and routine names before resuming.
        If Err.Number <> 0 Then
            If Err.Number = 3265 Then
                Resume Next
            End If
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "FillGrid")
            Resume Next
        End If
        LockWindowUpdate(0)
        CloseOLEDBConnection(dbConnection)
    End Sub
    ''' <summary>
    ''' The connection is taken ByRef so the caller's variable becomes Nothing once closed and
    ''' disposed. The first block handles an open connection and the second one that exists but is
    ''' not open. Exceptions are caught and ignored.
    ''' </summary>
    Public Sub CloseOLEDBConnection(ByRef dbConnection As OleDbConnection)
        Try
            If dbConnection.State = ConnectionState.Open Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
            If Not dbConnection Is Nothing Then
                dbConnection.Close()
                dbConnection.Dispose()
                dbConnection = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' ListBox is late bound, so at run time it must expose Items.Count and SetItemChecked. Every
    ''' item is checked or unchecked to match blnSelect.
    ''' </summary>
    Public Sub SetSelected(ByRef ListBox As Object, ByRef blnSelect As Boolean)
        Dim ctr As Short
        For ctr = 0 To ListBox.Items.Count - 1
            ListBox.SetItemChecked(ctr, blnSelect)
        Next ctr
    End Sub
    Public Function IsTaskNameValid(ByRef strTaskName As Object, Optional ByVal strMode As String = "Create") As Boolean
        ' Resume Next turns the Job lookup into an existence test, because a lookup that raises
        ' leaves Err.Number non-zero instead of stopping the function.
        On Error Resume Next

        IsTaskNameValid = True

        If Len(strTaskName) = 0 Then
            IsTaskNameValid = False
            MsgBox("Enter a name for the Task.", MsgBoxStyle.Exclamation, GStr_MsgCap)
            Exit Function
        End If

        Dim objTask As Object
        Dim objTaskName As Object

        ' In Edit mode only the empty-name test applies, so a task may keep its existing name.
        If strMode <> "Edit" Then
            objTask = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")

            objTask.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
            If Err.Number <> 0 Then
                Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskNameValid")
                Err.Clear()

            End If
            ' Errors from CreateObject or ScheduleHandle are cleared, so the test after Job sees
            ' only the lookup's own error.
            Err.Clear()

            objTaskName = objTask.Job(strTaskName)


            If Err.Number = 0 Then
                IsTaskNameValid = False
                MsgBox("The Task Name that you have specified already exists.", MsgBoxStyle.Exclamation, GStr_MsgCap)
                Exit Function
            End If
        End If

        objTask = Nothing
        objTaskName = Nothing

    End Function

    ''' <summary>
    ''' The entered name is compared with each name from GetTasks, ignoring case, and False is
    ''' returned on the first match. An exception after the Try starts leaves blnValid True.
    ''' </summary>
    Public Function CheckTaskName(ByRef strtaskname) As Boolean

        Dim objTask As Object
        Dim objTaskName As Object
        Dim objTaskNames() As Object
        Dim blnValid As Boolean = False
        Dim strName As Object = New Object
        Dim strTaskEnteredName As String = String.Empty

        Try
            blnValid = True
            objTask = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")
            objTask.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
            objTaskNames = objTask.GetTasks(strName)
            Dim intCompare As Int32

            Dim j As String

            strTaskEnteredName = strtaskname.ToString

            For Each Taskname As Object In objTaskNames

                j = String.Empty
                j = Taskname

                ' Replace is case-sensitive, so "Backup.job" becomes "backup" and equals an
                ' entered "BACKUP", but "Backup.JOB" keeps its suffix and would not match.
                j = Trim(j.Replace(".job", ""))
                j = j.ToLower
                strTaskEnteredName = strTaskEnteredName.ToLower

                intCompare = 0
                intCompare = String.Compare(strTaskEnteredName, j, True)

                If intCompare = 0 Then

                    blnValid = False
                    Exit Try
                End If
            Next
        Catch ex As Exception

        Finally
            objTask = Nothing
        End Try

        Return blnValid

    End Function


    ''' <summary>
    ''' A date string day/month/current year is built for each pipe-separated month, and the loop
    ''' stops at the first one IsDate accepts, as parsed under the current culture. An empty or
    ''' blank selection returns False with no message. Example: day 30 with only "February" is
    ''' rejected, so False and a message.
    ''' </summary>
    Public Function ValidDayofMonth(ByRef strMonthsSel As String, ByRef strDayofMonth As Short) As Boolean
        Dim ctr As Short
        Dim aStr_MonthSel() As String
        Dim blnRes As Boolean

        blnRes = False
        If Len(Trim(strMonthsSel)) = 0 Then
            Exit Function
        End If

        blnRes = True
        aStr_MonthSel = Split(strMonthsSel, "|")
        For ctr = 0 To UBound(aStr_MonthSel)
            If IsDate(CStr(strDayofMonth) & "/" & Trim(aStr_MonthSel(ctr)) & "/" & Year(Now)) = True Then
                Exit For
            End If
        Next ctr
        ' ctr only passes UBound when the loop ran to its end without Exit For, meaning no month
        ' held that day.
        If ctr > UBound(aStr_MonthSel) Then
            blnRes = False
            MsgBox("The day of the month specified does not occur in any of the months specified.", MsgBoxStyle.Exclamation, GStr_MsgCap)
        End If
        ValidDayofMonth = blnRes
    End Function


    ''' <summary>
    ''' This uses the same Job lookup as IsTaskNameValid but shows no messages, returning True only
    ''' when Job raises no error. An empty name returns False before any scheduler object is
    ''' created.
    ''' </summary>
    Public Function IsTaskExists(ByRef strTaskName As String) As Boolean
        On Error Resume Next

        IsTaskExists = False
        If Len(strTaskName) = 0 Then
            Exit Function
        End If
        Err.Clear()

        Dim objTask As Object
        Dim objTaskName As Object

        objTask = CreateObject("HyperVSuiteScheduleMgr.JobScheduler")

        objTask.ScheduleHandle = "HyperVSuiteScheduleMgrLIB_1286"
        If Err.Number <> 0 Then
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "ModGlob", "IsTaskExists")
            Err.Clear()

        End If
        Err.Clear()

        objTaskName = objTask.Job(strTaskName)


        If Err.Number = 0 Then
            IsTaskExists = True
        End If


        objTask = Nothing
        objTaskName = Nothing

    End Function


    Public Function GetMonthNames()
        Dim aStr_MNames(11) As String

        aStr_MNames(0) = "January" : aStr_MNames(1) = "February" : aStr_MNames(2) = "March"
        aStr_MNames(3) = "April" : aStr_MNames(4) = "May" : aStr_MNames(5) = "June"
        aStr_MNames(6) = "July" : aStr_MNames(7) = "August" : aStr_MNames(8) = "September"
        aStr_MNames(9) = "October" : aStr_MNames(10) = "November" : aStr_MNames(11) = "December"

        ' A copy is returned, so callers may change the array freely. The function's return type
        ' is Object, so callers cast it.
        GetMonthNames = aStr_MNames.Clone
    End Function

    Public Function GetWeekDayNames()
        Dim aStr_WDNames(6) As String

        ' The week starts with Monday at index 0, unlike the .NET DayOfWeek enumeration, where
        ' Sunday is 0.
        aStr_WDNames(0) = "Monday" : aStr_WDNames(1) = "Tuesday" : aStr_WDNames(2) = "Wednesday"
        aStr_WDNames(3) = "Thursday" : aStr_WDNames(4) = "Friday" : aStr_WDNames(5) = "Saturday"
        aStr_WDNames(6) = "Sunday"

        GetWeekDayNames = aStr_WDNames.Clone
    End Function

End Module
End Namespace
