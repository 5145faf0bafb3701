' Collects a domain name and either the current logon or an explicit user name and password,
' checks them, and binds to the directory through ADConnectionManager. Clicking OK validates the
' input and then opens a modal ProcessingDlg with this form as its data collector. PrepareReport
' and ConnectToServerWithUpdater then report progress through that dialog while they bind, save
' the profile, make sure the settings file exists and record the connection. The form closes with
' OK only after the connection record is saved. When ConnectInfo is in Edit mode, the form fills
' in and locks the domain and reloads the stored user and password.
Imports Pelvera.Windows.Application.UI

Public Class frmEnumeration

#Region " Windows Form Designer generated code "
    ''Form Descriptions
    Public Const DESCRIPTION As String = "Specify a Domain name to retrieve computers present in domain. Clear the 'Log on using current user' checkbox to specify alternate credentials for connecting to the domain."
    Public Const HEADER As String = " The Directory Server name will be used to retrieve servers present in domain. Select or enter domain name, user account to connect to the directory server."

    Public Const MODULE_NAME As String = "HyperVManagementSuite-Main-frmEnumeration"
    ''' <summary>
    ''' Its UpdaterUI is passed to MakeBinding and SaveInConnectionTable, and its ProcessStart event
    ''' can also start the connection when the process is named "MakeConnection".
    ''' </summary>
    Private WithEvents Updater As New ProcessStatusUpdater(False)
    ''' <summary>
    ''' Holds the value set through OperationMode, but the handlers here test
    ''' ConnectInfo.OperationMode against Mode, not this field.
    ''' </summary>
    Dim fmode As Int32
    ''' <summary>
    ''' Filled by AddNewRowToGrid and set from outside through HideGrid; cells 0, 1 and 2 hold
    ''' domain, user name and password.
    ''' </summary>
    Dim mDGV_ConnectionDetails As DataGridView
    Private mConnectionInfoSet As ConnectionSelInfo
    Dim m_totalDomains As String = String.Empty
    ''' <summary>
    ''' Created again on every successful OK click; PrepareReport and ConnectToServerWithUpdater
    ''' call SetReportDescription on it, so they need this object to be set first.
    ''' </summary>
    Private WithEvents objProcessingDlg As ProcessingDlg
    'PURPOSE: For holding the client window handle.
    Private _mClientWndHandle As Int32
    ''' <summary>
    ''' Create is 0 and Edit is 1; these are compared with ConnectInfo.OperationMode to choose
    ''' between prefilled and blank behaviour.
    ''' </summary>
    Public Enum Mode
        Create
        Edit
    End Enum

