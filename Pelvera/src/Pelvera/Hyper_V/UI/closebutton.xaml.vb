' A small WPF close button for use inside a tab. The constructor sizes and colors its parts and
' stores an IActions. A click finds the enclosing TabItem and hands it to that object's CloseTab.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Pelvera.Hyper_V.UI
Partial Public Class CloseButton
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set only by the constructor; the click handler depends on it.
    ''' </summary>
    Dim actions As IActions
    Public Sub New(action As IActions)
        InitializeComponent()
        CloseImage.Width = 8 : CloseImage.Fill = Brushes.DarkRed
        BtnClose.Width = 16 : BtnClose.Height = 16
        actions = action

    End Sub

    Public Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Dim parentTab As TabItem = UI.LogicalTreeUser.FindVisualParent(Of TabItem)(Me)
        actions.CloseTab(parentTab)
    End Sub
End Class
End Namespace
