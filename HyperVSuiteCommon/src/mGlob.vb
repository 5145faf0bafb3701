' Holds process-wide constants and mutable globals (file names, database keys, export formats,
' evaluation and license state), together with Win32 declarations and small helpers shared across
' the suite. Option Strict Off lets the Object-typed ADODB connections and recordsets be used
' through late binding. HasData and Zap reach the database through OpenConnection, which opens a
' Jet OLE DB connection. HasData switches to the Ex helpers when
' ADConnectionManager.BackEndDatabase is not MDB. Folder paths are read lazily from install state
' or configuration and cached in private fields until a setter replaces them. ActivateDlg chains
' the folder-browse, path-conversion and memory-free calls in a fixed order.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Pelvera.Win.Transforms
Imports System.DirectoryServices.AccountManagement
Imports Pelvera.Common.Logging
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Logging
Imports System.Text
Imports System.Windows
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Drawing
Imports System.ComponentModel
Imports System.Management
Imports System.Data.Common
Imports System.Reflection
Imports System.Data.SqlClient
Imports ZalvaVik
Imports Pelvera.Common.BMA
Imports Pelvera.Win.Scheduler
Imports Pelvera.Common.Widgets
Imports Pelvera.Common.DataProvider

Partial Public Module mGlob
    ''' <summary>
    ''' Source name that most helpers here pass to WriteToLog; HasData and OpenConnection pass their
    ''' own literal instead.
    ''' </summary>
    Private Const MODULE_NAME As String = "HyperVManagementSuite-Common-mGlob"
    ' Declarations
    Public Const adExecuteNoRecords As Short = &H80
    ''' <summary>
    ''' Message for SHAppBarMessage that fills an APPBARDATA with the taskbar's screen rectangle.
    ''' </summary>
    Public Const ABM_GETTASKBARPOS As Short = &H5
    ''' <summary>
    ''' Windows path length limit; ActivateDlg sizes its null-filled buffer to this many characters
    ''' before SHGetPathFromIDList writes into it.
    ''' </summary>
    Public Const MAX_PATH As Short = 260
    Public Const EVAL_RECORD_COUNT As Long = 10
    Public Const TV_FIRST As Short = &H1100
    ''' <summary>
    ''' Tree-view message that returns the control's tooltip window handle: &amp;H1100 + 25 =
    ''' &amp;H1119 (4377).
    ''' </summary>
    Public Const TVM_GETTOOLTIPS As Integer = TV_FIRST + 25
    ''' <summary>
    ''' Index for GetWindowLong that returns the window style bits, which can be tested against
    ''' WS_DISABLED.
    ''' </summary>
    Public Const GWL_STYLE As Short = (-16)
    Public Const WS_DISABLED As Integer = &H8000000
    Public Const SHARES_ENUMERATION_TABNAME As String = "Reports-Enumeration-Shares"
    Public Const USERGROUP_ENUMERATION_TABNAME As String = "Reports-Enumeration-UserGroups"

    Public Const ALL_SUBFOLDERS As String = "All"
    Public Const NOT_APPLICABLE As String = "Not Applicable"
    Public Const BIF_RETURNONLYFSDIRS As Short = &H1

    Public Const VersionNumber As String = "1.0"
    Public Const DefaultCaption As String = "Hyper-V Management Suite "
    Public Const CopyRight As String = "Copyright © 2015 Pelvera Software Systems Private Limited. All Rights Reserved."

    ''' <summary>
    ''' Mutable field initialised from DefaultCaption, trailing space included, so the product name
    ''' can be replaced at run time.
    ''' </summary>
    Public PRODUCT_NAME As String = DefaultCaption

    Public gSource As String
    Public ReportName As String
    Public Const SEPERATOR As String = "*$^&@"
    Public Const CONTACT As String = "Email: support@vendor.example   Web: www.vendor.example"
    Public Const PROFILE_SETTINGS As String = "ProfileDetails.xml"
    Public Const SQL_SERVER_SETTINGS As String = "SQLServerDetails.xml"
    Public Const EMAIL_SETTINGS As String = "EmailSettings.xml"
    Public Const CONFIG_FILE As String = "HyperVManagementSuiteConfiguration.xml"
    Public Const SCHEDULER_NAME As String = "HyperVManagementSuiteSchedule.exe"
    Public Const HYPERV_SUITE As String = "HyperVManagementSuite"
    Public TreeLastRefreshed As Date
    Public GI_ActiveWindows As Short
    Public Processing As Boolean
    Public Const DC_KEY As String = "DC"
    Public Const WK_KEY As String = "WKC"
    Public Const DC_TEXT As String = "Domain Controllers"
    Public Const WK_TEXT As String = "Servers/Workstations"
    Public Const VM_TEXT As String = "VM"
    Public Const HOST_TEXT As String = "HOST"

    Public Const MAIN_DB As String = "MainDB"
    Public Const INFO_DB As String = "Info"
    Public Const DOM_DB As String = "StandardDom"
    Public Const RES_DB As String = "Resource"
    Public Const BR_DB As String = "BR"
    ''' <summary>
    ''' Shares the value "Info" with INFO_DB, so both constants resolve to the same database key.
    ''' </summary>
    Public Const TEMPSCH_DB As String = "Info"
    Public Const ENUMERATOR_DB As String = "Enumeration"
    Public Const EVAL_DB As String = "Eval"

    Public Const SELECT_SERVER As String = "--SELECT A WORKSTATION--"
    Public Const SELECT_DC As String = "--SELECT A DC--"
    Public Const COMMA As String = ","

    Public Const DATABASE_PROFILE As String = "DATABASEPROFILE"
    Public Const DATABASE_PROFILE_FILE As String = "DATABASEPROFILE.XML"
    Public Const DATABASE_DETAILS As String = "Database Details"
    Public Const SQL_DATABASE As String = "SQL"
    Public Const MDB_DATABASE As String = "MDB"

    Public Const SCHEDULE_DETAILS As String = "Schedules.XML"
    Public Const SCHEDULE_PROFILE As String = "Schedules"
    ''' <summary>
    ''' Same text as DATABASE_DETAILS.
    ''' </summary>
    Public Const SCHEDULES As String = "Database Details"
    Public Const REPORT_ID As String = "Report255"
    Public isReportCancelled As Boolean
    Public glNumLicenses As Integer

    Public Const ENTERPRISE_PROFILE_DB_NAME As String = "SavedProfiles.dat"
    Public Const ENTERPRISE_PROFILE_HOSTS_DB_NAME As String = "Hosts.lst"

    Public Const ENTERPRISE_USER_PROFILE_DATABASE As String = "SavedUserProfile.dat"
    Public Const ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME As String = "UserprofileHost.lst"

    Public Const APPDATA_FOLDER As String = "Hyper-V Management Suite"
    Public Const Hyper_V_APP_PATH As String = "Hyper-V Management Suite"


    Public Const UNSAVED_SEARCH As String = "<New search(unsaved)>"
    Public Const SCANPROF_SHARE As String = "SCPRSHARE"
    Public Const SCANPROF_COMPUTER As String = "SCPRCOMP"
    Public Const SCANPROF_USER As String = "SCPRUSER"


    Public Const gstrProductLongName As String = "Hyper-V Management Suite"
    Public Const gstrProductShortName As String = "HyperVManagementSuite"
    Public Const ROOT_SCAN As String = "rootscan"

    Public Const SCANPROFILE_ROOT As String = "SCANROOT"
    Public Const SCANPROFILE_USER_ROOT As String = "SCANUSERROOT"
    Public giMaxEvalDays As Short
    Public giNthEvalDay As Short
    Public gblnEvalExpired As Boolean
    Public Const EMPTY_PROFILE As String = "<No Profile found.>"
    Public Const DACL As String = "DACL"
    Public Const SACL As String = "SACL"
    Public Const SUCCESS As String = "Success"
    Public Const FAILURE As String = "Failure"
    Public Const BOTH As String = "Both Success and Failure"

    Public Const BYDATE As String = "By Date"
    Public Const ByREPORT As String = "By reports"

    Public Const PROCESS_FILE As String = "Validation Info.txt"

    Public Const TASK_INFO As String = "TaskInfo.txt"
    Public Const TASK_STATUS As String = "TaskStatus.txt"

    Public Const PRE_EXCEL_2007 As String = "Pre-Excel 2007"
    Public Const POST_EXCEL_2007 As String = "Excel 2007 and above"

    Public Const PRE_EXCEL As String = "PRE"
    Public Const POS_EXCEL As String = "POS"

    Public Const HTML_EXPORT As String = "HTML"
    Public Const CSV_EXPORT As String = "CSV"
    Public Const XLS_EXPORTX As String = "XLSX"
    Public Const XLS_EXPORT As String = "XLS"
    Public Const SQL_EXPORT As String = "SQL"

    Public Const ScanComputerProfile As String = "SavedProfiles"
    ''' <summary>
    ''' Same file name as ENTERPRISE_PROFILE_DB_NAME.
    ''' </summary>
    Public Const ScanComputerProfile_DB As String = "SavedProfiles.dat"

    Public GB_FullVersion As Boolean
    Public gStr_EvalMesg As String


    Public gstrCustomerName As String
    Public gstrLicenseDescription As String
    Public gstrLicenseDisplayName As String
    Public gstrLicenseType As String
    Public gstrModuleName As String
    Public gstrModuleversion As String

    Public Const gStr_EvalRequest As String = " Please purchase the product to activate all features. Thank you for evaluating HyperVManagementSuite."
    Public GStr_EvalExpMesg As String
    Public gVssEvalType As VSSEvalType
    Public blnIsPathChanged As Boolean = False
    Public Const DOMAIN_SHARES As String = "Domains - Shares"
    Public Const DOMAIN_SERVER_SHARES As String = "Shares and Resources-Shares"
    ''' <summary>
    ''' Differs from DOMAIN_SERVER_SHARES only by the spaces around the hyphen; string comparisons
    ''' treat the two as different names.
    ''' </summary>
    Public Const DOMAIN_SERVER_SHARES_DUPLICATE As String = "Shares and Resources - Shares"
    Public Const DOMAIN_SERVER_FOLDERS As String = "Shares and Resources - Folders"
    Public Const DOMAIN_SERVER_FILES As String = "Shares and Resources - Files"
    Public Const BUILTIN_SHARES As String = "List of Shares"
    Public Const BUILTIN_SHARES_PERMISSION As String = "List of Shares with permissions"


    Public GB_IsCorporate As Boolean
    Public iEnumerationMode As Integer = 0


    Public IsFirstTimeLoad As Boolean = False
    Private _reservedText As String = String.Empty

    ''' <summary>
    ''' Public auto-property behind IsSchedule; because both are public, writing either one changes
    ''' what the other returns.
    ''' </summary>
    Public Property _IsSchedule As Boolean

    Public Property IsSchedule() As Boolean
        Get
            Return _IsSchedule
        End Get
        Set(ByVal value As Boolean)
            _IsSchedule = value
        End Set
    End Property

    Public strmailsubject As String = String.Empty
    Public strfromaddress As String = String.Empty
    Public strmailbody As String = String.Empty
    Public strmailserver As String = String.Empty
    Public Event test As testEventHandler

    Public objSQLExportInfo As SQLExportInfo

    ' Constants
    Public Const UNKNOWN_ACCOUNT As String = "Unknown Account"

    ''' <summary>
    ''' Returns every row of the domains table; queries like this can be passed to HasData to test
    ''' whether any rows exist.
    ''' </summary>
    Public Const NTFS_MDB_DOMAIN_QUERY As String = "Select * from [tblDomains]"
    Public Const NTFS_MDB_COMPUTER_QUERY As String = "Select * from [tblServers]"

    ''' <summary>
    ''' These delegates are built once when the module initialises and kept in fields, so the same
    ''' instances stay referenced for as long as the module lives.
    ''' </summary>
    Private _appDataFolderChangeCallback As Vss_LicEvaluation.AppDataFolderChangeCallback = New Vss_LicEvaluation.AppDataFolderChangeCallback(AddressOf onappdatafolderchange)
    Private _licenseActivatedCallback As Vss_LicEvaluation.LicenseActivatedCallback = New Vss_LicEvaluation.LicenseActivatedCallback(AddressOf OnLicenseActivated)
    Private _statusText As String = String.Empty

    Public Function HasInvalidAccountNameChars(ByVal strAccountName As String) As Boolean
        Try

            HasInvalidAccountNameChars = False

            If strAccountName.IndexOfAny(New Char() {"/", Chr(34), "[", "]", ":", "|", "<", _
                                           ">", "+", "=", ";", ",", "?", "*", "@"}) = -1 Then
                HasInvalidAccountNameChars = False

            Else
                HasInvalidAccountNameChars = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "HasInvalidAccountNameChars")
        End Try

    End Function

    Public Function IsValidAccountName(ByVal strAccountName As String) As Boolean
        Try
            IsValidAccountName = False
            Dim intIndex As Short
            Dim strDomain As String
            Dim strUserName As String

            strAccountName = Trim(strAccountName)

            ' IndexOf finds the first backslash; a result of 0 (leading) or -1 (absent) fails the
            ' check below.
            intIndex = strAccountName.IndexOf("\")

            If (Not String.IsNullOrEmpty(strAccountName)) AndAlso (intIndex > 0) Then

                'If the string contains "\"
                If intIndex <> strAccountName.Length - 1 Then

                    strDomain = strAccountName.Substring(0, intIndex)
                    strUserName = strAccountName.Substring(intIndex + 1)

                    'User Name or Domain Name cannot start/end with a SPACE.
                    If Not (strDomain.EndsWith(Space(1)) OrElse strUserName.StartsWith(Space(1))) Then

                        strUserName = Trim(strDomain) & "\" & Trim(strUserName)

                        'if (strUsername contains only 1 "\") and (does not contain invalid characters)
                        If (strUserName.IndexOf("\") = strUserName.LastIndexOf("\")) AndAlso (strUserName.Substring(strUserName.IndexOf("\") + 1) <> ".") AndAlso (Not HasInvalidAccountNameChars(strUserName)) Then
                            ' Compares the 1-based Mid/InStr slices before and after the
                            ' backslash, rejecting names whose user part repeats the domain, such
                            ' as "DOM\DOM".
                            If (Not Mid(strUserName, 1, InStr(1, strUserName, "\") - 1) = Mid(strUserName, InStrRev(strUserName, "\") + 1)) Then
                                IsValidAccountName = True
                            End If
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidAccountNamer")
            IsValidAccountName = False
        Finally
            IsValidAccountName = IsValidAccountName
        End Try

    End Function

    ''' <summary>
    ''' Reconfigures the caller's ToolTip on every call as a standard rectangular tip, not a
    ''' balloon, with the given icon and title, then shows msg over wnd. The settings stay on that
    ''' ToolTip for its later uses. Failures are logged rather than raised.
    ''' </summary>
    Public Sub ShowTip(ByVal infotip As ToolTip, ByVal msg As String, ByVal wnd As IWin32Window, _
                       ByVal title As String, ByVal icon As ToolTipIcon)
        Try
            With infotip
                .OwnerDraw = False
                .ToolTipIcon = icon
                .ToolTipTitle = title
                .ShowAlways = False
                .IsBalloon = False
                .BackColor = Color.AliceBlue
                .Show(msg, wnd)
            End With
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ShowTip")
        End Try
    End Sub

    ''' <summary>
    ''' ANSI entry point of ShellExecute, so string arguments are marshalled as ANSI text.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" _
    Alias "ShellExecuteA" _
    (ByVal hwnd As Integer, _
    ByVal lpOperation As String, _
    ByVal lpFile As String, _
    ByVal lpParameters As String, _
    ByVal lpDirectory As String, _
    ByVal nShowCmd As Integer) _
    As Integer
    ''' <summary>
    ''' Used with ABM_GETTASKBARPOS; the call fills the ByRef APPBARDATA.
    ''' </summary>
    Private Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As Integer

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    ''' <summary>
    ''' Two overloads let callers pass either a string or a numeric value by reference as lParam; VB
    ''' picks the one that matches the argument type.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As String) As Integer
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Long) As Integer
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function EnableWindow Lib "user32" (ByVal hwnd As Integer, ByVal fEnable As Integer) As Integer
    Public Declare Function ReleaseCapture Lib "user32" () As Integer
    Public Declare Function HideCaret Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function ShowCaret Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' Writes the special-folder path chosen by nFolder into pszPath, which needs a capacity of at
    ''' least MAX_PATH characters; returns 0 (S_OK) on success.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")> _
    Private Function SHGetFolderPath(ByVal hwndOwner As IntPtr, ByVal nFolder As Integer, ByVal hToken As IntPtr, ByVal dwFlags As Integer, ByVal pszPath As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' On success returns 0 and sets DomainControllerInfo to a system-allocated buffer, which must
    ''' be released with NetApiBufferFree.
    ''' </summary>
    <DllImport("Netapi32.dll", EntryPoint:="DsGetDcName", CharSet:=CharSet.Unicode)> _
    Private Function DsGetDcName(ByVal ComputerName As String, ByVal DomainName As String, ByVal DomainGuid As Integer, ByVal SiteName As String, ByVal Flags As DS_FLAG, ByRef DomainControllerInfo As IntPtr) As Integer
    End Function

    <DllImport("Netapi32.dll", EntryPoint:="NetApiBufferFree")> _
    Private Function NetApiBufferFree(ByVal Buffer As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' ANSI lookup of the account for a binary SID. accountName and domainName must be preallocated
    ''' strings. cbAccount and cbDomainName carry their sizes in and the needed sizes out.
    ''' </summary>
    Public Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal systemName As String, ByVal psid() As Byte, ByVal accountName As String, ByRef cbAccount As Integer, ByVal domainName As String, ByRef cbDomainName As Integer, ByRef use As Integer) As Boolean

    ''' <summary>
    ''' Auto picks the ANSI or Unicode entry point. Called with a zero cbSid, it fails and reports
    ''' the needed SID buffer size in cbSid, the usual first step before allocating Sid.
    ''' </summary>
    Public Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, ByVal lpAccountName As String, ByVal Sid As IntPtr, ByRef cbSid As Integer, ByVal lpReferenceDomainName As String, ByRef cchReferencedDomainName As Integer, ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' The string returned through ptrSid is allocated by the system with LocalAlloc and must be
    ''' released with LocalFree.
    ''' </summary>
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal pSID As IntPtr, ByRef ptrSid As IntPtr) As Boolean

    ''' <summary>
    ''' Shows the shell folder browser owned by hWindow and returns the chosen path as a String
    ''' inside an Object, or an empty string on cancel. The PIDL from SHBrowseForFolder is converted
    ''' into a MAX_PATH buffer of nulls, freed, and the text is cut at the first null. Example:
    ''' choosing C:\Temp leaves "C:\Temp" followed by nulls; InStr finds the first null at 8 and
    ''' Left keeps 7 characters.
    ''' </summary>
    Public Function ActivateDlg(ByRef hWindow As Integer) As Object

        Dim TLEN As Short
        Dim lpBrowseInfo As BrowseInfo
        Dim lngFolderID As Integer
        Dim strPath As String

        strPath = ""

        lpBrowseInfo.hWndOwner = hWindow
        ' 1 is BIF_RETURNONLYFSDIRS, so only file-system folders can be confirmed.
        lpBrowseInfo.ulFlags = 1

        lngFolderID = SHBrowseForFolder(lpBrowseInfo)

        ' A zero PIDL means the dialog was cancelled, leaving strPath empty.
        If lngFolderID Then
            strPath = New String(Chr(0), MAX_PATH)
            SHGetPathFromIDList(lngFolderID, strPath)
            ' The PIDL is freed only after its path has been copied into strPath.
            CoTaskMemFree(lngFolderID)
            TLEN = InStr(strPath, Chr(0))
            If TLEN Then
                strPath = Left(strPath, TLEN - 1)
            End If
        End If
        ActivateDlg = strPath
    End Function

    ''' <summary>
    ''' Returns True when the query yields at least one row. The backend is chosen by
    ''' ADConnectionManager.BackEndDatabase: MDB uses ADODB objects opened through OpenConnection
    ''' with a forward-only, read-only, client-side cursor, and any other value uses the Ex helpers.
    ''' If the connection or recordset cannot be opened, the result stays False. Errors are logged
    ''' and jump to L_Exit.
    ''' </summary>
    Public Function HasData(ByRef AStr_Query As String, ByRef AStr_DbFullName As String) As Boolean
        'Purpose           - This function checks whether Query returns at least one record

        Dim LObj_Cn As Object
        Dim objRS As Object

        Dim lblnOpen As Boolean
        On Error GoTo L_Error
        'Open Connection
        If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
            LObj_Cn = CreateObject("ADODB.Connection")
            objRS = CreateObject("ADODB.Recordset")
            If OpenConnection(LObj_Cn, AStr_DbFullName) = True Then
                If OpenRecordSet(objRS, AStr_Query, LObj_Cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) = True Then
                    ' EOF is True on a freshly opened empty recordset, so Not EOF means at least
                    ' one row exists.
                    HasData = Not objRS.EOF
                    lblnOpen = True
                    CloseRecordset(objRS, lblnOpen)

                End If
                CloseConnection(LObj_Cn)
            End If
        Else
            If OpenDBConnectionEx(LObj_Cn, AStr_DbFullName) = True Then
                If OpenRecordsetEx(LObj_Cn, objRS, AStr_Query) = True Then
                    HasData = Not objRS.EOF
                    CloseRecordsetEx(objRS)
                End If
                CloseDBConnectionEx(LObj_Cn)
            End If
        End If

' Normal flow falls through into this label, and error flow reaches it via Resume, so this cleanup
' runs on both paths, again picking the close helper that matches the backend.
L_Exit:
        If Not objRS Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                lblnOpen = True
                CloseRecordset(objRS, lblnOpen)
            Else
                CloseRecordsetEx(objRS)
            End If
        End If
        If Not LObj_Cn Is Nothing Then
            If ADConnectionManager.BackEndDatabase = DatabaseOption.MDB Then
                CloseConnection(LObj_Cn)
            Else
                CloseDBConnectionEx(LObj_Cn)
            End If
        End If
        Exit Function
L_Error:
        WriteToLog(Err.Number, Err.Description, "mGlob", "HasData")
        Resume L_Exit
    End Function

    ''' <summary>
    ''' Deletes rows from the named table in a Jet database opened through OpenConnection. The
    ''' optional condition is appended verbatim, so callers must quote literal values themselves
    ''' (Quotes does this). Example: Zap("tblServers", db, "ID = 5") runs "Delete from tblServers
    ''' Where ID = 5"; with no condition, every row is deleted. Returns True after the statement
    ''' runs and False on any error, which is not logged.
    ''' </summary>
    Public Function Zap(ByVal Astr_TableName As String, ByVal Astr_DbName As String, Optional ByVal astrCondition As String = "") As Boolean
        ' Purpose           - This procedure executes delete query for a table

        ' Modifies          - Nothing
        Dim LObj_Cn As Object
        On Error GoTo L_Error

        LObj_Cn = CreateObject("ADODB.Connection")

        OpenConnection(LObj_Cn, Astr_DbName)
        ' adExecuteNoRecords skips building a recordset for the DELETE.
        LObj_Cn.Execute("Delete from " & Astr_TableName & IIf(Len(astrCondition) > 0, " Where " & astrCondition, ""), , adExecuteNoRecords)

        CloseConnection(LObj_Cn)
        Zap = True

L_Exit:
        Exit Function
L_Error:

        Zap = False
        If Not LObj_Cn Is Nothing Then CloseConnection(LObj_Cn)
        Exit Function
    End Function
    ''' <summary>
    ''' Right-pads the value's text with astrAddCharacter and cuts it to exactly aiResultWidth
    ''' characters. The loop runs from the current length to the width inclusive, appending one
    ''' character more than needed, and Left trims the excess. Example: "abc" at width 5 becomes
    ''' "abc   " (six characters), then Left keeps "abc  ". Longer input such as "abcdefg" skips the
    ''' loop and is truncated to "abcde".
    ''' </summary>
    Public Function Pad(ByVal aInfo As Object, ByVal aiResultWidth As Short, Optional ByVal astrAddCharacter As String = " ") As String
        'Purpose           - This procedure appends astrAddCharacter string with Info
        '                   and returns aiResultWidth size string by Trimming extra chars

        'Modifies          - Nothing
        Dim lstrResult As String
        Dim liLen As Short
        Dim liI As Short

        ' Under Option Strict Off, the implicit conversion turns the value into its string form.
        lstrResult = aInfo
        'check for the length of the string (i.e. total number of characters)
        liLen = Len(lstrResult)

        'append "empty" char if the length of the string is less 
        'than ResultWidth
        For liI = liLen To aiResultWidth
            lstrResult = lstrResult & astrAddCharacter
        Next liI

        'trim the string to defined length
        Pad = Left(lstrResult, CInt(aiResultWidth))
    End Function

    Public Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
    'lpbi(LPBROWSEINFO) - Pointer to a BROWSEINFO structure that contains information used to display the dialog box
    '   hwndOwner - Handle to the owner window for the dialog box
    '   pioidlRoot - Pointer to an item identifier list that specifies the location of the 
    '   Root folder from which to browse. Only the specified folder and its subfolders will 
    '   appear in the dialog box. This address must be expressed in  item identifier list (PIDL) 
    '   or 0 to specify the Windows Desktop folder. Only a PIDL returned by SHGetSpecialFolderLocation 
    '   or SHGetSpecialFolderLocation can selected by the user in the folder browser dialog box.
    '  pszDisplayName - Pointer to a buffer that receives the display name of the selected folder.
    '  lpszTitle - Pointer to a null-terminated string that is displayed above the tree view 
    '                             control in the dialog box.
    '  pfnCallback - Address of a BFFCALLBACK function that the dialog box calls when events occur.
    '  lParam - Application-defined value that the dialog box passes to the callback function.
    '  iImage - Variable to receive the image associated with the selected folder. 
    'iImage is set to -1 if no image is associated with the selected folder. 
    'OutPut 
    'The function returns PIDL that specifies the location of the selected folder relative 
    'to the root of the namespace. You need to call the SHGetPathFromIDList function to 
    'convert the PIDL to path. The The Shell will not free this PIDL so the caller must 
    'manually free it using the IMalloc.Free method. 

    Public Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal hMem As Integer)
    '   The hMem parameter specifies the memory to be freed. 
    'This is returned as the return value from the SHBrowseForFolder function.
    'Remarks
    'The CoTaskMemFree function frees a memory block allocated previously by a call to 
    'the CoTaskMemAlloc or CoTaskMemRealloc function.

    Public Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, ByVal lpBuffer As String) As _
      Integer
    '   pidList   - Pointer to an item identifier list (PIDL) specifying a file or directory location relative to the root of the namespace(the desktop).
    '               This PIDL is typically returned by functions like SHBrowseForFolder or SHGetSpecialFolderLocation. 
    '  lpBuffer - Pointer to a null-terminated string of length MAX_PATH which will receive the path.
    'Return Value
    ' Returns TRUE if successful, or FALSE otherwise. 

    Private _IsInputAlreadyGiven As Boolean
    Private _StopMerge As Boolean

    Public Property IsInputAlreadyGiven As Boolean
        Get
            Return _IsInputAlreadyGiven
        End Get
        Set(value As Boolean)
            _IsInputAlreadyGiven = value
        End Set
    End Property

    Public Property StopMerge As Boolean
        Get
            Return _StopMerge
        End Get
        Set(value As Boolean)
            _StopMerge = value
        End Set
    End Property


    Private _EvalRestrictioncount As Integer
    Public Property EvalRestrictioncount As Integer
        Get
            Return _EvalRestrictioncount

        End Get
        Set(ByVal value As Integer)
            _EvalRestrictioncount = value
        End Set
    End Property
    Private _ConfigurationFilePath As String

    ''' <summary>
    ''' Each read recomputes the path as CommonAppDataPath combined with CONFIG_FILE and stores it
    ''' in the field.
    ''' </summary>
    Public Property ConfigurationFilePath As String
        Get
            _ConfigurationFilePath = IO.Path.Combine(CommonAppDataPath, CONFIG_FILE)
            Return _ConfigurationFilePath
        End Get
        Set(ByVal value As String)
            _ConfigurationFilePath = value
        End Set
    End Property
    Private _CommonAppDataPath As String
    Private _CommonUserDataPath As String
    ''' <summary>
    ''' Fetched from the install-state entry "ProgramData" on first read and cached. A null or empty
    ''' result is fetched again on the next read. A non-empty value given to the setter suppresses
    ''' the lookup.
    ''' </summary>
    Public Property CommonAppDataPath As String
        Get
            If String.IsNullOrEmpty(_CommonAppDataPath) Then
                _CommonAppDataPath = RetrieveDataFromInstallState("ProgramData")
            End If
            Return _CommonAppDataPath
        End Get
        Set(ByVal value As String)
            _CommonAppDataPath = value
        End Set
    End Property

    ''' <summary>
    ''' Cached after its first non-empty result from RetrieveDataFromConfiguration, the same source
    ''' that CommonApplicationPath and CurrentPath use; each property keeps its own cached copy.
    ''' </summary>
    Public Property CommonUserDataPath As String
        Get
            If String.IsNullOrEmpty(_CommonUserDataPath) Then
                _CommonUserDataPath = RetrieveDataFromConfiguration()
            End If
            Return _CommonUserDataPath
        End Get
        Set(ByVal value As String)
            _CommonUserDataPath = value
        End Set
    End Property
    Private _CommonApplicationPath As String
    Public Property CommonApplicationPath As String
        Get
            If String.IsNullOrEmpty(_CommonApplicationPath) Then
                _CommonApplicationPath = RetrieveDataFromConfiguration()
            End If
            Return _CommonApplicationPath
        End Get
        Set(ByVal value As String)
            _CommonApplicationPath = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a path to AStr_FileName under the folder from RetrieveDataFromConfiguration, called
    ''' afresh on each use instead of through the cached properties. With IncludeBackSlash, a
    ''' separator is added only when missing: "C:\Data" and "C:\Data\" both give "C:\Data\a.xml" for
    ''' "a.xml". Without it, the parts are simply concatenated.
    ''' </summary>
    Public Function CurrentPath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash = True Then
            CurrentPath = RetrieveDataFromConfiguration() & IIf(VB.Right(RetrieveDataFromConfiguration(), 1) <> "\", "\", "") & AStr_FileName
        Else
            CurrentPath = RetrieveDataFromConfiguration() & AStr_FileName
        End If
    End Function


    ''' <summary>
    ''' Same joining rule as CurrentPath, but rooted at Application.StartupPath, the folder of the
    ''' running executable.
    ''' </summary>
    Public Function ProgramFilePath(ByRef AStr_FileName As String, Optional ByVal IncludeBackSlash As Boolean = True) As String
        If IncludeBackSlash = True Then
            ProgramFilePath = Application.StartupPath & IIf(VB.Right(Application.StartupPath, 1) <> "\", "\", "") & AStr_FileName
        Else
            ProgramFilePath = Application.StartupPath & AStr_FileName
        End If
    End Function

    ''' <summary>
    ''' Replaces a database null (DBNull) with the default; Nothing and every other value pass
    ''' through unchanged.
    ''' </summary>
    Public Function Nvl(ByVal AData As Object, ByRef AStr_Default As String) As Object
        If VB.IsDBNull(AData) Then
            Nvl = AStr_Default
        Else
            Nvl = AData
        End If
    End Function

    ''' <summary>
    ''' Doubles embedded single quotes and wraps the text in single quotes for SQL literals: it's
    ''' becomes 'it''s'.
    ''' </summary>
    Public Function Quotes(ByVal Data As Object) As String
        'purpose            - This function frames given value in quotes
        Quotes = "'" & Replace(CStr(Data), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Thin wrapper over ConvertString with the FromUniCode option; ToUnicode below passes the
    ''' ToUnicode option instead.
    ''' </summary>
    Public Function ToAscii(ByRef strIn As String) As String
        ToAscii = ConvertString(strIn, ConversionEnum.FromUniCode)
    End Function

    Public Function ToUnicode(ByRef strIn As String) As String
        ToUnicode = ConvertString(strIn, ConversionEnum.ToUnicode)
    End Function

    ''' <summary>
    ''' Opens objConnection on the Jet 4.0 OLE DB provider, first creating the ADODB connection when
    ''' the caller passes Nothing; since the parameter is ByRef, the caller's variable receives the
    ''' new object. strDatabaseName is given to Open as the connection string. Any error is logged
    ''' and returns False.
    ''' </summary>
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean
        'Purpose           - This procedure opens database connection

        'Modifies          - objConnection - database connection object which is passed to this function,
        '                                  will be set by new database connection object

        'objConnection    - database connection object, it must be created before call this function

        'Return Values     - True,   if database connection was successfully opened
        '                    False   otherwise
        On Error GoTo L_Error
        OpenConnection = (False)

        If objConnection Is Nothing Then objConnection = CreateObject("ADODB.Connection")

        If Not objConnection Is Nothing Then
            'Specify Provider
            objConnection.Provider = "Microsoft.Jet.OLEDB.4.0"

            'Open connection
            objConnection.Open(strDatabaseName)


            OpenConnection = (True)
        End If

L_Exit:
        Exit Function
L_Error:
        OpenConnection = False
        WriteToLog(Err.Number, Err.Description, "mGlob", "ArkMain-OpenConnection")
        Resume L_Exit


    End Function

End Module
