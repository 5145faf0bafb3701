' Lets the user pick which columns of a tab's default query stay visible, and stores that choice
' as a row in tblCustomView keyed by resource level, tab, domain and host. On load, the handler's
' context is copied into fields and the default query is taken from a manager object.
' FillFromFields then lists every column checked, and FillFromProperty unchecks the columns
' missing from the saved rows. OK replaces the row with a bracketed, comma-separated SFields
' string, or leaves none when every column is checked. Each method opens and closes the shared
' connection and recordset itself, choosing the ADO calls for the configured MDB or SQL back end.
Imports Pelvera.Hyper_V.UI

Namespace App.Scheduling.UI
Friend Class CustomViewDialog
    ''' <summary>
    ''' Default query of the current tab, set in Load; FillFromFields lists its column names.
    ''' </summary>
    Dim GStr_QryStr As String
    Dim GStr_SelDB As String

    ''' <summary>
    ''' Resource level, domain, host and tab together form the key of the saved row, in both the
    ''' read query and the write query.
    ''' </summary>
    Dim GStr_RLevel As String
    Dim GStr_DName As String
    Dim GStr_HName As String
    ''' <summary>
    ''' Shared by every method; each method opens these and closes them again before returning, so
    ''' no open state carries between calls.
    ''' </summary>
    Dim GObj_Conn As Object = Nothing
    Dim GObj_RC1 As Object = Nothing

    ''' <summary>
    ''' Name of the default query's first column, set only when that query opens; OK always keeps it
    ''' in a saved list.
    ''' </summary>
    Dim FirstFieldName As String
    Dim objRes As String

    ''' <summary>
    ''' Must be set before the dialog loads, because Load writes it into the handler's domain before
    ''' that domain is copied into GStr_DName.
    ''' </summary>
    Public Property SelectedDom() As String
        Get
            Return objRes
        End Get
        Set(ByVal value As String)
            objRes = value
        End Set
    End Property

    Private Sub CmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CmdClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdClearAll.Click
        Call SetSelected(LstFields, False)
    End Sub

    Private Sub CmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdOk.Click
        ' A runtime error jumps to ErrRoutine, which logs it and resumes at ExitRoutine, so the
        ' shared objects are released on the error path as well.
        On Error GoTo ErrRoutine

        Dim StrSFields As String = ""
        Dim I As Short
        Dim [CStr] As String
        Dim blnConnected As Boolean
        Dim DSFlg As Boolean

        Dim objDBName As String = String.Empty
        blnConnected = False
        DSFlg = False

        ' When every column is checked, StrSFields stays empty, so the old row is deleted below
        ' and no new one is added, which brings back the full default view; unchecking everything
        ' still saves the first column alone.
        If LstFields.CheckedIndices.Count <> LstFields.Items.Count Then
            For I = 0 To LstFields.Items.Count - 1 Step 1
                If LstFields.GetItemChecked(I) = True Then
                    ' Brackets keep the later substring tests exact, so "[State]" never matches
                    ' inside "[StateTime]".
                    StrSFields = StrSFields & "[" & LstFields.GetItemText(LstFields.Items(I)) & "], "
                End If
            Next
            ' The first column of the default query, FirstFieldName, is always kept in a saved list, even
            ' if the user unchecked it.
            If Not StrSFields.Contains("[" & FirstFieldName & "]") Then
                StrSFields = "[" & FirstFieldName & "], " & StrSFields
            End If
        End If

        ' Only the SQL back end adds a per-resource prefix to the table name; with MDB, objDBName
        ' stays empty.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            blnConnected = Hyper_V_Suite_Common.mGlob.OpenConnection(GObj_Conn, GObj_DataHandler.DbName("CustomView"))
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            blnConnected = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(GObj_Conn, GObj_DataHandler.SingleSQLDbName("CustomView"))
            objDBName = GObj_DataHandler.GetTableResName("CustomView")
        End If

        If blnConnected Then
            ' An empty domain or host drops that condition, so rows with any value in that column
            ' match the key.
            [CStr] = "Select * from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & objDBName & "tblCustomView] Where RLevel=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_RLevel) & " And STab=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_SelDB)
            [CStr] = [CStr] & IIf(Len(GStr_DName) = 0, "", " And [Domain Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_DName))
            [CStr] = [CStr] & IIf(Len(GStr_HName) = 0, "", " And [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_HName))
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                DSFlg = Hyper_V_Suite_Common.mGlob.OpenRecordSet(GObj_RC1, [CStr], GObj_Conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            Else
                DSFlg = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(GObj_Conn, GObj_RC1, [CStr])
            End If
            If DSFlg Then
                ' Only the current, first matching row is deleted; the requery refreshes the
                ' recordset before AddNew.
                If Not GObj_RC1.EOF Then
                    GObj_RC1.Delete()
                    GObj_RC1.requery()
                End If
                If Len(StrSFields) > 0 Then
                    ' Drops the trailing ", ": with columns Name, State, CPU and only State
                    ' checked, the list is "[State], ", becomes "[Name], [State], " after the
                    ' first-column rule, and is saved as "[Name], [State]".
                    StrSFields = Strings.Left(StrSFields, Len(StrSFields) - 2)
                    GObj_RC1.AddNew()
                    GObj_RC1("RLevel") = GStr_RLevel
                    GObj_RC1("Domain Name") = GStr_DName
                    GObj_RC1("Host Name") = GStr_HName
                    GObj_RC1("STab") = GStr_SelDB
                    GObj_RC1("SFields") = StrSFields
                    GObj_RC1.Update()
                    If Err.Number <> 0 Then
                        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "Update RecordSetFail-CustomizeFields", "Opeartion(OK)")
                        GObj_RC1.CancelUpdate()
                    End If
                End If
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_RC1, False)
                Else
                    Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_RC1)
                End If
            End If
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Conn)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Conn)
            End If
        End If

        Me.Close()
        ' Copies SelectedDom back into the handler's domain, the same value Load put there.
        GObj_DataHandler.GStr_Domain = SelectedDom
        Me.DialogResult = Windows.Forms.DialogResult.OK
ExitRoutine:
        ' Reached after success and after a logged error; anything still held is closed and the
        ' field cleared.
        If Not GObj_RC1 Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_RC1, False)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_RC1)
            End If
            GObj_RC1 = Nothing
        End If
        If Not GObj_Conn Is Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                Hyper_V_Suite_Common.mGlob.CloseConnection(GObj_Conn)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(GObj_Conn)
            End If
            GObj_Conn = Nothing
        End If
        Exit Sub
ErrRoutine:
        Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "CustomizeFields", "Operation(Ok)")
        Resume ExitRoutine
    End Sub

    Private Sub CmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdSelectAll.Click
        Call SetSelected(LstFields, True)
    End Sub

    Private Sub frmCustomView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim TmpObj As Object = Nothing
        Dim RtnFlg As Boolean
        Dim EditFlg As Boolean

        RtnFlg = False
        EditFlg = False
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            ' The ADO COM objects are created here only for the MDB back end.
            GObj_Conn = CreateObject("ADODB.Connection")
            GObj_RC1 = CreateObject("ADODB.Recordset")
        End If

        With GObj_DataHandler
            Dim tabName As String = GetDisplayTabNameFromInternalTabName(.GStr_Tab)
            Me.Text = "Custom View - " & tabName & ""

            ' The manager object gets the handler before its DefaultQuery is read, then is
            ' released.
            TmpObj = CreateObjectForHyperVManager(.GStr_Resource)
            ' Runs before GStr_DName is read, so the key uses the caller's SelectedDom rather than
            ' any earlier domain.
            GObj_DataHandler.GStr_Domain = SelectedDom
            TmpObj.GObj_DataHandler = GObj_DataHandler
            GStr_RLevel = .GStr_Resource
            GStr_DName = .GStr_Domain
            GStr_HName = .GStr_Host
            GStr_SelDB = .GStr_Tab
            ' Shows the domain, or the host when no domain is set.
            TxtServerName.Text = IIf(Len(.GStr_Domain) = 0, .GStr_Host, .GStr_Domain)
            GStr_QryStr = TmpObj.DefaultQuery
            TmpObj = Nothing
        End With

        ' Order matters: FillFromProperty only unchecks items that FillFromFields has already
        ' added.
        Call FillFromFields()
        Call FillFromProperty()
    End Sub

    Private Sub frmCustomView_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Drops the references; closing is left to the methods that opened them.
        GObj_Conn = Nothing
        GObj_RC1 = Nothing
    End Sub

    ''' <summary>
    ''' Lists every column of the tab's default query, all checked, as the starting state before
    ''' saved choices are applied. A query that cannot be opened leaves the list empty.
    ''' </summary>
    Private Sub FillFromFields()
        Dim blnOpen As Boolean
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            ' The column list comes from the default query's database ("."), while saved choices
            ' live in the CustomView database.
            Call Hyper_V_Suite_Common.mGlob.OpenConnection(GObj_Conn, GObj_DataHandler.DbName("."))
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(GObj_RC1, GStr_QryStr, GObj_Conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(GObj_Conn, GObj_DataHandler.SingleSQLDbName(".")) Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(GObj_Conn, GObj_RC1, GStr_QryStr)
            End If
        End If
        Dim lCnt As Short
        LstFields.Items.Clear()
        ' Kept for CmdOk, which forces this column into any saved list.
        If blnOpen Then FirstFieldName = GObj_RC1.Fields(0).Name
        While blnOpen AndAlso lCnt < GObj_RC1.Fields.Count
            LstFields.Items.Add(GObj_RC1.Fields(lCnt).Name)
            LstFields.SetItemChecked(LstFields.Items.Count - 1, True)
            lCnt = lCnt + 1
        End While
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_RC1, False)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_RC1)
        End If
        ' State 1 is ADO's open state; a connection that failed to open is left alone.
        If Not GObj_Conn Is Nothing AndAlso GObj_Conn.State = 1 Then GObj_Conn.Close()
    End Sub

    Private Sub FillFromProperty()
        Dim lCnt As Short
        Dim [CStr] As String
        Dim objDBName As String = String.Empty
        Dim blnOpen As Boolean

        ' As in CmdOk, only SQL needs the table prefix; the query text is otherwise the same key
        ' filter.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            objDBName = GObj_DataHandler.GetTableResName("CustomView")
        End If
        [CStr] = "Select SFields from [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName & objDBName & "tblCustomView] Where RLevel=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_RLevel) & " And STab=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_SelDB)
        [CStr] = [CStr] & IIf(Len(GStr_DName) = 0, "", " And [Domain Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_DName))
        [CStr] = [CStr] & IIf(Len(GStr_HName) = 0, "", " And [Host Name]=" & Hyper_V_Suite_Common.mGlob.Quotes(GStr_HName))

        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Call Hyper_V_Suite_Common.mGlob.OpenConnection(GObj_Conn, GObj_DataHandler.DbName("CustomView"))
            blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordSet(GObj_RC1, [CStr], GObj_Conn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
        ElseIf Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            If Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(GObj_Conn, GObj_DataHandler.SingleSQLDbName("CustomView")) Then
                blnOpen = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(GObj_Conn, GObj_RC1, [CStr])
            End If
        End If

        ' A column stays checked only if its bracketed name appears in the SFields of every
        ' matching row; with a saved "[Name], [State]", CPU is unchecked because InStr returns 0.
        While blnOpen AndAlso Not GObj_RC1.EOF
            For lCnt = 0 To LstFields.Items.Count - 1
                If InStr(GObj_RC1("SFields").value, "[" & LstFields.GetItemText(LstFields.Items(lCnt)) & "]") = 0 Then
                    LstFields.SetItemChecked(lCnt, False)
                End If
            Next
            GObj_RC1.MoveNext()
        End While
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
            Hyper_V_Suite_Common.mGlob.CloseRecordset(GObj_RC1, False)
        Else
            Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(GObj_RC1)
        End If
        If Not GObj_Conn Is Nothing AndAlso GObj_Conn.State = 1 Then GObj_Conn.Close()
    End Sub

End Class
End Namespace
