' Fills WPF list views from SQL queries, stores scan options per domain and host input settings
' per report in an Access (MDB) or SQL backend, loads scan profile names into a combo box, and
' fills a computer tree view. ADConnectionManager.BackEndDatabase decides the database name, the
' table-name prefix and which open and close helpers are used. Both writers work in the same
' order: build a delete condition, open a connection and an empty "WHERE 1=2" recordset to get the
' table's columns, run the delete, then add one row. SaveReportHostInputOption clears a report's
' host input rows and calls SetReportHostInputOption only for specific-host input.
' FillTreeWithComputers sets the shared Processing flag while it works and clears it in Finally.
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Reporter_Analyzer

Namespace Pelvera.Hyper_V.UI
Partial Module mGlob


    ''' <summary>
    ''' Function to fill the datas to datagrid from datatable
    ''' </summary>
    ''' <param name="objListView">listview to be filled</param>
    ''' <param name="objGrd">gridview that receives the columns</param>
    ''' <param name="AStr_Query">SQL Query</param>
    ''' <param name="AStr_GrdHeader">GridHeader</param>
    Public Sub FillDGridSQLEX(ByRef objListView As System.Windows.Controls.ListView, ByRef objGrd As System.Windows.Controls.GridView, ByRef AStr_Query As String, _
                               ByRef AStr_DbFullPath As String, Optional ByRef AStr_GrdHeader As String = "", Optional ByRef blnMergeCol2 As Boolean = False, _
                               Optional ByRef blnClearGrid As Boolean = True, Optional ByVal FrmVmSetting As Boolean = False)

        ' On any error the handler logs it and resumes at the statement after the one that failed,
        ' so the method keeps going instead of stopping partway.
        On Error GoTo ERR_
        Dim ADptr As SqlDataAdapter = Nothing
        Dim Objcon As SqlConnection = Nothing

        Dim strSql As String = String.Empty

        Dim ADS As DataSet = Nothing
        Dim objReader As Object = Nothing
        Dim objcmd As Object = New Object

        Dim strGrdHdr() As String = Nothing


        ' The query runs against the database named by ADConnectionManager.GetSQLDBName(), not
        ' against AStr_DbFullPath. If the connection cannot be opened, the grid and list view are
        ' left as they were.
        If OpenSQLConnection(Objcon, ADConnectionManager.GetSQLDBName()) Then
            ADptr = New SqlDataAdapter(AStr_Query, Objcon)
            ADS = New DataSet()

            ' The result is stored under the name "ResultTable", and every later lookup uses that
            ' name.
            ADptr.Fill(ADS, "ResultTable")

            ' When blnClearGrid is False, the previous items stay until a non-empty result
            ' replaces them. On every non-empty result the existing columns of objGrd are
            ' removed, then rebuilt from the result.
            If (blnClearGrid) Then

                objListView.ItemsSource = Nothing
            End If

            If ADS.Tables("ResultTable").Rows.Count > 0 Then
                Dim objColumnHeader As System.Windows.Controls.GridViewColumn
                Dim DCol As DataColumn
                objGrd.Columns.Clear()
                ' One GridViewColumn is built for each result column, in result order, so the
                ' grid's layout always matches the last non-empty query.
                For Each DCol In ADS.Tables("ResultTable").Columns
                    objColumnHeader = New System.Windows.Controls.GridViewColumn
                    objColumnHeader.Header = DCol.Caption
                    If FrmVmSetting Then
                        ' Without FrmVmSetting the width is not set and stays at the
                        ' GridViewColumn default, which sizes the column to its content.
                        objColumnHeader.Width = 100
                    End If

                    ' A DataColumn's Caption defaults to its ColumnName, so the binding path names
                    ' the column. DataRowView exposes each column as a property. For example, a
                    ' column "Host" gets header "Host" and binds to each row's "Host" value.
                    objColumnHeader.DisplayMemberBinding = New System.Windows.Data.Binding(DCol.Caption)
                    objGrd.Columns.Add(objColumnHeader)
                Next
                ' The list view binds to the table's DataView, so each row shows as one
                ' DataRowView item.
                objListView.ItemsSource = ADS.Tables("ResultTable").DefaultView
            End If

            ADptr = Nothing
            CloseSQLConnection(Objcon, True)
            ' Passing 0 to the Win32 LockWindowUpdate releases any window locked for drawing.
            LockWindowUpdate(0)
        End If

        ' This is reached whether or not the connection opened, so the close runs on both paths.
        ' On success it follows the close above.
        CloseSQLConnection(Objcon, True)

        If Not ADptr Is Nothing Then
            ADptr.Dispose()
            ADptr = Nothing
        End If
        If Not ADS Is Nothing Then
            ADS.Dispose()
            ADS = Nothing
        End If
        If Not strGrdHdr Is Nothing Then
            strGrdHdr = Nothing
        End If
        Exit Sub
ERR_:
        ' The error is logged before Err is checked, so each error is logged at least once.
        WriteToLog(Err.Number, Err.Description, "mGlob", "FillDGridSQL")
        LockWindowUpdate(CInt(IntPtr.Zero))
        If Err.Number <> 0 Then
            ' Error 3265 resumes without the second log entry. Every other error is logged again,
            ' then also resumes at the next statement.
            If Err.Number = 3265 Then
                Resume Next
            End If
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "FillGridSQL")

            Resume Next
        End If
        LockWindowUpdate(0)
        If Not ADptr Is Nothing Then
            ADptr.Dispose()
            ADptr = Nothing
        End If
        If Not ADS Is Nothing Then
            ADS.Dispose()
            ADS = Nothing
        End If
        CloseSQLConnection(Objcon, True)


    End Sub

    ''' <summary>
    ''' Function for the tab selection based on the various report resources
    ''' </summary>
    Public Sub SetTabSel(ByRef AFrm As Object, ByVal AStr_Resource As String, Optional ByRef ABForced As Boolean = False)

        ' AFrm is late-bound, so any object with a ResourceCategoryName member works. When that
        ' member is Nothing, GStr_Tab is left unchanged and SetCaption is not called.
        With AFrm
            If AFrm.ResourceCategoryName Is Nothing Then Return

            ' For example, AStr_Resource "Hosts" with ResourceCategoryName " Memory " gives the
            ' key "Hosts-Memory", because the category is trimmed.
            GObj_DataHandler.GStr_Tab = AStr_Resource & "-" & Trim(.ResourceCategoryName)

            SetCaption(AFrm, ABForced)
        End With

    End Sub


    ''' <summary>
    ''' Creates the caption of the Report Resources
    ''' </summary>
    Public Sub SetCaption(ByRef AFrm As Object, Optional ByRef ABForced As Boolean = False)

    End Sub


    ''' <summary>
    ''' Updates the Domain scan option during the report execution
    ''' </summary>
    ''' <param name="strDomainName">DomainName</param>
    ''' <param name="iScanOption">Scan Option</param>
    Public Sub SetDomainScanOption(ByRef strDomainName As String, ByRef iScanOption As Int16, _
                                    Optional ByVal strReport As String = "", Optional ByVal strTaskName As String = "", Optional ByVal blnFromSchedule As Boolean = False)

        ' Errors jump to ERR_, which logs them and resumes at LABEL_EXIT, so the closes there run
        ' on both the normal path and the error path.
        On Error GoTo ERR_


        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnOK As Boolean = False
        Dim blnOpenTableRS As Boolean = False
        Dim strDbName As String
        Dim strSql As String
        Dim strReportTableResName As String = String.Empty
        Dim strOptionTable As String

        ' Both blnFromSchedule branches pick the same table and the same "Schedule" database, so
        ' only the backend changes the result. The SQL table name adds the shared prefix and the
        ' table resource name, and is bracketed.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If blnFromSchedule = True Then
                strOptionTable = "tblDomainScanOption"
                strDbName = GObj_DataHandler.DbName("Schedule")
            Else
                strOptionTable = "tblDomainScanOption"
                strDbName = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule = True Then
                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")
                strOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & strReportTableResName & "tblDomainScanOption]"
                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
            Else
                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")
                strOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & strReportTableResName & "tblDomainScanOption]"
                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
            End If
        End If


        ' The delete condition always filters by domain, and adds report and task filters only
        ' when those values are non-empty. For example, domain CORP with task Nightly and no
        ' report deletes the CORP rows whose TaskName is Nightly, whatever their report name.
        strSql = "Delete from " & strOptionTable & " where [Domain Name] = " & Quotes(strDomainName)

        If Not ISEmpty(strReport) Then
            strSql = strSql & " And [Report Name] = " & Quotes(strReport)
        End If

        If Not ISEmpty(strTaskName) Then

            strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)

        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn = CreateObject("ADODB.Connection")


            blnOK = OpenConnection(objConn, strDbName)

            If blnOK Then

                objRs = CreateObject("ADODB.Recordset")

                ' "where 1=2" returns no rows but gives the table's column layout. A client-side
                ' cursor with optimistic locking lets AddNew and Update insert through it.
                blnOpenTableRS = OpenRecordSet(objRs, "Select * from " & strOptionTable & " where 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            End If
        Else
            blnOK = OpenDBConnectionEx(objConn, strDbName)
            If blnOK Then

                blnOpenTableRS = OpenRecordsetEx(objConn, objRs, "Select * from " & strOptionTable & " where 1=2")

            End If
        End If
        If blnOK Then
            ' adExecuteNoRecords tells ADO the statement returns no rows. The delete runs whenever
            ' the connection opened, even if the recordset did not, and in that case no new row is
            ' added.
            objConn.Execute(strSql, , Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)

            If blnOpenTableRS Then


                ' The new row has the same domain, report and task values the delete just cleared,
                ' which keeps one current row per combination. Empty report or task values leave
                ' those columns unset.
                objRs.AddNew()
                objRs("Domain Name") = strDomainName
                objRs("Scan Option") = iScanOption
                If Not ISEmpty(strReport) Then
                    objRs("Report Name") = strReport
                End If

                If Not ISEmpty(strTaskName) Then

                    objRs("TaskName") = strTaskName

                End If
                objRs.Update()
                ' The recordset and connection are closed by the helper that matches the backend
                ' they were opened with.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else

                    CloseRecordsetEx(objRs)
                End If

            End If


            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else

                CloseDBConnectionEx(objConn)
            End If
        End If
' This is reached after a normal finish and after an error, so the recordset and connection are
' closed on either path.
LABEL_EXIT:
        CloseRecordset(objRs, True)


        CloseConnection(objConn)


        Exit Sub
ERR_:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetDomainScanOption")

        Resume LABEL_EXIT

    End Sub


    ''' <summary>
    ''' Common Tooltip information display
    ''' </summary>
    Public Sub ShowTipForComputerProfile(ByVal infotip As System.Windows.Forms.ToolTip, ByRef Control As System.Windows.Forms.IWin32Window, ByRef cbo As System.Windows.Forms.ComboBox)
        ' This shows a fixed information tooltip, titled "Hyper-V Management Suite", on Control.
        ' It tells the user where scan profiles are managed.
        ShowTip(infotip, "To create/edit/delete a Scan Profile, click Scan Profiles Manager in the Configuration tab.", Control, "Hyper-V Management Suite", System.Windows.Forms.ToolTipIcon.Info)
    End Sub


    ''' <summary>
    ''' Saves the Report Host Input option in the Database
    ''' </summary>
    ''' <param name="strReportName">Report Name</param>
    ''' <param name="blnFromSchedule">Boolean value</param>
    ''' <param name="ReportHostInputOption">Report Host Input Option(Enumeration)</param>
    ''' <param name="strProfileName">Profile Name</param>
    Public Sub SaveReportHostInputOption(ByRef strReportName As String, ByRef strTaskName As String, ByRef blnFromSchedule As Boolean, ByRef ReportHostInputOption As ReportHostInputOptionEnum, ByRef strProfileName As String, ByRef ScanProfileType As ScanProfileTypeEnum)

        ' This builds only a WHERE condition, without "Delete", and hands it to Zap or ZapSQLTable
        ' with the table and database names.
        Dim strDbName As String


        Dim strSql As String
        Dim strOptionTable As String

        Dim strReportTableResName As String = String.Empty

        ' Both blnFromSchedule branches give the same database. strReportTableResName is filled
        ' only for the SQL backend, so for MDB the table name is just the prefix plus
        ' "tblReportHostInputSettings".
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If blnFromSchedule = True Then

                strDbName = GObj_DataHandler.DbName("Schedule")
            Else

                strDbName = GObj_DataHandler.DbName("Schedule")

            End If

        Else
            If blnFromSchedule = True Then
                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")
                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
            Else

                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")
                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")

            End If

        End If


        strOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & strReportTableResName & "tblReportHostInputSettings]"
        strSql = "[Report Name] = " & Quotes(strReportName)

        ' A scheduled save narrows by task only when a task name is given. A direct save always
        ' matches rows with a null TaskName. For example, a direct save of "Inventory" gives
        ' "[Report Name] = <quoted Inventory> AND [TaskName] IS NULL".
        If blnFromSchedule Then
            If Not ISEmpty(strTaskName) Then

                strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)

            End If
        Else
            strSql = strSql & " AND [TaskName] IS NULL"
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            Zap(strOptionTable, strDbName, strSql)
        Else
            ZapSQLTable(strOptionTable, strDbName, strSql)
        End If


        ' Only SpecificHosts writes a new row. Any other option leaves just the Zap or ZapSQLTable
        ' call on the report's matching rows.
        If ReportHostInputOption = ReportHostInputOptionEnum.SpecificHosts Then
            SetReportHostInputOption(strReportName, strTaskName, blnFromSchedule, ReportHostInputOption, strProfileName, ScanProfileType)
        End If


    End Sub


    ''' <summary>
    ''' Updates the Report Host Input Option table in the Database
    ''' </summary>
    ''' <param name="strReportName">Report Name</param>
    ''' <param name="blnFromSchedule">Boolean value</param>
    ''' <param name="HostInputOption">Host Input Option(Enumeration)</param>
    ''' <param name="strProfileName">Profile Name</param>
    Public Sub SetReportHostInputOption(ByVal strReportName As String, ByVal strTaskName As String, ByVal blnFromSchedule As Boolean, ByVal HostInputOption As ReportHostInputOptionEnum _
                                         , ByVal strProfileName As String, ByVal ProfileType As ScanProfileTypeEnum)


        ' Errors log and resume at LABEL_EXIT, where the recordset and connection are closed with
        ' the helpers that match the backend.
        On Error GoTo ERR_

        Dim objConn As Object = Nothing
        Dim objRs As Object = Nothing
        Dim blnOK As Boolean = False
        Dim blnOpenTableRS As Boolean = False
        Dim strDbName As String
        Dim strSql As String
        Dim strOptionTable As String
        Dim strReportTableResName As String = String.Empty

        ' The table and database do not depend on blnFromSchedule. Only the backend decides the
        ' resource name and the database helper.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If blnFromSchedule = True Then
                strDbName = GObj_DataHandler.DbName("Schedule")

            Else

                strDbName = GObj_DataHandler.DbName("Schedule")
            End If
        Else
            If blnFromSchedule = True Then

                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")
            Else

                strDbName = GObj_DataHandler.SingleSQLDbName("Schedule")
                strReportTableResName = GObj_DataHandler.GetTableResName("Schedule")

            End If
        End If


        strOptionTable = "[" & ADConnectionManager.GetSQLTablesName() & strReportTableResName & "tblReportHostInputSettings]"


        ' An empty task name on a scheduled save adds no TaskName condition here, so every row for
        ' the report is deleted before the insert. A direct save deletes only rows with a null TaskName.
        strSql = "Delete from " & strOptionTable & " WHERE [Report Name] = " & Quotes(strReportName)

        If Not ISEmpty(strTaskName) Then

            strSql = strSql & " And [TaskName] = " & Quotes(strTaskName)

        ElseIf Not blnFromSchedule Then
            strSql = strSql & " AND [TaskName] IS NULL"
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            objConn = CreateObject("ADODB.Connection")
            blnOK = OpenConnection(objConn, strDbName)

            If blnOK Then

                objRs = CreateObject("ADODB.Recordset")


                ' The empty "WHERE 1=2" recordset gives the column layout for the AddNew below,
                ' without reading any existing rows.
                blnOpenTableRS = OpenRecordSet(objRs, "SELECT * FROM " & strOptionTable & " WHERE 1=2", objConn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)

            End If
        Else
            blnOK = OpenDBConnectionEx(objConn, strDbName)

            If blnOK Then
                blnOpenTableRS = OpenRecordsetEx(objConn, objRs, "SELECT * FROM " & strOptionTable & " WHERE 1=2")
            End If
        End If

        If blnOK Then

            ' The delete runs before the insert, so a repeat save replaces the row instead of
            ' adding a duplicate.
            objConn.Execute(strSql, , Hyper_V_Suite_Common.mGlob.adExecuteNoRecords)

            If blnOpenTableRS Then
                objRs.AddNew()
                objRs("Report Name") = strReportName
                ' The enum values for Host Input Option and Profile Type are stored as numbers.
                ' TaskName is set only when non-empty, so a direct save without a task leaves it
                ' unset, which matches the "IS NULL" delete filter on the next save.
                objRs("Host Input Option") = HostInputOption
                If Not ISEmpty(strTaskName) Then

                    objRs("TaskName") = strTaskName

                End If
                objRs("Profile Name") = strProfileName
                objRs("Profile Type") = ProfileType
                objRs.Update()

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRs, True)
                Else
                    CloseRecordsetEx(objRs)
                End If

            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(objConn)
            Else
                CloseDBConnectionEx(objConn)
            End If
        End If

' This is reached both after a normal finish and after an error. The close helpers run here even
' when they already ran above.
LABEL_EXIT:

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(objRs, True)
        Else
            CloseRecordsetEx(objRs)
        End If


        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(objConn)
        Else
            CloseDBConnectionEx(objConn)
        End If


        Exit Sub
ERR_:
        WriteToLog(Err.Number, Err.Description, "mGlob", "SetReportHostInputOption")
        Resume LABEL_EXIT

    End Sub


    ''' <summary>
    ''' Function to Load the Saved Profiles, in the given combobox
    ''' </summary>
    ''' <param name="objComboBox">Combobox control to be filled with profile names</param>
    Public Sub LoadSavedProfiles(ByRef objComboBox As System.Windows.Forms.ComboBox)
        ' Errors log and resume at LABEL_EXIT, which still selects the first item and restores the
        ' cursor.
        On Error GoTo ERR_

        Dim intIndex As Int16
        Dim intItemData As Integer
        Dim strProfileNames As Object = Nothing

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        objComboBox.Items.Clear()
        ' The placeholder is added first, with item data -1, so it always sits at index 0, ahead
        ' of the real profiles.
        objComboBox.Items.Add(New Microsoft.VisualBasic.Compatibility.VB6.ListBoxItem("--Select a Profile--", -1))
        If GetSavedProfiles(strProfileNames) Then
            ' UBound gives the last index of the array returned by GetSavedProfiles. For example,
            ' profiles {"A","B"} give items placeholder(-1), A(0), B(0). The Int16 loop index
            ' limits this to 32767 profiles.
            For intIndex = 0 To CShort(UBound(strProfileNames))
                ' Items.Add returns the new item's index, which SetItemData uses to give that item
                ' the value 0.
                intItemData = objComboBox.Items.Add(strProfileNames(intIndex))
                Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemData(objComboBox, intItemData, 0)
            Next
        End If


LABEL_EXIT:

        ' Selecting index 0 leaves the placeholder showing after each load, so no profile is
        ' chosen by default.
        If objComboBox.Items.Count > 0 Then
            objComboBox.SelectedIndex = 0
        End If

        If Not IsNothing(strProfileNames) Then
            strProfileNames = Nothing
        End If
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Exit Sub

ERR_:
        WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-mMain", "LoadSavedProfiles")
        Resume LABEL_EXIT
    End Sub


    ''' <summary>
    ''' Function to fill the Treeview with Computers
    ''' </summary>
    ''' <param name="ATTreeView">Treeview control to be filled</param>
    ''' <param name="ANodeDomain">TreeNode control to map the Computers</param>
    ''' <param name="ABWithSelectedPicture">boolean value to determine the selected pictures</param>
    ''' <param name="AStr_SelPict">Indicates the string value for the selected picture</param>
    ''' <param name="AStr_DomainName">Indicates the Domainname</param>
    ''' <param name="ABWithRoot">indicates the boolean value of with root option</param>
    Public Sub FillTreeWithComputers(ByRef ATTreeView As System.Windows.Forms.TreeView, ByRef ANodeDomain As System.Windows.Forms.TreeNode, ByRef imgList As System.Windows.Forms.ImageList, _
                                     Optional ByRef ABWithSelectedPicture As Boolean = True, Optional ByRef AStr_SelPict As String = "greencomputer", _
                                     Optional ByRef AStr_DomainName As String = "", Optional ByRef ABWithRoot As Boolean = True)


        ' The wait cursor, the window lock and Processing are all reset in Finally, so they are
        ' restored even when an exception leaves this method.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ATTreeView.ImageList = imgList
        ATTreeView.Refresh()

        ' LockWindowUpdate stops the form from redrawing while nodes are added. Finally releases
        ' it by passing 0.
        LockWindowUpdate(ATTreeView.FindForm.Handle.ToInt32)
        Processing = True
        Try

        ' The enumeration mode chooses the loader: browser service, Active Directory with stored
        ' binding options, or plain AddNodes.
        If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then

            GetComputersInDomain(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

        ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then

            Dim strDomain As String = String.Empty
            ' The domain comes from the node's text only when a root node is used and present.
            ' Otherwise the domain name passed in is used.
            If ABWithRoot And ANodeDomain IsNot Nothing Then
                strDomain = ANodeDomain.Text
            Else
                strDomain = AStr_DomainName
            End If
            ' get the domain with trusted option and then call the getcomputer in domain 
            Dim strDbString As String = String.Empty

            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                ' For SQL, "MainDB" goes between the table prefix and "tblADServers". For example,
                ' prefix P gives "[PMainDBtblADServers]". For MDB the string stays empty and a
                ' separate list file is used.
                strDbString = "MainDB"
            End If

            If ADConnectionManager.GetBindingOptions(strDomain, False, Nothing) Then


                ' The credential fields are cleared first so that values from an earlier domain
                ' are not reused if GetBindingCredentials fills nothing. It writes back through
                ' its ByRef arguments.
                ADConnectionManager.ServerEnumUserName = String.Empty
                ADConnectionManager.ServerEnumPassword = String.Empty
                Dim isLocalBind As Boolean = False
                ADConnectionManager.GetBindingCredentials(strDomain, ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, isLocalBind)
                ADConnectionManager.IsLocalBinding = isLocalBind
                ADConnectionManager.ShowStatusEnumeration("enumerate", ADConnectionManager.ServerEnumUserName, ADConnectionManager.ServerEnumPassword, ADConnectionManager.IsLocalBinding, ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

                AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
            Else


                ' delete the domain name  from table
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "[Domain Name]=" & Quotes(strDomain))

                Else
                    ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & strDbString & "tblADServers]", ADConnectionManager.GetSQLDBName(), "[Domain Name]=" & Quotes(strDomain))
                End If
                AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)
                ' When AddNodes marks the domain node with "domainerror", its first child is
                ' relabelled and given the computer-error image, so the tree shows why the domain
                ' is empty.
                If ANodeDomain IsNot Nothing AndAlso ANodeDomain.ImageKey = "domainerror" Then
                    ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                    ANodeDomain.ImageKey = "domainerror"
                    ANodeDomain.FirstNode.ImageKey = "computererror"
                    ANodeDomain.FirstNode.SelectedImageKey = "computererror"

                End If
            End If

        Else ' domain browser

            AddNodes(ATTreeView, ANodeDomain, ABWithSelectedPicture, AStr_SelPict, AStr_DomainName, ABWithRoot)

            ' Unlike the Active Directory branch, this check reads ANodeDomain without testing it
            ' for Nothing.
            If ANodeDomain.ImageKey = "domainerror" Then
                ANodeDomain.FirstNode.Text = "No Servers/Workstations found"
                ANodeDomain.ImageKey = "domainerror"
                ANodeDomain.FirstNode.ImageKey = "computererror"
                ANodeDomain.FirstNode.SelectedImageKey = "computererror"

            End If

        End If

        ' This line is inside Try, not Finally, so the form is re-enabled only when none of the
        ' branches above threw.
        ATTreeView.FindForm.Enabled = True

        Finally
        Processing = False
        LockWindowUpdate(0)

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try

    End Sub


End Module
End Namespace
