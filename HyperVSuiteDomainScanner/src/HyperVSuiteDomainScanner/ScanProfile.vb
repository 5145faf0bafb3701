Imports App
Imports Hyper_V_Suite_Common

Namespace HyperVSuiteDomainScanner
''' <summary>
''' Registered for COM under the ProgId ScanProfile_NET.ScanProfile, so late-bound clients can
''' create it by name. It keeps named scan profiles in one of two stores, chosen by the shared
''' ADConnectionManager.BackEndDatabase setting. One is a local file holding tblSavedProfiles (one
''' header row per profile) and tblSavedProfileDetails (host, domain or mask rows). The other is SQL
''' tables whose names start with the GetSQLTablesName() prefix plus SCPRCOMP. Initialize must run
''' first; the public methods other than Initialize and the properties call CheckObjectInitialized
''' and raise when the store is missing.
''' </summary>
<System.Runtime.InteropServices.ProgId("ScanProfile_NET.ScanProfile")> Public Class ScanProfile

    ''' <summary>
    ''' Resolved through CurrentPath(..., True). In file mode both saved-profile tables live in this
    ''' file. In SQL mode the create and delete paths also write a copy of each profile here after
    ''' switching the shared backend setting to MDB.
    ''' </summary>
    Private Const m_cdatabaseConnectionFileName As String = "SavedProfiles.dat"

    ''' <summary>
    ''' Used as the Source of every Err.Raise and as the class name passed to WriteToLogFile, so
    ''' raised errors and log lines name the class by this text.
    ''' </summary>
    Private Const m_strClassName As String = "ScanProfile"

    Private Const MAX_PROFILENAME_LEN As Short = 255

	''' <summary>
	''' Raised through Err.Raise with m_strClassName as the source. The values are consecutive, each
	''' member one greater than the one before it, from spErrorObjectNotInitialized to
	''' spErrorProfileTypeImmutable. Callers that trap an error compare Err.Number with these
	''' members, so the numbers must not change.
	''' </summary>
	Public Enum ScanProfileErrorConstants

		spErrorObjectNotInitialized = -2147221403

		spErrorInvalidArgument = -2147221402

		''' <summary>
		''' Raised only by Initialize, when creating either the saved-profile store or the host list
		''' store fails.
		''' </summary>
		spErrorDatabaseCreationFailed = -2147221401

		''' <summary>
		''' Raised by InvokeDialog, GetProfileComputerList, GetOSVersionMask, GetProfileType,
		''' DeleteProfile, GetProfileDomainList and ShowPreview when ScanProfileExists finds no
		''' header row for the name.
		''' </summary>
		spErrorProfileNotFound = -2147221400

		''' <summary>
		''' Raised when detail rows could not be written for a selected list or an OS filter, in the
		''' active store or in the local mirror, and also when the mirror save of an imported list
		''' fails.
		''' </summary>
		spErrorProfileSaveFailed = -2147221399

		''' <summary>
		''' Raised by SaveImportedList when the detail save into the active store fails.
		''' </summary>
		spErrorImportFailed = -2147221398

		''' <summary>
		''' Raised only for the create-new disposition, by the three save entry points, when a
		''' header row with the same name already exists; edits skip this check.
		''' </summary>
		spErrorProfileAlreadyExists = -2147221397

		''' <summary>
		''' Raised by GetProfileComputerList and ReadSelectedIPAddressList when a list-type profile
		''' returns no rows, and for a with-domains filter whose stored domains do not include the
		''' one asked for.
		''' </summary>
		spErrorProfileComputerListReadFailed = -2147221396

		''' <summary>
		''' Raised by GetProfileDomainList when the stored domain list of a list-type or
		''' with-domains profile cannot be read.
		''' </summary>
		spErrorProfileDomainListReadFailed = -2147221395

		''' <summary>
		''' Raised by GetProfileComputerList when the mask of an OS-filter profile cannot be read.
		''' </summary>
		spErrorProfileOSVersionMaskReadFailed = -2147221394

		spErrorProfileTypeImmutable = -2147221393

	End Enum

#Region "Constants declaration for error messages"
    ''' <summary>
    ''' Paired with spErrorObjectNotInitialized. The public methods raise it before any On Error
    ''' handler is set up, so it reaches the caller instead of being logged.
    ''' </summary>
    Private Const m_errorObjectNotInitialized As String = "Initialize has not been called."

    Private Const m_errorInvalidLogFileName As String = "An invalid log file pathname was passed."

    Private Const m_errorInvalidAppName As String = "An invalid app pathname was passed."

    Private Const m_errorDatabaseCreation As String = "Unable to create profile database."

    Private Const m_errorInvalidProfileName As String = "An invalid profile name was passed."

    Private Const m_errorInvalidDisposition As String = "Invalid disposition value."

    Private Const m_errorInValidProfileType As String = "Invalid Profile Type."

    Private Const m_errorInvalidComputerList As String = "Invalid argument. Expected computer list."

    Private Const m_errorInvalidFileName As String = "Invalid input. Expected file name."

    Private Const m_errorProfileSaveFailed As String = "Unable to save profile details."

    Private Const m_errorImportFailed As String = "Unable to import computer list. The file is either invalid or does not contain valid entries."

    Private Const m_errorInvalidDomainName As String = "Invalid domain name."

    Public Const DB_NAME_ENUMERATION_DATABASE As String = "HyperVMain.lst"

    Private Const m_errorInvalidOSTypeMaskData As String = "The Windows version mask is invalid."

    Private Const m_errorProfileTypeImmutable As String = "Profile type cannot be modified in edit operation."

    Private Const m_errorInvalidOSTypeMaskFlag As String = "An invalid OS version mask value was passed."

    Private Const m_errorInvalidDomainList As String = "An invalid domain list was passed."

    Public Const MAIN_DB As String = "MainDB"

    Public Const CONNECTED As String = "Connected"

#End Region

    ''' <summary>
    ''' Compared with the shared ADConnectionManager.BackEndDatabase in almost every method. MDB (0)
    ''' selects the local file, plain table names and the OpenConnection and OpenRecordSet helpers.
    ''' SQL (1) selects GetSQLDBName(), prefixed table names and the ...Ex helpers. Several save and
    ''' delete paths switch the shared setting to MDB for a while and put SQL back afterwards.
    ''' </summary>
    Enum DatabaseOption
        MDB
        SQL
    End Enum

    ''' <summary>
    ''' Read only through the public iEnumerationMode field. BrowserService is 0 and ActiveDirectory
    ''' is 1.
    ''' </summary>
    Enum ServerEnumeration
        BrowserService
        ActiveDirectory
    End Enum

    Private Structure ProfileRecord

        Public ProfileName As String

        Public profileType As ScanProfileTypeEnum

        Public DatbaseName As String

        Public varProfileContents As Object
    End Structure

    ''' <summary>
    ''' Set only through the AppPath property, which rejects blank text, and passed on to each
    ''' dialog form and ComputerScanner this class creates.
    ''' </summary>
    Private m_strAppPath As String

    ''' <summary>
    ''' Each error handler below writes to this log only when it is non-empty. Errors trapped before
    ''' it is set are only turned into False results or default outputs.
    ''' </summary>
    Private m_strLogFilePathName As String

    ''' <summary>
    ''' Written to the Version column of each new header row by SaveProfileInDB; when empty, the
    ''' column is left unset.
    ''' </summary>
    Private m_strProductVersionNumber As String

    ''' <summary>
    ''' The profile name last cached through SetProfileSettings or ProfileName2. After a form closes
    ''' with Apply, ShowProfileMgrDialog and InvokeDialog copy it into the ProfileInfo they return.
    ''' </summary>
    Private m_strProfileName As String

    ''' <summary>
    ''' spTypeUnknown after construction. While it stays unknown the dialog methods return no
    ''' ProfileInfo, even for an Apply result.
    ''' </summary>
    Private m_ProfileType As ScanProfileTypeEnum

    ''' <summary>
    ''' -1 after SetProfileSettings for any type that is not an OS filter; otherwise the mask passed
    ''' to it.
    ''' </summary>
    Private m_OSTypeMask As Integer

    ''' <summary>
    ''' Exposed as IsDirty and copied to ProfileInfo.IsDirty when a dialog method builds its result.
    ''' </summary>
    Private m_bSavedProfileDetails As Boolean

    ''' <summary>
    ''' Kept at 0 or 1 by the Flags setter and set to SP_FLAG_TEST_COMPUTER_EXISTENCE by
    ''' InitializeDefaults; passed to each dialog form.
    ''' </summary>
    Private m_lFlags As Integer

    ''' <summary>
    ''' Despite its name this holds a ScanProfileDialogResultEnum. The dialog methods reset it to
    ''' Cancel before opening a form, the form can change it through DialogResult, and the dialog
    ''' method returns its final value.
    ''' </summary>
    Private m_CreationDisposition As ScanProfileDialogResultEnum

    ''' <summary>
    ''' Style requested for the manager form. ShowProfileMgrDialog falls back to ApplyCancel when it
    ''' holds a value outside the enum.
    ''' </summary>
    Private m_dialogButtons As ScanProfileDialogStyleEnum

    ''' <summary>
    ''' True only while ShowProfileMgrDialog, InvokeDialog or ShowPreview has a form open; the forms
    ''' can read it through InDialog.
    ''' </summary>
    Private m_bInvokeDlgComplete As Boolean

    Private m_lReservedFlags As Integer

    Private m_strDefaultNamingContext As String

    Public iEnumerationMode As Integer = ServerEnumeration.BrowserService

    Private m_nDirectorySearchTimeLimit As Integer = 0

    Private m_strFilter As String = String.Empty

    Private m_strDirSearcherFilter As String = String.Empty

    Private m_bUseRecursion As Integer = 0

    Private m_strADSPath As String = String.Empty

    ''' <summary>
    ''' Handed out and replaced by the ConnectionTable property; the setter swaps the DataTable
    ''' reference itself rather than copying rows into the existing table.
    ''' </summary>
    Private m_ConnectionTable As New DataTable("Profile Details")

    Private m_TempProfileTable As New DataTable("ProfileTable")

    Private m_strForestEnumUserName As String = String.Empty

    Public Property ForestEnumUserName As String
        Get
            Return m_strForestEnumUserName
        End Get
        Set(ByVal Value As String)
            m_strForestEnumUserName = Value
        End Set
    End Property

    Private m_strForestEnumPwd As String = String.Empty

    Public Property ForestEnumPassword As String
        Get
            Return m_strForestEnumPwd
        End Get
        Set(ByVal Value As String)
            m_strForestEnumPwd = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as m_ConnectionTable: ForestConnectionTable returns this reference and its
    ''' setter replaces it.
    ''' </summary>
    Private m_ForestConnectionTable As New DataTable("Profile Details")

    Public Property ForestConnectionTable As DataTable
        Get
            Return m_ForestConnectionTable
        End Get
        Set(ByVal Value As DataTable)
            m_ForestConnectionTable = Value
        End Set
    End Property

    Private m_ForestTempProfileTable As New DataTable("ProfileTable")

    Public Property ForestTempProfileTable As DataTable
        Get
            Return m_ForestTempProfileTable
        End Get
        Set(ByVal Value As DataTable)
            m_ForestTempProfileTable = Value
        End Set
    End Property

    Public Property ConnectionTable As DataTable
        Get
            Return m_ConnectionTable
        End Get
        Set(ByVal Value As DataTable)
            m_ConnectionTable = Value
        End Set
    End Property

    Public Property ProfileDialogButtons() As ScanProfileDialogStyleEnum
        Get
            Return m_dialogButtons
        End Get
        Set(ByVal Value As ScanProfileDialogStyleEnum)
            m_dialogButtons = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores out-of-range values instead of raising: Flags = 1 is stored, while Flags
    ''' = 2 or Flags = -1 leaves the previous value in place. The upper bound is
    ''' SP_FLAG_TEST_COMPUTER_EXISTENCE (1), so a new flag value above it would be dropped by this
    ''' check.
    ''' </summary>
    Public Property Flags() As Integer
        Get
            Return m_lFlags
        End Get
        Set(ByVal Value As Integer)
            If Value >= 0 And Value <= ScanProfileFlagsEnum.SP_FLAG_TEST_COMPUTER_EXISTENCE Then
                m_lFlags = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' CreateNew is 1 and EditExisting 2. Zero is not a member, so IsValidDisposition rejects a
    ''' variable left at its default.
    ''' </summary>
    Enum ScanProfileCreationDispositionEnum
        spDispositionCreateNew = 1
        spDispositionEditExisting
    End Enum

    ''' <summary>
    ''' Cancel (0) is what the dialog methods return unless the form sets Apply (1).
    ''' </summary>
    Enum ScanProfileDialogResultEnum
        spDialogResultCancel
        spDialogResultApply
    End Enum

    Enum ScanProfileDialogStyleEnum
        spDialogStyleApplyCancel
        spDialogStyleOKCancel
        spDialogStyleClose
    End Enum

    Enum ScanProfileFlagsEnum
        SP_FLAG_DONT_CHECK_COMPUTER_EXISTENCE
        SP_FLAG_TEST_COMPUTER_EXISTENCE
    End Enum

    ''' <summary>
    ''' The values 0 to 5 are written as numbers to the [Profile Type] column and read back by
    ''' GetProfileTypeFromDB, so reordering or inserting members changes the meaning of stored
    ''' profiles. The save entry points reject spTypeUnknown (0), so it is not written by them.
    ''' </summary>
    Enum ScanProfileTypeEnum
        spTypeUnknown
        spTypeImportedComputerList
        spTypeSelectedComputerList
        spTypeGenericOSFilterWithDomains
        spTypeGenericOSFilterWithoutDomains
        spTypeImportedIPAddressList
    End Enum


    ''' <summary>
    ''' Friend, so the forms in the same assembly can read it. A blank or whitespace-only value
    ''' raises spErrorInvalidArgument and leaves the stored path unchanged.
    ''' </summary>
    Friend Property AppPath() As String
        Get
            Return m_strAppPath
        End Get
        Set(ByVal Value As String)

            ' Trimming first lets ISEmpty see an empty string for a value made only of spaces.
            If Not mGlob.ISEmpty(Trim(Value)) Then
                m_strAppPath = Value
            Else
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, m_errorInvalidAppName)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Same rule as AppPath: a blank or whitespace-only log path raises spErrorInvalidArgument and
    ''' keeps the old value.
    ''' </summary>
    Friend Property ErrorLogFileName() As String
        Get
            Return m_strLogFilePathName
        End Get
        Set(ByVal Value As String)

            If Not mGlob.ISEmpty(Trim(Value)) Then
                m_strLogFilePathName = Value
            Else
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, m_errorInvalidLogFileName)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Unlike AppPath, a blank version is ignored without an error, so calling Initialize without
    ''' its optional version keeps whatever version was set before.
    ''' </summary>
    Friend Property ProductVersion() As String
        Get
            Return m_strProductVersionNumber
        End Get
        Set(ByVal Value As String)
            If Not mGlob.ISEmpty(Trim(Value)) Then
                m_strProductVersionNumber = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by m_CreationDisposition. A form holding this object through ProfileObject can set
    ''' it; ShowProfileMgrDialog and InvokeDialog return whatever it holds after the form closes.
    ''' </summary>
    Friend Property DialogResult() As ScanProfileDialogResultEnum
        Get
            Return m_CreationDisposition
        End Get
        Set(ByVal Value As ScanProfileDialogResultEnum)
            m_CreationDisposition = Value
        End Set
    End Property

    ''' <summary>
    ''' Plain read and write access to the cached name, without the blank check that
    ''' TryGetProfileName applies.
    ''' </summary>
    Friend Property ProfileName2() As String
        Get
            Return m_strProfileName
        End Get
        Set(ByVal Value As String)
            m_strProfileName = Value
        End Set
    End Property

    Friend Property ProfileType() As ScanProfileTypeEnum
        Get
            Return m_ProfileType
        End Get
        Set(ByVal Value As ScanProfileTypeEnum)
            m_ProfileType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached mask, which SetProfileSettings sets to -1 for list-type profiles.
    ''' </summary>
    Friend Property OsVersionMask() As Integer
        Get
            Return m_OSTypeMask
        End Get
        Set(ByVal Value As Integer)
            m_OSTypeMask = Value
        End Set
    End Property

    Friend Property IsDirty() As Boolean
        Get
            Return m_bSavedProfileDetails
        End Get
        Set(ByVal Value As Boolean)
            m_bSavedProfileDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets the forms tell whether they were opened through one of this object's dialog methods.
    ''' </summary>
    Friend Property InDialog() As Boolean
        Get
            Return m_bInvokeDlgComplete
        End Get
        Set(ByVal Value As Boolean)
            m_bInvokeDlgComplete = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens the profile manager form modally and reports how it closed. The form gets this object
    ''' through ProfileObject and can write back the cached name, type, dirty flag and result. After
    ''' it closes, an Apply result with a non-blank name and a known type becomes a new ProfileInfo
    ''' in varProfileInfo. Any other outcome leaves varProfileInfo Nothing.
    ''' </summary>
    Public Function ShowProfileMgrDialog(ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum
        Dim menuInvokeMode As ScanProfileDialogStyleEnum
        ShowProfileMgrDialog = ScanProfileDialogResultEnum.spDialogResultCancel

        '-------------------------------------------------------------
        ' Initialize
        '-------------------------------------------------------------
        m_CreationDisposition = ScanProfileDialogResultEnum.spDialogResultCancel
        ' Cleared first, so that a Cancel or an initialization error raised below never leaves a
        ' ProfileInfo from an earlier call in the caller's variable.
        varProfileInfo = Nothing

        '-------------------------------------------------------------
        ' Check if the class object has been initialized
        '-------------------------------------------------------------
        If Not CheckObjectInitialized() Then
            Dim strMsg As String
            strMsg = m_errorObjectNotInitialized
            ' Raised before On Error GoTo takes effect, so this error reaches the caller; errors
            ' after the next statement are only logged.
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        ' From here a failure, such as the form throwing, is logged and control resumes at
        ' ExitProc. ExitProc still disposes the form and returns the current result.
        On Error GoTo ErrHandler

        m_bInvokeDlgComplete = True
        ' An out-of-range style is not rejected; menuInvokeMode keeps its default 0, which is
        ' spDialogStyleApplyCancel. For example m_dialogButtons = 5 opens the form with Apply and
        ' Cancel.
        If IsValidDialogStyle(m_dialogButtons) Then
            menuInvokeMode = m_dialogButtons
        End If

        Dim profileMgrDlgObj As New ScanProfileManagerForm
        With profileMgrDlgObj
            .AppPath = AppPath
            .ErrorLogFileName = ErrorLogFileName
            .DialogStyle = menuInvokeMode
            ' The form gets this object itself, so its calls to the Friend properties change the
            ' state this method reads after ShowDialog returns.
            .ProfileObject = Me
            .Flags = Flags
            .ShowDialog()
        End With

        If m_CreationDisposition = ScanProfileDialogResultEnum.spDialogResultApply Then

            ' A blank cached name or spTypeUnknown gives an Apply result with varProfileInfo still
            ' Nothing.
            If Not mGlob.ISEmpty(Trim(m_strProfileName)) And Not m_ProfileType = ScanProfileTypeEnum.spTypeUnknown Then
                ' varProfileInfo is declared Object, so the three assignments below are resolved
                ' at run time against ProfileInfo's members.
                varProfileInfo = New ProfileInfo
                varProfileInfo.ProfileName = m_strProfileName
                varProfileInfo.profileType = m_ProfileType
                varProfileInfo.IsDirty = m_bSavedProfileDetails
            End If

        End If

' Reached after a normal close and also from ErrHandler, so the form is disposed and the in-dialog
' flag cleared on both paths.
ExitProc:
        ShowProfileMgrDialog = m_CreationDisposition
        If Not profileMgrDlgObj Is Nothing Then
            profileMgrDlgObj.Dispose()
        End If
        profileMgrDlgObj = Nothing
        m_bInvokeDlgComplete = False
        Exit Function
ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "ShowProfileMgrDialog", Nothing)
        End If
        Resume ExitProc
    End Function

    ''' <summary>
    ''' Opens the single-profile form to create a profile or edit an existing one. Argument errors
    ''' and a missing profile are raised to the caller before the form appears; once the form is
    ''' open, failures are logged instead. As in ShowProfileMgrDialog, only an Apply result with a
    ''' non-blank cached name and a known type fills varProfileInfo.
    ''' </summary>
    Public Function InvokeDialog(ByVal creationDisposition As ScanProfileCreationDispositionEnum, _
                            ByVal strProfileName As String, _
                            ByRef varProfileInfo As Object) As ScanProfileDialogResultEnum

        Dim bProfileExists As Boolean

        ' Initialize
        m_CreationDisposition = ScanProfileDialogResultEnum.spDialogResultCancel
        InvokeDialog = ScanProfileDialogResultEnum.spDialogResultCancel
        varProfileInfo = Nothing

        ' Error Handling
        ' Object Initialization
        If Not CheckObjectInitialized() Then
            Dim strMsg As String
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        ' check the validity of the disposition parameter
        If Not IsValidDisposition(creationDisposition) Then
            Dim strMsg As String
            strMsg = "Invalid disposition value."
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' check if the profile name is provided when Edit Existing option is 
        ' selected for displaying the Edit View dialog
        If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
            If mGlob.ISEmpty(Trim(strProfileName)) Then
                Dim strMsg As String
                strMsg = m_errorInvalidProfileName
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
            Else
                bProfileExists = Me.ScanProfileExists(strProfileName)
                If bProfileExists = False Then
                    Dim strMsg As String
                    strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
                    Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
                End If
            End If
        End If

        ' From here on, errors, including those thrown by the form, are logged and end at EXITPROC
        ' with the current result.
        On Error GoTo ErrHandler

        m_bInvokeDlgComplete = True
        '-------------------------------------------
        ' Invoke Profile Mgr Dialog
        '-------------------------------------------

        Dim profileDlgObj As New ScanProfileForm
        With profileDlgObj
            .AppPath = AppPath
            ' The disposition and name reach the form unchanged; for CreateNew the name may be
            ' blank.
            .creationDisposition = creationDisposition
            .ProfileName = strProfileName
            .ErrorLogFileName = ErrorLogFileName
            .Flags = Flags
            .ProfileObject = Me
            .ShowDialog()
        End With

        If m_CreationDisposition = ScanProfileDialogResultEnum.spDialogResultApply Then
            If Not mGlob.ISEmpty(Trim(m_strProfileName)) And Not m_ProfileType = ScanProfileTypeEnum.spTypeUnknown Then
                varProfileInfo = New ProfileInfo
                varProfileInfo.ProfileName = m_strProfileName
                varProfileInfo.profileType = m_ProfileType
                varProfileInfo.IsDirty = m_bSavedProfileDetails
            End If
        End If

' Common exit for success and error: it returns the result the form left, disposes the form and
' clears the in-dialog flag.
EXITPROC:
        InvokeDialog = m_CreationDisposition
        If Not profileDlgObj Is Nothing Then
            profileDlgObj.Dispose()
        End If
        profileDlgObj = Nothing
        m_bInvokeDlgComplete = False
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "InvokeDialog", Nothing)
        End If
        Resume EXITPROC
    End Function   ' InvokeDialog


    '******************************************************************************
    ' Purpose : Set Profile strAppPath strLogFilePathName And strProductVersionNumber
    ' Inputs  : [strAppPath], [strLogFilePathName], [strProductVersionNumber]
    ' Outputs : True/False
    '******************************************************************************
    Public Function Initialize(ByVal strAppPath As String, _
                               ByVal strLogFilePathName As String, _
                               Optional ByVal strProductVersionNumber As String = "") As Boolean

        ' Stores the paths, then makes sure two stores exist and creates any that are missing. The
        ' saved-profile store is SavedProfiles.dat or the SCPRCOMPtblSavedProfiles table; the host
        ' list store is Hosts.lst or SCPRCOMPtblServers. A blank app or log path raises
        ' spErrorInvalidArgument in the property setters, and a failed creation raises
        ' spErrorDatabaseCreationFailed, so the function otherwise returns True. It must run
        ' before the other public methods, whose CheckObjectInitialized call looks for the
        ' saved-profile store.
        Dim bExists, bHostListExists As Boolean
        Dim bConnectionSuccess As Boolean = False
        Dim strMsg As String

        bExists = False
        bHostListExists = False
        bConnectionSuccess = False

        AppPath = strAppPath
        ErrorLogFileName = strLogFilePathName
        ProductVersion = strProductVersionNumber


        ' In file mode, existence is tested with Dir, passing the System, Hidden and ReadOnly
        ' attributes so files carrying them are found too. An empty result means the file is
        ' absent.
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If Len(Dir(CurrentPath(m_cdatabaseConnectionFileName, True), FileAttribute.System Or FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then

                bExists = False
            Else

                bExists = True
            End If
        Else
            ' In SQL mode the test is for the header table inside the SQL database, not just for
            ' the database.
            bExists = DomainScannerHelper.CheckProfileTableExistence(ADConnectionManager.GetSQLDBName(), m_strLogFilePathName, ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles")
        End If

        If Not bExists Then
            ' IIf evaluates both of its arguments, so CurrentPath and GetSQLDBName both run
            ' whichever backend is selected; only the chosen value is passed on.
            bConnectionSuccess = CreateSavedProfilesDatabase(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()))

            If Not bConnectionSuccess Then
                strMsg = m_errorDatabaseCreation
                Err.Raise(ScanProfileErrorConstants.spErrorDatabaseCreationFailed, m_strClassName, m_errorDatabaseCreation)
            End If
        Else
            bConnectionSuccess = True
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            ' Same pattern for the host list store, which CreateHostListDatabase fills with a
            ' server table and a domain table rather than profile tables.
            If Len(Dir(CurrentPath("Hosts.lst", True), FileAttribute.System Or FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then

                bHostListExists = False
            Else

                bHostListExists = True
            End If
        Else
            bHostListExists = DomainScannerHelper.CheckProfileTableExistence(ADConnectionManager.GetSQLDBName(), m_strLogFilePathName, ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers")
        End If

        If Not bHostListExists Then
            bConnectionSuccess = CreateHostListDatabase(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath("Hosts.lst", True), ADConnectionManager.GetSQLDBName()))

            If Not bConnectionSuccess Then
                strMsg = m_errorDatabaseCreation
                Err.Raise(ScanProfileErrorConstants.spErrorDatabaseCreationFailed, m_strClassName, m_errorDatabaseCreation)
            End If
        Else
            bConnectionSuccess = True
        End If
        ' Only reached with bConnectionSuccess True, because each failure above raises instead of
        ' falling through.
        Initialize = bConnectionSuccess
    End Function

    ' This sub is invoked from profile dlg only
    ' It should not be exposed to end users
    ' As this is used for setting Profile Type which is disabled for users
    ' The SetProfile function should be used to create new profile entry 
    ' from interface program which is used only during creation
    Public Function CreateProfileFromComputerList(ByVal strProfileName As String, _
                                            ByVal profileType As ScanProfileTypeEnum, _
                                            ByVal creationDisposition As ScanProfileCreationDispositionEnum, _
                                            ByVal varComputerList As Object) As Boolean
        ' Saves a spTypeSelectedComputerList profile from an array of DOMAIN\HOST strings. Detail
        ' rows are rewritten for both dispositions, but a header row is added only for CreateNew.
        ' With the SQL backend the profile is then written again into the local file: the shared
        ' setting is switched to MDB, any local copy is deleted, details and header are saved, and
        ' Finally puts SQL back. The result is that of the last save, so in SQL mode it reflects
        ' the local copy.
        Dim bValid, bSuccess As Boolean
        Dim enumError As ScanProfileErrorConstants
        Dim strMsg, strDBName As String

        bValid = False
        bSuccess = False

        'Initialize
        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        'Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' This entry point accepts only one type; any other raises spErrorInvalidArgument.
        If Not profileType = ScanProfileTypeEnum.spTypeSelectedComputerList Then
            strMsg = m_errorInValidProfileType
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' For this type IsValidSetProfileInputs either returns True or raises, accepting only an
        ' Object() or String() array. A plain string or Nothing raises spErrorInvalidArgument
        ' before anything is written.
        bValid = IsValidSetProfileInputs(profileType, varComputerList)

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)
        Else
            strDBName = ADConnectionManager.GetSQLDBName()
        End If

        If bValid Then
            'Check for profile name if creation disposition is CreateNew
            If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                If ScanProfileExists(strProfileName) = True Then
                    strMsg = "A Profile called " & mGlob.Quotes(strProfileName) & " already exists."
                    Err.Raise(ScanProfileErrorConstants.spErrorProfileAlreadyExists, m_strClassName, strMsg)
                End If
            End If

            ' SaveProfileDetailsInDB deletes every detail row for this name, then inserts one row
            ' per entry that contains a backslash. If no entry does, it returns False and the next
            ' block raises spErrorProfileSaveFailed.
            bSuccess = SaveProfileDetailsInDB(strDBName, strProfileName, profileType, varComputerList, Nothing, Nothing)

            If bSuccess Then
                ' The header row is inserted only for a new profile; an edit keeps the existing
                ' header, including its stored type and version.
                If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                    bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
                End If
            Else
                strMsg = m_errorProfileSaveFailed
                enumError = ScanProfileErrorConstants.spErrorProfileSaveFailed

                Err.Raise(enumError, m_strClassName, strMsg)
            End If

            ' If SQL Authentication is being used, saved profile  is saved
            ' separately in MDB Enumeration database
            ' Database related information is being saved excluding the profile list name
            ' For reference in SQL backend it is done in order to fetch the profile
            ' when MDB Enumeration information is to be fetched directly
            ' so the structure in MDB will be similar to SQL with different
            ' database and tables name but same table structure
            ' MDB level changes are given in the else loop
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)

                ADConnectionManager.BackEndDatabase = DatabaseOption.MDB

                Try
                    ' Deleting first means the local copy is rebuilt with a fresh header, so
                    ' CreateNew and EditExisting both end with exactly one header row for the name
                    ' in the file.
                    If ScanProfileExists(strProfileName) Then
                        DeleteProfile(strProfileName)
                    End If

                    bSuccess = SaveProfileDetailsInMDB(strDBName, strProfileName, profileType, varComputerList, Nothing, Nothing)

                    If bSuccess Then
                        bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
                    Else
                        strMsg = m_errorProfileSaveFailed
                        enumError = ScanProfileErrorConstants.spErrorProfileSaveFailed

                        Err.Raise(enumError, m_strClassName, strMsg)
                    End If
                Finally
                    ' Runs even when a save or check raises, so the shared setting returns to SQL
                    ' whenever this block is left.
                    ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                End Try

            End If

        End If

        ' For CreateNew this is the header insert's result. For EditExisting in file mode it is
        ' the detail save's result, which had to be True to get here.
        CreateProfileFromComputerList = bSuccess
    End Function


    '-------------------------------------------------------------------------
    ' CreateOsFilterProfile
    '
    ' Purpose: Saves the profile details for the generic OS filter type
    '-------------------------------------------------------------------------
    Friend Function CreateOsFilterProfile(ByVal strProfileName As String, _
                             ByVal profileType As ScanProfileTypeEnum, _
                             ByVal creationDisposition As ScanProfileCreationDispositionEnum, _
                             ByVal iOSTypeMask As Integer, _
                             Optional ByVal varDomainList As Object = Nothing) As Boolean
        ' Saves an OS-filter profile. spTypeGenericOSFilterWithDomains gets one detail row per
        ' domain and spTypeGenericOSFilterWithoutDomains gets a single row without a domain; each
        ' row holds iOSTypeMask. Validation, the duplicate check, the header insert and the
        ' SQL-to-file mirror run in the same order as in CreateProfileFromComputerList.
        Dim bValid As Boolean
        Dim enumError As ScanProfileErrorConstants
        Dim strMsg As String
        Dim bSuccess As Boolean = False
        Dim strDBName As String

        ' Initialize
        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        ' Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If


        ' The raise needs both comparisons to fail, so only the two OS-filter types get through.
        If Not profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains And Not profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            strMsg = m_errorInValidProfileType
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' The mask must be a Short or Integer of 0 or more. For the with-domains type the list
        ' must also be an Object() or String() array whose entries contain no backslash. Each
        ' failure raises inside IsValidSetProfileInputs, so bValid is True whenever execution
        ' continues.
        bValid = IsValidSetProfileInputs(profileType, iOSTypeMask, varDomainList)

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)
        Else
            strDBName = ADConnectionManager.GetSQLDBName()
        End If

        If bValid Then
            'Check for profile name if creation disposition is CreateNew
            If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                If ScanProfileExists(strProfileName) = True Then
                    strMsg = "A Profile called " & mGlob.Quotes(strProfileName) & " already exists."
                    Err.Raise(ScanProfileErrorConstants.spErrorProfileAlreadyExists, m_strClassName, strMsg)
                End If
            End If

            ' The mask travels in the varProfileContents slot and the domain list in the
            ' varDomainList slot. SaveOSTypeProfile converts the mask with CInt and writes one row
            ' for each domain index from 0 to UBound.
            bSuccess = SaveProfileDetailsInDB(strDBName, strProfileName, profileType, iOSTypeMask, varDomainList, Nothing)

            If bSuccess Then
                If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                    bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
                End If
            Else
                strMsg = m_errorProfileSaveFailed
                enumError = ScanProfileErrorConstants.spErrorProfileSaveFailed

                Err.Raise(enumError, m_strClassName, strMsg)
            End If

            ' If SQL Authentication is being used, saved profile  is saved
            ' separately in MDB Enumeration database
            ' Database related information is being saved excluding the profile list name
            ' For reference in SQL backend it is done in order to fetch the profile
            ' when MDB Enumeration information is to be fetched directly
            ' so the structure in MDB will be similar to SQL with different
            ' database and tables name but same table structure
            ' MDB level changes are given in the else loop
            If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                ' Mirrors the profile into the local file exactly as CreateProfileFromComputerList
                ' does, with the same need for SavedProfiles.dat to exist.
                strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)

                ADConnectionManager.BackEndDatabase = DatabaseOption.MDB

                Try
                    If ScanProfileExists(strProfileName) Then
                        DeleteProfile(strProfileName)
                    End If

                    bSuccess = SaveProfileDetailsInMDB(strDBName, strProfileName, profileType, iOSTypeMask, varDomainList, Nothing)

                    If bSuccess Then
                        bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
                    Else
                        strMsg = m_errorProfileSaveFailed
                        enumError = ScanProfileErrorConstants.spErrorProfileSaveFailed

                        Err.Raise(enumError, m_strClassName, strMsg)
                    End If
                Finally
                    ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                End Try
            End If

        End If

        CreateOsFilterProfile = bSuccess
    End Function


    '******************************************************************************
    ' Purpose : Saves an imported computer list or IP address list profile
    ' Inputs  : [strProfileName], [profileType], [creationDisposition], 
    '           [strAdditionalInfo], [varSavedComputerList]
    ' Outputs : True/False
    '******************************************************************************
    Friend Function SaveImportedList(ByVal strProfileName As String, _
                            ByVal profileType As ScanProfileTypeEnum, _
                            ByVal creationDisposition As ScanProfileCreationDispositionEnum, _
                            ByVal strAdditionalInfo As String, _
                            ByRef varSavedComputerList As Object) As Boolean
        ' Saves an imported computer list or an imported IP address list. Unlike the other entry
        ' points it does not call IsValidSetProfileInputs. strAdditionalInfo becomes the Data
        ' Source value of every row, and varSavedComputerList is the host info manager whose
        ' error-free entries are written. A failed detail save raises spErrorImportFailed, and
        ' with the SQL backend the profile is mirrored into the local file.
        Dim bSuccess As Boolean = False
        Dim bResult As Boolean = False
        Dim enumError As ScanProfileErrorConstants
        Dim strDBName As String
        Dim strMsg As String

        ' Initialize
        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        'Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' Only the two imported types pass; selected lists and OS filters have their own entry
        ' points.
        If Not profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList And Not profileType = ScanProfileTypeEnum.spTypeImportedComputerList Then
            strMsg = m_errorInValidProfileType
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        ' Store the MDB name in local variable
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)
        Else
            strDBName = ADConnectionManager.GetSQLDBName()
        End If

        'Check for profile name if creation disposition is CreateNew
        If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
            If ScanProfileExists(strProfileName) Then
                strMsg = "A Profile called " & mGlob.Quotes(strProfileName) & " already exists."
                Err.Raise(ScanProfileErrorConstants.spErrorProfileAlreadyExists, m_strClassName, strMsg)
            End If
        End If

        ' The slot that holds a mask or a host array elsewhere holds the data source text here,
        ' and the manager object goes into the last, by-reference slot read by
        ' SaveProfileFromHostInfoMgrObject. For imported types the old detail rows are deleted
        ' inside that helper rather than by SaveProfileDetailsInDB.
        bSuccess = SaveProfileDetailsInDB(strDBName, strProfileName, profileType, strAdditionalInfo, Nothing, varSavedComputerList)

        If bSuccess Then
            If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Then
                bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
            End If
        Else
            strMsg = m_errorImportFailed
            enumError = ScanProfileErrorConstants.spErrorImportFailed

            Err.Raise(enumError, m_strClassName, strMsg)
        End If

        ' If SQL Authentication is being used, saved profile  is saved
        ' separately in MDB Enumeration database
        ' Database related information is being saved excluding the profile list name
        ' For reference in SQL backend it is done in order to fetch the profile
        ' when MDB Enumeration information is to be fetched directly
        ' so the structure in MDB will be similar to SQL with different
        ' database and tables name but same table structure
        ' MDB level changes are given in the else loop
        If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
            strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)

            ' Mirror into the local file after switching the shared setting; Finally restores SQL
            ' even when the raise below fires.
            ADConnectionManager.BackEndDatabase = DatabaseOption.MDB

            Try
                If ScanProfileExists(strProfileName) Then
                    DeleteProfile(strProfileName)
                End If

                bSuccess = SaveProfileDetailsInMDB(strDBName, strProfileName, profileType, strAdditionalInfo, Nothing, varSavedComputerList)

                If bSuccess Then
                    bSuccess = SaveProfileInDB(strDBName, strProfileName, profileType, m_strProductVersionNumber)
                Else
                    strMsg = m_errorImportFailed
                    enumError = ScanProfileErrorConstants.spErrorProfileSaveFailed

                    Err.Raise(enumError, m_strClassName, strMsg)
                End If
            Finally
                ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
            End Try

        End If

        ' As in the other save paths, in SQL mode this is the mirror's result.
        bResult = bSuccess
        SaveImportedList = bResult
    End Function

    '******************************************************************************
    ' Purpose : Saves the profile details according to the profile type
    ' Inputs  : [profileName], [profileType],[creationDisposition],
    '           [varSetProfileArgument],[varListOrDomainName],[varSavedComputerList]
    ' Outputs : True/False
    '******************************************************************************

    Friend Function SaveProfileByType(ByVal strProfileName As String, _
                            ByVal profileType As ScanProfileTypeEnum, _
                            ByVal creationDisposition As ScanProfileCreationDispositionEnum, _
                            ByVal varSetProfileArgument As Object, _
                            ByVal varListOrDomainName As Object, _
                       ByRef varSavedComputerList As Object) As Boolean
        ' Routes a generic save request to the entry point for its type and converts the loosely
        ' typed argument on the way: CStr for the data source of imported lists, CInt for OS
        ' masks. varListOrDomainName is used only by the with-domains filter, and
        ' varSavedComputerList only by the imported types. spTypeUnknown or any value outside the
        ' enum raises spErrorInvalidArgument.
        Dim bSuccess As Boolean = False

        Select Case profileType
            Case ScanProfileTypeEnum.spTypeImportedComputerList
                ' CStr turns Nothing into an empty string, so a missing data source is stored as
                ' empty text rather than causing an error here.
                bSuccess = SaveImportedList(strProfileName, profileType, creationDisposition, CStr(varSetProfileArgument), varSavedComputerList)

            Case ScanProfileTypeEnum.spTypeSelectedComputerList
                bSuccess = CreateProfileFromComputerList(strProfileName, profileType, creationDisposition, varSetProfileArgument)

            Case ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains
                ' CInt raises on non-numeric text and rounds a fractional value. Because
                ' CreateOsFilterProfile takes an Integer, the mask always reaches
                ' IsValidSetProfileInputs as VariantType.Integer from this path.
                bSuccess = CreateOsFilterProfile(strProfileName, profileType, creationDisposition, CInt(varSetProfileArgument), varListOrDomainName)

            Case ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains
                ' The without-domains filter drops varListOrDomainName, so CreateOsFilterProfile's
                ' optional list stays Nothing.
                bSuccess = CreateOsFilterProfile(strProfileName, profileType, creationDisposition, CInt(varSetProfileArgument))

            Case ScanProfileTypeEnum.spTypeImportedIPAddressList
                bSuccess = SaveImportedList(strProfileName, profileType, creationDisposition, CStr(varSetProfileArgument), varSavedComputerList)

            Case Else
                Dim strMsg As String
                strMsg = m_errorInValidProfileType
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End Select

        SaveProfileByType = bSuccess
    End Function

    '-------------------------------------------------------------------------
    ' Function: GetProfileComputerList
    '
    ' Purpose: This function returns the list of computer names (host names)
    ' that form the computer list part of the specified profile. For an
    ' OS filter profile, the function enumerates the computers (hosts) for
    ' that type of OS and returns the host names.
    '-------------------------------------------------------------------------
    Public Function GetProfileComputerList(ByVal strProfileName As String, _
                                    ByVal strDomainName As String, _
                                    ByRef varComputerList As Object, _
                                    ByRef varEntriesRead As Object) As Boolean
        ' Returns the computers a saved profile stands for. List-type profiles return their stored
        ' rows; OS-filter profiles enumerate strDomainName live through the helper object,
        ' filtered by the stored mask. varEntriesRead receives the entry count. Blank or unknown
        ' names, a domain that is missing or absent from a with-domains profile, and an unreadable
        ' mask all raise. A False result without an error comes only from a failed type read or a
        ' failed enumeration.
        Dim bSuccess As Boolean
        Dim bResult As Boolean = False

        bSuccess = False
        ' Outputs are reset first, so a raise or a False result never leaves an earlier list or
        ' count in the caller's variables.
        varEntriesRead = 0

        'Deallocate varSavedComputerList
        If Not IsNothing(varComputerList) Then
            varComputerList = Nothing
        End If

        Dim iOSVersionMask As Integer
        Dim profileType As ScanProfileTypeEnum
        Dim strMsg As String

        ' Without an initialized object (app path, log file, profile database) this raises spErrorObjectNotInitialized.
        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        'Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        If Not ScanProfileExists(strProfileName) Then
            strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
            Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
        End If

        ' find profile type from profile information stored in the DB
        If GetProfileType(strProfileName, profileType) Then
            If profileType = ScanProfileTypeEnum.spTypeSelectedComputerList Or profileType = ScanProfileTypeEnum.spTypeImportedComputerList _
                Or profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                ' With strDomainName Nothing each entry comes back as DOMAIN\HOST. With a domain
                ' given, only that domain's rows are read and each entry is the bare host name.
                bSuccess = GetProfileSelectedComputerList(strProfileName, profileType, strDomainName, varComputerList, ScanConstants.IpAddressAttributes.SP_ADDL_INFO_UNSPECIFIED)

                If bSuccess Then
                    ' The helper sizes the array to the row count, so UBound + 1 is the number of
                    ' entries: three saved hosts give UBound 2 and a count of 3.
                    varEntriesRead = UBound(varComputerList) + 1
                Else
                    If IsNothing(Trim(strDomainName)) Then
                        strMsg = "Unable to retrieve computer list for" & mGlob.Quotes(strProfileName) & " profile."
                    Else
                        strMsg = "Unable to retrieve computer list for " & _
                                    mGlob.Quotes(strDomainName) & " domain in " & _
                                    mGlob.Quotes(strProfileName) & " profile."
                    End If

                    Err.Raise(ScanProfileErrorConstants.spErrorProfileComputerListReadFailed, _
                                m_strClassName, strMsg)
                End If

            ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then

                ' If domain name empty, raise an invalid argument, else read the data for
                ' the corresponding profile
                If Not mGlob.ISEmpty(strDomainName) Then

                    ' For the with-domains filter the requested domain must appear in the
                    ' profile's detail rows under this profile type. Otherwise
                    ' spErrorProfileComputerListReadFailed is raised and nothing is enumerated.
                    If IsDomainExistsInProfile(strProfileName, profileType, strDomainName) Then

                        If GetProfileOSVersionMask(strProfileName, iOSVersionMask) Then
                            ' A stored mask of 0 passes and is handed to the enumeration; only a
                            ' negative stored value raises spErrorInvalidArgument.
                            If iOSVersionMask >= 0 Then
                                ' EnumerateDomain has the helper fill varComputerList and
                                ' varEntriesRead directly through the by-reference arguments, so
                                ' the count is not recomputed here.
                                bSuccess = EnumerateDomain(strDomainName, varComputerList, varEntriesRead, iOSVersionMask)

                            Else
                                strMsg = m_errorInvalidOSTypeMaskData
                                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
                            End If
                        Else
                            strMsg = "Unable to retrieve OS version mask for " & mGlob.Quotes(strProfileName) & " profile."
                            Err.Raise(ScanProfileErrorConstants.spErrorProfileOSVersionMaskReadFailed, m_strClassName, strMsg)
                        End If
                    Else
                        If IsNothing(Trim(strDomainName)) Then
                            strMsg = "Unable to retrieve computer list for" & mGlob.Quotes(strProfileName) & " profile."
                        Else
                            strMsg = "Unable to retrieve computer list for " & _
                                        mGlob.Quotes(strDomainName) & " domain in " & _
                                        mGlob.Quotes(strProfileName) & " profile."
                        End If

                        Err.Raise(ScanProfileErrorConstants.spErrorProfileComputerListReadFailed, _
                                    m_strClassName, strMsg)
                    End If
                Else
                    ' Both OS-filter types need a domain to enumerate; an empty name raises
                    ' spErrorInvalidArgument rather than enumerating every domain.
                    strMsg = m_errorInvalidDomainName
                    Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
                End If

            ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then  'GenericOSFwod

                ' The without-domains filter takes any non-empty domain name; nothing checks that
                ' the domain was stored with the profile, because such a profile stores none.
                If Not mGlob.ISEmpty(strDomainName) Then

                    If GetProfileOSVersionMask(strProfileName, iOSVersionMask) Then
                        If iOSVersionMask >= 0 Then
                            bSuccess = EnumerateDomain(strDomainName, varComputerList, varEntriesRead, iOSVersionMask)

                        Else
                            strMsg = m_errorInvalidOSTypeMaskData
                            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
                        End If
                    Else
                        strMsg = "Unable to retrieve OS version mask for " & mGlob.Quotes(strProfileName) & " profile."
                        Err.Raise(ScanProfileErrorConstants.spErrorProfileOSVersionMaskReadFailed, m_strClassName, strMsg)
                    End If

                Else
                    strMsg = m_errorInvalidDomainName
                    Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
                End If

            End If

        End If

        bResult = bSuccess

        GetProfileComputerList = bResult

    End Function  ' GetProfileComputerList

    '******************************************************************************
    ' Purpose : Cache Profile strProfileName And profileType In Class Member Variables
    ' Inputs  : [strProfileName], [profileType], [bIsDirty], [iOsTypeMask]
    ' Outputs : None
    '******************************************************************************
    Friend Sub SetProfileSettings(ByVal strProfileName As String, _
                    ByVal profileType As ScanProfileTypeEnum, _
                    ByVal bIsDirty As Boolean, _
                    ByVal iOsTypeMask As Integer)

        ' Caches the profile the forms are working on, so the dialog methods can report it
        ' afterwards. The mask is kept only for the two OS-filter types: SetProfileSettings("P1",
        ' spTypeSelectedComputerList, True, 7) stores -1 as the mask, while the same call with
        ' spTypeGenericOSFilterWithDomains stores 7.
        m_strProfileName = strProfileName
        m_ProfileType = profileType
        m_OSTypeMask = -1
        m_bSavedProfileDetails = bIsDirty

        If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or _
            profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            m_OSTypeMask = iOsTypeMask
        End If

    End Sub
    '-------------------------------------------------------------------------
    ' Function: TryGetProfileName
    '
    ' Purpose: Retrieves the profile name shown in the ProfileInfo Display 
    '          View of the Profile Mgr Dlg
    '-------------------------------------------------------------------------
    Friend Function TryGetProfileName(ByRef strProfileName As String) As Boolean
        ' Returns True and the cached name only when the name is non-blank after trimming.
        ' Otherwise strProfileName is set to Nothing and False is returned, so callers can tell an
        ' unset name from a real one.
        Dim result As Boolean

        If Not mGlob.ISEmpty(Trim(m_strProfileName)) Then
            strProfileName = m_strProfileName
            result = True
        Else
            strProfileName = Nothing
            result = False
        End If

        TryGetProfileName = result
    End Function


    '******************************************************************************
    ' Purpose : Retrieved Saved Profile Settings
    ' Inputs  : [strProfileName], [profileType],[varSetProfileArgument],   
    '            [varListOrDomainName]
    ' Outputs : True/False
    '******************************************************************************

    Friend Function GetProfileSettings(ByVal strProfileName As String, _
                        ByRef profileType As ScanProfileTypeEnum, _
                        ByRef varSetProfileArgument As Object, _
                        Optional ByRef varListOrDomainName As Object = "Nothing") As Boolean
        ' Reads back what a saved profile was created from, in the form the save paths accept. OS
        ' filters return the mask, and the with-domains type also its domain list; imported lists
        ' return the Data Source text; selected lists return the DOMAIN\HOST array. profileType is
        ' returned as well. The error handler is installed first, so errors raised by
        ' GetProfileType for a blank or unknown name are logged and become a False result.
        Dim iOSTypeMask As Integer

        On Error GoTo StdErrorHandler

        Dim bSuccess As Boolean
        Dim strDataSourceName As String = ""
        bSuccess = False

        If Not IsNothing(strProfileName) Then
            If GetProfileType(strProfileName, profileType) Then

                Select Case profileType

                    Case ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains, _
                         ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains

                        ' The mask is returned even when the read fails; it is then 0, from
                        ' GetProfileOSVersionMask, and bSuccess is False.
                        bSuccess = GetProfileOSVersionMask(strProfileName, iOSTypeMask)
                        varSetProfileArgument = iOSTypeMask

                        ' If Profile type is fingerprint with domain , 
                        ' also return the saved domain names in VarListOrDomainNAme

                        If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                            ' The domain list is read only after the mask read succeeded, and its
                            ' own result then decides bSuccess.
                            If bSuccess Then
                                If Not ("IsNothing" = varListOrDomainName) Then
                                    bSuccess = GetProfileSelectedDomainList(strProfileName, varListOrDomainName)
                                End If
                            End If
                        End If

                    Case ScanProfileTypeEnum.spTypeImportedComputerList

                        ' Both imported types report the Data Source text of the first matching
                        ' detail row; the hosts themselves can be loaded separately through
                        ' ImportData with a database source.
                        If GetProfileDataSourceName(strProfileName, strDataSourceName) Then
                            varSetProfileArgument = strDataSourceName
                            bSuccess = True
                        End If

                    Case ScanProfileTypeEnum.spTypeSelectedComputerList

                        ' Passing Nothing as the domain returns every row as DOMAIN\HOST, the same
                        ' form SaveSelectedComputerList splits when saving.
                        bSuccess = GetProfileSelectedComputerList(strProfileName, profileType, Nothing, varSetProfileArgument, ScanConstants.IpAddressAttributes.SP_ADDL_INFO_UNSPECIFIED)

                    Case ScanProfileTypeEnum.spTypeImportedIPAddressList

                        If GetProfileDataSourceName(strProfileName, strDataSourceName) Then
                            varSetProfileArgument = strDataSourceName
                            bSuccess = True
                        End If

                End Select

            End If
        End If

EXITPROC:
        GetProfileSettings = bSuccess
        Exit Function

StdErrorHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetProfileSettings", Nothing)
        End If
        Resume EXITPROC
    End Function  ' GetProfileSettings

    Friend Function EnumerateDomain(ByVal strDomainName As String, _
                            ByRef varComputerList As Object, _
                            ByRef varEntriesRead As Object, _
                            ByVal iGenericOSTypeMask As Integer) As Boolean

        ' Creates the helper through its COM ProgId at run time and has it list the computers of
        ' one domain, filtered by the OS mask. The output arrays are filled by the helper through
        ' the by-reference arguments. True means GetComputerList returned without raising. A
        ' missing registration, a failed creation or an error inside the helper is logged and
        ' gives False.
        On Error GoTo ErrHandler

        Dim bSuccess As Boolean = False
        Dim varParserObj As Object

        'Deallocate varSavedComputerList
        If Not IsNothing(varComputerList) Then
            ' Cleared first, so a failure before the helper writes leaves Nothing rather than an
            ' earlier list.
            varComputerList = Nothing
        End If

        ' Instantiate the ScanProfileHelper class object
        varParserObj = CreateObject("HyperVDomainScannerHelper.ScanProfileHelper")

        ' Set parser obj error log file name
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            ' The log path is passed on only when set, so the helper logs to the same file as this
            ' class.
            varParserObj.ErrorLogFileName = m_strLogFilePathName
        End If

        ' call the scan profile helper to enumerate the Domain 
        ' and get the computer list
        varParserObj.GetComputerList(strDomainName, varEntriesRead, _
                                        varComputerList, iGenericOSTypeMask)

        bSuccess = True
EXITPROC:
        ' The helper reference is released on both the success and the error path.
        varParserObj = Nothing
        EnumerateDomain = bSuccess
        Exit Function
ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "EnumerateDomain", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function


    Friend Function GetDomains(ByRef varDomainList As Object, _
                        ByRef varEntriesRead As Object) As Boolean

        ' Same late-bound helper pattern as EnumerateDomain, but here the helper's own Boolean
        ' from GetDomainList becomes the result. GetProfileDomainList uses it for the
        ' without-domains filter.
        On Error GoTo ErrHandler

        Dim bSuccess As Boolean = False
        Dim varParserObj As Object

        ' Instantiate the ScanProfileHelper class object
        varParserObj = CreateObject("HyperVDomainScannerHelper.ScanProfileHelper")

        ' Set parser obj error log file name
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            varParserObj.ErrorLogFileName = m_strLogFilePathName
        End If

        ' call the scan profile helper to get the domain list
        bSuccess = varParserObj.GetDomainList(varDomainList, varEntriesRead)

EXITPROC:
        GetDomains = bSuccess
        varParserObj = Nothing
        Exit Function
ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetDomains", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function


    ''' <summary>
    ''' Checked wrapper around GetProfileOSVersionMask. It raises for an uninitialized object, a
    ''' blank name or an unknown profile, and otherwise returns the read result, with the mask 0
    ''' when that read fails.
    ''' </summary>
    Friend Function GetOSVersionMask(ByVal strProfileName As String, ByRef iosTypeMask As Integer) As Boolean
        Dim bSuccess As Boolean = False
        Dim strMsg As String

        If CheckObjectInitialized() Then
            'Validate input
            If Not mGlob.ISEmpty(Trim(strProfileName)) Then
                If ScanProfileExists(strProfileName) Then
                    bSuccess = GetProfileOSVersionMask(strProfileName, iosTypeMask)
                Else
                    strMsg = "The " & mGlob.Quotes(strProfileName) & " was not found."
                    Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
                End If

            Else
                strMsg = m_errorInvalidProfileName
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
            End If

        Else
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        GetOSVersionMask = bSuccess
    End Function


    '-------------------------------------------------------------------------
    ' GetProfileOSVersionMask
    '
    ' Purpose: Retrieves the OS type mask that is required to scan the 
    '          'fingerprint' type profile entered in the applciation from 
    '          the database.
    '-------------------------------------------------------------------------
    Private Function GetProfileOSVersionMask(ByVal strProfileName As String, ByRef iosTypeMask As Integer) As Boolean

        ' Reads the mask from the profile's detail rows. A with-domains filter has one row per
        ' domain, each holding the same mask, so DISTINCT collapses them: three domain rows all
        ' holding 5 give one row and a mask of 5. Only the first row is read. A profile with no
        ' rows, or with a NULL mask as a selected computer list has, returns False and leaves the
        ' mask at 0.
        On Error GoTo ErrHandler

        Dim bReadSuccess, bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRSOpen As Boolean = False

        bReadSuccess = False
        ' Set before any work, so the by-reference argument never keeps the caller's old value.
        iosTypeMask = 0

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, CurrentPath(m_cdatabaseConnectionFileName, True))
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, ADConnectionManager.GetSQLDBName())
        End If

        If bConnectionSuccess Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bRSOpen = OpenRecordSet(rs, "SELECT DISTINCT([OS Type Mask]) FROM [tblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName), db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                bRSOpen = OpenRecordsetEx(db, rs, "SELECT DISTINCT([OS Type Mask]) FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))
            End If

            If bRSOpen Then
                If Not rs.EOF Then
                    If Not IsDBNull(rs("OS Type Mask").Value) Then
                        iosTypeMask = rs("OS Type Mask").Value
                        bReadSuccess = True
                    End If
                End If

                ' Closed here on the normal path. EXITPROC closes again whatever is still held,
                ' which covers paths where an error skipped these statements.
                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

