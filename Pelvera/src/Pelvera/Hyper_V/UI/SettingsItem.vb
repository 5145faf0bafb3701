' Pairs a text string with a WPF image source, as a plain data holder with no logic.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Pelvera.Hyper_V.UI
Public Class SettingsItem

    Property Text As String

    Property ImageSource As ImageSource

End Class
End Namespace
