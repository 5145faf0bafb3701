' Stands in at run time under Mono for the WPF PresentationFramework assembly (not on this
' machine): only the controls that 002's module mGlob creates in its fields, so that the module,
' and with it the WinForms dialogs that use it, load. The WPF windows themselves do not run here.
Namespace System.Windows.Controls
    Public Class TreeView
    End Class

    Public Class TabControl
    End Class
End Namespace