' The result is assigned first; then any recordset or connection still held is closed with the
' helper that matches the backend.
EXITPROC:
        GetProfileOSVersionMask = bReadSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

        Exit Function

ErrHandler:

        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetProfileOSVersionMask", Nothing)
        End If

        Resume EXITPROC
    End Function   ' GetProfileOSVersionMask

    '******************************************************************************
    ' Purpose: Retrieves Profile DataSourceName of a Profile
    ' Inputs : [strProfileName], [strProfileListPath]
    ' Outputs : Boolean
    '******************************************************************************

    Private Function GetProfileDataSourceName(ByVal strProfileName As String, _
                        ByRef strProfileListPath As String) As Boolean

        ' Returns the Data Source column of the first detail row found for the profile.
        ' SaveProfileFromHostInfoMgrObject writes the same value on every row of an imported
        ' profile, so which row comes first does not matter. No rows returns False with
        ' strProfileListPath Nothing.
        On Error GoTo ErrHandler

        Dim bReadSuccess, bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim haveData As Boolean = False

        bReadSuccess = False
        strProfileListPath = Nothing

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, CurrentPath(m_cdatabaseConnectionFileName, True))
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, ADConnectionManager.GetSQLDBName())
        End If

        If bConnectionSuccess Then
            'Open the recordset based on the database option
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                haveData = OpenRecordSet(rs, "SELECT [Data Source] FROM [tblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName), db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                haveData = OpenRecordsetEx(db, rs, "SELECT [Data Source] FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))
            End If

            If haveData Then
                If Not rs.EOF Then
                    ' A NULL Data Source cannot be assigned to a String, so that case ends in the
                    ' handler, is logged, and the result stays False.
                    strProfileListPath = rs("Data Source").Value
                    bReadSuccess = True
                End If


                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
