''' <summary>
''' Values shared by every part: the message box caption, the kind of resource a report runs for,
''' and the enums of the directory enumeration, the About dialog and the scan profile dialogs.
''' </summary>
Public Module mVariables

    Public GStr_MsgCap As String = gstrProductLongName

    ''' <summary>
    ''' Texts of the configuration settings window.
    ''' </summary>
    Public GStr_Settings As String = "Configuration Settings"
    Public GStr_ProgrammSettingsDescrip As String = "Specify how computers are enumerated, the domain credentials, user connection profiles, e-mail settings and the database used by " & gstrProductLongName & "."
    Public GStr_OK As String = "OK"
    Public GStr_Cancel As String = "Cancel"
    Public [Next] As String = "Next"
    Public Previous As String = "Back"

    Public IS_RESOURCE_DOMAIN As Boolean
    Public IS_RESOURCE_HOST As Boolean
    Public IS_RESOURCE_VM As Boolean

    ''' <summary>
    ''' Compared with ADConnectionManager.EnumerationMode: 0 is the mode whose computers are
    ''' collected into tblServers.
    ''' </summary>
    Public Enum ADGroupsEnumMode
        ADGM_DIRECTORY = 0
    End Enum

    Public Enum DialogButtonStyleEnum
        BUTTON_ABOUT_ONLY = 0
        BUTTON_ABOUT_CANCEL = 1
    End Enum

    ''' <summary>
    ''' The values are those of the scan profile library's ScanProfileDialogResultEnum.
    ''' </summary>
    Public Enum ScanProfileDialogResultEnum
        ScanProfileDialogResultCancel = 0
        SCAN_PROFILE_DIALOG_OK_RESULT = 1
    End Enum

    ''' <summary>
    ''' The values are those of the scan profile library's ScanProfileDialogStyleEnum: from a
    ''' report the manager applies a profile, from the menu it only closes.
    ''' </summary>
    Public Enum ScanProfileDialogStyleEnum
        SCAN_MODE = 0
        STYLE_MENU_ITEM = 2
    End Enum

    ''' <summary>
    ''' The values are those of the scan profile library's ScanProfileTypeEnum.
    ''' </summary>
    Public Enum ScanProfileTypeEnum
        ProfileTypeNone = 0
    End Enum

End Module