#End Region
    Public Property mClientWndHandle() As Int32
        Get
            mClientWndHandle = _mClientWndHandle
        End Get
        Set(ByVal value As Int32)
            _mClientWndHandle = value
        End Set
    End Property

    ''Domain Selection
    Property DomainToProcess() As String
        Get
            Return m_totalDomains
        End Get
        Set(ByVal Value As String)
            m_totalDomains = Value
        End Set
    End Property
    ''' <summary>
    ''' When Nothing, Load and the handlers act as in Create mode; when in Edit mode it provides the
    ''' domain, user name, store flag and Connect flag used to prefill the form.
    ''' </summary>
    Property ConnectInfo() As ConnectionSelInfo
        Get
            Return mConnectionInfoSet
        End Get
        Set(ByVal Value As ConnectionSelInfo)
            mConnectionInfoSet = Value
        End Set
    End Property

    Property OperationMode() As Int32
        Get
            Return fmode
        End Get
        Set(ByVal Value As Int32)
            fmode = Value
        End Set
    End Property
    Property HideGrid() As DataGridView
        Get
            Return mDGV_ConnectionDetails
        End Get
        Set(ByVal Value As DataGridView)
            mDGV_ConnectionDetails = Value
        End Set
    End Property
    ''' <summary>
    ''' Order matters: credential controls are enabled or disabled first, the store checkbox is set
    ''' to its default, and only then does the Edit prefill run, so its values override those
    ''' defaults.
    ''' </summary>
    Private Sub frmEnumeration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set the form description
        lblDescription.Text = DESCRIPTION

        LoadExistingProfiles(cboUserName)

        ' The handler is called directly because CheckedChanged does not fire when the designer
        ' value stays unchanged, so the enabled state would otherwise not match the checkbox.
        chkConnectas_CheckedChanged(sender, New EventArgs)
        'Must set to true
        chkStoreApplet.Checked = True
        If ConnectInfo IsNot Nothing Then
            If ConnectInfo.OperationMode = Mode.Edit Then
                MakeEditSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index 0 is always the placeholder, and the AD domains are added after it; selecting index 0
    ''' leaves the placeholder showing. If the AD call throws, the error is logged and the combo
    ''' keeps only the placeholder.
    ''' </summary>
    Public Sub LoadDomains(ByRef objCombo As ComboBox)
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------" & "SELECT A DOMAIN" & "------")
            Call ADConnectionManager.GetDomainsComboAD(objCombo, True, False, "", False)
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomains")
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Null and empty entries are skipped; for example, {"dc1", "", Nothing} adds one controller
    ''' after the placeholder. A Nothing list throws inside the loop after the placeholder is added,
    ''' and the error is logged.
    ''' </summary>
    Public Sub LoadDomainControllers(ByRef objCombo As ComboBox, ByVal Dclist As List(Of String))
        Dim DC As String
        Try
            objCombo.Items.Clear()
            objCombo.Items.Add("------" & "SELECT A DOMAIN CONTROLLER" & "------")

            For Each DC In Dclist
                If Not String.IsNullOrEmpty(DC) Then
                    objCombo.Items.Add(DC)
                End If
            Next

            ' After the placeholder is added the count is at least 1, so the placeholder becomes
            ' the selection.
            If objCombo.Items.Count > 0 Then
                objCombo.SelectedIndex = 0
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadDomainControllers")
        Finally
        End Try
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdRefresh_Click")
        End Try
    End Sub

    Private Sub OptDomainName_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OptDomainName_CheckedChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Checked means connect as the logged-on user, so the explicit user, password and store
    ''' controls are disabled; unchecking turns them back on.
    ''' </summary>
    Private Sub chkConnectas_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkConnectas.CheckedChanged
        ' When the check changes the look of the form changes
        Try
            'The following code can be used to make the password field disabled---------------
            cboUserName.Enabled = IIf(chkConnectas.Checked, False, True)
            txtPassword.Enabled = IIf(chkConnectas.Checked, False, True)
            chkStoreApplet.Enabled = IIf(chkConnectas.Checked, False, True)
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkConnectas_CheckedChanged")
        End Try
    End Sub

    ''' <summary>
    ''' The processing dialog opens only after validation passes, and it is modal, so this handler
    ''' returns only after that dialog closes.
    ''' </summary>
    Private Sub cmkOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Try
            If ValidateConnectionDetails() Then
                objProcessingDlg = New ProcessingDlg
                Dim objMultiProgressDlg As New clsMultiProgressDlg
                objProcessingDlg.ProgressDialog = objMultiProgressDlg
                ' Gives the processing dialog a reference back to this form, whose public methods
                ' such as PrepareReport do the work.
                objProcessingDlg.DataCollectorObject = Me
                objProcessingDlg.IsScheduleMode = IIf(mClientWndHandle = 0, True, False)
                objProcessingDlg.CancelButtonEnabled = False
                objProcessingDlg.ShowDialog()
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmkOK_Click")
        End Try
    End Sub

    ''' <summary>
    ''' Any error in the status calls is logged by the L1 handler, and Resume L0 then sets the
    ''' cursor and exits. Errors inside ConnectToServerWithUpdater are caught there, so CloseDialog
    ''' still runs after a failed connection.
    ''' </summary>
    Public Sub PrepareReport()
        On Error GoTo L1

        objProcessingDlg.SetReportDescription("Preparing...")
        Cursor.Current = Cursors.Default

        ConnectToServerWithUpdater()

        objProcessingDlg.CloseDialog()
L0:
        Cursor.Current = Cursors.WaitCursor
        Exit Sub