EXITPROC:
        GetProfileDataSourceName = bReadSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetProfileDataSourceName", Nothing)
        End If
        Resume EXITPROC
    End Function

    '******************************************************************************
    ' Purpose : Retrieves Selected Computer List
    ' Inputs  : [strProfileName], [profileType], [strDomainName],
    '           [varSetProfileArgument], [addlInfo]
    ' Outputs : Boolean
    '******************************************************************************
    Private Function GetProfileSelectedComputerList(ByVal strProfileName As String, _
                        ByVal profileType As ScanProfileTypeEnum, ByVal strDomainName As String, _
                        ByRef varSetProfileArgument As Object, ByVal addlInfo As ScanConstants.IpAddressAttributes) As Boolean
        ' Builds an array of display strings from a profile's detail rows, one entry per row in
        ' the order the store returns them. Without a domain filter each entry is DOMAIN\HOST;
        ' with strDomainName set, only that domain's rows are read and each entry is the bare host
        ' name. For imported IP lists, when addlInfo contains the SP_ADDL_INFO_IPADDRESS bit, the
        ' stored address is appended in brackets. True needs at least one row.
        Dim bHasIPAddress As Boolean
        On Error GoTo ErrHandler
        Dim bBindSuccess, haveData, bConnectionSuccess As Boolean
        Dim iLoopIndex As Integer

        Dim db As Object = Nothing
        Dim rs As Object = Nothing

        bConnectionSuccess = False
        Dim bValidConnection As Boolean = False

        Dim strHostName As String
        Dim strConnectionString, strSelectionString As String
        Dim strProfileTable As String = String.Empty

        haveData = False
        iLoopIndex = 0

        ' Cleared first, so a profile with no rows returns Nothing instead of the caller's earlier
        ' array.
        If Not IsNothing(varSetProfileArgument) Then
            varSetProfileArgument = Nothing
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strConnectionString = CurrentPath(m_cdatabaseConnectionFileName, True)
            strProfileTable = "[tblSavedProfileDetails]"
        Else
            strConnectionString = ADConnectionManager.GetSQLDBName()
            strProfileTable = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
        End If

        strSelectionString = "SELECT [Domain Name], [Host Name], [IP Address] FROM " & _
                                 strProfileTable & " WHERE [Profile Name]=" & mGlob.Quotes(strProfileName)
        ' bBindSuccess only records whether the domain should be prefixed: True when no domain
        ' filter is given, False when the WHERE clause already limits the rows to one domain.
        If IsNothing(strDomainName) = False Then
            strSelectionString = strSelectionString & " AND [Domain Name] = " & mGlob.Quotes(strDomainName)
            bBindSuccess = False
        Else
            bBindSuccess = True
        End If

        If profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            If (addlInfo And ScanConstants.IpAddressAttributes.SP_ADDL_INFO_IPADDRESS) = ScanConstants.IpAddressAttributes.SP_ADDL_INFO_IPADDRESS Then
                bHasIPAddress = True
            Else
                bHasIPAddress = False
            End If
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, strConnectionString)
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strConnectionString)
        End If

        If bConnectionSuccess Then
            ' A client-side cursor is requested in both branches so RecordCount holds the real row
            ' count before the loop; the array is sized from it, and a count of -1 would make the
            ' ReDim fail.
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bValidConnection = OpenRecordSet(rs, strSelectionString, db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                bValidConnection = OpenRecordsetExWithLocation(db, rs, strSelectionString, CursorLocationEnum.adUseClient)
            End If

            If bValidConnection Then
                If Not rs.EOF Then
                    ' Sized to RecordCount - 1 so the loop, counting from 0, fills every slot:
                    ' four rows give indexes 0 to 3.
                    ReDim varSetProfileArgument(rs.RecordCount - 1)

                    While Not rs.EOF
                        If bBindSuccess Then
                            strHostName = rs("Domain Name").Value & "\" & rs("Host Name").Value
                        Else
                            strHostName = rs("Host Name").Value
                        End If

                        If bHasIPAddress Then
                            strHostName = strHostName & " [" & rs("IP Address").Value & "]"
                        End If

                        varSetProfileArgument(iLoopIndex) = strHostName

                        iLoopIndex = iLoopIndex + 1

                        rs.MoveNext()
                    End While

                    ' Set only after rows were read, so a profile without detail rows returns
                    ' False with the array still Nothing.
                    haveData = True
                End If

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        GetProfileSelectedComputerList = haveData

        ' clean up 
        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetProfileSelectedComputerList", Nothing)
        End If

        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: IsValidDisposition
    '
    ' Purpose: [Private] Returns True or False depending upon whether the
    '          creation disposition is valid or not
    '-------------------------------------------------------------------------
    Private Function IsValidDisposition(ByVal creationDisposition As ScanProfileCreationDispositionEnum) As Boolean
        ' Accepts exactly the two enum members, 1 and 2; any other value, including 0 from an
        ' unset variable, is invalid.
        Dim bValid As Boolean

        If creationDisposition = ScanProfileCreationDispositionEnum.spDispositionCreateNew Or _
            creationDisposition = ScanProfileCreationDispositionEnum.spDispositionEditExisting Then
            bValid = True
        Else
            bValid = False
        End If

        IsValidDisposition = bValid
    End Function

    '-------------------------------------------------------------------------
    ' Function: IsValidDomainList
    '
    ' Purpose: [Private] Returns True or False depending upon whether the 
    '          domain list is valid or not
    '-------------------------------------------------------------------------
    Private Function IsValidDomainList(ByRef varDomainList As Object) As Boolean
        ' A domain list is valid when it is not Nothing and no entry contains a backslash, since
        ' an entry like DOM\PC1 names a computer, not a domain. An array with no elements passes
        ' because the loop runs zero times. A value UBound cannot take, such as a scalar, raises,
        ' is logged and gives False.
        On Error GoTo ErrHandler

        Dim bValid As Boolean = False
        Dim iLoopCtr As Integer

        If IsNothing(varDomainList) Then
            Exit Function
        End If

        bValid = True

        For iLoopCtr = 0 To UBound(varDomainList)
            ' InStr returns a 1-based position or 0, so a backslash anywhere in an entry makes the
            ' whole list invalid and ends the scan.
            If InStr(CStr(varDomainList(iLoopCtr)), "\") > 0 Then
                bValid = False
                Exit For
            End If
        Next

ExitProc:
        IsValidDomainList = bValid
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "IsValidDomainList", Nothing)
        End If

        bValid = False
        Resume ExitProc
    End Function

    '-------------------------------------------------------------------------
    ' Function: IsValidComputerList
    '
    ' Purpose: [Private] Returns True or False depending upon whether the 
    '          computer list is valid or not
    '-------------------------------------------------------------------------
    Private Function IsValidComputerList(ByRef varSavedComputerList As Object) As Boolean
        ' The reverse of IsValidDomainList: every entry must contain a backslash, so DOM\PC1
        ' passes while a bare PC1 makes the whole list invalid. Nothing gives False, and a scalar
        ' that UBound rejects is logged and gives False.
        On Error GoTo ErrHandler

        Dim bValid As Boolean = False
        Dim iLoopCtr As Integer

        If IsNothing(varSavedComputerList) Then
            Exit Function
        End If

        bValid = True

        For iLoopCtr = 0 To UBound(varSavedComputerList)
            If InStr(CStr(varSavedComputerList(iLoopCtr)), "\") = 0 Then
                bValid = False
                Exit For
            End If
        Next

ExitProc:
        IsValidComputerList = bValid
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "IsValidComputerList", Nothing)
        End If

        bValid = False
        Resume ExitProc
    End Function


    '-----------------------------------------------------------------------------
    ' Function: IsValidDialogStyle
    '
    ' Purpose: [Private] Returns True or False depending upon whether the dialog
    '          style is valid or not
    '-----------------------------------------------------------------------------
    Private Function IsValidDialogStyle(ByVal iDialogStyle As ScanProfileDialogStyleEnum) As Boolean

        ' True for the three enum values 0, 1 and 2 only; all three inequalities must hold before
        ' a value is rejected.
        If iDialogStyle <> ScanProfileDialogStyleEnum.spDialogStyleApplyCancel And _
            iDialogStyle <> ScanProfileDialogStyleEnum.spDialogStyleClose And _
            iDialogStyle <> ScanProfileDialogStyleEnum.spDialogStyleOKCancel Then
            IsValidDialogStyle = False
        Else
            IsValidDialogStyle = True
        End If

    End Function

    '-----------------------------------------------------------------------------
    ' Function: IsValidProfileType
    '
    ' Purpose: [Private] Determines if the specified profile type is valid
    '-----------------------------------------------------------------------------
    Private Function IsValidProfileType(ByVal profileType As ScanProfileTypeEnum) As Boolean

        ' Types 1 through 5 are valid; spTypeUnknown (0) and values outside the enum fall out of
        ' the Select and return False.
        Select Case profileType
            Case ScanProfileTypeEnum.spTypeImportedComputerList, _
                ScanProfileTypeEnum.spTypeSelectedComputerList, _
                ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains, _
                ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains, ScanProfileTypeEnum.spTypeImportedIPAddressList

                IsValidProfileType = True
                Exit Function

        End Select

        IsValidProfileType = False
    End Function

    '-------------------------------------------------------------------------
    ' Function: IsValidSetProfileInputs
    '
    ' Purpose: [Private] This function checks the validity of the input 
    '          parameters used for creating a profile
    '-------------------------------------------------------------------------
    Private Function IsValidSetProfileInputs(ByRef profileType As ScanProfileTypeEnum, ByRef varSetProfileArgument As Object, Optional ByRef varListOrDomainName As Object = Nothing) As Boolean
        ' Checks the raw creation argument against the profile type, using the variant type the
        ' argument arrives with. Invalid input mostly raises spErrorInvalidArgument instead of
        ' returning False. OS filters need a Short or Integer mask of 0 or more; the with-domains
        ' filter also needs an Object() or String() domain list without backslashes. Selected
        ' lists need an Object() or String() array, and imported computer lists a String or
        ' Object. Imported IP lists and unknown types match no branch and return False.
        Dim errorDesc As String
        Dim bValidInput As Boolean
        Dim argVarType As Microsoft.VisualBasic.VariantType
        Dim bResult As Boolean = False
        Dim iDomainListTypeMask As Microsoft.VisualBasic.VariantType

        argVarType = VarType(varSetProfileArgument)

        ' Check inputs. varSetProfileArgument >= 0 And varListOrDomainName Is a list
        If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Or _
            profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then

            bValidInput = False

            ' Only these two variant types pass. A Long, Double or numeric-string mask raises even
            ' when its value is not negative, and so does -1.
            If argVarType = VariantType.Short Or argVarType = VariantType.Integer Then
                If varSetProfileArgument >= 0 Then
                    bValidInput = True
                End If
            End If

            If Not bValidInput Then
                errorDesc = m_errorInvalidOSTypeMaskFlag
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, _
                            m_strClassName, errorDesc)
            End If

            If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                If bValidInput Then
                    bValidInput = False
                    iDomainListTypeMask = VarType(varListOrDomainName)
                    ' VarType reports an array as VariantType.Array plus its element type: a
                    ' String() gives 8192 + 8 = 8200 and an Object() gives 8192 + 9 = 8201. Arrays
                    ' of any other element type are rejected.
                    If iDomainListTypeMask = (VariantType.Array Or VariantType.Object) Or iDomainListTypeMask = (VariantType.Array Or VariantType.String) Then
                        bValidInput = IsValidDomainList(varListOrDomainName)
                    End If
                End If


                If Not bValidInput Then
                    errorDesc = m_errorInvalidDomainList
                    Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, _
                                m_strClassName, errorDesc)
                End If
            End If

        ElseIf profileType = ScanProfileTypeEnum.spTypeSelectedComputerList Then
            If argVarType = (VariantType.Array Or VariantType.Object) Or argVarType = (VariantType.Array Or VariantType.String) Then
                bValidInput = True
            Else
                bValidInput = False
                errorDesc = "Invalid argument. Expected computer list."
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, _
                           m_strClassName, errorDesc)

            End If
        ElseIf profileType = ScanProfileTypeEnum.spTypeImportedComputerList Then
            ' A single String or Object is expected here, not an array, since an imported list
            ' carries its source text rather than host names.
            If argVarType = VariantType.String Or argVarType = VariantType.Object Then
                bValidInput = True
            Else
                bValidInput = False
                errorDesc = m_errorInvalidFileName
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, _
                           m_strClassName, errorDesc)

            End If
        End If

        bResult = bValidInput

        IsValidSetProfileInputs = bResult
    End Function
    '******************************************************************************
    ' Purpose : Get Profile Type
    ' Inputs  : [strProfileName], [profileType]
    ' Outputs : True/False
    '******************************************************************************

    Public Function GetProfileType(ByVal strProfileName As String, _
                                ByRef profileType As ScanProfileTypeEnum) As Boolean

        ' Raises for an uninitialized object, a blank name or a name with no header row, then
        ' reads [Profile Type] from the header. profileType is spTypeUnknown whenever that read
        ' fails, and the function then returns False.
        Dim bSuccess As Boolean = False
        Dim bGetProfileSuccess As Boolean = False
        Dim strMsg As String

        bGetProfileSuccess = False
        profileType = ScanProfileTypeEnum.spTypeUnknown

        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        'Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        If Not ScanProfileExists(strProfileName) Then
            strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
            Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
        End If

        bGetProfileSuccess = GetProfileTypeFromDB(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), strProfileName, profileType)
        bSuccess = bGetProfileSuccess

        GetProfileType = bSuccess
    End Function  ' GetProfileType

    ''' <summary>
    ''' Reads the stored type from the first header row with the name. No matching row, or any
    ''' error, leaves spTypeUnknown and returns False.
    ''' </summary>
    Private Function GetProfileTypeFromDB(ByVal strDBName As String, ByVal strProfileName As String, ByRef profileType As ScanProfileTypeEnum) As Boolean

        On Error GoTo ErrHandler

        Dim bSuccess, bOpen As Boolean

        Dim db As Object = Nothing
        Dim rs As Object = Nothing

        bOpen = False
        Dim bDBConnectionActive As Boolean = False
        bSuccess = False

        profileType = ScanProfileTypeEnum.spTypeUnknown

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

            bOpen = OpenConnection(db, strDBName)
        Else

            bOpen = OpenDBConnectionEx(db, strDBName)
        End If

        If bOpen Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                bDBConnectionActive = OpenRecordSet(rs, "SELECT [Profile Type] FROM [tblSavedProfiles]" _
                                    & " WHERE [Profile Name]=" & mGlob.Quotes(strProfileName), db,
                                    CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockPessimistic, CursorLocationEnum.adUseClient)
            Else

                bDBConnectionActive = OpenRecordsetEx(db, rs, "SELECT [Profile Type] FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles]" _
                                    & " WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))

            End If

            If bDBConnectionActive Then
                If Not rs.EOF Then

                    ' The stored number is assigned to the enum without a range check; a stored 3
                    ' becomes spTypeGenericOSFilterWithDomains.
                    profileType = rs("Profile Type").Value

                    bSuccess = True
                End If

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

        ' clean up 
EXITPROC:
        GetProfileTypeFromDB = bSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If

        End If

        Exit Function

ErrHandler:

        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, _
                               Err.Number, _
                               Err.Description, _
                               m_strClassName, _
                               "GetProfileTypeFromDB", Nothing)
        End If

        bSuccess = False

        Resume EXITPROC

    End Function


    '******************************************************************************
    ' Purpose : Deletes A Saved Profile
    ' Inputs  : [strProfileName]
    ' Outputs : True/False
    '******************************************************************************


    Public Function DeleteProfile(ByVal strProfileName As String) As Boolean
        ' Removes a profile's header and detail rows from the active store. With the SQL backend
        ' it also deletes the copy in the local file by switching the shared setting to MDB, and
        ' True then needs both deletions to succeed. If the local copy is missing, or the check
        ' there raises, the error is caught and logged, SQL is restored, and the result keeps the
        ' SQL deletion's outcome. A local deletion that returns False makes the result False.
        Dim bSuccess As Boolean = False
        Dim strMsg As String

        If CheckObjectInitialized() Then
            'Validate input
            If Not IsNothing(strProfileName) Then
                If ScanProfileExists(strProfileName) Then
                    bSuccess = DeleteProfileFromDB(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), strProfileName)
                Else
                    strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
                    Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
                End If

                ' If SQL Authentication is being used, all information 
                ' are stored in the enumeration database as well
                ' so, the profile name is also deleted from it
                ' by treating the backend as MDB and passing the 
                ' database name parameter as the enumeration DB in
                ' order to invoke the same function
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    Try
                        ADConnectionManager.BackEndDatabase = DatabaseOption.MDB

                        If ScanProfileExists(strProfileName) Then

                            ' And combines the SQL and local outcomes, so both must succeed for
                            ' True.
                            bSuccess = bSuccess And DeleteProfileFromDB(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), strProfileName)

                        Else
                            Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
                        End If

                        ' Restored here on the success path; the Catch block below restores it
                        ' when the mirror step throws.
                        ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                    Catch ex As Exception

                        ADConnectionManager.BackEndDatabase = DatabaseOption.SQL
                        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
                            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, ex.Message, m_strClassName, "DeleteProfile", Nothing)
                        End If

                    End Try
                End If

            Else
                strMsg = m_errorInvalidProfileName
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
            End If

        Else
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        DeleteProfile = bSuccess
    End Function

    Private Function DeleteProfileFromDB(ByVal strDBName As String, ByVal strProfileName As String) As Boolean
        ' Runs two DELETE statements, header table first and detail table second, each removing
        ' every row with the name, so duplicate rows go as well. True means both statements ran on
        ' an opened connection without error, not that any rows existed.
        On Error GoTo ErrHandler

        Dim bLoopVar, bOpen As Boolean
        Dim db As Object = Nothing
        bOpen = False
        bLoopVar = False
        Dim strProfileTable As String = String.Empty
        Dim strProfileDetailsTable As String = String.Empty

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bOpen = OpenConnection(db, strDBName)
            strProfileTable = "[tblSavedProfiles]"
            strProfileDetailsTable = "[tblSavedProfileDetails]"
        Else
            bOpen = OpenDBConnectionEx(db, strDBName)
            strProfileTable = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles]"
            strProfileDetailsTable = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
        End If

        If bOpen Then
            db.Execute("DELETE FROM " & strProfileTable & " WHERE [Profile Name]=" & mGlob.Quotes(strProfileName), , mGlob.adExecuteNoRecords)

            db.Execute("DELETE FROM " & strProfileDetailsTable & " WHERE [Profile Name]=" & mGlob.Quotes(strProfileName), , mGlob.adExecuteNoRecords)

            bLoopVar = True

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        DeleteProfileFromDB = bLoopVar

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "DeleteProfileFromDB", Nothing)
        End If
        bLoopVar = False
        Resume EXITPROC

    End Function

    '******************************************************************************
    ' Purpose : Save Profile To DataBase Table
    ' Inputs  : [strDBName], [strProfileName], [profileType], [strVersion]
    ' Outputs : True/False
    '******************************************************************************

    Private Function SaveProfileInDB(ByVal strDBName As String, _
                             ByVal strProfileName As String, _
                             ByVal profileType As ScanProfileTypeEnum, _
                             ByVal strVersion As String, _
                             Optional ByVal bObsolete As Boolean = False) As Boolean
        ' Appends one header row with the name, type, Obsolete flag and, when given, the version.
        ' The WHERE 1=2 query opens an updatable recordset with no rows, so AddNew can insert
        ' without loading the table. It does not look for an existing row; the callers check or
        ' delete first. GetSavedProfileListFromDB lists only rows whose Obsolete is false, which
        ' is the default here.
        On Error GoTo ErrHandler

        Dim bSuccess, bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim objRecordSet As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False
        bSuccess = False

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

            bConnectionSuccess = OpenConnection(db, strDBName)

            If bConnectionSuccess Then
                bRecordsetSuccess = OpenRecordSet(objRecordSet, "SELECT * FROM [tblSavedProfiles] WHERE 1=2", db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            End If
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)

            If bConnectionSuccess Then
                bRecordsetSuccess = OpenRecordsetEx(db, objRecordSet, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles] WHERE 1=2")
            End If
        End If

        If bConnectionSuccess Then
            If bRecordsetSuccess Then

                objRecordSet.AddNew()
                objRecordSet("Profile Name") = strProfileName
                objRecordSet("Profile Type") = profileType
                objRecordSet("Obsolete") = bObsolete

                ' An empty version leaves the Version column unset rather than storing an empty
                ' string.
                If Not mGlob.ISEmpty(strVersion) Then
                    objRecordSet("Version") = strVersion
                End If

                objRecordSet.Update()

                bSuccess = True

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(objRecordSet, True)
                Else
                    CloseRecordsetEx(objRecordSet)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        SaveProfileInDB = bSuccess

        If Not objRecordSet Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(objRecordSet, True)
            Else
                CloseRecordsetEx(objRecordSet)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "SaveProfileInDB", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '******************************************************************************
    ' Purpose : Save Profile Details
    ' Inputs  : [strDBName], [strProfileName], [profileType], [varProfileContents]
    ' Outputs : True/False
    '******************************************************************************

    Private Function SaveProfileDetailsInDB(ByVal strDBName As String, _
                             ByVal strProfileName As String, _
                             ByVal profileType As ScanProfileTypeEnum, _
                             ByVal varProfileContents As Object, _
                             ByVal varDomainList As Object, _
                             ByRef varSavedComputerList As Object) As Boolean

        ' Replaces a profile's detail rows with new ones for its type. For selected lists and OS
        ' filters the old rows are deleted here first; for the two imported types
        ' SaveProfileFromHostInfoMgrObject deletes them itself. varProfileContents means different
        ' things per type: a DOMAIN\HOST array, an OS mask, or the data source text. A type
        ' outside the five writes nothing and returns False.
        On Error GoTo ErrHandler
        Dim bSuccess As Boolean
        Dim db As Object = Nothing

        bSuccess = False

        ' The file form uses DELETE * and the SQL form a plain DELETE; both remove every detail
        ' row carrying the name.
        If profileType <> ScanProfileTypeEnum.spTypeImportedComputerList _
            And profileType <> ScanProfileTypeEnum.spTypeImportedIPAddressList Then

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                If OpenConnection(db, strDBName) Then
                    db.Execute("DELETE * FROM [tblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))
                    CloseConnection(db)
                End If
            Else
                If OpenDBConnectionEx(db, strDBName) Then
                    db.Execute("DELETE FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))
                    CloseDBConnectionEx(db)
                End If
            End If

        End If


        If profileType = ScanProfileTypeEnum.spTypeImportedComputerList Then
            bSuccess = SaveProfileFromHostInfoMgrObject(strDBName, strProfileName, profileType, varProfileContents, varSavedComputerList)
        ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
            bSuccess = SaveOSTypeProfile(strDBName, strProfileName, profileType, varProfileContents, varDomainList)
        ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            bSuccess = SaveOSTypeProfile(strDBName, strProfileName, profileType, varProfileContents)
        ElseIf profileType = ScanProfileTypeEnum.spTypeSelectedComputerList Then
            bSuccess = SaveSelectedComputerList(strDBName, strProfileName, profileType, varProfileContents)
        ElseIf profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            bSuccess = SaveProfileFromHostInfoMgrObject(strDBName, strProfileName, profileType, varProfileContents, varSavedComputerList)
        End If

EXITPROC:
        SaveProfileDetailsInDB = bSuccess
        If Not db Is Nothing Then

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If

        End If

        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "SaveProfileDetailsInDB", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function


    Private Function ProfileExistsInDB(ByVal strDBName As String, ByVal strProfileName As String) As Boolean
        ' Counts header rows for the name through a ComputerScanner set up with the app path, the
        ' log path and this object. Any nonzero count means the profile exists, so duplicate
        ' header rows still count as one profile. Detail rows are not consulted.
        Dim bProfileExists, bResult As Boolean
        Dim objComputerScanner As ComputerScanner
        Dim strWhereClause As String
        Dim strTableName As String = String.Empty

        objComputerScanner = New ComputerScanner
        objComputerScanner.AppPath = AppPath
        objComputerScanner.ErrorLogFileName = ErrorLogFileName
        objComputerScanner.ProfileObject = Me
        strWhereClause = "[Profile Name]=" & mGlob.Quotes(strProfileName)

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strTableName = "[tblSavedProfiles]"
        Else
            strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles]"
        End If

        If objComputerScanner.GetRecordCount(strTableName, strDBName, strWhereClause) <> 0 Then
            bProfileExists = True
        Else
            bProfileExists = False
        End If

        bResult = bProfileExists
        ProfileExistsInDB = bResult
    End Function


    '******************************************************************************
    ' Purpose : Check If Profilename Exists In Table tblSavedProfiles
    ' Inputs  : [strProfileName]
    ' Outputs : True/False
    '******************************************************************************
    Public Function ScanProfileExists(ByVal strProfileName As String) As Boolean
        ' The store is chosen from the shared backend setting at the moment of the call, which is
        ' why the save and delete paths switch that setting to test the local file. An
        ' uninitialized object or a blank name raises instead of returning False.
        Dim bSuccess As Boolean = False
        Dim strMsg As String

        If CheckObjectInitialized() = True Then
            'Validate input
            If Not mGlob.ISEmpty(Trim(strProfileName)) Then
                bSuccess = ProfileExistsInDB(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, _
                CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), strProfileName)
            Else
                strMsg = m_errorInvalidProfileName
                Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
            End If

        Else
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If
        ScanProfileExists = bSuccess
    End Function

    '******************************************************************************
    ' Purpose : Create Profile DataBase
    ' Inputs  : [strDBName]
    ' Outputs : True/False
    '******************************************************************************

    Private Function CreateSavedProfilesDatabase(ByVal strDBName As String) As Boolean
        ' Creates the saved-profile store for the current backend. In file mode it creates the
        ' file and both tables only when the file is absent, returning False when it already
        ' exists. In SQL mode it creates the database and tables when the database is missing.
        ' When the database exists it creates the tables only if the header table is missing, and
        ' returns True either way. Errors are logged and give False.
        On Error GoTo ErrHandler

        Dim bResult As Boolean
        Dim lErrorNumber As Integer
        Dim db As Object = Nothing
        bResult = False
        Dim strErrorDescription As String
        Dim strProfileTable As String

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If Len(Dir(strDBName, FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then

                If DomainScannerHelper.CreateMDB(strDBName, m_strLogFilePathName) Then

                    If OpenConnection(db, strDBName) Then
                        ' The column definitions cap profile names at 150 characters; the detail
                        ' table holds one row per host or domain, with room for mask, IP address
                        ' and data source.
                        db.Execute("Create table [tblSavedProfiles] ([Profile Name] Text(150), [Profile Type] Number, [Version] Text(20), [Obsolete] YesNo)")

                        db.Execute("Create table [tblSavedProfileDetails] ([Profile Name] Text(150), [Profile Type] Number, [OS Type Mask] Number, [Domain Name] Text(255), [Host Name] Text(255), [IP Address] Text(100), [Data Source] Text(255))")

                        bResult = True
                    End If
                End If
            End If
        ElseIf Not DomainScannerHelper.CheckSQLExistence(strDBName, m_strLogFilePathName) Then
            If DomainScannerHelper.CreateSQLDatabase(strDBName, m_strLogFilePathName) Then
                If OpenDBConnectionEx(db, strDBName) Then
                    db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")

                    db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")

                    bResult = True
                End If
            End If
        ElseIf OpenDBConnectionEx(db, strDBName) Then
            strProfileTable = ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles"
            ' Only the header table is tested, and the detail table is created together with it.
            If Not DomainScannerHelper.ResourceTableExistsSQL(db, strProfileTable, m_strLogFilePathName) Then
                db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles] ([Profile Name] nvarchar(150), [Profile Type] Integer, [Version] nvarchar(20), [Obsolete] bit)")

                db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] ([Profile Name] nvarchar(150), [Profile Type] Integer, [OS Type Mask] Integer, [Domain Name] nvarchar(255), [Host Name] nvarchar(255), [IP Address] nvarchar(100), [Data Source] nvarchar(255))")
            End If
            bResult = True
        End If
