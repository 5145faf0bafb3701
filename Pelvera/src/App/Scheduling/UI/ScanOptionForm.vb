Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mVariables
Imports Hyper_V_Suite_Common.mGlob
Imports Pelvera.Windows.Application.UI
Imports Pelvera.Hyper_V.UI.mGlob
Namespace App.Scheduling.UI
Partial Friend Class ScanOptionForm

  ''' <summary>
  ''' Module tag that every error handler in this form passes to WriteToLog, so each log entry
  ''' records which form raised it.
  ''' </summary>
  Private Const M_STR_MODULE_NAME As String = "HyperVManagementSuite-Main-frmSelectHosts"

  ''' <summary>
  ''' Load sets this to False and Cancel sets it to True. Unlike IsCancelled, it is set whether or
  ''' not a source task name is present.
  ''' </summary>
  Public GB_IsCancelled As Boolean
  ''' <summary>
  ''' Load sets this to True when GStrSrcTaskName is anything other than "", "ExportPlus" or
  ''' "PrintPlus". When True, adding a host skips the server-table lookup, Browse sets GBUnloadNow,
  ''' and the save routines skip the second insert into the domain summary list.
  ''' </summary>
  Dim GB_SelectedSQL As Boolean
  ''' <summary>
  ''' One-time flag for the heavy loading in Activated. Load resets it to False, and SetControls
  ''' moves focus only after it becomes True, so focus is not moved while the form is still being
  ''' built.
  ''' </summary>
  Dim GB_IsSelected As Boolean
  ''' <summary>
  ''' Working scan option, a ScanProfileEnum value. Load reads it from storage and the option
  ''' buttons change it. It is copied to the public ScanOption only when GStrSrcTaskName is empty.
  ''' </summary>
  Dim GS_ScanOption As Short
  ''' <summary>
  ''' An empty value means the constructor's domain and report name are used, and favourites are
  ''' filtered to rows with a null TaskName. Any other value becomes the key for stored options and
  ''' filters favourites by that task name.
  ''' </summary>
  Public GStrSrcTaskName As String
  Public GStrDomain As String
  ''' <summary>
  ''' Chooses between the domain-level scan option and a scan profile. Load reads it from storage,
  ''' the option buttons switch it, and cmdOK_Click branches on it.
  ''' </summary>
  Private enuRptHostInputOpt As ReportHostInputOptionEnum
  ''' <summary>
  ''' Profile name read from the stored host input option in Load. Activated reselects it in the
  ''' combo box once loading succeeds.
  ''' </summary>
  Private strCurrentProfileName As String
  Private enuCurrentProfileType As ScanProfileTypeEnum
  ''' <summary>
  ''' Key under which the report host input option and the domain scan option are read in Load and
  ''' saved in cmdOK_Click.
  ''' </summary>
  Private strReportPcName As String
  Private strSelPcName As String = String.Empty
  ''' <summary>
  ''' Raises ProcessStart, whose handler runs LoadServers, and ProcessCancel, whose handler sets
  ''' bCancel.
  ''' </summary>
  Private WithEvents objStatusUpdater As New ProcessStatusUpdater(False)
  Private bCancel As Boolean = False
  ''' <summary>
  ''' Filled by LoadServers with computers from Active Directory. Activated reads its Count
  ''' afterwards to decide whether any servers were found.
  ''' </summary>
  Private dicServers As New Dictionary(Of String, String)
  Dim strCrntDomain As String
  Dim strCrntReportName As String
  Dim _IsCancelled As Boolean
  Dim _scanOption As Short
  Dim _scanProfileName As String
  ''' <summary>
  ''' Result value. It is written from GS_ScanOption on OK or Cancel, and only when GStrSrcTaskName
  ''' is empty.
  ''' </summary>
  Public Property ScanOption() As Short
    Get
      Return _scanOption
    End Get
    Set(ByVal value As Short)
      _scanOption = value
    End Set
  End Property
  ''' <summary>
  ''' Result value. On a successful OK with no source task name it receives the selected profile
  ''' name, or an empty string when no profile branch ran.
  ''' </summary>
  Public Property ScanProfileName() As String
    Get
      Return _scanProfileName
    End Get
    Set(ByVal value As String)
      _scanProfileName = value
    End Set
  End Property
  ''' <summary>
  ''' Result value. With no source task name it is True from Load onward, or after a close with
  ''' CloseReason.None, and it becomes False only after OK completes its saves.
  ''' </summary>
  Public Property IsCancelled() As Boolean
    Get
      Return _IsCancelled
    End Get
    Set(ByVal value As Boolean)
      _IsCancelled = value
    End Set
  End Property
  ''' <summary>
  ''' Keeps the domain and report name for Load, which uses them only when no source task name is
  ''' set. The domain is also handed to the schedule settings form.
  ''' </summary>
  Sub New(strSelectedDomain As String, strReportName As String)
    MyBase.New()
    'This call is required by the Windows Form Designer.
    InitializeComponent()
    strCrntDomain = strSelectedDomain
    strCrntReportName = strReportName
  End Sub

  ''' <summary>
  ''' Opens the profile dialog in edit mode only for a real selection. A combo entry whose item data
  ''' is -1 is not treated as a profile, so nothing is opened for it.
  ''' </summary>
  Private Sub cmdEditProfile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditProfile.Click
    Dim strProfileName As String
    Dim strNewProfileName As String
    strProfileName = ""
    strNewProfileName = ""
    If cboScanProfiles.Items.Count > 0 AndAlso cboScanProfiles.SelectedIndex >= 0 Then
      If Compatibility.VB6.Support.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then
        strProfileName = Compatibility.VB6.Support.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
        Call Pelvera.Hyper_V.UI.mGlob.InvokeScanProfileDialog(Me.cboScanProfiles, strProfileName, ScanProfileCreationDispositionEnum.spDispositionEditExisting, strNewProfileName, 1)
      End If
    End If
    ' Returns focus to the button after the dialog, but only while it can accept focus.
    If cmdEditProfile.Enabled = True And cmdEditProfile.Visible = True Then
      cmdEditProfile.Focus()
    End If
  End Sub

  ''' <summary>
  ''' Opens the profile dialog in create mode. The selected profile name, if any, is passed as the
  ''' starting point; otherwise an empty name is passed.
  ''' </summary>
  Private Sub cmdNewProfile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNewProfile.Click
    Dim strProfileName As String
    Dim strNewProfileName As String
    strProfileName = ""
    strNewProfileName = ""
    If cboScanProfiles.Items.Count > 0 AndAlso cboScanProfiles.SelectedIndex >= 0 Then
      If Compatibility.VB6.Support.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex) <> -1 Then strProfileName = Compatibility.VB6.Support.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
    End If
    Call Pelvera.Hyper_V.UI.mGlob.InvokeScanProfileDialog(Me.cboScanProfiles, strProfileName, ScanProfileCreationDispositionEnum.spDispositionCreateNew, strNewProfileName, 1)

  End Sub
  ''' <summary>
  ''' Keeps the OK button in step with the chosen option. The first two options always allow OK. The
  ''' profile option allows OK and Edit only when the selected entry's item data is not -1. With an
  ''' empty combo box, the buttons are left as they were.
  ''' </summary>
  Private Sub HandleCmdOkState()
    If optScanOption0.Checked Then
      cmdOK.Enabled = True
    ElseIf optScanOption1.Checked Then
      cmdOK.Enabled = True
    ElseIf optScanOption2.Checked Then
      If cboScanProfiles.Items.Count > 0 Then
        If CInt(Compatibility.VB6.Support.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex)) = -1 Then
          cmdOK.Enabled = False
          cmdEditProfile.Enabled = False
        Else
          cmdOK.Enabled = True
          cmdEditProfile.Enabled = True
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Used to lock the form when no servers are found. SetControls first applies the
  ''' option-dependent states, then the assignments below override them, so False leaves every
  ''' listed control disabled.
  ''' </summary>
  Private Sub EnableOptions(ByRef blnStatus As Boolean)
    Call SetControls(blnStatus)
    lblNote.Enabled = blnStatus
    optScanOption0.Enabled = blnStatus
    optScanOption1.Enabled = blnStatus
    optScanOption2.Enabled = blnStatus
    cmdOK.Enabled = blnStatus
    cmdBrowse.Enabled = blnStatus
    cboScanProfiles.Enabled = blnStatus
    cmdNewProfile.Enabled = blnStatus
    cmdEditProfile.Enabled = blnStatus
  End Sub

  ''' <summary>
  ''' MDB save of the host list. It deletes the domain's rows from the data-handler database, then
  ''' only the rows with a null TaskName from HyperVInfo.src. It then writes each list entry to
  ''' HyperVInfo.src through a recordset, and also to the data-handler database when GB_SelectedSQL
  ''' is False.
  ''' </summary>
  Private Sub SaveComputerListForDomain(ByVal strDomainName As String)
    On Error GoTo L1
    Dim blnRet As Boolean
    Dim intCount As Integer
    Dim cn As Object
    Dim cn1 As Object
    Dim rs As Object
    Dim strHostName As String
    cn = Nothing
    cn1 = Nothing
    rs = Nothing
    blnRet = False
    Dim bOpenFailed As Boolean = False
    Dim strTableName As String
    Dim strDeleteCriteria As String
    strTableName = "tblDomainSummaryHostsList"
    ' Both sides are lowercased, so a stored "Corp" and a current "CORP" still match and are
    ' deleted.
    strDeleteCriteria = "lcase([Domain Name]) = " & LCase(Quotes(GStrDomain))
    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
      Zap(strTableName, GObj_DataHandler.DbName("."), strDeleteCriteria)
    End If
    ' The narrowed criterion leaves rows saved under a named task in HyperVInfo.src untouched;
    ' only the untasked rows are replaced.
    strDeleteCriteria = strDeleteCriteria & " And TaskName is null"
    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
      Zap(strTableName, CurrentPath("HyperVInfo.src", True), strDeleteCriteria)
    End If
    cn = CreateObject("ADODB.Connection")
    If OpenConnection(cn, CurrentPath("HyperVInfo.src", True)) = True Then
      cn1 = CreateObject("ADODB.Connection")
      If OpenConnection(cn1, GObj_DataHandler.DbName(".")) = True Then
        rs = CreateObject("ADODB.Recordset")
        ' WHERE 1=2 returns no rows, which gives an empty updatable recordset that still carries
        ' the table's columns for AddNew.
        If OpenRecordSet(rs, "SELECT * FROM " & strTableName & " WHERE 1=2", cn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, _
                Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient) = True Then
          For intCount = 0 To lstFavourites.Items.Count - 1
            rs.AddNew()
            rs("Domain Name").Value = strDomainName
            ' Keeps the text after the first backslash: "CORP\HOST1" becomes "HOST1". With no
            ' backslash InStr returns 0, so Mid starts at position 1 and keeps the whole name.
            strHostName = Mid(Compatibility.VB6.Support.GetItemString(lstFavourites, intCount), InStr(Compatibility.VB6.Support.GetItemString(lstFavourites, intCount), "\") + 1)
            rs("Host Name").Value = strHostName
            rs.Update()
            If GB_SelectedSQL = False Then
              If cn1.state Then cn1.Execute("Insert into tblDomainSummaryHostsList ([Domain Name],[Host Name]) values (" & Quotes(strDomainName) & "," & Quotes(strHostName) & ")", , adExecuteNoRecords)
            End If

          Next
          Call CloseRecordset(rs, True)
        End If
        Call CloseConnection(cn1)
      End If
      Call CloseConnection(cn)
    End If
' L0 is reached both after normal completion and through Resume L0 after an error, so its close
' calls also cover objects left open when an error leaves the loop early.
L0:
    Call CloseRecordset(rs, True)
    Call CloseConnection(cn)
    Call CloseConnection(cn1)
    Exit Sub
' Errors are only logged; the caller gets no failure result, and cmdOK_Click carries on to close
' the form.
L1:
    WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "SaveComputerListForDomain")
    Resume L0
  End Sub

  Private Sub cboScanProfiles_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboScanProfiles.SelectedIndexChanged
    HandleCmdOkState()
  End Sub

  ''' <summary>
  ''' Selects the typed text first, so a rejected name can be overtyped. The name is trimmed and
  ''' uppercased before validation, and the last list entry is then selected. On Error Resume Next
  ''' keeps any failure in these steps from stopping the button and OK-state updates.
  ''' </summary>
  Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
    On Error Resume Next
    Dim strComputer As String
    txtComputer.SelectionStart = 0
    txtComputer.SelectionLength = Len(txtComputer.Text)
    strComputer = UCase(Trim(txtComputer.Text))
    If IsValidComputerName(strComputer) = True Then

      lstFavourites.Items.Add(strComputer)
      txtComputer.Text = ""
    End If
    txtComputer.Focus()
    lstFavourites.SelectedIndex = lstFavourites.Items.Count - 1
    lstFavourites.SetSelected(lstFavourites.Items.Count - 1, True)

    cmdRemove.Enabled = (lstFavourites.Items.Count > 0)
    HandleCmdOkState()
  End Sub
  ''' <summary>
  ''' Returns True only when every check passes; each rejection shows a message and leaves the
  ''' default False. Names containing "\" or "/" are refused, as are duplicates already in the list.
  ''' Unless GB_SelectedSQL is True, the name must also exist in the stored server table for the
  ''' current enumeration mode.
  ''' </summary>
  Private Function IsValidComputerName(ByRef strComputer As String) As Boolean
    Dim blnRet As Boolean
    blnRet = False
    'check for \ of / in computer name field
    If InStr(strComputer, "\") <> 0 Or InStr(strComputer, "/") <> 0 Then
      MsgBox("Please enter computer name excluding the DOMAIN name", MsgBoxStyle.Exclamation, GStr_MsgCap)
      Exit Function
    End If
    If IsItemPresentInList(lstFavourites, strComputer, Nothing) = True Then
      MsgBox(Quotes(txtComputer.Text) & " already added to the list of server(s)", MsgBoxStyle.Exclamation, GStr_MsgCap)
      Exit Function
    Else
      If GB_SelectedSQL = False Then
        Dim strSQL As String
        Dim strSQLDBName As String
        Dim strTableName As String = String.Empty
        ' Under SQL the table name becomes prefix & "MainDB" & "tblServers"; under MDB it is
        ' prefix & "tblServers".
        If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
          strTableName = "MainDB"
        End If
        If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
          strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & _
                                        "tblServers] where [Domain Name] = " & Quotes(GStrDomain) & " And [Host Name] = " & Quotes(strComputer)
          ' IIf evaluates both branches, so CurrentPath and GetSQLDBName are both called whatever
          ' the backend; only the result depends on it.
          strSQLDBName = IIf(ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())
          If HasData(strSQL, strSQLDBName) = False Then
            MsgBox("The specified host was not found in the '" & GStrDomain & "' domain", MsgBoxStyle.Exclamation, GStr_MsgCap)
            Exit Function
          End If
        ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
          strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & _
                       "tblADServers] where [Domain Name] = " & Quotes(GStrDomain) & " And [Host Name] = " & Quotes(strComputer)
          strSQLDBName = IIf(ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())
          If HasData(strSQL, strSQLDBName) = False Then
            MsgBox("The specified host was not found in the '" & GStrDomain & "' domain", MsgBoxStyle.Exclamation, GStr_MsgCap)
            Exit Function
          End If
        End If
      End If
    End If
    IsValidComputerName = True
  End Function
  ''' <summary>
  ''' ChooseComputersForm receives the list box itself, so hosts chosen there land directly in
  ''' lstFavourites. Afterwards the OK state and the control states are recomputed against the
  ''' changed list.
  ''' </summary>
  Private Sub cmdBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBrowse.Click
    Dim frmHosts As New ChooseComputersForm(lstFavourites)
    If GB_SelectedSQL = False Then
      frmHosts.GBUnloadNow = False
      frmHosts.GStr_SrcFrmName = Me.Name
      frmHosts.GStrDomainName = GStrDomain
      frmHosts.ShowDialog()
      frmHosts = Nothing
    Else
      frmHosts.GBUnloadNow = True
      frmHosts.GStr_SrcFrmName = Me.Name
      frmHosts.GStrDomainName = GStrDomain
      frmHosts.ShowDialog()
      frmHosts = Nothing
    End If
    HandleCmdOkState()
    SetControls(True)
  End Sub

  ''' <summary>
  ''' When no source task name is set, Cancel still publishes the working scan option and marks the
  ''' result as cancelled. GB_IsCancelled is set in every case.
  ''' </summary>
  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    If GStrSrcTaskName = "" Then
      ScanOption = GS_ScanOption
      IsCancelled = True
    End If
    GB_IsCancelled = True
    Me.Close()
  End Sub


  ''' <summary>
  ''' Refills the list box from HyperVInfo.src with hosts saved for the current domain, matching the
  ''' domain case-insensitively. Each Host Name is added in the recordset's order.
  ''' </summary>
  Private Sub LoadFavourites()
    Dim rs As Object
    Dim cn As Object
    Dim strSQL As String
    Dim strTable As String
    strSQL = ""
    strTable = ""
    lstFavourites.Items.Clear()
    If GB_SelectedSQL = False Then
      strTable = "tblDomainSummaryHostsList"
    End If
    strSQL = "Select * from " & strTable & " where lcase([Domain Name]) = " & LCase(Quotes(GStrDomain))
    ' "", "ExportPlus" and "PrintPlus" share the untasked rows. Any other task name matches
    ' TaskName case-insensitively.
    Select Case GStrSrcTaskName
      Case "", "ExportPlus", "PrintPlus"
        strSQL = strSQL & " And TaskName is null"
      Case Else
        strSQL = strSQL & " And lcase(TaskName) = " & LCase(Quotes(GStrSrcTaskName))
    End Select

    cn = CreateObject("ADODB.Connection")
    If OpenConnection(cn, CurrentPath("HyperVInfo.src", True)) = True Then
      rs = CreateObject("ADODB.Recordset")
      If OpenRecordSet(rs, strSQL, cn, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, _
                            Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient) = True Then
        While Not rs.EOF
          lstFavourites.Items.Add(rs("Host Name").Value)
          rs.MoveNext()
        End While
        Call CloseRecordset(rs, True)
      End If
      Call CloseConnection(cn)
    End If


  End Sub
  ''' <summary>
  ''' Commits the dialog. First, pending text in the computer box is added instead of continuing.
  ''' The chosen scan option or profile is then validated and stored, the host list is saved for the
  ''' domain, and results are published. Finally, either the schedule settings form opens or this
  ''' form closes.
  ''' </summary>
  Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
    Dim enuProfileType As ScanProfileTypeEnum
    On Error GoTo L1
    Dim blnIsRec As Boolean
    Dim strProfileName As String
    Dim blnAllowCont As Boolean

    strProfileName = ""
    blnIsRec = False
    blnAllowCont = True
    ' When the computer box has focus and holds text, the click only adds that host and returns,
    ' so a second OK is needed to commit.
    If Me.ActiveControl IsNot Nothing Then
      If LCase(Me.ActiveControl.Name) = "txtcomputer" Then
        If Len(Trim(txtComputer.Text)) <> 0 Then
          cmdAdd_Click(cmdAdd, New System.EventArgs())
          blnAllowCont = False
        End If
      End If
    End If
    If Not blnAllowCont Then Exit Sub
    Cursor.Current = Cursors.WaitCursor
    ' Selected-hosts mode needs at least one host; an empty list stops here with a message and
    ' nothing is saved.
    If enuRptHostInputOpt = ReportHostInputOptionEnum.DomainLevelScanOption Then
      If GS_ScanOption = ScanProfileEnum.scanSelectedHosts Then
        If lstFavourites.Items.Count <= 0 Then
          System.Windows.MessageBox.Show("Select atleast one server.", GStr_MsgCap, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
          Exit Sub
        End If
      End If
      Call SetDomainScanOption(GStrDomain, GS_ScanOption, strReportPcName, "", False)
    ElseIf enuRptHostInputOpt = ReportHostInputOptionEnum.ScanProfile Then
      If cboScanProfiles.Items.Count > 0 Then
        If cboScanProfiles.SelectedIndex > -1 Then
          ' enuProfileType stays at its default when this branch does not run, and that default is
          ' still passed to SaveReportHostInputOption below.
          If CInt(Compatibility.VB6.Support.GetItemData(cboScanProfiles, cboScanProfiles.SelectedIndex)) <> -1 Then
            strProfileName = Compatibility.VB6.Support.GetItemString(cboScanProfiles, cboScanProfiles.SelectedIndex)
            If GetScanProfileType(strProfileName, enuProfileType) = False Then
              Cursor.Current = Cursors.Default
              MsgBox("Unable to retrive profile type for " & Quotes(strProfileName) & ". The profile cannot be applied.", MsgBoxStyle.Exclamation, GStr_MsgCap)
              Exit Sub
            End If
            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
              blnIsRec = SaveComputerListForScanProfile(GObj_DataHandler.DbName("."), strProfileName, GStrDomain)
            Else
              blnIsRec = SaveComputerListForScanProfileSQL(GObj_DataHandler.SingleSQLDbName("."), strProfileName, GStrDomain, GObj_DataHandler.GetTableResName("."))
            End If
            ' A False result from the profile save means no computers matched the profile in this
            ' domain, so the form stays open with focus on the combo box.
            If blnIsRec = False Then
              Cursor.Current = Cursors.Default
              MsgBox("No computers were found in the " & Quotes(GStrDomain) & " domain for the " & Quotes(strProfileName) & " profile.", MsgBoxStyle.Exclamation, GStr_MsgCap)
              If cboScanProfiles.Enabled = True Then cboScanProfiles.Focus()
              Exit Sub
            End If
          End If
        End If
      End If
    End If
    ' The input option is saved on every successful path. The current host list is then saved for
    ' the domain even when the chosen option is the whole domain or a profile.
    SaveReportHostInputOption(strReportPcName, Nothing, False, enuRptHostInputOpt, strProfileName, enuProfileType)
    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
      SaveComputerListForDomain(GStrDomain)
    Else
      SaveComputerListForDomainSQL(GStrDomain)
    End If
    If GStrSrcTaskName = "" Then
      ScanOption = GS_ScanOption
      IsCancelled = False
      ScanProfileName = strProfileName
    End If
    ' The schedule form receives the domain, which option is checked, the list box itself, the
    ' profile text and the report name. This form closes only when that dialog is not cancelled,
    ' so the user can return and change the choice.
    If ScheduleRadio.Checked = True Then
      Dim obj As New ScheduleSettingsForm
      obj._DomainName = strCrntDomain
      obj._IsEntireDomain = IIf(optScanOption0.Checked = True, True, False)
      obj._IsSelectedHosts = IIf(optScanOption1.Checked = True, True, False)
      obj._IsScanProfile = IIf(optScanOption2.Checked = True, True, False)
      obj.lstHosts = lstFavourites
      obj.strScanPrileName = cboScanProfiles.Text
      obj.strReportName = strCrntReportName
      Dim dialreslt As DialogResult = obj.ShowDialog()
      If dialreslt <> Windows.Forms.DialogResult.Cancel Then
        Me.Close()
      End If
    Else
      Me.Close()
    End If
' Every path that reaches L0 restores the default cursor. Errors are logged and then resume here,
' so a failed step ends the click without closing the form.
L0:

    Cursor.Current = Cursors.Default
    Exit Sub
L1:
    WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "cmdOK_Click")
    Resume L0
  End Sub

  ''' <summary>
  ''' Removes the selected host and keeps a nearby selection. For example, with three hosts and the
  ''' last (index 2) removed, the count drops to 2 and the index is clamped to 1. On Error Resume
  ''' Next lets the state updates run even when removal fails.
  ''' </summary>
  Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
    On Error Resume Next
    Dim intIndex As Short
    intIndex = lstFavourites.SelectedIndex
    lstFavourites.Items.RemoveAt(intIndex)
    lstFavourites.Refresh()
    If lstFavourites.Items.Count = 0 Then
      cmdRemove.Enabled = False
    Else
      If intIndex > lstFavourites.Items.Count - 1 Then intIndex = lstFavourites.Items.Count - 1
      lstFavourites.SelectedIndex = intIndex
      lstFavourites.SetSelected(intIndex, True)
    End If

    cmdRemove.Enabled = (lstFavourites.Items.Count > 0)
    HandleCmdOkState()
  End Sub

  ''' <summary>
  ''' Runs its body once per load, guarded by GB_IsSelected. It reloads favourites and saved
  ''' profiles. In non-task mode, with the whole-domain or selected-hosts option, it also makes sure
  ''' servers are stored for the domain. Browser-service mode uses the ARKInfo object, and Active
  ''' Directory mode uses LoadServers.
  ''' </summary>
  Private Sub frmSelectHosts_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
    On Error GoTo L1
    Dim objArkinfo As Object = Nothing
    Dim rtStatus As Boolean = False
    Dim dispErr As String = String.Empty
    Dim cnSQL As Object = Nothing
    Dim rsSQL As Object = Nothing
    If GB_IsSelected = False Then
      GB_IsSelected = True
      ' Refresh and DoEvents let the form paint before the slow database and directory work
      ' starts.
      Me.Refresh()

      System.Windows.Forms.Application.DoEvents()
      Cursor.Current = Cursors.WaitCursor

      If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
        LoadFavourites()
      Else
        LoadFavouritesSQL()
      End If
      LoadSavedProfiles(Me.cboScanProfiles)
      Call HandleCmdOkState()

      Call SetControls(True)
      Me.Cursor = Cursors.WaitCursor
      ' Becomes False when no servers are found, which skips reselecting the saved profile at the
      ' end.
      Dim GB_LoadTaskDone As Boolean = True
      Dim nodTsk As TreeNode
      If GB_SelectedSQL = False Then
        If GS_ScanOption = ScanProfileEnum.scanEntireDomain Or _
           GS_ScanOption = ScanProfileEnum.scanSelectedHosts Then
          Dim strSQL As String
          Dim strTableName As String
          Dim strSQLDBName As String
          strTableName = String.Empty
          If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
            strTableName = "MainDB"
          End If
          If ADConnectionManager.EnumerationMode = ServerEnumeration.BrowserService Then
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName _
                     & "tblServers] where [Domain Name] =" & Quotes(GStrDomain)
            strSQLDBName = IIf(ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())
            ' Enumeration runs only when the server table has no rows for this domain, so later
            ' activations reuse the stored list.
            If HasData(strSQL, strSQLDBName) = False Then
              objArkinfo = CreateObject("HyperVSuiteSupport.ARKInfo")
              objArkinfo.ErrorLogFileName = CurrentPath("HyperVSuiteErrorLog.Log", True)
              If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                objArkinfo.IsMDB = True
              ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                objArkinfo.IsMDB = False
                ' For SQL, an empty recordset on the servers table (WHERE 1=2) is handed to the
                ' ARKInfo object through rsSQLConnct. If it cannot be opened, the handler returns
                ' here.
                If GetSQLRecordSet(cnSQL, rsSQL, ADConnectionManager.GetSQLDBName(), "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & "tblServers] where 1=2") = False Then
                  Exit Sub
                End If
                objArkinfo.rsSQLConnct = rsSQL
              End If

              Dim bGetComp As Integer = objArkinfo.GetComputersInDomain(GStrDomain, CurrentPath("HyperVMain.lst", True))
              If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                Call CloseRecordsetEx(rsSQL)
                Call CloseDBConnectionEx(cnSQL)
              End If

              objArkinfo = Nothing
              ' A zero result is treated as no computers found. The options are then disabled so
              ' nothing can be committed for an empty domain.
              If bGetComp = 0 Then
                Cursor.Current = Cursors.Default
                Call EnableOptions(False)

                Call UpdateNodeStatus()
                GB_LoadTaskDone = False
                MsgBox("No servers/workstations found in " & Quotes(GStrDomain), MsgBoxStyle.Information, GStr_MsgCap)

              End If
            End If
          ElseIf ADConnectionManager.EnumerationMode = ServerEnumeration.ActiveDirectory Then
            ' In Active Directory mode with the whole-domain option, the favourites just loaded
            ' are cleared from the list box.
            If GS_ScanOption = ScanProfileEnum.scanEntireDomain Then
              lstFavourites.Items.Clear()
            End If
            strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName _
                     & "tblADServers] where [Domain Name] =" & Quotes(GStrDomain)
            strSQLDBName = IIf(ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, CurrentPath("HyperVMain.lst", True), ADConnectionManager.GetSQLDBName())
            If HasData(strSQL, strSQLDBName) = False Then
              dicServers.Clear()
              ' ProcessStart runs LoadServers, which fills dicServers; the count is read right
              ' after StartProcess returns, so it relies on that fill having completed.
              objStatusUpdater.StartProcess(Nothing, "LoadServers", Nothing)
              Dim bGetComp As Integer = dicServers.Count()
              objArkinfo = Nothing
              If bGetComp = 0 Then
                Cursor.Current = Cursors.Default
                Call EnableOptions(False)
                Call UpdateNodeStatus()
                GB_LoadTaskDone = False
                MsgBox("No servers/workstations found in " & Quotes(GStrDomain), MsgBoxStyle.Information, GStr_MsgCap)
                ' nodTsk stays Nothing here, so the icon change below does not run.
                nodTsk = Nothing
                If GStrSrcTaskName = "" Then


                End If
                If Not nodTsk Is Nothing Then
                  'set domain node icon to ERROR
                  nodTsk.ImageKey = "domainerror"
                  nodTsk.SelectedImageKey = "domainerror"
                End If
              End If
            End If


          End If
        End If
      End If
      System.Windows.Forms.Application.DoEvents()
      If GB_LoadTaskDone = True Then
        Call LoadSelectedScanProfile(Me.strCurrentProfileName, Me.cboScanProfiles)
      End If
    End If
' objArkinfo is released and both cursors are reset on every path through L0, including after a
' logged error.
L0:
    objArkinfo = Nothing
    ' Called with 0 on every exit through L0.
    Hyper_V_Suite_Common.mGlob.LockWindowUpdate(0)
    Cursor.Current = Cursors.Default
    Me.Cursor = Cursors.Default
    Exit Sub
L1:
    WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "Form_Activate")
    Resume L0
  End Sub

  ''' <summary>
  ''' Sets up state before the form is shown. It decides task mode, the domain and the report key,
  ''' reads the stored input option and scan option, loads favourites, and checks the matching
  ''' option button. Activated relies on GB_IsSelected being reset here.
  ''' </summary>
  Private Sub frmSelectHosts_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
    Dim bmp As Bitmap

    ' With no source task name, the result starts as cancelled, so closing without OK reports
    ' cancellation.
    If GStrSrcTaskName = "" Then
      IsCancelled = True
    End If
    GB_IsCancelled = False
    GB_IsSelected = False
    cmdAdd.Enabled = False
    Cursor.Current = Cursors.WaitCursor
    bmp = ImgToolBar.Images.Item("domains")
    Me.Icon = Icon.FromHandle(bmp.GetHicon)
    If GStrSrcTaskName = "" Or GStrSrcTaskName = "ExportPlus" Or GStrSrcTaskName = "PrintPlus" Then
      GB_SelectedSQL = False
    Else
      GB_SelectedSQL = True
    End If
    If GStrSrcTaskName = "" Then
      GStrDomain = strCrntDomain
    End If
    Me.Text = "Scan option for '" & GStrDomain & "'"
    ' ISEmpty decides the report key. The constructor's report name is used when there is no task
    ' name; otherwise the task name itself is the key.
    If ISEmpty(GStrSrcTaskName) = True Then
      strReportPcName = strCrntReportName
    Else
      strReportPcName = GStrSrcTaskName
    End If

    ' The current profile name and type fields are passed in. Activated later uses
    ' strCurrentProfileName to reselect the profile.
    enuRptHostInputOpt = GetReportHostInputOption(strReportPcName, Nothing, False, Me.strCurrentProfileName, enuCurrentProfileType)
    If enuRptHostInputOpt = ReportHostInputOptionEnum.DomainLevelScanOption Then
      GS_ScanOption = GetDomainScanOption(GStrDomain, strReportPcName, "", False)
    Else
      ' Any stored input option other than domain-level is treated as the profile option.
      GS_ScanOption = ScanProfileEnum.scanSelectedScanProfile
    End If
    cmdOK.Enabled = False
    Call SetControls(True)

    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
      LoadFavourites()
    Else
      LoadFavouritesSQL()
    End If
    ' Checking a button can raise CheckedChanged. That handler recomputes GS_ScanOption from the
    ' button's TabIndex and updates the controls.
    If GS_ScanOption = ScanProfileEnum.scanEntireDomain Then
      optScanOption0.Checked = True
    ElseIf GS_ScanOption = ScanProfileEnum.scanSelectedHosts Then
      optScanOption1.Checked = True
    ElseIf GS_ScanOption = ScanProfileEnum.scanSelectedScanProfile Then
      optScanOption2.Checked = True
    End If
    Cursor.Current = Cursors.Default
  End Sub
  ''' <summary>
  ''' Marks a task node with error icons when there is one to mark. Activated calls it when a domain
  ''' yields no servers.
  ''' </summary>
  Private Sub UpdateNodeStatus()
    Dim nodTsk As TreeNode
    nodTsk = Nothing
    If GStrSrcTaskName = "" Then

    End If
    If nodTsk Is Nothing Then Exit Sub
    nodTsk.ImageKey = "domainerror"
    ' GetNodeCount(False) counts only direct children, and only the first child is relabelled and
    ' given the computererror icon.
    If nodTsk.GetNodeCount(False) > 0 Then
      nodTsk.FirstNode.Text = "No Servers/Workstations found"
      nodTsk.FirstNode.ImageKey = "computererror"
    End If
  End Sub
  ''' <summary>
  ''' Each control is enabled only when blnStatus is True and its own option is checked. Remove also
  ''' needs a non-empty list, and Add needs non-blank text. For example, selected-hosts mode with an
  ''' empty list leaves Remove disabled. Focus moves only after Activated has set GB_IsSelected.
  ''' </summary>
  Private Sub SetControls(Optional ByVal blnStatus As Boolean = True)
    lblNote.Enabled = blnStatus And optScanOption0.Checked
    lblCaption.Enabled = blnStatus And optScanOption1.Checked
    txtComputer.Enabled = blnStatus And optScanOption1.Checked
    lstFavourites.Enabled = blnStatus And optScanOption1.Checked
    cmdRemove.Enabled = blnStatus And optScanOption1.Checked And lstFavourites.Items.Count > 0
    cmdBrowse.Enabled = blnStatus And optScanOption1.Checked
    cmdAdd.Enabled = blnStatus And optScanOption1.Checked And Len(Trim(txtComputer.Text)) > 0
    cboScanProfiles.Enabled = blnStatus And optScanOption2.Checked
    cmdNewProfile.Enabled = blnStatus And optScanOption2.Checked
    cmdEditProfile.Enabled = blnStatus And optScanOption2.Checked
    If GB_IsSelected = True Then
      If optScanOption1.Checked Then
        If txtComputer.Enabled = True Then
          txtComputer.Focus()
        End If
      ElseIf optScanOption2.Checked Then
        If cboScanProfiles.Enabled = True Then
          cboScanProfiles.Focus()
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' A close with CloseReason.None marks the result cancelled in non-task mode. e.Cancel is written
  ''' back unchanged, so the close always proceeds.
  ''' </summary>
  Private Sub frmSelectHosts_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    Dim Cancel As Boolean = e.Cancel
    Dim UnloadMode As System.Windows.Forms.CloseReason = e.CloseReason
    If UnloadMode = System.Windows.Forms.CloseReason.None Then
      If GStrSrcTaskName = "" Then
        IsCancelled = True
      End If
    End If
    e.Cancel = Cancel
  End Sub
  ''' <summary>
  ''' Runs for both the button being unchecked and the one being checked; only the checked one acts.
  ''' TabIndex picks the option: 1 is the whole domain, 3 is selected hosts and 10 is a profile.
  ''' Only TabIndex 10 selects profile mode; every other value selects domain-level mode.
  ''' </summary>
  Private Sub optScanOption_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optScanOption2.CheckedChanged, _
                                                   optScanOption1.CheckedChanged, _
                                                   optScanOption0.CheckedChanged

    If eventSender.Checked Then
      Cursor.Current = Cursors.WaitCursor


      Select Case eventSender.TabIndex
        Case 1 : GS_ScanOption = ScanProfileEnum.scanEntireDomain
        Case 3 : GS_ScanOption = ScanProfileEnum.scanSelectedHosts
        Case 10 : GS_ScanOption = ScanProfileEnum.scanSelectedScanProfile
      End Select
      If eventSender.TabIndex = 10 Then
        enuRptHostInputOpt = ReportHostInputOptionEnum.ScanProfile
      Else
        enuRptHostInputOpt = ReportHostInputOptionEnum.DomainLevelScanOption
      End If
      Call SetControls(True)
      HandleCmdOkState()
      Cursor.Current = Cursors.Default
    End If


  End Sub

  ''' <summary>
  ''' Uppercases each typed character by replacing KeyChar, so "h" is entered as "H". Enter (13)
  ''' triggers an add. A resulting code of 0 marks the key as handled.
  ''' </summary>
  Private Sub txtComputer_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtComputer.KeyPress
    Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
    KeyAscii = Asc(UCase(Chr(KeyAscii)))
    If KeyAscii = 13 Then
      cmdAdd_Click(cmdAdd, New System.EventArgs())
    End If
    eventArgs.KeyChar = Chr(KeyAscii)
    If KeyAscii = 0 Then
      eventArgs.Handled = True
    End If
  End Sub

  ''' <summary>
  ''' Only while the OK button is hidden does Enter in a non-blank computer box add the host. Any
  ''' exception here is swallowed.
  ''' </summary>
  Private Sub frmSelectHosts_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    Try
      If cmdOK.Visible = False Then
        If eventArgs.KeyCode = System.Windows.Forms.Keys.Enter Then

          If txtComputer.Focused = True Then
            If Len(Trim(txtComputer.Text)) <> 0 Then
              cmdAdd_Click(cmdAdd, New System.EventArgs())
            End If
          End If
        End If
      End If
    Catch ex As Exception

    End Try
  End Sub
  ''' <summary>
  ''' Keeps Add disabled for blank or whitespace-only text.
  ''' </summary>
  Private Sub txtComputer_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtComputer.TextChanged
    cmdAdd.Enabled = (Len(Trim(txtComputer.Text)) > 0)
  End Sub

  ''' <summary>
  ''' SQL save of the host list. It deletes the domain's rows from the resource-named summary table,
  ''' then the untasked rows from the Info table. Each list entry is written to the Info table
  ''' through cn and, when GB_SelectedSQL is False, to the resource-named table through cn1.
  ''' </summary>
  Private Sub SaveComputerListForDomainSQL(ByVal strDomainName As String)
    On Error GoTo L1
    Dim blnRet As Boolean
    Dim intCount As Integer
    Dim cn As Object
    Dim cn1 As Object
    Dim rs As Object
    Dim strHostName As String
    cn = Nothing
    cn1 = Nothing
    rs = Nothing
    blnRet = False
    Dim bOpenFailed As Boolean = False
    Dim strTableName As String
    Dim strDeleteCriteria As String
    strTableName = String.Empty
    strDeleteCriteria = "LOWER([Domain Name]) = " & LCase(Quotes(GStrDomain))
    ' The table name is the bracketed prefix & "InfotblDomainSummaryHostsList"; it is used both
    ' for the deletion and for the insert recordset.
    Dim strInfoTableName As String = String.Concat("[", ADConnectionManager.GetSQLTablesName(), "InfotblDomainSummaryHostsList]")
    strTableName = GObj_DataHandler.GetTableResName(".")
    Call ZapSQLTable(String.Concat("[", ADConnectionManager.GetSQLTablesName(), strTableName, "tblDomainSummaryHostsList]"), ADConnectionManager.GetSQLDBName(), strDeleteCriteria)
    strDeleteCriteria = strDeleteCriteria & " And TaskName is null"
    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
      Call ZapSQLTable(strInfoTableName, GObj_DataHandler.SingleSQLDbName("."), strDeleteCriteria)
    End If
    If OpenDBConnectionEx(cn, ADConnectionManager.GetSQLDBName()) = True Then
      If OpenDBConnectionEx(cn1, GObj_DataHandler.SingleSQLDbName(".")) = True Then
        If OpenRecordsetEx(cn, rs, "SELECT * FROM " & strInfoTableName & " WHERE 1=2") = True Then
          For intCount = 0 To lstFavourites.Items.Count - 1
            rs.AddNew()
            rs("Domain Name").Value = strDomainName
            ' Same stripping as in the MDB path: "CORP\HOST1" is stored as "HOST1".
            strHostName = Mid(Compatibility.VB6.Support.GetItemString(lstFavourites, intCount), InStr(Compatibility.VB6.Support.GetItemString(lstFavourites, intCount), "\") + 1)
            rs("Host Name").Value = strHostName
            rs.Update()
            If GB_SelectedSQL = False Then
              If cn1.state Then cn1.Execute("Insert into [" & ADConnectionManager.GetSQLTablesName() & strTableName & "tblDomainSummaryHostsList] ([Domain Name],[Host Name]) values (" & Quotes(strDomainName) & "," & Quotes(strHostName) & ")", , adExecuteNoRecords)
            End If

          Next
          Call CloseRecordsetEx(rs)
        End If
        Call CloseDBConnectionEx(cn1)
      End If
      Call CloseDBConnectionEx(cn)
    End If
' As in the MDB version, this cleanup runs after both normal completion and a logged error.
L0:
    Call CloseRecordsetEx(rs)
    Call CloseDBConnectionEx(cn)
    Call CloseDBConnectionEx(cn1)
    Exit Sub
L1:
    WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "SaveComputerListForDomainSQL")
    Resume L0
  End Sub

  ''' <summary>
  ''' SQL counterpart of LoadFavourites. It reads the Info table from the database named by
  ''' GetSQLDBName and uses LOWER for the case-insensitive domain and task matches.
  ''' </summary>
  Private Sub LoadFavouritesSQL()
    Dim rs As Object = Nothing
    Dim cn As Object = Nothing
    Dim strSQL As String
    Dim strTable As String
    strSQL = ""
    strTable = ""
    lstFavourites.Items.Clear()
    If GB_SelectedSQL = False Then
      strTable = "[" & ADConnectionManager.GetSQLTablesName() & "InfotblDomainSummaryHostsList]"
    End If
    strSQL = "Select * from " & strTable & " where LOWER([Domain Name]) = " & LCase(Quotes(GStrDomain))
    Select Case GStrSrcTaskName
      Case "", "ExportPlus", "PrintPlus"
        strSQL = strSQL & " And TaskName is null"
      Case Else
        strSQL = strSQL & " And LOWER(TaskName) = " & LCase(Quotes(GStrSrcTaskName))
    End Select
    If OpenDBConnectionEx(cn, ADConnectionManager.GetSQLDBName()) = True Then
      If OpenRecordsetEx(cn, rs, strSQL) = True Then
        While Not rs.EOF
          lstFavourites.Items.Add(rs("Host Name").Value)
          rs.MoveNext()
        End While
        Call CloseRecordsetEx(rs)
      End If
      Call CloseDBConnectionEx(cn)

    End If

  End Sub

  ''' <summary>
  ''' Shows the scan-profile tip, anchored to the profile combo box.
  ''' </summary>
  Private Sub InfoButton_Click(sender As System.Object, e As System.EventArgs) Handles InfoButton.Click
    ShowTipForComputerProfile(InfoToolTip, cboScanProfiles, cboScanProfiles)
  End Sub