L1:
        Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "PrepareReport")
        Resume L0
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Password lookup order: first a saved profile found by the typed user name, then the
    ''' temporary profile table row for the domain, where column 2 holds the password. The box is
    ''' cleared first, so switching to a user with no stored password leaves it empty.
    ''' </summary>
    Private Sub cboUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboUserName.SelectedIndexChanged
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.Text.ToString)
                    ElseIf (ADConnectionManager.TempProfileTable.Rows.Count > 0) Then
                        Dim tempRow As DataRow
                        tempRow = Nothing
                        If Not ConnectInfo Is Nothing AndAlso (ConnectInfo.OperationMode = Mode.Edit) Then
                            ' In Edit mode the key is the domain from ConnectInfo, because the
                            ' domain box may be locked to that value; Rows.Find returns Nothing
                            ' when no row matches.
                            tempRow = ADConnectionManager.TempProfileTable.Rows.Find(ConnectInfo.DomainName)
                        Else
                            tempRow = ADConnectionManager.TempProfileTable.Rows.Find(txtDomainName.Text.Trim())
                        End If
                        If Not tempRow Is Nothing Then
                            txtPassword.Text = tempRow.Item(2).ToString
                        End If
                    End If ''if(profile exists)
                End If
            End If '' if comboitems count >0
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboUserName_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Requires a non-blank domain and then the credential checks, and shows a tip on the first
    ''' failure. If an exception occurs the function returns False, which stops cmkOK_Click from
    ''' opening the processing dialog.
    ''' </summary>
    Private Function ValidateConnectionDetails() As Boolean
        ValidateConnectionDetails = False
        Try

            'DRAW THE TOOL TIP FOR ERROR CONDITIONS
            If String.IsNullOrEmpty(txtDomainName.Text.Trim.ToString) Then
                ShowTip(StatusTip, "Enter a domain name.", txtDomainName, GStr_MsgCap, ToolTipIcon.Info)
                ValidateConnectionDetails = False
                Exit Function
            Else
                ValidateConnectionDetails = True
            End If
            If (ValidateContextDetails) Then
                ValidateConnectionDetails = True 'passed
            Else
                ValidateConnectionDetails = False
            End If


        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateConnectionDetails")
        End Try
    End Function

    ''' <summary>
    ''' Always True when the current-logon box is checked. Otherwise it needs a non-blank user name
    ''' that passes IsValidAccountName and a password that is not blank after trimming; for example,
    ''' "CORP\admin" with a password of three spaces fails the password check.
    ''' </summary>
    Public Function ValidateContextDetails() As Boolean
        ValidateContextDetails = False
        Try


            If chkConnectas.Checked = False Then

                If String.IsNullOrEmpty(cboUserName.Text.Trim.ToString) Then
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, GStr_MsgCap, ToolTipIcon.Info)
                    ValidateContextDetails = False
                    Exit Function
                End If

                If Not IsValidAccountName(cboUserName.Text.Trim.ToString) Then
                    ValidateContextDetails = False
                    ShowTip(StatusTip, "Enter a valid user name in domain\username format.", cboUserName, GStr_MsgCap, ToolTipIcon.Info)
                    Exit Function
                Else
                    ValidateContextDetails = True
                    ''If a username is supplied then check if the pwd is present
                    If String.IsNullOrEmpty(txtPassword.Text.Trim.ToString) Then
                        ShowTip(StatusTip, "Password field cannot be empty.", txtPassword, GStr_MsgCap, ToolTipIcon.Info)
                        ValidateContextDetails = False
                        Exit Function
                    Else
                        ValidateContextDetails = True
                    End If
                End If

            Else
                ValidateContextDetails = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateContextDetails")
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the file exists by writing an empty DataSet named CONNECTIONPROFILE when it is
    ''' missing. Returns True when the file already exists or the write succeeds, and False when the
    ''' write throws.
    ''' </summary>
    Private Function CheckandCreateConnectionSettings(ByVal FileName As String, ByVal DomainName As String, ByVal ProcessStatus As Int32, ByVal MakeConnect As Boolean, ByVal UserName As String, ByVal StoreApplet As Boolean, ByVal ConnectionStatus As String) As Boolean
        Dim dsConnection As New DataSet("CONNECTIONPROFILE")
        Dim bSuccess As Boolean = False
        Try
            If System.IO.File.Exists(FileName) = False Then
                ' Create the xml File

                dsConnection.WriteXml(FileName)
                bSuccess = True
            Else
                bSuccess = True
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "CheckandCreateConnectionSettings")
        Finally
            dsConnection = Nothing
        End Try
        CheckandCreateConnectionSettings = bSuccess
    End Function

    ''' <summary>
    ''' Disables detect-and-select and, unless SelectDomain is set, shows the stored domain as
    ''' read-only. Explicit credentials are restored only when ConnectInfo.Connect is False.
    ''' </summary>
    Public Sub MakeEditSelection()
        Dim bIsContextLoaded As Boolean = False

        Try
            If ConnectInfo.OperationMode = Mode.Edit Then

                cmdDetectandSelect.Enabled = False
                If ConnectInfo.SelectDomain Then
                Else
                    txtDomainName.Text = ConnectInfo.DomainName
                    txtDomainName.ReadOnly = True
                End If

                If bIsContextLoaded Then
                    InvalidateEditSelection(True)
                Else
                    InvalidateEditSelection(False)
                End If

                ''Populate the controls
                If Not ConnectInfo.Connect Then
                    ' Unchecking raises chkConnectas_CheckedChanged, which enables the user,
                    ' password and store controls before they are filled below.
                    chkConnectas.Checked = False
                    cboUserName.Text = ConnectInfo.UserName
                    chkStoreApplet.Checked = ConnectInfo.StoreApplet
                    ' Runs after cboUserName.Text is set, so the password lookup uses the stored
                    ' user name.
                    LoadEditPassword()

                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "MakeEditSelection")
        End Try
    End Sub

    ''PURPOSE: To add the new user name,domain name and password row to the grid
    Public Sub AddNewRowToGrid(ByVal DomainName As String, ByVal UserName As String, ByVal Password As String)
        Dim iFound As Integer = 0
        Try
            ' Rows.Add returns the index of the new row, and that index is used to fill cells by
            ' position.
            iFound = mDGV_ConnectionDetails.Rows.Add()
            mDGV_ConnectionDetails.Rows.Item(iFound).Cells(0).Value = DomainName
            mDGV_ConnectionDetails.Rows.Item(iFound).Cells(1).Value = UserName
            mDGV_ConnectionDetails.Rows.Item(iFound).Cells(2).Value = Password

            mDGV_ConnectionDetails.Update()
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "AddNewRowToGrid")
        End Try
    End Sub

    Private Sub cboDomainList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cboDomainList_SelectedIndexChanged")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the credentials, binds, saves a profile where needed, makes sure the settings file
    ''' exists, and records the connection. With the current-logon box checked, it uses My.User.Name
    ''' and the password from DefaultNetworkCredentials; otherwise it uses the typed, trimmed
    ''' values.
    ''' </summary>
    Public Sub ConnectToServerWithUpdater()
        Dim strDomainName As String = String.Empty
        Dim ProcessStat As Integer = 0
        Dim bMakeConnect As Boolean = False
        Dim strServerLogOnUserName As String = String.Empty
        Dim bStoremyapplet As Boolean = False
        Dim strConnectionStatus As String = String.Empty
        Dim strServerLogOnPassword As String = String.Empty
        Dim strForestName As String = String.Empty

        Try
            objProcessingDlg.SetReportDescription("Initializing connection...")

            objProcessingDlg.SetReportDescription("Validating...")

            strDomainName = txtDomainName.Text.Trim()
            If chkConnectas.Checked Then
                bMakeConnect = True
                strServerLogOnUserName = My.User.Name
            Else
                bMakeConnect = False
                strServerLogOnUserName = cboUserName.Text.Trim().ToString
            End If
            If chkStoreApplet.Checked Then
                bStoremyapplet = True
            Else
                bStoremyapplet = False
            End If
            ' Stays "Not Connected" unless MakeBinding succeeds; in either case this status value
            ' is passed on with the connection details.
            strConnectionStatus = "Not Connected"
            If bMakeConnect Then
                strServerLogOnPassword = System.Net.CredentialCache.DefaultNetworkCredentials.Password
            Else
                strServerLogOnPassword = txtPassword.Text.Trim()
            End If
            objProcessingDlg.SetReportDescription("Contacting domain:" & Space(1) & strDomainName)
            ' strForestName is passed in empty and then handed on to SaveInConnectionTable;
            ' nothing after this runs if the binding fails.
            If ADConnectionManager.MakeBinding(strDomainName, strServerLogOnUserName, strServerLogOnPassword, bMakeConnect, Updater.UpdaterUI, strForestName) Then
                strConnectionStatus = "Connected"
                ' A profile is written when the store box is checked, or when a profile for this
                ' user already exists so its password is refreshed. In both cases the domain's
                ' temporary-table entry is removed; with an empty password neither branch runs.
                If (bStoremyapplet And Not String.IsNullOrEmpty(strServerLogOnPassword)) Then
                    'CALLING THE ROUTINE TO ADD THE USER NAME TO THE SAVED PASSWORD ENTRY
                    'ADD THE PROFILE TO MICROSOFT VAULT
                    ProfileManagment.AddProfile(strServerLogOnUserName, strServerLogOnPassword)
                    'CALLED THE SUB-ROUTINE TO REMOVE THE TEMPORARY TABLE ENTRY
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)
                ElseIf (Not String.IsNullOrEmpty(strServerLogOnPassword) AndAlso ProfileManagment.IsProfileExists(strServerLogOnUserName)) Then
                    'CALLING THE ROUTINE TO ADD THE USER NAME TO THE SAVED PASSWORD ENTRY
                    'ADD THE PROFILE TO MICROSOFT VAULT
                    ProfileManagment.AddProfile(strServerLogOnUserName, strServerLogOnPassword)
                    'CALLED THE SUB-ROUTINE TO REMOVE THE TEMPORARY TABLE ENTRY
                    ADConnectionManager.RemoveEntryFromTempTable(strDomainName)

                End If
                objProcessingDlg.SetReportDescription("Saving connection details....")
                ' The file is ConnectionDetails.xml in the path returned by CurrentPath for
                ' "Settings"; the connection is recorded only if that file exists or can be
                ' created.
                If CheckandCreateConnectionSettings(System.IO.Path.Combine(CurrentPath("Settings", True), "ConnectionDetails.xml"), strDomainName, ProcessStat, bMakeConnect, strServerLogOnUserName, bStoremyapplet, strConnectionStatus) Then
                    'CALLED TO ADD A ROW TO THE CONNECTION TABLE
                    Dim blnEdit As Boolean = False
                    ' blnEdit is True only when ConnectInfo exists and is in Edit mode, and that
                    ' flag is passed to SaveInConnectionTable.
                    If Not ConnectInfo Is Nothing Then
                        If ConnectInfo.OperationMode = Mode.Edit Then
                            blnEdit = True
                        End If
                    End If

                    If (ADConnectionManager.SaveInConnectionTable(Updater.UpdaterUI, strDomainName, strForestName, ProcessStat, bMakeConnect, strServerLogOnUserName, bStoremyapplet, strConnectionStatus, strServerLogOnPassword, blnEdit)) Then
                        ' The form closes with OK only after the connection record is saved; on
                        ' any earlier failure it stays open with its inputs.
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Me.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ConnectToServerWithUpdater")
        End Try
    End Sub


    ''' <summary>
    ''' Switches the shared updater to a marquee progress bar for any process; only a process named
    ''' "MakeConnection" also starts the connection.
    ''' </summary>
    Private Sub Updater_ProcessStart(ByVal sender As Object, ByVal e As ProcessStartEventArgs) Handles Updater.ProcessStart
        Updater.MarqueeStyle = True
        Updater.ShowProgressBar = True
        Dim lProcessName As String = e.ProcessName
        Select Case lProcessName
            Case "MakeConnection"
                ConnectToServerWithUpdater()
        End Select

    End Sub


    ''PURPOSE: Load the Password depending on the Profile name .

    Public Sub LoadEditPassword()
        Dim row As DataRow
        Try
            If cboUserName.Items.Count > 0 Then
                txtPassword.Clear()
                If Not String.IsNullOrEmpty(cboUserName.Text.ToString) Then
                    If ProfileManagment.IsProfileExists(cboUserName.Text.ToString) Then
                        txtPassword.Text = ProfileManagment.GetPasswordForProfile(cboUserName.SelectedItem.ToString)
                    ElseIf (ADConnectionManager.TempProfileTable.Rows.Count > 0) Then
                        row = Nothing
                        If ConnectInfo.OperationMode = Mode.Edit Then
                            row = ADConnectionManager.TempProfileTable.Rows.Find(ConnectInfo.DomainName)
                        Else
                            row = ADConnectionManager.TempProfileTable.Rows.Find(txtDomainName.Text.Trim())
                        End If
                        If Not row Is Nothing Then
                            txtPassword.Text = row.Item(2).ToString
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadEditPassword")
        End Try

    End Sub

    ''' <summary>
    ''' Only enables or disables the domain label; MakeEditSelection calls it with False.
    ''' </summary>
    Public Sub InvalidateEditSelection(ByVal isEnabled As Boolean)
        Try
            lblDomainName.Enabled = isEnabled

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "InvalidateEditSelection")
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox2.Click

    End Sub

    ''' <summary>
    ''' Shows the session-only warning only when ConnectInfo exists, is not in Edit mode, and the
    ''' box was just unchecked.
    ''' </summary>
    Private Sub chkStoreApplet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStoreApplet.CheckedChanged
        Try
            If Not ConnectInfo Is Nothing AndAlso Not ConnectInfo.OperationMode = Mode.Edit Then
                If Not chkStoreApplet.Checked Then
                    MessageBox.Show("Connection will be valid only for the current session.")
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkStoreApplet_CheckedChanged")
        End Try
    End Sub

    Private Sub cmdDetectandSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDetectandSelect.Click
        Dim detectResult As System.Windows.Forms.DialogResult

        Try
            If detectResult = System.Windows.Forms.DialogResult.OK Then
                'Close the form once the domain and DC has been selected
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "cmdDetectandSelect_Click")
        End Try
    End Sub

    Private Sub chkDefaultDC_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, MODULE_NAME, "chkDefaultDC_CheckedChanged")
        End Try
    End Sub


    Private Sub cboDomainController_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub


End Class