EXITPROC:
        CreateSavedProfilesDatabase = bResult
        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        lErrorNumber = Err.Number
        strErrorDescription = Err.Description

        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, lErrorNumber, strErrorDescription, m_strClassName, "CreateSavedProfilesDatabase", Nothing)
        End If

        bResult = False
        Resume EXITPROC
    End Function

    Private Function CreateHostListDatabase(ByVal strDBName As String) As Boolean
        ' Same three-way structure as CreateSavedProfilesDatabase, for the host list store: a
        ' server table of domain and host name pairs, and a domain table. Initialize passes the
        ' same SQL database name to both creators, so when the profile store has just created that
        ' database, this call takes the existing-database branch and only adds its two tables.
        On Error GoTo ErrHandler

        Dim bResult As Boolean
        Dim lErrorNumber As Integer
        Dim db As Object = Nothing
        bResult = False
        Dim strErrorDescription As String
        Dim strProfileTable As String

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then

            If Len(Dir(strDBName, FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then

                If DomainScannerHelper.CreateMDB(strDBName, m_strLogFilePathName) Then

                    If OpenConnection(db, strDBName) Then
                        db.Execute("Create table [tblServers] ([Domain Name] Text(255), [Host Name] Text(255))")


                        db.Execute("Create table [tblDomains] ([Domain Name] Text(255))")

                        bResult = True
                    End If
                End If
            End If
        ElseIf Not DomainScannerHelper.CheckSQLExistence(strDBName, m_strLogFilePathName) Then
            If DomainScannerHelper.CreateSQLDatabase(strDBName, m_strLogFilePathName) Then
                If OpenDBConnectionEx(db, strDBName) Then
                    db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))")

                    db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblDomains] ([Domain Name] nvarchar(255))")

                    bResult = True
                End If

            End If
        ElseIf OpenDBConnectionEx(db, strDBName) Then
            strProfileTable = ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers"
            ' Only the server table is tested; the domain table is created with it.
            If Not DomainScannerHelper.ResourceTableExistsSQL(db, strProfileTable, m_strLogFilePathName) Then
                db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblServers] ([Domain Name] nvarchar(255), [Host Name] nvarchar(255))")
                db.Execute("Create table [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblDomains] ([Domain Name] nvarchar(255))")
            End If
            bResult = True

        End If

