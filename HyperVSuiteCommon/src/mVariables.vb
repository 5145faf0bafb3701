''' <summary>
''' Values shared by every part: the message box caption, the kind of resource a report runs for,
''' and the enums of the directory enumeration and the About dialog.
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

End Module
