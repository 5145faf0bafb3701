' Expands ReportItem when the page's Loaded event fires, so it opens already expanded.
Imports System.Windows.Controls

Namespace Pelvera.Hyper_V.UI
Public Class pgReportSelection
    Private Sub pgReportSelection_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ReportItem.IsExpanded = True
    End Sub
End Class
End Namespace
