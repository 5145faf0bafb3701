' Names three choices for settings copying: leave as is, copy, or move.
Imports System
Namespace Dialogs
Public Enum SettingsCopierConfirmationType
    LeaveAsIs
    CopySettings
    MoveSettings
End Enum
End Namespace
