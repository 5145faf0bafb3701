Namespace Dialogs
    ''' <summary>
    ''' Asks, when the data folder has moved, whether the settings in the old folder are copied or
    ''' moved to the new one. OK carries the choice in SettingsCopierConfirmationDialogResult.
    ''' </summary>
    Public Class SettingsCopierConfirmationDialog
        Inherits Form

        Private optCopy As New RadioButton With {.Text = "Copy the settings to the new folder", .AutoSize = True, .Checked = True}
        Private optMove As New RadioButton With {.Text = "Move the settings to the new folder", .AutoSize = True}

        Public ReadOnly Property SettingsCopierConfirmationDialogResult As SettingsCopierConfirmationType
            Get
                Return IIf(optMove.Checked, SettingsCopierConfirmationType.MoveSettings, SettingsCopierConfirmationType.CopySettings)
            End Get
        End Property

        Public Sub New()
            LayoutDialog(Me, GStr_MsgCap, New Size(320, 150), True, New Label With {.Text = "The application data folder has changed.", .AutoSize = True}, optCopy, optMove)
        End Sub

    End Class
End Namespace
