' A Windows Forms dialog that creates or edits one host-computer scan profile, of one of four
' kinds. The kinds are computers typed or browsed into a list, a set of Windows versions
' optionally limited to chosen domains, or a computer-name or IP-address list imported from a text
' file. The caller sets ProfileObject, creationDisposition, ProfileName, AppPath and
' ErrorLogFileName before showing it. Load builds a ComputerScanner and empties the cached domain
' and server tables, and the first Activated event fills the controls from the saved profile in
' edit mode. The import buttons fill the shared m_cImportedComputers through
' ScanProfile.ImportData. OK runs ValidateProfileData, PrepareProfileData and SaveProfileByType in
' that order, then reports the outcome through the profile object's DialogResult.
Option Explicit On

Imports System.DirectoryServices.ActiveDirectory
Imports HyperVSuiteDomainScanner
Imports Hyper_V_Suite_Common

Namespace App
Friend Class ScanProfileForm
    Inherits System.Windows.Forms.Form

    Private Const BANNER_TEXT As String = "You can specify a computer list by using either the Import option or by selecting computers from the network. Or you may select specific versions of Windows."
    Private Const COMPUTER_LIST_NOTE As String = "Note: The file should contain computer names in the format 'Domain\Computer' with each entry in a separate line."
    Private Const IP_ADDRESS_LIST_NOTE As String = "Note: The file  should contain valid IP addresses with each entry in a separate line."
    ''' <summary>
    ''' The OPT_ values index both the optProfileType option array and the fraProfileCriteria frame
    ''' array, so option n always shows frame n when it is checked (see
    ''' optProfileType_CheckedChanged).
    ''' </summary>
    Private Const OPT_SELECT_COMPUTERS As Short = 0
    Private Const OPT_OS_VERSIONS As Short = 1
    Private Const OPT_IMPORT_COMPUTERS As Short = 2
    Private Const OPT_IMPORT_IP_ADDRESSES As Short = 3
    Private Const FORM_SELECT_DOMAINS As Short = 0
    Private Const FORM_SAMPLE_FILE As Short = 1
    ''' <summary>
    ''' Module label written into every log entry this form's handlers make.
    ''' </summary>
    Private Const MODULE_NAME As String = "frmScanProfile"
    Private Const MaxProfileNameLength As Short = 8
    ''' <summary>
    ''' The CharacterStart_ codes are the punctuation keystrokes txtProfileName_KeyPress lets
    ''' through, besides backspace, digits and letters.
    ''' </summary>
    Private Const CharacterStart_Space As Short = 32 ' ' '
    Private Const CharacterStart_OpenRoundBracket As Short = 40 ' '('
    Private Const CharacterStart_CloseRoundBracket As Short = 41 ' ')'
    Private Const CharacterStart_OpenSquareBracket As Short = 91 ' '['
    Private Const CharacterStart_CloseSquareBracket As Short = 93 ' ']'
    Private Const CharacterStart_HyphenMinus As Short = 45 ' '-'
    Private Const CharacterStart_LowLine As Short = 95 ' '_'

    ''' <summary>
    ''' Create or edit mode. It decides the window title, whether the name box is editable, whether
    ''' OK checks for a duplicate name and whether Activated loads saved settings.
    ''' </summary>
    Private m_eConnectionMode As HyperVSuiteDomainScanner.ScanProfile.ScanProfileCreationDispositionEnum
    Private m_ProfileObject As HyperVSuiteDomainScanner.ScanProfile
    Private mlLogFile As String
    Private m_sAppPath As String
    ''' <summary>
    ''' Activated fires whenever the form regains focus. Load sets this False and the first
    ''' Activated sets it True, so saved settings are loaded once and later activations do not
    ''' overwrite the user's edits.
    ''' </summary>
    Private m_bActivated As Boolean
    Private m_sProfileName As String
    ''' <summary>
    ''' Only bit 0 (value 1) is read: when set, cmdAdd_Click pings the host and checks its domain
    ''' before adding it. When clear, any well-formed Domain\Computer name is added with no network
    ''' lookups.
    ''' </summary>
    Private m_hFlags As Integer
    ''' <summary>
    ''' Created in Load with the form's app path, log file and profile object. Reads and refreshes
    ''' the cached domain and server tables. Released in FormClosed.
    ''' </summary>
    Private m_objScanner As ComputerScanner
    ''' <summary>
    ''' Late-bound results container, created as ImportResults on the first import and reused by
    ''' later imports. Its TotalItemsCount and ErrorItemsCount drive EnableControls and
    ''' ValidateProfileData. It is emptied after a successful save and dropped on close.
    ''' </summary>
    Private m_cImportedComputers As Object
    ''' <summary>
    ''' The profile type whose import filled m_cImportedComputers. Validation takes the list only for
    ''' that type, so one option's import is not saved under the other.
    ''' </summary>
    Private m_eImportedType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum

    ''' <summary>
    ''' Acts only when one of the two import options is checked, and then only on that option's
    ''' buttons. Import is enabled when the file box holds non-blank text. Verify is enabled when an
    ''' import result exists and holds at least one item, errors included. With any other option
    ''' checked, the buttons keep their state.
    ''' </summary>
    Private Sub EnableControls()
        If _optProfileType_2.Checked Then
            If Not mGlob.ISEmpty(Trim(txtComputerListFileName.Text)) Then
                _cmdImportEntries_0.Enabled = True
            Else
                _cmdImportEntries_0.Enabled = False
            End If
            If m_cImportedComputers IsNot Nothing Then
                If m_cImportedComputers.TotalItemsCount > 0 Then
                    _cmdVerifyImportedList_0.Enabled = True
                Else
                    _cmdVerifyImportedList_0.Enabled = False
                End If
            Else
                _cmdVerifyImportedList_0.Enabled = False
            End If
        ElseIf _optProfileType_3.Checked Then
            If Not mGlob.ISEmpty(Trim(txtIPAddressListFileName.Text)) Then
                _cmdImportEntries_1.Enabled = True
            Else
                _cmdImportEntries_1.Enabled = False
            End If
            If m_cImportedComputers IsNot Nothing Then
                If m_cImportedComputers.TotalItemsCount > 0 Then
                    _cmdVerifyImportedList_1.Enabled = True
                Else
                    _cmdVerifyImportedList_1.Enabled = False
                End If
            Else
                _cmdVerifyImportedList_1.Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared handler for the import button array. The profile type and file come from whichever
    ''' import option is checked, not from the button index. If neither import option is checked,
    ''' lProfileType keeps its default and the file name stays empty.
    ''' </summary>
    Private Sub cmdImportEntries_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim Index As Short = cmdImportEntries.GetIndex(eventSender)
        On Error GoTo ErrorHandler
        Dim sMsg As String
        Dim sImportFile As String = ""
        sMsg = ""
        Dim sProfileName As String = Trim(txtProfileName.Text)
        If optProfileType(OPT_IMPORT_COMPUTERS).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
            sImportFile = Trim(txtComputerListFileName.Text)
        ElseIf optProfileType(OPT_IMPORT_IP_ADDRESSES).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
            sImportFile = Trim(txtIPAddressListFileName.Text)
        End If
        ' Creating the container only when absent means a second import refills the same object
        ' rather than a fresh one.
        If m_cImportedComputers Is Nothing Then
            m_cImportedComputers = New ImportResults
        End If
        ' On success the type is recorded, so that ValidateProfileData accepts this list only
        ' under the same option. Any rejected entries open the verify dialog so the user can see
        ' them.
        If m_ProfileObject.ImportData(sProfileName, lProfileType, m_cImportedComputers, ScanConstants.ImportDataSource.ImportDataFromTextFile, sImportFile) Then
            m_eImportedType = lProfileType
            EnableControls()
            If m_cImportedComputers.ErrorItemsCount = 0 Then
                MsgBox("Imported successfully.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
            Else
                MsgBox("Few errrors were encountered during the import process.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
                _cmdVerifyImportedList_0_Click(cmdVerifyImportedList(Index), New System.EventArgs())
            End If
        Else
            If lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                sMsg = "Unable to import IP addresses. "
            ElseIf lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Then
                sMsg = "Unable to import computer list. "
            End If
            sMsg = sMsg & "The file is either invalid or does not contain valid entries."
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        End If
' Both the normal path and the error path end here, so the buttons are refreshed and the cursor
' reset either way. The error path writes to the log only when a log file name is set.
CleanUp:
        EnableControls()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Exit Sub
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "cmdImportEntries_Click", Nothing)
        End If
        Resume CleanUp
    End Sub
    ''' <summary>
    ''' Edit mode: reloads the entries stored with a saved imported profile. The source is the saved
    ''' profile store (SavedProfiles.dat for the Access back end, the SQL database otherwise), not the
    ''' original text file.
    ''' </summary>
    Private Function LoadImportedList() As Boolean
        ' Picks the type and file box from the checked option the same way the import handlers do,
        ' but reads the entries from the saved-profile store named in the existing comment.
        Dim bSuccess As Boolean
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim sImportFile As String
        Dim sProfileName As String = Trim(txtProfileName.Text)
        If optProfileType(OPT_IMPORT_COMPUTERS).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
            sImportFile = Trim(txtComputerListFileName.Text)
        ElseIf optProfileType(OPT_IMPORT_IP_ADDRESSES).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
            sImportFile = Trim(txtIPAddressListFileName.Text)
        End If
        If m_cImportedComputers Is Nothing Then
            m_cImportedComputers = New ImportResults
        End If
        bSuccess = m_ProfileObject.ImportData(sProfileName, lProfileType, m_cImportedComputers, 0, IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("SavedProfiles.dat", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()))
        ' Recording the type on success lets OK save an edited imported profile without a fresh
        ' import. On failure, the Activated handler shows "Unable to load imported list."
        If bSuccess Then m_eImportedType = lProfileType
        LoadImportedList = bSuccess
    End Function

    ''' <summary>
    ''' Only bit 0 is read, in cmdAdd_Click, where it turns on the ping and domain checks.
    ''' </summary>
    Public Property Flags() As Integer
        Get
            Flags = m_hFlags
        End Get
        Set(ByVal Value As Integer)
            m_hFlags = Value
        End Set
    End Property
    ''' <summary>
    ''' When empty, most handlers skip logging. The value is also handed to the scanner, the browse
    ''' form and the import dialog.
    ''' </summary>
    Public Property ErrorLogFileName() As String
        Get
            ErrorLogFileName = mlLogFile
        End Get
        Set(ByVal Value As String)
            mlLogFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Must be set before the form loads, because Load, Cancel, OK, the import handlers and
    ''' Activated all call into it directly.
    ''' </summary>
    Public WriteOnly Property ProfileObject() As HyperVSuiteDomainScanner.ScanProfile
        Set(ByVal Value As HyperVSuiteDomainScanner.ScanProfile)
            m_ProfileObject = Value
        End Set
    End Property
    ''' <summary>
    ''' Set before showing the form. It is read in Load, Activated and OK, and in edit mode it also
    ''' triggers the duplicate-name skip and the read-only name box.
    ''' </summary>
    Public Property creationDisposition() As HyperVSuiteDomainScanner.ScanProfile.ScanProfileCreationDispositionEnum
        Get
            creationDisposition = m_eConnectionMode
        End Get
        Set(ByVal Value As HyperVSuiteDomainScanner.ScanProfile.ScanProfileCreationDispositionEnum)
            m_eConnectionMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied into the scanner at Load and passed to the browse and import dialogs.
    ''' </summary>
    Public Property AppPath() As String
        Get
            AppPath = m_sAppPath
        End Get
        Set(ByVal Value As String)
            m_sAppPath = Value
        End Set
    End Property
    ''' <summary>
    ''' In edit mode this names the profile that Activated loads and appears in the title. The name
    ''' that gets saved is always read from txtProfileName.
    ''' </summary>
    Public Property ProfileName() As String
        Get
            ProfileName = m_sProfileName
        End Get
        Set(ByVal Value As String)
            m_sProfileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 fills the computer-list box and index 1 fills the IP-address box. Resetting FileName
    ''' before showing the dialog means a cancelled dialog leaves it empty, so the empty check exits
    ''' without touching either box.
    ''' </summary>
    Private Sub cmdBrowseFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim Index As Short = cmdBrowseFile.GetIndex(eventSender)
        Dim sFileName As String
        dlgOpenOpen.Title = "Select File"
        dlgOpenOpen.Filter = "Text Documents (*.txt)| *.txt"
        dlgOpenOpen.CheckFileExists = True
        dlgOpenOpen.CheckPathExists = True
        dlgOpenOpen.FileName = vbNullString
        dlgOpenOpen.ShowDialog()
        sFileName = Trim(dlgOpenOpen.FileName)
        If mGlob.ISEmpty(sFileName) Then
            Exit Sub
        End If
        If Index = 0 Then
            Me.txtComputerListFileName.Text = sFileName
        ElseIf Index = 1 Then
            Me.txtIPAddressListFileName.Text = sFileName
        End If
        EnableControls()
    End Sub
    ''' <summary>
    ''' The caller learns the outcome from the profile object's DialogResult rather than the form's.
    ''' Clearing IsDirty marks the profile as unchanged.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.m_ProfileObject.IsDirty = False
        Me.m_ProfileObject.DialogResult = HyperVSuiteDomainScanner.ScanProfile.ScanProfileDialogResultEnum.spDialogResultCancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Saves the profile. It maps the checked option to a profile type and checks the name, then
    ''' validates and prepares the type-specific data. It saves through the profile object and, on
    ''' success, records the result there and closes the form. A failed check shows a message and
    ''' leaves the form open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        Dim bSaved As Boolean
        Dim hSubType As Integer
        On Error GoTo ErrorHandler
        Dim blnContinue, bUserRequestedOK As Boolean
        Dim lErrNum As Integer
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim sErrDes, sMsg, sProfileName As String
        Dim vSelectedDomains As Object
        Dim vProfileData As Object = Nothing
        vSelectedDomains = Nothing
        sMsg = ""
        blnContinue = True
        ' If the computer box has focus and holds text, the click adds the typed computer instead
        ' of saving, and the user must press OK again to save. Leaving blnContinue False exits
        ' before any state is changed.
        If Me.ActiveControl IsNot Nothing Then
            If LCase(Me.ActiveControl.Name) = "txtcomputer" Then
                If Len(Trim(txtComputer.Text)) Then
                    cmdAdd_Click(cmdAdd, New System.EventArgs())
                    blnContinue = False
                End If
            End If
        End If
        If blnContinue = False Then
            Exit Sub
        End If
        Me.m_ProfileObject.IsDirty = False
        sProfileName = Trim(Me.txtProfileName.Text)
        ' Maps the checked option to a type. The OS option splits on the domain checkbox, and with
        ' no option checked the type becomes spTypeUnknown, which validation rejects with "Select
        ' a profile type."
        If Me.optProfileType(OPT_IMPORT_COMPUTERS).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
        ElseIf Me.optProfileType(OPT_SELECT_COMPUTERS).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList
        ElseIf Me.optProfileType(OPT_OS_VERSIONS).Checked Then
            If Me.chkSelectDomains.CheckState = CheckState.Checked Then
                lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains
            Else
                lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains
            End If
        ElseIf Me.optProfileType(OPT_IMPORT_IP_ADDRESSES).Checked Then
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
        Else
            lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeUnknown
        End If
        ' The name and duplicate-name checks run before LockWindowUpdate, so their early Exit Sub
        ' never leaves window redraw locked. Every later path reaches CleanUp, which releases the
        ' lock with LockWindowUpdate(0).
        If mGlob.ISEmpty(sProfileName) Then
            'Display a message and exit.
            MsgBox("Profile name cannot be empty.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
            Me.txtProfileName.Focus()
            Exit Sub
        End If
        ' Only checked in create mode. In edit mode the name box is read-only and holds the
        ' profile's own existing name.
        If Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
            If Me.m_ProfileObject.ScanProfileExists(sProfileName) Then
                MsgBox("A Profile called " & mGlob.Quotes(sProfileName) & " already exists.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                Exit Sub
            End If
        End If

        Dim hWnd As System.IntPtr = Me.Handle
        mGlob.LockWindowUpdate(hWnd.ToInt32)
        bUserRequestedOK = False
        If ValidateProfileData(sProfileName, lProfileType) Then
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            If PrepareProfileData(lProfileType, vProfileData, vSelectedDomains) Then
                ' SaveProfileByType receives the type-specific data, the domain array (Nothing
                ' except for OS-with-domains) and the import results, which are passed for every
                ' type.
                bSaved = m_ProfileObject.SaveProfileByType(sProfileName, lProfileType, m_eConnectionMode, vProfileData, vSelectedDomains, m_cImportedComputers)
                If bSaved Then
                    If Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                        sMsg = "Profile created successfully."
                    ElseIf Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
                        sMsg = mGlob.Quotes(sProfileName) & " has been updated."
                    End If
                    ' For the two OS types, vProfileData holds the summed version flags, which
                    ' become the sub-type given to SetProfileSettings. Every other type passes 0.
                    If lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
                        hSubType = CInt(vProfileData)
                    End If
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    MsgBox(sMsg, MsgBoxStyle.Information, "Scan Profile (Host Computers)")
                    ' Apply plus SetProfileSettings let the caller see which profile was saved.
                    ' bUserRequestedOK defers Close until CleanUp has freed the import list and
                    ' released the redraw lock.
                    Me.m_ProfileObject.DialogResult = HyperVSuiteDomainScanner.ScanProfile.ScanProfileDialogResultEnum.spDialogResultApply
                    Me.m_ProfileObject.SetProfileSettings(sProfileName, lProfileType, True, hSubType)
                    bUserRequestedOK = True
                End If
            End If
        End If
CleanUp:
        If lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList Then
            If Not IsNothing(vProfileData) Then
                vProfileData = Nothing
            End If
        End If
        If lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
            If Not IsNothing(vSelectedDomains) Then
                vSelectedDomains = Nothing
            End If
        End If
        ' Emptying the import list only after a successful save keeps it for a retry when saving
        ' fails.
        If bSaved Then
            If m_cImportedComputers IsNot Nothing Then
                m_cImportedComputers.RemoveAll()
                m_cImportedComputers = Nothing
            End If
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
        mGlob.LockWindowUpdate(0)
        If bUserRequestedOK Then
            Me.Close()
        End If
        Exit Sub
' A runtime error anywhere above is logged, its description shown, and control resumes at CleanUp
' so the lock and cursor are released. The form stays open unless the save had already succeeded.
ErrorHandler:
        lErrNum = Err.Number
        sErrDes = Err.Description
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, lErrNum, sErrDes, MODULE_NAME, "cmdOK_Click", Nothing)
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
        MsgBox("The following error occurred saving the profile:" & vbNewLine & sErrDes, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        Resume CleanUp

    End Sub
    ''' <summary>
    ''' Fills the domain list for the browser-service enumeration mode. GetDomainList first
    ''' refreshes the cache, and only when that succeeds is a connection opened and the Domain Name
    ''' column read into lstDomainList. The only caller here, optProfileType_CheckedChanged, ignores
    ''' the return value.
    ''' </summary>
    Private Function LoadAllDomains() As Boolean
        On Error GoTo ErrorHandler
        Dim bResult, bSuccess, bIsDomainListAvailable As Boolean
        Dim oConnection As Object = Nothing
        Dim rs As Object = Nothing
        bSuccess = False
        bIsDomainListAvailable = False
        bResult = False
        Me.lstDomainList.Items.Clear()
        ' The cache lives in Hosts.lst for the Access back end and in the SQL database otherwise.
        ' Each later step uses the helper that matches the back end.
        If Me.m_objScanner.GetDomainList(CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName()))) Then
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' The connection and recordset helpers come in two families chosen by back end: the
            ' scanner's methods for the MDB cache file and mGlob's Ex methods for SQL. CleanUp
            ' closes with the same family that opened.
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                bSuccess = Me.m_objScanner.OpenConnection(oConnection, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True))
            Else
                bSuccess = Hyper_V_Suite_Common.mGlob.OpenDBConnectionEx(oConnection, Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())
            End If
            If bSuccess Then
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    'Load Domain Objects
                    bIsDomainListAvailable = Me.m_objScanner.OpenRecordSet(rs, "SELECT [Domain Name] FROM [tblDomains]", oConnection, ScanConstants.CursorType.adOpenForwardOnly, ScanConstants.LockType.adLockReadOnly, ScanConstants.CursorLocation.adUseServer)
                Else
                    ' On SQL the table name is the GetSQLTablesName prefix followed by
                    ' SCPRCOMPtblDomains, the same naming Load uses when it empties the cache.
                    bIsDomainListAvailable = Hyper_V_Suite_Common.mGlob.OpenRecordsetEx(oConnection, rs, "SELECT [Domain Name] FROM [" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblDomains]")
                End If
                If bIsDomainListAvailable Then
                    ' The MDB recordset is forward-only and read-only, so the rows are read in a
                    ' single pass from first to EOF.
                    Do While Not rs.EOF
                        Me.lstDomainList.Items.Add(rs("Domain Name").Value)
                        rs.MoveNext()
                    Loop
                End If
            End If
        End If
