' A WPF page whose constructor builds its markup content; its Loaded handler is wired up but has
' an empty body.
Imports System.Windows.Forms
Namespace Pelvera.Hyper_V.UI
Partial Public Class pgConfigSettings : Inherits System.Windows.Controls.Page
    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    End Sub
End Class
End Namespace
