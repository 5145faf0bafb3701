' Code-behind for a WPF resource dictionary; the constructor loads its XAML.
Imports System.Windows

Namespace Pelvera.Hyper_V.UI.Resources
Partial Public Class Dictionary
    Inherits ResourceDictionary
    Public Sub New()
        Me.InitializeComponent()
    End Sub
End Class
End Namespace