EXITPROC:
        CreateHostListDatabase = bResult
        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        lErrorNumber = Err.Number
        strErrorDescription = Err.Description

        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, lErrorNumber, strErrorDescription, m_strClassName, "CreateHostListDatabase", Nothing)
        End If

        bResult = False
        Resume EXITPROC
    End Function

    ''' <summary>
    ''' Puts the dialog state back to its starting values: a Cancel result, no form open, an unknown
    ''' type and the test-computer-existence flag.
    ''' </summary>
    Private Sub InitializeDefaults()
        m_CreationDisposition = ScanProfileDialogResultEnum.spDialogResultCancel
        m_bInvokeDlgComplete = False
        m_ProfileType = ScanProfileTypeEnum.spTypeUnknown
        m_lFlags = ScanProfileFlagsEnum.SP_FLAG_TEST_COMPUTER_EXISTENCE
    End Sub

    ''' <summary>
    ''' Parameterless so that COM creation through the ProgId can construct the object. It only sets
    ''' defaults and touches no store, so Initialize is still required.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDefaults()
    End Sub

    '-------------------------------------------------------------------------
    ' Function: ImportComputerListFromFile
    '
    ' Purpose: Reads DOMAIN\HOST entries from a text file and adds the valid
    '          hosts to the host info manager object
    '-------------------------------------------------------------------------
    Private Function ImportComputerListFromFile(ByVal varFileName As Object, ByRef varHostInfoMgr As Object) As Boolean
        ' Reads a text file of DOMAIN\HOST entries into the host info manager, which is emptied
        ' first. Each field read must split on the backslash into exactly two parts, and both
        ' parts must pass IsValidName. The host's real domain is looked up, and a mismatch or
        ' lookup error is recorded. The entry is added, carrying that error, only when binding
        ' options exist for the domain and the host is a hosting system. True means at least one
        ' AddHost call succeeded.
        Dim iFileNum As Short
        On Error GoTo ErrHandler

        Dim arrParts() As String
        Dim bSuccess As Boolean
        Dim lErrorNumber As Integer
        Dim objComputerScanner As ComputerScanner
        Dim strDomainName, strErrorDescription As String
        Dim strLine As String = ""
        arrParts = Nothing
        Dim strHostName, strFoundDomain As String
        Dim varError As Object = True
        strFoundDomain = ""
        bSuccess = False

        ' CStr turns Nothing into an empty string, so a missing file name also fails this test; a
        ' missing manager skips the import as well.
        If Len(Trim(CStr(varFileName))) > 0 And Not varHostInfoMgr Is Nothing Then
            objComputerScanner = New ComputerScanner
            objComputerScanner.AppPath = AppPath
            objComputerScanner.ErrorLogFileName = ErrorLogFileName

            ' The manager is emptied before the file is opened, so a failed import leaves it empty
            ' or holding only the entries read before the failure.
            varHostInfoMgr.RemoveAll()

            iFileNum = FreeFile()
            FileOpen(iFileNum, CStr(varFileName), OpenMode.Input)

            While Not EOF(iFileNum)
                ' Input reads one delimited field at a time, so a line holding several
                ' comma-separated entries takes several passes, and quotes around a field are
                ' removed.
                Input(iFileNum, strLine)

                lErrorNumber = 0
                strErrorDescription = Nothing

                arrParts = Split(strLine, "\")

                ' UBound 1 means exactly one backslash: DOM\PC1 splits into DOM and PC1 and is
                ' processed. PC1 (UBound 0) or DOM\SUB\PC1 (UBound 2) is skipped without any error
                ' being recorded.
                If UBound(arrParts) = 1 Then
                    strDomainName = Trim(arrParts(0))
                    strHostName = Trim(arrParts(1))

                    If IsValidName(strDomainName) Then
                        If IsValidName(strHostName) Then

                            ' When the found domain differs from the file's, compared without
                            ' regard to case, the entry is marked with error -1 rather than
                            ' dropped. It can still reach AddHost with that error, and
                            ' SaveProfileFromHostInfoMgrObject writes only items whose ErrorNumber
                            ' is 0.
                            If objComputerScanner.GetComputerDomainName(strHostName, False, "", "", strFoundDomain, varError) Then
                                If Not mGlob.ISEmpty(Trim(strFoundDomain)) Then
                                    If LCase(strFoundDomain) <> LCase(strDomainName) Then
                                        lErrorNumber = -1
                                        strErrorDescription = "The computer " & mGlob.Quotes(UCase(strHostName)) & _
                                                              " does not belong to " & mGlob.Quotes(UCase(strDomainName)) & " domain."
                                    End If
                                Else
                                    lErrorNumber = -1
                                    strErrorDescription = "Unable to determine the domain name to which the computer belongs."
                                End If
                            ElseIf Not IsNothing(varError) Then
                                ' On a failed lookup varError is read as a pair: element 0 is the
                                ' error number and element 1 its text.
                                lErrorNumber = varError(0)
                                strErrorDescription = varError(1)
                            End If

                            ' The entry is added only when binding options exist for the domain
                            ' and IsHostingComputerSystem accepts the host.
                            If ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing) Then
                                If IsHostingComputerSystem(strHostName, "", "", strDomainName) Then
                                    If varHostInfoMgr.AddHost(strDomainName, strHostName, lErrorNumber, strErrorDescription) Then
                                        bSuccess = True
                                    End If
                                Else
                                    lErrorNumber = -1
                                    strErrorDescription = "The Specified " & mGlob.Quotes(UCase(strHostName)) & " computer is not a host."
                                End If
                            End If

                        End If
                    End If
                End If

                If Not IsNothing(arrParts) Then
                    arrParts = Nothing
                End If

                strLine = Nothing
            End While
        End If

EXITPROC:
        ImportComputerListFromFile = bSuccess

        ' iFileNum stays 0 when the file was never opened, so FileClose runs only for an opened
        ' file, on both the normal and the error path.
        If iFileNum <> 0 Then
            FileClose(iFileNum)
        End If

        If Not IsNothing(arrParts) Then
            arrParts = Nothing
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "ImportComputerListFromFile", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: IsValidName
    '
    ' Purpose: [Private] Returns True if the name is not empty and contains
    '          neither spaces nor backslashes
    '-------------------------------------------------------------------------
    Private Function IsValidName(ByVal strName As String) As Boolean
        ' Rejects a name that contains a space or a backslash; a name with neither passes. Callers
        ' trim first, so only inner spaces matter: DOM passes, MY DOM fails.
        Dim iPos As Short
        Dim bValid As Boolean = False

        iPos = 0

        If IsNothing(Trim(strName)) Then
            bValid = False
        Else
            iPos = InStr(strName, " ")

            If iPos <> 0 Then
                bValid = False
            Else
                iPos = 0
                iPos = InStr(strName, "\")

                If iPos <> 0 Then
                    bValid = False
                Else
                    bValid = True
                End If
            End If
        End If

        IsValidName = bValid
    End Function

    '-------------------------------------------------------------------------
    ' Function: SaveOSTypeProfile
    '
    ' Purpose: Saves the OS type mask (and the domains, if any) of a generic
    '          OS filter profile
    '-------------------------------------------------------------------------
    Private Function SaveOSTypeProfile(ByVal strDBName As String, _
                                       ByVal strProfileName As String, _
                                       ByVal profileType As ScanProfileTypeEnum, _
                                       ByVal varOSTypeMask As Object, _
                                       Optional ByRef varDomainList As Object = Nothing) As Boolean
        ' Inserts the detail rows of an OS-filter profile. The with-domains type gets one row per
        ' element of varDomainList, indexes 0 to UBound, each with the same mask. The
        ' without-domains type gets one row with the mask and no domain. For example DOM1 and DOM2
        ' with mask 6 give two rows, (DOM1, 6) and (DOM2, 6). Earlier rows are not deleted here;
        ' SaveProfileDetailsInDB does that first.
        On Error GoTo ErrHandler

        Dim bSuccess, bConnectionSuccess As Boolean
        Dim iLoopIndex, iUpperBound As Integer
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False
        bSuccess = False

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, strDBName)

            If bConnectionSuccess Then
                bRecordsetSuccess = OpenRecordSet(rs, "SELECT * FROM [tblSavedProfileDetails]", db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
            End If
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)

            If bConnectionSuccess Then
                bRecordsetSuccess = OpenRecordsetEx(db, rs, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]")
            End If
        End If

        If bConnectionSuccess Then
            If bRecordsetSuccess Then
                If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                    ' For the with-domains type a Nothing list makes UBound raise; the handler
                    ' logs it and the function returns False.
                    iUpperBound = UBound(varDomainList)
                Else
                    iUpperBound = 0
                End If

                For iLoopIndex = 0 To iUpperBound
                    rs.AddNew()
                    rs("Profile Name") = strProfileName
                    rs("Profile Type") = profileType
                    ' CInt rounds a fractional mask to the nearest whole number, halves going to
                    ' the even neighbour, so 2.5 is stored as 2.
                    rs("OS Type Mask") = CInt(varOSTypeMask)

                    If profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
                        rs("Domain Name") = varDomainList(iLoopIndex)
                    End If

                    rs.Update()
                Next

                bSuccess = True

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        SaveOSTypeProfile = bSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "SaveOSTypeProfile", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: SaveSelectedComputerList
    '
    ' Purpose: Saves the DOMAIN\HOST entries of a selected computer list
    '-------------------------------------------------------------------------
    Private Function SaveSelectedComputerList(ByVal strDBName As String, _
                                              ByVal strProfileName As String, _
                                              ByVal profileType As ScanProfileTypeEnum, _
                                              ByRef varComputerList As Object) As Boolean
        ' Writes one detail row per usable entry of a DOMAIN\HOST array. Each entry is split at
        ' its first backslash, so DOM\PC1 stores domain DOM and host PC1, and DOM\A\B stores DOM
        ' and A\B. Blank entries and entries without a backslash are skipped. True only when at
        ' least one row was written, so a list of plain host names returns False, which the
        ' callers turn into spErrorProfileSaveFailed.
        On Error GoTo ErrHandler

        Dim bSuccess, bConnectionSuccess As Boolean
        Dim iPos As Short
        Dim iLoopIndex, iUpperBound As Integer
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False
        bSuccess = False
        iUpperBound = 0
        Dim strDomainName, strHostName As String

        ' A Nothing list writes nothing and returns False without opening a connection.
        If Not IsNothing(varComputerList) Then
            iUpperBound = UBound(varComputerList)

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bConnectionSuccess = OpenConnection(db, strDBName)

                If bConnectionSuccess Then
                    bRecordsetSuccess = OpenRecordSet(rs, "SELECT * FROM [tblSavedProfileDetails] WHERE 1=2", db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                End If
            Else
                bConnectionSuccess = OpenDBConnectionEx(db, strDBName)

                If bConnectionSuccess Then
                    bRecordsetSuccess = OpenRecordsetEx(db, rs, "SELECT * FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] WHERE 1=2")
                End If
            End If

            If bConnectionSuccess Then
                If bRecordsetSuccess Then
                    For iLoopIndex = 0 To iUpperBound
                        If Len(Trim(CStr(varComputerList(iLoopIndex)))) > 0 Then
                            ' InStr is 1-based, so for DOM\PC1 iPos is 4; Mid from 1 for 3
                            ' characters gives DOM, and Mid from 5 gives PC1.
                            iPos = InStr(1, CStr(varComputerList(iLoopIndex)), "\")

                            If iPos <> 0 Then
                                strDomainName = Mid(CStr(varComputerList(iLoopIndex)), 1, iPos - 1)
                                strHostName = Mid(CStr(varComputerList(iLoopIndex)), iPos + 1)

                                rs.AddNew()
                                rs("Profile Name") = strProfileName
                                rs("Profile Type") = profileType
                                rs("Domain Name") = strDomainName
                                rs("Host Name") = strHostName
                                rs.Update()

                                bSuccess = True
                            End If
                        End If
                    Next

                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        CloseRecordset(rs, True)
                    Else
                        CloseRecordsetEx(rs)
                    End If
                End If

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseConnection(db)
                Else
                    CloseDBConnectionEx(db)
                End If
            End If
        End If

EXITPROC:
        SaveSelectedComputerList = bSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "SaveSelectedComputerList", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '******************************************************************************
    ' Purpose : Retrieves the names of all saved profiles
    ' Inputs  : [varListOfProfiles]
    ' Outputs : True/False
    '******************************************************************************
    Public Function GetSavedProfiles(ByRef varListOfProfiles As Object) As Boolean
        ' Lists saved profile names from the active store after the initialization check; with no
        ' profiles it returns False and varListOfProfiles is Nothing.
        Dim bSuccess As Boolean = False
        Dim strMsg As String

        If CheckObjectInitialized() Then
            bSuccess = GetSavedProfileListFromDB(IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), varListOfProfiles)
        Else
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        GetSavedProfiles = bSuccess
    End Function

    ''' <summary>
    ''' Fills a zero-based array with the names from header rows whose Obsolete flag is false,
    ''' sorted by name. The file query compares with false and the SQL query with 0, because the
    ''' column is YesNo in one and bit in the other. The array is sized from RecordCount under a
    ''' client-side cursor. An empty result returns False and leaves the list Nothing.
    ''' </summary>
    Private Function GetSavedProfileListFromDB(ByVal strDBName As String, ByRef varListOfProfiles As Object) As Boolean
        On Error GoTo ErrHandler

        Dim bSuccess, bConnectionSuccess As Boolean
        Dim iIndex As Integer
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRSOpen As Boolean = False
        iIndex = 0

        If Not IsNothing(varListOfProfiles) Then
            varListOfProfiles = Nothing
        End If

        bSuccess = False

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, strDBName)
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)
        End If

        If bConnectionSuccess Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bRSOpen = OpenRecordSet(rs, "SELECT [Profile Name] FROM [tblSavedProfiles] WHERE [Obsolete]=false ORDER BY [Profile Name]", db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                bRSOpen = OpenRecordsetExWithLocation(db, rs, "SELECT [Profile Name] FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfiles] WHERE [Obsolete]=0 ORDER BY [Profile Name]", CursorLocationEnum.adUseClient)
            End If

            If bRSOpen Then
                If Not rs.EOF Then
                    ' Names are not de-duplicated, so two header rows with the same name give two
                    ' entries.
                    ReDim varListOfProfiles(rs.RecordCount - 1)
                    bSuccess = True
                End If

                While Not rs.EOF
                    varListOfProfiles(iIndex) = rs("Profile Name").Value
                    iIndex = iIndex + 1
                    rs.MoveNext()
                End While

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        GetSavedProfileListFromDB = bSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetSavedProfileListFromDB", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    ''' <summary>
    ''' Returns the distinct Domain Name values of a profile's detail rows, upper-cased, in the
    ''' order the store returns them. True needs at least one row; with none, the list stays
    ''' Nothing. The store is chosen from the shared backend setting.
    ''' </summary>
    Private Function GetProfileSelectedDomainList(ByVal varProfileName As Object, ByRef varDomainList As Object) As Boolean
        On Error GoTo ErrHandler

        Dim bSuccess, bConnectionSuccess As Boolean
        Dim iIndex As Short
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        Dim bRSOpen As Boolean
        Dim strDomainName, strDBName As String
        Dim strSelectionString As String = String.Empty

        bConnectionSuccess = False
        bRSOpen = False
        bSuccess = False
        iIndex = 0

        If Not IsNothing(varDomainList) Then
            varDomainList = Nothing
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strSelectionString = "SELECT DISTINCT([Domain Name]) FROM [tblSavedProfileDetails] WHERE [Profile Name] = " & mGlob.Quotes(varProfileName)
        Else
            strSelectionString = "SELECT DISTINCT([Domain Name]) FROM [" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails] WHERE [Profile Name] = " & mGlob.Quotes(varProfileName)
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strDBName = CurrentPath(m_cdatabaseConnectionFileName, True)
            bConnectionSuccess = OpenConnection(db, strDBName)

            If bConnectionSuccess Then
                bRSOpen = OpenRecordSet(rs, strSelectionString, db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            End If
        Else
            strDBName = ADConnectionManager.GetSQLDBName()
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)

            If bConnectionSuccess Then
                bRSOpen = OpenRecordsetExWithLocation(db, rs, strSelectionString, CursorLocationEnum.adUseClient)
            End If
        End If

        If bConnectionSuccess Then
            If bRSOpen Then
                If Not rs.EOF Then
                    ReDim varDomainList(rs.RecordCount - 1)

                    While Not rs.EOF
                        strDomainName = mGlob.Nvl(UCase(rs("Domain Name").Value), Nothing)
                        varDomainList(iIndex) = strDomainName
                        iIndex = iIndex + 1
                        rs.MoveNext()
                    End While

                    bSuccess = True
                End If

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    CloseRecordset(rs, True)
                Else
                    CloseRecordsetEx(rs)
                End If
            End If

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If

