Namespace Dialogs
    ''' <summary>
    ''' Asks, when the data folder has moved, whether the settings in the old folder are copied or
    ''' moved to the new one. OK carries the choice in SettingsCopierConfirmationDialogResult.
    ''' </summary>
    Public Class SettingsCopierConfirmationDialog

        Public ReadOnly Property SettingsCopierConfirmationDialogResult As SettingsCopierConfirmationType
            Get
                Return IIf(optMove.Checked, SettingsCopierConfirmationType.MoveSettings, SettingsCopierConfirmationType.CopySettings)
            End Get
        End Property

    End Class
End Namespace