CleanUp:
        If rs IsNot Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                Me.m_objScanner.CloseRecordset(rs, True)
            Else
                Hyper_V_Suite_Common.mGlob.CloseRecordsetEx(rs)
            End If
        End If
        If oConnection IsNot Nothing Then
            If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                Me.m_objScanner.CloseConnection(oConnection)
            Else
                Hyper_V_Suite_Common.mGlob.CloseDBConnectionEx(oConnection)
            End If
        End If
        ' Runs after errors too, because ErrorHandler resumes at CleanUp. The first domain is
        ' selected when any were read; otherwise the user sees "No domains were found."
        If Me.lstDomainList.Items.Count > 0 Then
            Me.lstDomainList.SelectedIndex = 0
        Else
            MsgBox("No domains were found.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
        LoadAllDomains = bResult
        Exit Function
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "LoadAllDomains", Nothing)
        End If
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Runs its body once per form instance. In edit mode, GetProfileSettings returns the type, the
    ''' type's data and the saved domains. The data is a file name, a computer array or the OS
    ''' flags, and LoadProfileDetails fills the controls from it. For imported types,
    ''' LoadImportedList then reloads the stored entries. In create mode, checking the Select
    ''' Computers option fires its CheckedChanged handler, which shows the matching frame.
    ''' </summary>
    Private Sub ScanProfileForm_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated
        Dim m_eProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim sFiles As String
        Dim m_cSelectedDomains As Object
        Dim vImportedComputers As Object = Nothing
        sFiles = ""
        m_cSelectedDomains = Nothing
        If Not m_bActivated Then
            m_bActivated = True
            Me.Refresh()
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' Redraw is frozen while the controls are filled and released afterwards, so the user
            ' does not see each control change.
            mGlob.LockWindowUpdate(Me.Handle.ToInt32)
            If Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
                If Me.m_ProfileObject.GetProfileSettings(Me.m_sProfileName, m_eProfileType, vImportedComputers, m_cSelectedDomains) Then
                    If LoadProfileDetails(Me.m_sProfileName, m_eProfileType, vImportedComputers, m_cSelectedDomains) Then
                        If m_eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Or m_eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                            If LoadImportedList() Then
                                EnableControls()
                            Else
                                MsgBox("Unable to load imported list.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                            End If
                        End If
                    Else
                        MsgBox("Unable to load Profile Details.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                    End If
                Else
                    MsgBox("Unable to load Profile Details.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                End If
            Else
                Me.optProfileType(OPT_SELECT_COMPUTERS).Checked = True
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
            mGlob.LockWindowUpdate(0)
        End If
        If m_eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList Then
            'Clear selected computer list
            If Not IsNothing(vImportedComputers) Then
                vImportedComputers = Nothing
            End If
        End If
        If m_eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
            If Not IsNothing(m_cSelectedDomains) Then
                m_cSelectedDomains = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prepares the controls before Activated fills them. The import and verify buttons start
    ''' disabled and every criteria frame starts hidden until an option is checked. The scanner is
    ''' configured here from the properties, so they must be set before the form is shown.
    ''' </summary>
    Private Sub ScanProfileForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim Index As Short
        Dim sDesc As String = String.Empty
        lblBanner.Text = BANNER_TEXT
        lblComputerNote.Text = COMPUTER_LIST_NOTE
        lblIPAddrNote.Text = IP_ADDRESS_LIST_NOTE
        lblIPAddrListSample.Font = Microsoft.VisualBasic.Compatibility.VB6.FontChangeUnderline(lblIPAddrListSample.Font, True)
        lblIPAddrListSample.ForeColor = System.Drawing.Color.Blue
        lblComputerListSample.Font = Microsoft.VisualBasic.Compatibility.VB6.FontChangeUnderline(lblComputerListSample.Font, True)
        lblComputerListSample.ForeColor = System.Drawing.Color.Blue
        For Index = 0 To Me.cmdImportEntries.Count() - 1
            Me.cmdImportEntries(Index).Enabled = False
        Next Index
        For Index = 0 To Me.cmdVerifyImportedList.Count() - 1
            Me.cmdVerifyImportedList(Index).Enabled = False
        Next Index
        Me.Text = "Scan Profile (Host Computers)"
        Me.m_bActivated = False
        txtComputerListFileName.ReadOnly = True
        txtComputer.Text = vbNullString
        Me.lstDomainList.Items.Clear()
        Me.lstComputers.Items.Clear()
        For Index = 0 To Me.fraProfileCriteria.Count() - 1
            Me.fraProfileCriteria(Index).Visible = False
        Next Index
        m_objScanner = New ComputerScanner
        m_objScanner.AppPath = AppPath
        m_objScanner.ErrorLogFileName = ErrorLogFileName
        m_objScanner.ProfileObject = Me.m_ProfileObject
        ' In edit mode the title shows the profile name and the name box is locked, so the save
        ' keeps the existing name.
        If Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
            Me.Text = "Scan Profile - " & Me.m_sProfileName
            txtProfileName.ReadOnly = True
        ElseIf Me.m_eConnectionMode = ScanProfile.ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
            txtProfileName.ReadOnly = False
        End If

        ' Calling the checkbox handler directly brings the domain list's enabled state into line
        ' with the checkbox's starting value.
        LoadWindowsVersion()
        chkSelectDomains_CheckStateChanged(chkSelectDomains, New System.EventArgs())
        Me.cmdAdd.Enabled = False
        If lstComputers.Items.Count = 0 Then
            Me.cmdRemove.Enabled = False
        Else
            Me.cmdRemove.Enabled = True
        End If
        ' For the Access back end the prefix stays empty and the plain table names are used.
        If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.SQL Then
            sDesc = Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMP"
        End If

        ' Emptying the cached servers and domains each time the dialog loads makes cmdAdd_Click
        ' rebuild them from the network, because it refills each table only when its record count
        ' is zero.
        Me.m_objScanner.DeleteRecords("[" & sDesc & "tblServers]", CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), "")
        Me.m_objScanner.DeleteRecords("[" & sDesc & "tblDomains]", CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), "")
        ' Defaulting to Cancel means closing the window without OK reports a cancel; only a
        ' successful OK changes it to Apply.
        Me.m_ProfileObject.IsDirty = False
        Me.m_ProfileObject.DialogResult = HyperVSuiteDomainScanner.ScanProfile.ScanProfileDialogResultEnum.spDialogResultCancel
    End Sub
    ''' <summary>
    ''' Drops the scanner and any import results that were not saved.
    ''' </summary>
    Private Sub frmScanProfile_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.m_objScanner = Nothing
        m_cImportedComputers = Nothing
    End Sub
    ''' <summary>
    ''' Shows the sample-format dialog near the label. Top is the form's Top, plus the client
    ''' height, minus the frame height, plus the label's Top, minus the label's Height. Left is the
    ''' form, frame and label lefts added together plus 2.
    ''' </summary>
    Private Sub lblComputerListSample_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblComputerListSample.Click
        Dim frmSampleObj As HyperVSuiteDomainScanner.frmSample = New HyperVSuiteDomainScanner.frmSample
        frmSampleObj.SetInfo(ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList)
        frmSampleObj.Top = Me.Top + Me.ClientRectangle.Height - Me.fraProfileCriteria(OPT_IMPORT_COMPUTERS).Height + lblComputerListSample.Top - lblComputerListSample.Height
        frmSampleObj.Left = Me.Left + Me.fraProfileCriteria(OPT_IMPORT_COMPUTERS).Left + lblComputerListSample.Left + 2
        frmSampleObj.ShowDialog()
        frmSampleObj = Nothing
    End Sub
    ''' <summary>
    ''' Same placement as the computer-list sample, using the IP frame and label and the
    ''' SampleDialog2 form.
    ''' </summary>
    Private Sub Label8_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblIPAddrListSample.Click
        Dim frmSampleObj As New SampleDialog2
        frmSampleObj.SetInfo(ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList)
        frmSampleObj.Top = Me.Top + Me.ClientRectangle.Height - Me.fraProfileCriteria(OPT_IMPORT_IP_ADDRESSES).Height + lblIPAddrListSample.Top - lblIPAddrListSample.Height
        frmSampleObj.Left = Me.Left + Me.fraProfileCriteria(OPT_IMPORT_IP_ADDRESSES).Left + lblIPAddrListSample.Left + 2
        frmSampleObj.ShowDialog()
        frmSampleObj = Nothing
    End Sub
    ''' <summary>
    ''' CheckedChanged fires both for the option losing its check and for the one gaining it; only
    ''' the gaining one acts. It hides every frame, then shows and raises the frame with the same
    ''' index. The domain list loads lazily, the first time the OS option is chosen while the list
    ''' is empty, from the browser service or Active Directory according to EnumerationMode.
    ''' </summary>
    Private Sub optProfileType_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optProfileType.CheckedChanged
        If eventSender.Checked Then
            Dim I As Short
            Dim Index As Short = optProfileType.GetIndex(eventSender)
            For I = 0 To Me.fraProfileCriteria.Count() - 1
                Me.fraProfileCriteria(I).Visible = False
            Next I
            If Index = OPT_OS_VERSIONS Then
                If Me.lstDomainList.Items.Count = 0 Then
                    If Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.BrowserService Then
                        LoadAllDomains()
                    Else
                        LoadAllDomainsForAD()
                    End If
                End If
            End If
            Me.fraProfileCriteria(Index).Visible = True
            Me.fraProfileCriteria(Index).BringToFront()
        End If
    End Sub
    ''' <summary>
    ''' Builds the data SaveProfileByType expects for each type. Imported types yield the trimmed
    ''' file name, and a selected list yields an Object array of names in list order. The OS types
    ''' yield the Short sum of version flags, plus, with domains, an array of the checked domain
    ''' names. It returns False for an empty selected list or an error.
    ''' </summary>
    Private Function PrepareProfileData(ByVal eProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum, ByRef vProfileData As Object, ByRef vSelectedDomains As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim bIsProfileAvailable As Boolean = False
        If Not IsNothing(vProfileData) Then
            vProfileData = Nothing
        End If
        If Not IsNothing(vSelectedDomains) Then
            vSelectedDomains = Nothing
        End If
        Dim I As Short
        Dim iCriteria, iComputers, J As Integer
        If eProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Then
            vProfileData = Trim(txtComputerListFileName.Text)
            bIsProfileAvailable = True
        ElseIf eProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList Then
            If lstComputers.Items.Count > 0 Then
                iComputers = lstComputers.Items.Count() - 1
                ' New Object(n) has n + 1 slots, so an upper bound of Count - 1 gives one slot per
                ' item; for example, 3 items give indices 0 to 2.
                vProfileData = New Object(iComputers) {}
                For iCriteria = 0 To iComputers
                    vProfileData(iCriteria) = lstComputers.Items.Item(iCriteria).ToString()
                Next iCriteria
                bIsProfileAvailable = True
            End If
        ElseIf eProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or eProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            iComputers = lstOSVersions.Items.Count() - 1
            I = 0
            For iCriteria = 0 To iComputers
                If lstOSVersions.GetItemChecked(iCriteria) Then
                    ' Each position maps to a distinct bit, so adding equals a bitwise OR. For
                    ' example, ticking positions 0 and 2 gives &H80 + &H20 = &HA0, which is 160.
                    I = I + GetOSVersionFlag(iCriteria)
                End If
            Next iCriteria
            vProfileData = I
            If eProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                If chkSelectDomains.CheckState = CheckState.Checked Then
                    ' The array is sized from CheckedIndices, and J fills it in list order. For
                    ' example, with five domains and positions 1 and 3 ticked, the array holds two
                    ' names: item 1 then item 3.
                    vSelectedDomains = New Object(Me.lstDomainList.CheckedIndices.Count - 1) {}
                    J = 0
                    For iCriteria = 0 To Me.lstDomainList.Items.Count() - 1
                        If lstDomainList.GetItemChecked(iCriteria) Then
                            vSelectedDomains(J) = lstDomainList.Items.Item(iCriteria).ToString()
                            J = J + 1
                        End If
                    Next iCriteria
                End If
            End If
            bIsProfileAvailable = True
        ElseIf eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            vProfileData = Trim(Me.txtIPAddressListFileName.Text)
            bIsProfileAvailable = True
        End If
CleanUp:
        PrepareProfileData = bIsProfileAvailable
        Exit Function
ErrorHandler:
        bIsProfileAvailable = False
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "PrepareProfileData", Nothing)
        End If
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Maps a position in lstOSVersions to a single bit. Positions 0 to 7 descend from &amp;H80 to
    ''' &amp;H1, positions 8 to 13 ascend from &amp;H100 to &amp;H2000, and any other position
    ''' yields 0. PrepareProfileData and LoadOSVersions both rely on this mapping, so the order of
    ''' the list entries decides which saved bits mean which version.
    ''' </summary>
    Private Function GetOSVersionFlag(ByVal L As Integer) As Short
        Dim I As Short
        Select Case L
            Case 0 : I = &H80S
            Case 1 : I = &H40S
            Case 2 : I = &H20S
            Case 3 : I = &H10S
            Case 4 : I = &H8S
            Case 5 : I = &H4S
            Case 6 : I = &H2S
            Case 7 : I = &H1S
            Case 8 : I = &H100S
            Case 9 : I = &H200S
            Case 10 : I = &H400S
            Case 11 : I = &H800S
            Case 12 : I = &H1000S
            Case 13 : I = &H2000S
        End Select
        GetOSVersionFlag = I
    End Function
    ''' <summary>
    ''' The order of these entries is stored meaning: position n is saved as GetOSVersionFlag(n), so
    ''' "Windows 7" is &amp;H80 and "Windows Server 2012 R2" is &amp;H4. Reordering or inserting
    ''' entries changes how existing profiles read back.
    ''' </summary>
    Private Sub LoadWindowsVersion()
        Try
            Me.lstOSVersions.Items.Clear()
            lstOSVersions.Items.Add("Windows 7")
            lstOSVersions.Items.Add("Windows 8")
            lstOSVersions.Items.Add("Windows 8.1")
            lstOSVersions.Items.Add("Windows Server 2008 R2")
            lstOSVersions.Items.Add("Windows Server 2012")
            lstOSVersions.Items.Add("Windows Server 2012 R2")
        Catch ex As Exception
            ' This error goes to mGlob's general log, not to the form's log file.
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "frmScanProfile", "LoadWindowsVersion")
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the chosen type has enough data to save. For the first missing piece it shows
    ''' one message, focusing the related control where one is named, and it returns True only when
    ''' blnData was set.
    ''' </summary>
    Private Function ValidateProfileData(ByVal sProfileName As String, ByVal Type As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum) As Boolean
        Dim blnSuccess As Boolean = False
        Dim I As Short
        Dim iCriteria As Short
        Dim blnData As Boolean = False
        ValidateProfileData = False
        If Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeUnknown Then
            'Display a message and exit.
            MsgBox("Select a profile type.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
            Me.optProfileType(OPT_SELECT_COMPUTERS).Focus()
            Exit Function
        End If
        If Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Then
            If IsNothing(Trim(txtComputerListFileName.Text)) Then
                MsgBox("Specify file name to import computer list.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                Me.cmdBrowseFile(0).Focus()
            ElseIf m_cImportedComputers Is Nothing OrElse m_eImportedType <> Type Then
                'Display a message that the list needs to be imported first.
                MsgBox("Click 'Import' to import computer list from the selected file.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                If cmdImportEntries(0).Enabled Then
                    Me.cmdImportEntries(0).Focus()
                End If
            End If
            ' An imported list is accepted only if the import ran under this same type, has at
            ' least one entry, and not every entry is an error. For example, 10 entries with 3
            ' errors leave 7 valid and pass, while 4 entries with 4 errors are rejected.
            If m_cImportedComputers IsNot Nothing AndAlso m_eImportedType = Type Then
                Dim lTotalComputerNames As Integer = CInt(m_cImportedComputers.TotalItemsCount)
                Dim lErrorComputers As Integer = CInt(m_cImportedComputers.ErrorItemsCount)
                If lTotalComputerNames > 0 And (lTotalComputerNames - lErrorComputers) > 0 Then
                    blnData = True
                Else
                    MsgBox("No valid computer name entries found. The profile cannot be saved.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                End If
            End If
        ElseIf Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList Then
            If lstComputers.Items.Count() = 0 Then
                MsgBox("Select a computer.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                Me.txtComputer.Focus()
            Else
                blnData = True
            End If
        ElseIf Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            ' At least one version must be ticked. For the with-domains type, at least one domain
            ' must also be ticked, and blnData is reset before the domain loop so a ticked version
            ' alone does not pass.
            For iCriteria = 0 To lstOSVersions.Items.Count() - 1
                If lstOSVersions.GetItemChecked(iCriteria) Then
                    blnSuccess = True
                    blnData = True
                End If
            Next iCriteria
            If Not blnSuccess Then
                MsgBox("Select a Windows version.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                lstOSVersions.Focus()
            End If
            If Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                ' The domain check runs only after a version was found, so the user sees at most
                ' one message per click.
                If blnSuccess Then
                    blnSuccess = False : blnData = False
                    For I = 0 To lstDomainList.Items.Count() - 1
                        If Me.lstDomainList.GetItemChecked(I) Then
                            blnSuccess = True
                            blnData = True
                        End If
                    Next I
                    If Not blnSuccess Then
                        MsgBox("Select a domain.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                        Me.lstDomainList.Focus()
                    End If
                End If
            End If
        ElseIf Type = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            If IsNothing(Trim(txtIPAddressListFileName.Text)) Then
                MsgBox("Specify file name to import IP addresses.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                Me.cmdBrowseFile(1).Focus()
            ElseIf m_cImportedComputers Is Nothing OrElse m_eImportedType <> Type Then
                'Display a message that the list needs to be imported first.
                MsgBox("Click 'Import' to import list of IP addresses from the selected file.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                If Me.cmdImportEntries(1).Enabled Then
                    Me.cmdImportEntries(1).Focus()
                End If
            End If
            If m_cImportedComputers IsNot Nothing AndAlso m_eImportedType = Type Then
                Dim lTotalComputerNames As Integer = CInt(m_cImportedComputers.TotalItemsCount)
                Dim lErrorComputers As Integer = CInt(m_cImportedComputers.ErrorItemsCount)
                If lTotalComputerNames > 0 And (lTotalComputerNames - lErrorComputers) > 0 Then
                    blnData = True
                Else
                    MsgBox("No valid IP address entries found. The profile cannot be saved.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                End If
            End If
        End If
        ValidateProfileData = blnData
    End Function
    ''' <summary>
    ''' Returns True only when the file opens for input and is not already at its end, meaning it
    ''' has at least one character. An open error is logged and gives False, and a file number, once
    ''' allocated, is closed in CleanUp.
    ''' </summary>
    Private Function IsValidFile(ByVal sFileName As String) As Boolean
        Dim lFileNumber As Short
        On Error GoTo ErrorHandler
        Dim bValid As Boolean = False
        If Not IsNothing(Trim(sFileName)) Then
            lFileNumber = FreeFile()
            'Open the file in read mode
            FileOpen(lFileNumber, sFileName, OpenMode.Input, OpenAccess.Default, OpenShare.Default)
            'Check for file EOF
            If EOF(lFileNumber) = False Then
                bValid = True
            End If
        End If
CleanUp:
        IsValidFile = bValid
        If lFileNumber <> 0 Then
            FileClose(lFileNumber)
        End If
        Exit Function
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "IsValidFile", Nothing)
        End If
        bValid = False
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Adds a typed Domain\Computer entry to lstComputers. It rejects names IsValidHostName refuses
    ''' and names already listed, case-insensitively. When bit 0 of the flags is set, it also pings
    ''' the host and confirms the domain exists. A kept entry is added in upper case, the box is
    ''' cleared and the new row selected.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        Dim iIndex As Integer
        Dim lStatusCode As Integer
        Dim bIsHostAvailable, bIsDomainMember As Boolean
        Dim lRecordCount As Integer
        Dim sComputer, sRequestedDomainName, sDomainName, m_tblDomains, sHostName As String
        Dim sMsg As String = ""
        Dim m_tblServers As String
        Dim v_AddressStatusInformation As Object = Nothing
        m_tblDomains = String.Empty
        m_tblServers = String.Empty

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Me.txtComputer.SelectionStart = 0
            Me.txtComputer.SelectionLength = Len(Me.txtComputer.Text)
            sComputer = UCase(Trim(txtComputer.Text))
            If DomainScannerHelper.IsValidHostName(sComputer) = False Then
                sMsg = "Enter a valid computer name in Domain\Computer format."
                MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                If Me.txtComputer.Enabled Then
                    Me.txtComputer.Focus()
                End If
                Exit Sub
            End If
            If Me.IsDuplicateEntry(Me.lstComputers, sComputer, iIndex) Then
                sMsg = mGlob.Quotes(sComputer) & " is already added to the Host list"
                MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                If Me.txtComputer.Enabled Then
                    Me.txtComputer.Focus()
                End If
                Exit Sub
            End If

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' Splits at the first backslash: for example, "CORP\HOST1" gives domain "CORP" and
            ' host "HOST1".
            sDomainName = Mid(sComputer, 1, InStr(sComputer, "\") - 1)
            sHostName = Mid(sComputer, InStr(sComputer, "\") + 1)

            If (m_hFlags And 1) = 1 Then
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                'Perform PING check
                bIsHostAvailable = IsHostAvailable(sHostName, lStatusCode, v_AddressStatusInformation)
                If Not bIsHostAvailable Then
                    If Not IsNothing(v_AddressStatusInformation) AndAlso Not mGlob.ISEmpty(mlLogFile) Then
                        DomainScannerHelper.WriteToLogFile(mlLogFile, CInt(v_AddressStatusInformation(0)), CStr(v_AddressStatusInformation(1)), MODULE_NAME, "cmdAdd_Click", "Ping: " & sHostName)
                    End If
                Else
                    ' A non-zero status gets a second try with My.Computer.Network.Ping, but only
                    ' when a log file is set. A reply jumps past the rejection to HostReachable;
                    ' otherwise the host is rejected and the method exits.
                    If lStatusCode > 0 Then
                        If Not mGlob.ISEmpty(mlLogFile) Then
                            Try
                                If My.Computer.Network.Ping(sHostName) Then
                                    GoTo HostReachable
                                End If
                            Catch exPing As Exception
                                DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "cmdAdd_Click", Nothing)
                            End Try
                            sMsg = "The specified host was not found."
                            DomainScannerHelper.WriteToLogFile(mlLogFile, -1, sMsg, MODULE_NAME, "cmdAdd_Click", Nothing)
                        End If
                        MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                        If Me.txtComputer.Enabled Then
                            Me.txtComputer.Focus()
                        End If
                        System.Windows.Forms.Cursor.Current = Cursors.Default
                        Exit Sub
                    End If
HostReachable:
                End If

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ' Filter used against the cached tables, with the domain name quoted by
                ' mGlob.Quotes.
                sRequestedDomainName = "[Domain Name]=" & mGlob.Quotes(sDomainName)
                If Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB Then
                    m_tblDomains = "[tbldomains]"
                    m_tblServers = "[tblServers]"
                Else
                    m_tblDomains = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtbldomains]"
                    m_tblServers = "[" & Hyper_V_Suite_Common.ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers]"
                End If

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ' When the domain cache is empty, as it is after Load, GetDomainList fills it
                ' once. The second count is filtered to the requested domain, and if it is still
                ' absent IsDomainExist asks the network directly before the entry is rejected.
                lRecordCount = m_objScanner.GetRecordCount(m_tblDomains, CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), "")
                If lRecordCount = 0 Then
                    bIsDomainMember = m_objScanner.GetDomainList(CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())))
                End If
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                lRecordCount = m_objScanner.GetRecordCount(m_tblDomains, CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), sRequestedDomainName)
                If lRecordCount = 0 AndAlso Me.IsDomainExist(sDomainName) = False Then
                    'Display a message and exit.
                    MsgBox("The domain " & mGlob.Quotes(sDomainName) & " was not found.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
                    If Me.txtComputer.Enabled Then
                        Me.txtComputer.Focus()
                    End If
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    Exit Sub
                End If

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ' A domain's servers are fetched with GetComputerList only when the cache holds
                ' none for it yet, so the first add for a domain enumerates its computers and
                ' later adds reuse them.
                lRecordCount = m_objScanner.GetRecordCount(m_tblServers, CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), sRequestedDomainName)
                If lRecordCount = 0 Then
                    'Get the host names
                    bIsDomainMember = m_objScanner.GetComputerList(CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), sDomainName)
                End If
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                'Check whether the host name specified belongs to an AD domain member.
                bIsDomainMember = m_objScanner.IsDomainMember(CStr(IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = mGlob.DatabaseOption.MDB, Hyper_V_Suite_Common.mGlob.CurrentPath("Hosts.lst", True), Hyper_V_Suite_Common.ADConnectionManager.GetSQLDBName())), sDomainName, sHostName)
            Else
                ' With the check bit clear, the entry is added after only the format and duplicate
                ' checks.
                bIsDomainMember = True
            End If

            Me.lstComputers.Items.Add(sComputer)
            Me.txtComputer.Text = ""
            If Me.txtComputer.Enabled Then
                Me.txtComputer.Focus()
            End If
            Me.lstComputers.SelectedIndex = Me.lstComputers.Items.Count() - 1

            If Me.lstComputers.Items.Count > 0 Then
                Me.cmdRemove.Enabled = True
            Else
                Me.cmdRemove.Enabled = False
            End If
        Catch ex As Exception
            If Not mGlob.ISEmpty(mlLogFile) Then
                DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "cmdAdd_Click", Nothing)
            End If
            Exit Sub
        Finally
            If Not IsNothing(v_AddressStatusInformation) Then
                v_AddressStatusInformation = Nothing
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' The browse form receives lstComputers itself and adds chosen computers straight into it.
    ''' Afterwards Remove is enabled according to the resulting count.
    ''' </summary>
    Private Sub cmdAddFrom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAddFrom.Click
        Dim frmSelectDomainObj As BrowseComputersForm = New BrowseComputersForm
        frmSelectDomainObj.AppPath = AppPath
        frmSelectDomainObj.ProfileName = Me.m_sProfileName
        frmSelectDomainObj.SourceComputerListBox = Me.lstComputers
        frmSelectDomainObj.ErrorLogFileName = ErrorLogFileName
        frmSelectDomainObj.ProfileObject = Me.m_ProfileObject
        frmSelectDomainObj.ShowDialog()
        frmSelectDomainObj = Nothing
        txtComputer.Focus()
        cmdRemove.Enabled = lstComputers.Items.Count > 0
    End Sub
    ''' <summary>
    ''' Removes the selected entry and keeps a selection at the same position, or at the new last
    ''' item. For example, with 3 items, removing index 2 leaves 2 items and selects index 1. With
    ''' nothing selected, nothing happens.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
        Dim I As Short
        If Me.lstComputers.SelectedIndex <> -1 Then
            I = Me.lstComputers.SelectedIndex
            lstComputers.Items.RemoveAt(I)
            If Me.lstComputers.Items.Count = 0 Then
                Me.cmdRemove.Enabled = False
            Else
                If I > lstComputers.Items.Count() - 1 Then
                    I = lstComputers.Items.Count() - 1
                End If
                Me.lstComputers.SelectedIndex = I
                Me.lstComputers.SetSelected(I, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Add is enabled only while the box holds non-blank text.
    ''' </summary>
    Private Sub txtComputer_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtComputer.TextChanged
        If Len(Trim(Me.txtComputer.Text)) > 0 Then
            Me.cmdAdd.Enabled = True
        Else
            Me.cmdAdd.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Each typed character is upper-cased before it reaches the box, matching the UCase in
    ''' cmdAdd_Click, so stored entries are uniformly upper case. A character code of 0 is
    ''' swallowed.
    ''' </summary>
    Private Sub txtComputer_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtComputer.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        KeyAscii = Asc(UCase(Chr(KeyAscii)))
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Compares each item's text with the key without regard to case and stops at the first match.
    ''' The match's index is returned through iIndex, and iIndex is -1 when there is no match.
    ''' LoadDomainList uses that index to tick the matching domain.
    ''' </summary>
    Private Function IsDuplicateEntry(ByRef ListBoxObj As System.Windows.Forms.ListBox, ByVal sKey As String, ByRef iIndex As Integer) As Boolean
        'This function checks for duplicate entries in the list box
        'and returns TRUE (if found) or FALSE.
        iIndex = -1
        Dim bIsDuplicate As Boolean = False
        Dim I As Short
        For I = 0 To ListBoxObj.Items.Count() - 1
            If UCase(ListBoxObj.Items.Item(I).ToString()) = UCase(sKey) Then
                iIndex = I
                bIsDuplicate = True
                Exit For
            End If
        Next I
        IsDuplicateEntry = bIsDuplicate
    End Function
    ''' <summary>
    ''' Turns any non-zero key code into 0, the value the KeyPress handlers treat as a swallowed
    ''' key.
    ''' </summary>
    Private Sub ResetKeyAscii(ByRef KeyAscii As Short)
        If KeyAscii Then
            KeyAscii = 0
        End If
    End Sub
    ''' <summary>
    ''' Profile-name keystroke filter. Backspace, space, ( ) [ ] _ and - pass, and anything else
    ''' passes only if it is a digit, A-Z or a-z. For example, ':' is &amp;H3A, inside &amp;H30 to
    ''' &amp;H7A but in the gap after '9', so it becomes 0; '^' (&amp;H5E) falls in the gap after
    ''' 'Z'; '{' (&amp;H7B) is above the range. A zeroed key is marked Handled and dropped.
    ''' </summary>
    Private Sub txtProfileName_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtProfileName.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If (KeyAscii <> 8) And (KeyAscii <> CharacterStart_Space) And (KeyAscii <> CharacterStart_OpenRoundBracket) And (KeyAscii <> CharacterStart_CloseRoundBracket) And (KeyAscii <> CharacterStart_OpenSquareBracket) And (KeyAscii <> CharacterStart_CloseSquareBracket) And (KeyAscii <> CharacterStart_LowLine) And (KeyAscii <> CharacterStart_HyphenMinus) Then
            If (KeyAscii >= &H30S) And (KeyAscii <= &H7AS) Then
                If (KeyAscii > &H39S) And (KeyAscii < &H41S) Then
                    KeyAscii = 0
                End If
                If (KeyAscii > &H5AS) And (KeyAscii < &H61S) Then
                    KeyAscii = 0
                End If
            Else
                KeyAscii = 0
            End If
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Queries WMI Win32_PingStatus for the quoted address. The status starts at -1, and each
    ''' returned row overwrites it, so the last row wins; a null StatusCode becomes 11003. The
    ''' result is True once any code of 0 or more is set. On a runtime error,
    ''' v_AddressStatusInformation becomes a two-element array holding the error number and
    ''' description, which cmdAdd_Click logs.
    ''' </summary>
    Private Function IsHostAvailable(ByVal sHostAddress As String, ByRef ahAddressStatusCode As Integer, ByRef v_AddressStatusInformation As Object) As Boolean
        Dim bSuccess As Boolean
        On Error GoTo ErrorHandler
        Dim oPingResults As Object
        Dim lErrorNumber As Integer
        Dim oNetWmi As Object = Nothing
        oPingResults = Nothing
        Dim oPingStatus As Object = Nothing
        ahAddressStatusCode = -1
        Dim sDescription As String

        ' If the WMI namespace cannot be opened, no query runs and the result stays False.
        If mGlob.WMIOpenObjectEx(Nothing, "root\cimv2", Nothing, Nothing, oNetWmi, v_AddressStatusInformation) Then
            oPingResults = oNetWmi.ExecQuery("SELECT * FROM Win32_PingStatus WHERE Address = " & mGlob.Quotes(sHostAddress))
            For Each oPingStatus In oPingResults
                If Not IsDBNull(oPingStatus.StatusCode) Then
                    ahAddressStatusCode = CInt(oPingStatus.StatusCode)
                Else
                    ahAddressStatusCode = 11003
                End If
            Next
            If ahAddressStatusCode >= 0 Then
                bSuccess = True
            End If
        End If
CleanUp:
        IsHostAvailable = bSuccess
        oNetWmi = Nothing
        oPingResults = Nothing
        Exit Function
ErrorHandler:
        lErrorNumber = Err.Number
        sDescription = Err.Description
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, lErrorNumber, sDescription, MODULE_NAME, "IsHostAvailable", Nothing)
        End If
        v_AddressStatusInformation = New Object(1) {}
        v_AddressStatusInformation(0) = lErrorNumber
        v_AddressStatusInformation(1) = sDescription
        bSuccess = False
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Fills the controls from a saved profile in edit mode. The option is checked first, which
    ''' fires CheckedChanged: that shows the frame and, for the OS types, loads the domain list so
    ''' LoadDomainList has names to tick. vImportList holds the file name, the computer array or the
    ''' OS flags, depending on type. Afterwards every option except the checked one is disabled and
    ''' the name is locked, so the type cannot change.
    ''' </summary>
    Private Function LoadProfileDetails(ByVal vProfileName As Object, ByVal eProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum, ByRef vImportList As Object, ByRef selectedDomains As Object) As Boolean
        On Error GoTo ErrorHandler
        Dim bIsProfileAvailable As Boolean = False
        Me.txtProfileName.Text = CStr(vProfileName)
        If eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Then
            Me.optProfileType(OPT_IMPORT_COMPUTERS).Checked = True
            SetImportFileName(vImportList, eProfileType)
            EnableControls()
            bIsProfileAvailable = True
        ElseIf eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList Then
            Me.optProfileType(OPT_SELECT_COMPUTERS).Checked = True
            LoadComputerList(vImportList)
            bIsProfileAvailable = True
        ElseIf eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            Me.optProfileType(OPT_OS_VERSIONS).Checked = True
            ' Disabling the checkbox keeps an edited OS profile from switching between the
            ' with-domains and without-domains types.
            Me.chkSelectDomains.Enabled = False
            LoadOSVersions(vImportList)
            If eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                LoadDomainList(selectedDomains)
                Me.chkSelectDomains.CheckState = CheckState.Checked
            End If
            bIsProfileAvailable = True
        ElseIf eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            Me.optProfileType(OPT_IMPORT_IP_ADDRESSES).Checked = True
            SetImportFileName(vImportList, eProfileType)
            EnableControls()
            bIsProfileAvailable = True
        End If
        ' The Remove button and first-row selection follow whatever LoadComputerList put in the
        ' list; for other types the list is empty and Remove is disabled.
        Me.cmdAdd.Enabled = False
        If Me.lstComputers.Items.Count = 0 Then
            Me.cmdRemove.Enabled = False
        Else
            Me.lstComputers.SelectedIndex = 0
            Me.cmdRemove.Enabled = True
        End If
        Me.txtProfileName.ReadOnly = True
        Dim iProfileType As Short
        For iProfileType = 0 To Me.optProfileType.UBound()
            Me.optProfileType(iProfileType).Enabled = Me.optProfileType(iProfileType).Checked
        Next
CleanUp:
        LoadProfileDetails = bIsProfileAvailable
        Exit Function
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "LoadProfileDetails", Nothing)
        End If
        bIsProfileAvailable = False
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Ticks each saved domain found in lstDomainList. A saved domain that is no longer listed is
    ''' skipped without a message. An error is logged and the remaining domains are left unticked.
    ''' </summary>
    Private Sub LoadDomainList(ByRef selectedDomains As Object)
        Dim iIndex As Integer
        On Error GoTo ErrorHandler
        Dim iDomain As Integer
        If Not IsNothing(selectedDomains) Then
            For iDomain = 0 To UBound(selectedDomains)
                If Me.IsDuplicateEntry(Me.lstDomainList, CStr(selectedDomains(iDomain)), iIndex) Then
                    Me.lstDomainList.SetItemChecked(iIndex, True)
                End If
            Next
        End If
        Exit Sub
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "LoadDomainList", Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Clears the box for the given type, then writes the saved path when one exists. With Nothing
    ''' the box stays empty, which keeps its Import button disabled.
    ''' </summary>
    Private Sub SetImportFileName(ByVal sFiles As Object, ByVal eProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum)
        If eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList Then
            Me.txtComputerListFileName.Text = vbNullString
            If Not IsNothing(sFiles) Then
                Me.txtComputerListFileName.Text = CStr(sFiles)
            End If
        ElseIf eProfileType = ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            Me.txtIPAddressListFileName.Text = vbNullString
            If Not IsNothing(sFiles) Then
                Me.txtIPAddressListFileName.Text = CStr(sFiles)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears every tick, then ticks each position whose flag bit is set. For example, 160
    ''' (&amp;HA0) ticks positions 0 and 2. With Nothing, the ticks are left unchanged.
    ''' </summary>
    Private Sub LoadOSVersions(ByVal vOSFlags As Object)
        Dim iCriteria As Short
        Dim iComputers As Short
        If Not IsNothing(vOSFlags) Then
            iComputers = Me.lstOSVersions.Items.Count() - 1
            For iCriteria = 0 To iComputers
                Me.lstOSVersions.SetItemChecked(iCriteria, False)
            Next iCriteria
            For iCriteria = 0 To iComputers
                If (vOSFlags And GetOSVersionFlag(iCriteria)) = GetOSVersionFlag(iCriteria) Then
                    Me.lstOSVersions.SetItemChecked(iCriteria, True)
                End If
            Next iCriteria
        End If
    End Sub
    ''' <summary>
    ''' Replaces the list with the saved array in its stored order. With Nothing, the current list
    ''' is kept.
    ''' </summary>
    Private Sub LoadComputerList(ByVal vComputers As Object)
        Dim iCriteria As Integer
        If Not IsNothing(vComputers) Then
            Me.lstComputers.Items.Clear()
            Dim iUpper As Integer = UBound(vComputers)
            For iCriteria = 0 To iUpper
                Me.lstComputers.Items.Insert(iCriteria, vComputers(iCriteria))
            Next iCriteria
        End If
    End Sub
    ''' <summary>
    ''' Fills the domain list from ADConnectionManager.GetDomainsADForScanProfile for the Active
    ''' Directory enumeration mode. Like LoadAllDomains, it selects the first domain or reports that
    ''' none were found, and an error is logged before that same step runs.
    ''' </summary>
    Private Function LoadAllDomainsForAD() As Boolean
        On Error GoTo ErrorHandler
        Dim bSuccess As Boolean
        Dim colDomains As List(Of String)
        colDomains = New List(Of String)
        bSuccess = False
        Me.lstDomainList.Items.Clear()
        Dim strDomain As String
        Hyper_V_Suite_Common.ADConnectionManager.GetDomainsADForScanProfile(colDomains, False)

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        For Each strDomain In colDomains
            Me.lstDomainList.Items.Add(strDomain)
        Next
CleanUp:
        If (Me.lstDomainList.Items.Count > 0) Then
            Me.lstDomainList.SelectedIndex = 0
        Else
            MsgBox("No domains were found.", MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        End If
        System.Windows.Forms.Cursor.Current = Cursors.Default
        LoadAllDomainsForAD = bSuccess
        Exit Function
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "LoadAllDomainsForAD", Nothing)
        End If
        Resume CleanUp
    End Function
    ''' <summary>
    ''' Reloads the domains only in Active Directory mode, and only when EnumerateDomainsInForest
    ''' returns True.
    ''' </summary>
    Private Sub btnEnumDomains_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If (Hyper_V_Suite_Common.ADConnectionManager.EnumerationMode = mGlob.ServerEnumeration.ActiveDirectory AndAlso Hyper_V_Suite_Common.ADConnectionManager.EnumerateDomainsInForest()) Then
            LoadAllDomainsForAD()
        End If
    End Sub
    ''' <summary>
    ''' The domain list is usable only while the checkbox is checked. The same checkbox decides in
    ''' cmdOK_Click which OS type is saved.
    ''' </summary>
    Private Sub chkSelectDomains_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSelectDomains.CheckStateChanged
        If Me.chkSelectDomains.CheckState = CheckState.Checked Then
            Me.lstDomainList.Enabled = True
        Else
            Me.lstDomainList.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Browse handler for the IP-address file box. Like cmdBrowseFile_Click, it resets FileName
    ''' first so a cancelled dialog changes nothing.
    ''' </summary>
    Private Sub _cmdBrowseFile_1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdBrowseFile_1.Click
        dlgOpenOpen.Title = "Select File"
        dlgOpenOpen.Filter = "Text Documents (*.txt)| *.txt"
        dlgOpenOpen.CheckFileExists = True
        dlgOpenOpen.CheckPathExists = True
        dlgOpenOpen.FileName = vbNullString
        dlgOpenOpen.ShowDialog()
        Dim filName As String = Trim(dlgOpenOpen.FileName)
        If mGlob.ISEmpty(filName) Then
            Exit Sub
        End If
        txtIPAddressListFileName.Text = filName
        EnableControls()
    End Sub
    ''' <summary>
    ''' Imports the IP-address file. The type here is fixed to the IP list whichever option is
    ''' checked, and a success records that type for validation.
    ''' </summary>
    Private Sub _cmdImportEntries_1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdImportEntries_1.Click
        On Error GoTo ErrorHandler
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim sMsg As String
        Dim sImportFile As String = ""
        sMsg = ""
        Dim sProfileName As String = Trim(txtProfileName.Text)
        lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
        sImportFile = Trim(txtIPAddressListFileName.Text)
        If m_cImportedComputers Is Nothing Then
            m_cImportedComputers = New ImportResults
        End If
        If m_ProfileObject.ImportData(sProfileName, lProfileType, m_cImportedComputers, ScanConstants.ImportDataSource.ImportDataFromTextFile, sImportFile) Then
            m_eImportedType = lProfileType
            EnableControls()
            If m_cImportedComputers.ErrorItemsCount = 0 Then
                MsgBox("Imported successfully.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
            Else
                MsgBox("Few errrors were encountered during the import process.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
                ' When some entries were rejected, the IP verify dialog opens so the user can
                ' inspect them.
                _cmdVerifyImportedList_1_Click(_cmdVerifyImportedList_1, New System.EventArgs())
            End If
        Else
            sMsg = "Unable to import IP addresses. "
            sMsg = sMsg & "The file is either invalid or does not contain valid entries."
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        End If
CleanUp:
        EnableControls()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Exit Sub
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "cmdImportEntries_Click", Nothing)
        End If
        Resume CleanUp

    End Sub
    ''' <summary>
    ''' Shows the import dialog for the current IP results. The source is Unspecified and the file
    ''' name empty, so the dialog works from the m_cImportedComputers object passed in.
    ''' </summary>
    Private Sub _cmdVerifyImportedList_1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdVerifyImportedList_1.Click
        Dim lImportSource As ScanConstants.ImportDataSource
        Dim objfrmImportedList As ImportDialog
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
        lImportSource = ScanConstants.ImportDataSource.ImportDataSourceUnspecified
        Dim sImportFile As String = ""
        objfrmImportedList = New ImportDialog
        objfrmImportedList.SetInfo(m_sAppPath, mlLogFile, Trim(txtProfileName.Text), lProfileType, lImportSource, sImportFile, Me.m_ProfileObject, m_cImportedComputers)
        objfrmImportedList.ShowDialog()
        objfrmImportedList = Nothing
    End Sub
    ''' <summary>
    ''' Browse handler for the computer-list file box, with the same cancel handling as the IP
    ''' version.
    ''' </summary>
    Private Sub _cmdBrowseFile_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdBrowseFile_0.Click
        dlgOpenOpen.Title = "Select File"
        dlgOpenOpen.Filter = "Text Documents (*.txt)| *.txt"
        dlgOpenOpen.CheckFileExists = True
        dlgOpenOpen.CheckPathExists = True
        dlgOpenOpen.FileName = vbNullString
        dlgOpenOpen.ShowDialog()
        Dim filName As String = Trim(dlgOpenOpen.FileName)
        If mGlob.ISEmpty(filName) Then
            Exit Sub
        End If
        txtComputerListFileName.Text = filName
        EnableControls()
    End Sub
    ''' <summary>
    ''' Imports the computer-list file under the computer-list type, independent of the checked
    ''' option. A success records that type for validation.
    ''' </summary>
    Private Sub _cmdImportEntries_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdImportEntries_0.Click
        On Error GoTo ErrorHandler
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
        Dim sMsg As String
        Dim sImportFile As String = ""
        sMsg = ""
        Dim sProfileName As String = Trim(txtProfileName.Text)
        lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
        sImportFile = Trim(txtComputerListFileName.Text)
        If m_cImportedComputers Is Nothing Then
            m_cImportedComputers = New ImportResults
        End If
        If m_ProfileObject.ImportData(sProfileName, lProfileType, m_cImportedComputers, ScanConstants.ImportDataSource.ImportDataFromTextFile, sImportFile) Then
            m_eImportedType = lProfileType
            EnableControls()
            If m_cImportedComputers.ErrorItemsCount = 0 Then
                MsgBox("Imported successfully.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
            Else
                MsgBox("Few errrors were encountered during the import process.", MsgBoxStyle.Information, "Scan Profile (Host Computers)")
                ' When some entries were rejected, the computer-list verify dialog opens so the
                ' user can inspect them.
                _cmdVerifyImportedList_0_Click(_cmdVerifyImportedList_0, New System.EventArgs())
            End If
        Else
            sMsg = "Unable to import computer list. "
            sMsg = sMsg & "The file is either invalid or does not contain valid entries."
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "Scan Profile (Host Computers)")
        End If
CleanUp:
        EnableControls()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        Exit Sub
ErrorHandler:
        If Not mGlob.ISEmpty(mlLogFile) Then
            DomainScannerHelper.WriteToLogFile(mlLogFile, Err.Number, Err.Description, MODULE_NAME, "cmdImportEntries_Click", Nothing)
        End If
        Resume CleanUp
    End Sub
    ''' <summary>
    ''' Shows the import dialog for the current computer-list results, working from the results
    ''' object passed in rather than a file.
    ''' </summary>
    Private Sub _cmdVerifyImportedList_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _cmdVerifyImportedList_0.Click
        Dim lImportSource As ScanConstants.ImportDataSource
        Dim objfrmImportedList As ImportDialog
        Dim lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
        lImportSource = ScanConstants.ImportDataSource.ImportDataSourceUnspecified
        Dim sImportFile As String = ""
        objfrmImportedList = New ImportDialog
        objfrmImportedList.SetInfo(m_sAppPath, mlLogFile, Trim(txtProfileName.Text), lProfileType, lImportSource, sImportFile, Me.m_ProfileObject, m_cImportedComputers)
        objfrmImportedList.ShowDialog()
        objfrmImportedList = Nothing
    End Sub
    ''' <summary>
    ''' Checks three sources in turn and returns True at the first name that matches without regard
    ''' to case. The first is the domains listed by the WinNT provider, the second the NetBIOS names
    ''' of the current forest's domains, and the third the Domain Name column of
    ''' ADConnectionManager.ConnectionTable. Any exception is logged and False is returned.
    ''' </summary>
    Private Function IsDomainExist(ByVal sDomainName As String) As Boolean
        Dim bDomainExist As Boolean
        Dim drFilteredRows As DataRow()
        Dim objResultDomain, objWinNTDomainsEntry As Object
        Dim strNetBiosName As String = String.Empty
        Dim dr As DataRow
        Try
            objWinNTDomainsEntry = GetObject("WinNT:")
            For Each objResultDomain In objWinNTDomainsEntry
                If String.Equals(CStr(objResultDomain.Name), sDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                    bDomainExist = True
                    Return bDomainExist
                End If
            Next
            Dim adForest As Forest = Forest.GetCurrentForest()
            For Each tempdomain As Domain In adForest.Domains
                strNetBiosName = Hyper_V_Suite_Common.ADConnectionManager.GetNetBiosDomainName(tempdomain.Name.ToString(), String.Empty, String.Empty, String.Empty, Nothing)
                If String.Equals(strNetBiosName, sDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                    bDomainExist = True
                    Return bDomainExist
                End If
            Next

            ' As a side effect, Domain Name is made the primary key of the shared connection
            ' table. Rows with an empty name are left out by the Select filter.
            If Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable.Rows.Count > 0 Then
                If Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable.Columns.Contains("Domain Name") Then
                    Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable.PrimaryKey = New DataColumn() {Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable.Columns("Domain Name")}
                End If
                drFilteredRows = Hyper_V_Suite_Common.ADConnectionManager.ConnectionTable.Select("[Domain Name]<>''")
                For Each dr In drFilteredRows
                    strNetBiosName = CStr(dr.Item("Domain Name"))
                    If String.Equals(strNetBiosName, sDomainName, StringComparison.InvariantCultureIgnoreCase) Then
                        bDomainExist = True
                        Return bDomainExist
                    End If
                Next
            End If
            ' Reached only when no source matched, since every match returns at once.
            bDomainExist = False
        Catch ex As Exception
            Call Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsDomainExist")
        End Try
        Return bDomainExist
    End Function
End Class
End Namespace