#Region "AutoLoading each server with thier details"
  ''' <summary>
  ''' Records a cancel request from the status updater.
  ''' </summary>
  Private Sub objStatusUpdater_ProcessCancel(ByVal sender As Object, ByVal e As ProcessCancelEventArgs) Handles objStatusUpdater.ProcessCancel
    bCancel = True
  End Sub

  ''' <summary>
  ''' Turns off cancelling and uses a marquee, since the server count is not known in advance. The
  ''' process name selects the work, and exceptions are logged rather than raised.
  ''' </summary>
  Private Sub objStatusUpdater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles objStatusUpdater.ProcessStart
    objStatusUpdater.CanCancel = False
    objStatusUpdater.MarqueeStyle = True
    Try
      Select Case e.ProcessName
        Case "LoadServers"
          LoadServers()
      End Select
    Catch ex As Exception
      WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "objStatusUpdater_ProcessStart")
    End Try
  End Sub
  ''' <summary>
  ''' Refreshes the stored Active Directory servers for GStrDomain. The domain's existing rows are
  ''' cleared, then the computers are fetched into dicServers and saved twice: once to the main list
  ''' and once to the resource database with its table prefix. It returns dicServers, or Nothing
  ''' after a logged exception.
  ''' </summary>
  Public Function LoadServers() As Dictionary(Of String, String)
    Try
      objStatusUpdater.OnProcessStatusUpdate("Collecting server list for '" & GStrDomain & "' Domain...")
      If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
        Zap("tblADServers", CurrentPath("HyperVMain.lst", True), "[Domain Name]=" & Quotes(GStrDomain))
      ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
        ' The SQL table name is the bracketed prefix & "MainDBtblADServers", matching the name
        ' Activated queries in Active Directory mode.
        ZapSQLTable("[" & ADConnectionManager.GetSQLTablesName() & "MainDBtblADServers]", ADConnectionManager.GetSQLDBName(), "[Domain Name]=" & Quotes(GStrDomain))
      End If
      ADConnectionManager.StoredADComputersForDomain(GStrDomain, dicServers)
      ADConnectionManager.SaveADComputerListToDB(GStrDomain, dicServers)

      Dim SerTableName As String = String.Empty
      If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
        ' The table prefix is only computed for SQL; under MDB an empty prefix is passed.
        SerTableName = GetSQLTablesPrefixName(GObj_DataHandler.GStr_Resource, GObj_DataHandler.Gstr_TableTimeStamp)
      End If
      ADConnectionManager.SaveADComputersInDomainToDB(GStrDomain, IIf(ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB, GObj_DataHandler.DbName(GObj_DataHandler.GStr_Resource), GObj_DataHandler.SingleSQLDbName(GObj_DataHandler.GStr_Resource)), SerTableName, dicServers)
      Return dicServers
    Catch ex As Exception
      WriteToLog(Err.Number, Err.Description, M_STR_MODULE_NAME, "LoadServers")
    End Try
  End Function
#End Region

End Class
End Namespace