EXITPROC:
        GetProfileSelectedDomainList = bSuccess

        If Not rs Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseRecordset(rs, True)
            Else
                CloseRecordsetEx(rs)
            End If
        End If

        If Not db Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(db)
            Else
                CloseDBConnectionEx(db)
            End If
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "GetProfileSelectedDomainList", Nothing)
        End If
        Resume EXITPROC
    End Function

    '******************************************************************************
    ' Purpose : Retrieves the domain list of a profile
    ' Inputs  : [strProfileName], [varDomainList], [varEntriesRead]
    ' Outputs : True/False
    '******************************************************************************
    Public Function GetProfileDomainList(ByVal strProfileName As String, _
                                         ByRef varDomainList As Object, _
                                         ByRef varEntriesRead As Object) As Boolean
        ' Returns the domains a profile covers. List-type profiles and the with-domains filter
        ' return the distinct domains stored in their rows, with varEntriesRead set to UBound + 1.
        ' The without-domains filter stores no domains, so every domain the helper reports is
        ' returned instead. A stored list that cannot be read raises
        ' spErrorProfileDomainListReadFailed.
        Dim profileType As ScanProfileTypeEnum
        Dim bSuccess As Boolean
        Dim bResult As Boolean = False

        bSuccess = False

        If Not IsNothing(varDomainList) Then
            varDomainList = Nothing
        End If

        Dim strMsg As String

        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, strMsg)
        End If

        'Validate input
        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        If Not ScanProfileExists(strProfileName) Then
            strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
            Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
        End If

        If GetProfileType(strProfileName, profileType) Then
            Select Case profileType
                Case ScanProfileTypeEnum.spTypeImportedComputerList, _
                     ScanProfileTypeEnum.spTypeSelectedComputerList, _
                     ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains, _
                     ScanProfileTypeEnum.spTypeImportedIPAddressList

                    ' For a selected computer list each domain appears once even when several
                    ' hosts share it: DOM\PC1 and DOM\PC2 give a single DOM.
                    If GetProfileSelectedDomainList(strProfileName, varDomainList) Then
                        If Not IsNothing(varDomainList) Then
                            varEntriesRead = UBound(varDomainList) + 1
                            bSuccess = True
                        End If
                    Else
                        strMsg = "Unable to retrieve domain list for " & mGlob.Quotes(strProfileName) & " profile."
                        Err.Raise(ScanProfileErrorConstants.spErrorProfileDomainListReadFailed, m_strClassName, strMsg)
                    End If

                Case ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains

                    bSuccess = GetDomains(varDomainList, varEntriesRead)

            End Select
        End If

        bResult = bSuccess
        GetProfileDomainList = bResult
    End Function

    '******************************************************************************
    ' Purpose : Shows the preview dialog of a saved profile
    ' Inputs  : [strProfileName]
    ' Outputs : True/False
    '******************************************************************************
    Public Function ShowPreview(ByVal strProfileName As String) As Boolean
        ' Shows the preview form for an existing profile and returns True once it closes. There is
        ' no error handler here, so an uninitialized object, a blank or unknown name, or an
        ' exception from the form reaches the caller.
        Dim bSuccess As Boolean
        Dim previewDlgObj As PreviewProfileForm
        Dim bResult As Boolean = False

        bSuccess = False

        Dim strMsg As String

        If Not CheckObjectInitialized() Then
            strMsg = m_errorObjectNotInitialized
            Err.Raise(ScanProfileErrorConstants.spErrorObjectNotInitialized, m_strClassName, m_errorObjectNotInitialized)
        End If

        If mGlob.ISEmpty(Trim(strProfileName)) Then
            strMsg = m_errorInvalidProfileName
            Err.Raise(ScanProfileErrorConstants.spErrorInvalidArgument, m_strClassName, strMsg)
        End If

        If ScanProfileExists(strProfileName) Then
            ' Set before the form opens, so the form can see through InDialog that one of this
            ' object's dialogs is running.
            m_bInvokeDlgComplete = True

            previewDlgObj = New PreviewProfileForm
            previewDlgObj.ProfileObject = Me
            previewDlgObj.ProfileName = strProfileName
            previewDlgObj.AppPath = AppPath
            previewDlgObj.ErrorLogFileName = ErrorLogFileName
            previewDlgObj.ShowDialog()

            bSuccess = True
        Else
            strMsg = "The profile " & mGlob.Quotes(strProfileName) & " was not found."
            Err.Raise(ScanProfileErrorConstants.spErrorProfileNotFound, m_strClassName, strMsg)
        End If

        bResult = bSuccess
        m_bInvokeDlgComplete = False
        previewDlgObj = Nothing

        ShowPreview = bResult
    End Function

    ''' <summary>
    ''' Counts detail rows that match name, type and domain together; a positive count means the
    ''' domain belongs to the profile. Because the type is part of the match, rows stored under
    ''' another type for the same name do not count. Errors are logged and give False.
    ''' </summary>
    Private Function IsDomainExistsInProfile(ByVal strProfileName As String, _
                                             ByVal profileType As ScanProfileTypeEnum, _
                                             ByVal strDomainName As String) As Boolean
        On Error GoTo ErrHandler

        Dim bExists As Boolean
        Dim iRecordCount As Integer
        Dim objComputerScanner As ComputerScanner
        Dim strTableName As String = String.Empty

        objComputerScanner = New ComputerScanner
        objComputerScanner.AppPath = AppPath
        objComputerScanner.ErrorLogFileName = ErrorLogFileName
        objComputerScanner.ProfileObject = Me

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            strTableName = "[tblSavedProfileDetails]"
        Else
            strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
        End If

        iRecordCount = objComputerScanner.GetRecordCount(strTableName, _
                            IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName()), _
                            "[Profile Name] = " & mGlob.Quotes(strProfileName) & _
                            " AND [Profile Type] = " & profileType & _
                            " AND [Domain Name] = " & mGlob.Quotes(strDomainName))

        If iRecordCount > 0 Then
            bExists = True
        Else
            bExists = False
        End If

EXITPROC:
        objComputerScanner = Nothing
        IsDomainExistsInProfile = bExists
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "IsDomainExistsInProfile", Nothing)
        End If
        bExists = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: ProfileDatabaseExists
    '
    ' Purpose: [Private] Returns True if the saved profiles database exists
    '-------------------------------------------------------------------------
    Private Function ProfileDatabaseExists() As Boolean
        ' File mode looks for SavedProfiles.dat with Dir, counting system, hidden and read-only
        ' files. SQL mode asks only whether the SQL database exists, not whether the profile
        ' tables are in it.
        Dim bExists As Boolean
        Dim strDBName As String

        strDBName = IIf(ADConnectionManager.BackEndDatabase = DatabaseOption.MDB, CurrentPath(m_cdatabaseConnectionFileName, True), ADConnectionManager.GetSQLDBName())

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            If Len(Dir(strDBName, FileAttribute.System Or FileAttribute.Hidden Or FileAttribute.ReadOnly)) = 0 Then
                bExists = False
            Else
                bExists = True
            End If
        ElseIf Not DomainScannerHelper.CheckSQLExistence(strDBName, m_strLogFilePathName) Then
            bExists = False
        Else
            bExists = True
        End If

        ProfileDatabaseExists = bExists
    End Function

    '-------------------------------------------------------------------------
    ' Function: CheckObjectInitialized
    '
    ' Purpose: [Private] Returns True if Initialize has been called and the
    '          saved profiles database exists
    '-------------------------------------------------------------------------
    Private Function CheckObjectInitialized() As Boolean
        ' Called at the start of most public methods, so the store is checked again on every call;
        ' deleting SavedProfiles.dat or the SQL database after Initialize makes those methods
        ' raise spErrorObjectNotInitialized. True needs ProfileDatabaseExists to find the store
        ' for the backend selected at that moment.
        Dim bInitialized As Boolean = False

        If Not IsNothing(Trim(m_strAppPath)) Then
            If Not IsNothing(Trim(m_strLogFilePathName)) Then
                If ProfileDatabaseExists() Then
                    bInitialized = True
                End If
            End If
        End If

        CheckObjectInitialized = bInitialized
    End Function

    ''' <summary>
    ''' Refills the host info manager from a profile's stored detail rows. Each row is added through
    ''' AddIPAddress with error 0, whether or not it holds an IP address; a NULL address is passed
    ''' as Nothing. ImportData uses it for both imported types when the source is a database, with
    ''' strDBName taken from the caller's data source value. True needs the recordset to open; zero
    ''' rows still give True with an emptied manager.
    ''' </summary>
    Private Function LoadImportedListFromDB(ByVal strProfileName As String, _
                                            ByVal profileType As ScanProfileTypeEnum, _
                                            ByVal strDBName As String, _
                                            ByVal strTableName As String, _
                                            ByRef hostInfoMgr As ImportResults) As Boolean
        Dim bSuccess As Boolean
        On Error GoTo ErrHandler

        Dim bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, strDBName)
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)
        End If

        If bConnectionSuccess Then
            Dim strDomainName, strHostName, strIPAddress As String
            Dim strSelectionString As String = "SELECT * FROM " & strTableName & " WHERE [Profile Name] = " & mGlob.Quotes(strProfileName)

            ' Emptied once the connection is open and before the query runs, so a failed query
            ' leaves the manager empty rather than holding an earlier import.
            hostInfoMgr.RemoveAll()

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bRecordsetSuccess = OpenRecordSet(rs, strSelectionString, db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                bRecordsetSuccess = OpenRecordsetEx(db, rs, strSelectionString)
            End If

            If bRecordsetSuccess Then
                While Not rs.EOF
                    If Not IsDBNull(rs("IP Address").Value) Then
                        strIPAddress = rs("IP Address").Value
                    Else
                        strIPAddress = Nothing
                    End If

                    ' A NULL domain or host name cannot be assigned to a String; the handler logs
                    ' it and the function returns False, with the rows read before it already
                    ' added.
                    strDomainName = rs("Domain Name").Value
                    strHostName = rs("Host Name").Value

                    hostInfoMgr.AddIPAddress(strIPAddress, strDomainName, strHostName, 0, Nothing)

                    rs.MoveNext()
                End While

                bSuccess = True
            End If
        End If

EXITPROC:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(db)
        Else
            CloseDBConnectionEx(db)
        End If

        LoadImportedListFromDB = bSuccess
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "LoadImportedListFromDB", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    ''' <summary>
    ''' Same as LoadImportedListFromDB, except that each row is added through AddHost with its
    ''' domain and host name only, and any stored IP address is ignored.
    ''' </summary>
    Private Function LoadComputerListFromDB(ByVal strProfileName As String, _
                                            ByVal profileType As ScanProfileTypeEnum, _
                                            ByVal strDBName As String, _
                                            ByVal strTableName As String, _
                                            ByRef hostInfoMgr As ImportResults) As Boolean
        Dim bSuccess As Boolean
        On Error GoTo ErrHandler

        Dim bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            bConnectionSuccess = OpenConnection(db, strDBName)
        Else
            bConnectionSuccess = OpenDBConnectionEx(db, strDBName)
        End If

        If bConnectionSuccess Then
            Dim strDomainName, strHostName As String
            Dim strSelectionString As String = "SELECT * FROM " & strTableName & " WHERE [Profile Name] = " & mGlob.Quotes(strProfileName)

            hostInfoMgr.RemoveAll()

            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bRecordsetSuccess = OpenRecordSet(rs, strSelectionString, db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient)
            Else
                bRecordsetSuccess = OpenRecordsetEx(db, rs, strSelectionString)
            End If

            If bRecordsetSuccess Then
                While Not rs.EOF
                    strDomainName = rs("Domain Name").Value
                    strHostName = rs("Host Name").Value

                    hostInfoMgr.AddHost(strDomainName, strHostName, 0, Nothing)

                    rs.MoveNext()
                End While

                bSuccess = True
            End If
        End If

EXITPROC:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(db)
        Else
            CloseDBConnectionEx(db)
        End If

        LoadComputerListFromDB = bSuccess
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "LoadComputerListFromDB", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: ImportIPAddressListFromFile
    '
    ' Purpose: Reads IP addresses from a text file, resolves them and adds
    '          the valid hosts to the host info manager object
    '-------------------------------------------------------------------------
    Private Function ImportIPAddressListFromFile(ByVal varFileName As Object, ByRef varHostInfoMgr As Object) As Boolean
        ' Reads IP addresses from a text file, one delimited field per pass, into the emptied host
        ' info manager. Each valid address is resolved to a domain and host name; a failed lookup
        ' records the helper's error number and text instead. The entry is added, carrying that
        ' error, only when binding options exist for the resolved domain and the host is a hosting
        ' system. Invalid addresses are skipped without a record. True means at least one
        ' AddIPAddress succeeded.
        Dim iFileNum As Short
        On Error GoTo ErrHandler

        Dim bSuccess As Boolean
        Dim lErrorNumber As Integer
        Dim objComputerScanner As ComputerScanner
        Dim strDomainName, strErrorDescription, strHostName As String
        Dim strIPAddress As String = ""
        Dim varError As Object = Nothing
        bSuccess = False

        If Len(Trim(CStr(varFileName))) > 0 And Not varHostInfoMgr Is Nothing Then
            objComputerScanner = New ComputerScanner
            objComputerScanner.AppPath = AppPath
            objComputerScanner.ErrorLogFileName = ErrorLogFileName

            varHostInfoMgr.RemoveAll()

            iFileNum = FreeFile()
            FileOpen(iFileNum, CStr(varFileName), OpenMode.Input)

            While Not EOF(iFileNum)
                Input(iFileNum, strIPAddress)

                ' Per-entry values are reset each pass, so one address's lookup result or error
                ' does not carry over to the next.
                strDomainName = ""
                strHostName = ""
                lErrorNumber = 0
                strErrorDescription = Nothing

                If objComputerScanner.IsValidIPAddress(strIPAddress) Then
                    If Not objComputerScanner.LookupIPAddress(strIPAddress, True, strDomainName, strHostName, varError) Then
                        If Not IsNothing(varError) Then
                            lErrorNumber = varError(0)
                            strErrorDescription = varError(1)
                            ' Cleared after reading, so a later failed lookup that sets no error
                            ' does not reuse these values.
                            varError = Nothing
                        End If
                    End If

                    If ADConnectionManager.GetBindingOptions(strDomainName, False, Nothing) Then
                        If IsHostingComputerSystem(strHostName, "", "", strDomainName) Then
                            If varHostInfoMgr.AddIPAddress(strIPAddress, strDomainName, strHostName, lErrorNumber, strErrorDescription) Then
                                bSuccess = True
                            End If
                        Else
                            lErrorNumber = -1
                            strErrorDescription = "The Specified " & mGlob.Quotes(UCase(strHostName)) & " computer is not a host."
                        End If
                    End If
                End If
            End While
        End If

EXITPROC:
        ImportIPAddressListFromFile = bSuccess
        objComputerScanner = Nothing

        If Not IsNothing(varError) Then
            varError = Nothing
        End If

        If iFileNum <> 0 Then
            FileClose(iFileNum)
        End If
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "ImportIPAddressListFromFile", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: ImportData
    '
    ' Purpose: Imports a computer list or an IP address list from a text file
    '          or from a saved profile into the host info manager object.
    '-------------------------------------------------------------------------
    Friend Function ImportData(ByVal strProfileName As String, _
                            ByVal profileType As ScanProfileTypeEnum, _
                            ByRef varHostInfoMgr As Object, _
                            ByVal importSource As ScanConstants.ImportDataSource, _
                            ByVal varDataSource As Object) As Boolean
        ' Chooses the loader by profile type and source. A text file goes to the file importer for
        ' that type; a database source goes to LoadImportedListFromDB with the detail table of the
        ' active backend. Other types or sources return False without touching the manager. The
        ' wait cursor is shown while it runs and restored at EXITPROC on both the normal and the
        ' error path.
        On Error GoTo ErrHandler

        Dim bSuccess As Boolean = False
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim strTableName As String

        Select Case profileType

            Case ScanProfileTypeEnum.spTypeImportedComputerList

                If importSource = ScanConstants.ImportDataSource.ImportDataFromTextFile Then
                    bSuccess = ImportComputerListFromFile(varDataSource, varHostInfoMgr)
                ElseIf importSource = ScanConstants.ImportDataSource.ImportDataFromDatabase Then

                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        strTableName = "[tblSavedProfileDetails]"
                    Else
                        strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
                    End If

                    ' varDataSource serves as the database name here, while strProfileName selects
                    ' the rows.
                    bSuccess = LoadImportedListFromDB(strProfileName, profileType, CStr(varDataSource), strTableName, varHostInfoMgr)
                End If


            Case ScanProfileTypeEnum.spTypeImportedIPAddressList

                If importSource = ScanConstants.ImportDataSource.ImportDataFromTextFile Then
                    bSuccess = ImportIPAddressListFromFile(varDataSource, varHostInfoMgr)
                ElseIf importSource = ScanConstants.ImportDataSource.ImportDataFromDatabase Then

                    If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                        strTableName = "[tblSavedProfileDetails]"
                    Else
                        strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
                    End If

                    bSuccess = LoadImportedListFromDB(strProfileName, profileType, CStr(varDataSource), strTableName, varHostInfoMgr)
                End If

        End Select

EXITPROC:
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ImportData = bSuccess
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "ImportData", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function  ' ImportData

    '-------------------------------------------------------------------------
    ' Function: SaveProfileFromHostInfoMgrObject
    '
    ' Purpose: Saves the hosts held by the host info manager object as the
    '          details of an imported list profile
    '-------------------------------------------------------------------------
    Private Function SaveProfileFromHostInfoMgrObject(ByVal strDBName As String, _
                                                      ByVal strProfileName As String, _
                                                      ByVal profileType As ScanProfileTypeEnum, _
                                                      ByVal varDataSource As Object, _
                                                      ByRef varHostInfoMgr As Object) As Boolean
        ' Replaces an imported profile's detail rows with the manager's entries. All rows for the
        ' name are deleted, then the manager is walked through OpenHostInfoEnum and
        ' GetNextHostInfoItem until the handle becomes -1. Only items whose ErrorNumber is 0 are
        ' written, each with the same Data Source value and, for IP lists, its address. True means
        ' the walk opened and finished, even if every item had an error and no row was written.
        Dim bSuccess As Boolean
        Dim iEnumHandle As Short
        On Error GoTo ErrHandler

        Dim bConnectionSuccess As Boolean
        Dim db As Object = Nothing
        Dim hostInfo As HostInfoItem
        Dim rs As Object = Nothing
        bConnectionSuccess = False
        Dim bRecordsetSuccess As Boolean = False
        Dim strTableName As String = String.Empty

        If Not varHostInfoMgr Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                bConnectionSuccess = OpenConnection(db, strDBName)
                strTableName = "[tblSavedProfileDetails]"
            Else
                bConnectionSuccess = OpenDBConnectionEx(db, strDBName)
                strTableName = "[" & ADConnectionManager.GetSQLTablesName() & "SCPRCOMPtblSavedProfileDetails]"
            End If

            If bConnectionSuccess Then
                ' The delete runs before the insert recordset opens. If that recordset then fails
                ' to open, the profile is left with no detail rows and the result is False.
                db.Execute("DELETE FROM " & strTableName & "  WHERE [Profile Name] = " & mGlob.Quotes(strProfileName), , mGlob.adExecuteNoRecords)

                If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                    bRecordsetSuccess = OpenRecordSet(rs, "SELECT * FROM " & strTableName & " WHERE 1=2", db, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseClient)
                Else
                    bRecordsetSuccess = OpenRecordsetEx(db, rs, "SELECT * FROM " & strTableName & " WHERE 1=2")
                End If

                If bRecordsetSuccess Then
                    If varHostInfoMgr.OpenHostInfoEnum(iEnumHandle) Then
                        Do
                            hostInfo = varHostInfoMgr.GetNextHostInfoItem(iEnumHandle)

                            ' The call that returns -1 marks the end; the item returned with it is
                            ' not written, and the loop condition then stops.
                            If iEnumHandle <> -1 Then
                                If hostInfo.ErrorNumber = 0 Then
                                    rs.AddNew()
                                    rs("Profile Name") = strProfileName
                                    rs("Profile Type") = profileType
                                    rs("Domain Name") = hostInfo.DomainName
                                    rs("Host Name") = hostInfo.HostName
                                    ' The same value goes on every row, which is what lets
                                    ' GetProfileDataSourceName read only the first row.
                                    rs("Data Source") = varDataSource

                                    If profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                                        rs("IP Address") = hostInfo.IPAddress
                                    End If

                                    rs.Update()
                                End If
                            End If

                            hostInfo = Nothing
                        Loop While iEnumHandle <> -1

                        bSuccess = True
                    End If
                End If
            End If
        End If

EXITPROC:
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseRecordset(rs, True)
        Else
            CloseRecordsetEx(rs)
        End If

        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            CloseConnection(db)
        Else
            CloseDBConnectionEx(db)
        End If

        SaveProfileFromHostInfoMgrObject = bSuccess
        Exit Function

ErrHandler:
        If Not mGlob.ISEmpty(m_strLogFilePathName) Then
            DomainScannerHelper.WriteToLogFile(m_strLogFilePathName, Err.Number, Err.Description, m_strClassName, "SaveProfileFromHostInfoMgrObject", Nothing)
        End If
        bSuccess = False
        Resume EXITPROC
    End Function

    '-------------------------------------------------------------------------
    ' Function: ReadSelectedIPAddressList
    '
    ' Purpose: Returns the entries of an imported IP address list profile
    '-------------------------------------------------------------------------
    Friend Function ReadSelectedIPAddressList(ByVal strProfileName As String, _
                                              ByVal strDomainName As String, _
                                              ByRef varComputerList As Object, _
                                              ByRef varEntriesRead As Object, _
                                              ByVal addlInfo As ScanConstants.IpAddressAttributes) As Boolean
        ' Returns the entries of an imported IP address list profile, with the bracketed address
        ' when addlInfo asks for it and with the same domain filtering as
        ' GetProfileSelectedComputerList. Any other type returns False without raising, while an
        ' IP list with no matching rows raises spErrorProfileComputerListReadFailed. There are no
        ' initialization or name checks here; GetProfileType performs them and raises on failure.
        Dim bSuccess As Boolean
        Dim bResult As Boolean = False

        bSuccess = False
        varEntriesRead = 0

        If Not IsNothing(varComputerList) Then
            varComputerList = Nothing
        End If

        Dim profileType As ScanProfileTypeEnum

        If GetProfileType(strProfileName, profileType) Then
            If profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
                bSuccess = GetProfileSelectedComputerList(strProfileName, profileType, strDomainName, varComputerList, addlInfo)

                If bSuccess Then
                    ' UBound + 1 is the entry count: two rows give UBound 1 and a count of 2.
                    varEntriesRead = UBound(varComputerList) + 1
                Else
                    Dim strMsg As String

                    If IsNothing(Trim(strDomainName)) Then
                        strMsg = "Unable to retrieve computer list for" & mGlob.Quotes(strProfileName) & " profile."
                    Else
                        strMsg = "Unable to retrieve computer list for " & _
                                    mGlob.Quotes(strDomainName) & " domain in " & _
                                    mGlob.Quotes(strProfileName) & " profile."
                    End If

                    Err.Raise(ScanProfileErrorConstants.spErrorProfileComputerListReadFailed, _
                                m_strClassName, strMsg)
                End If
            End If
        End If

        bResult = bSuccess
        ReadSelectedIPAddressList = bResult
    End Function

    '******************************************************************************
    ' Purpose : Saves the profile details in the MDB enumeration database
    ' Inputs  : [strDBName], [strProfileName], [profileType], [varProfileContents]
    ' Outputs : True/False
    '******************************************************************************
    Private Function SaveProfileDetailsInMDB(ByVal strDBName As String, _
                             ByVal strProfileName As String, _
                             ByVal profileType As ScanProfileTypeEnum, _
                             ByVal varProfileContents As Object, _
                             ByVal varDomainList As Object, _
                             ByRef varSavedComputerList As Object) As Boolean

        ' The local-file counterpart of SaveProfileDetailsInDB; the save entry points call it only
        ' while they have switched the shared setting to MDB. The first delete always uses the
        ' file-mode OpenConnection and DELETE * form. The type-specific helpers take their branch
        ' from the shared setting, which is MDB then, so every write lands in strDBName. Errors go
        ' to WriteToLog instead of the log-path check used elsewhere.
        On Error GoTo ErrHandler
        Dim bSuccess As Boolean
        Dim db As Object = Nothing

        bSuccess = False

        If profileType <> ScanProfileTypeEnum.spTypeImportedComputerList _
            And profileType <> ScanProfileTypeEnum.spTypeImportedIPAddressList Then

            If OpenConnection(db, strDBName) Then
                db.Execute("DELETE * FROM [tblSavedProfileDetails] WHERE [Profile Name]=" & mGlob.Quotes(strProfileName))
                CloseConnection(db)
            End If

        End If

        If profileType = ScanProfileTypeEnum.spTypeImportedComputerList Then
            bSuccess = SaveProfileFromHostInfoMgrObject(strDBName, strProfileName, profileType, varProfileContents, varSavedComputerList)
        ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithDomains Then
            bSuccess = SaveOSTypeProfile(strDBName, strProfileName, profileType, varProfileContents, varDomainList)
        ElseIf profileType = ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains Then
            bSuccess = SaveOSTypeProfile(strDBName, strProfileName, profileType, varProfileContents)
        ElseIf profileType = ScanProfileTypeEnum.spTypeSelectedComputerList Then
            bSuccess = SaveSelectedComputerList(strDBName, strProfileName, profileType, varProfileContents)
        ElseIf profileType = ScanProfileTypeEnum.spTypeImportedIPAddressList Then
            bSuccess = SaveProfileFromHostInfoMgrObject(strDBName, strProfileName, profileType, varProfileContents, varSavedComputerList)
        End If

EXITPROC:
        SaveProfileDetailsInMDB = bSuccess
        If Not db Is Nothing Then
            CloseConnection(db)
        End If
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, m_strClassName, "SaveProfileDetailsInMDB")
        bSuccess = False
        Resume EXITPROC
    End Function

End Class
End Namespace
