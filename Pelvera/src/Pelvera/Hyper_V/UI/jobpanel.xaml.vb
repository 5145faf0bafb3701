' Code-behind for a WPF panel with a sortable ListView and a row of buttons that act on the report
' described by ReportContext. Clicking a column header re-sorts the default collection view of
' LstJobDisplay and moves an arrow template to that header. The last header and direction are
' remembered so that repeated clicks toggle the order. Export and email call mGlob helpers with
' ReportContext values. Refresh, customize and filter drive a shared Reportswindow field after
' pointing it at the global report tree and tab control, and the filter handler swaps that field
' for a new instance.
Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.ComponentModel
Imports System.IO.Packaging

Imports System.Data.DataSet
Imports System.Data
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Controls
Imports App.Scheduling.UI
Namespace Pelvera.Hyper_V.UI
#Region "Job Panel Module"

Partial Public Class JobPanel : Inherits System.Windows.Controls.UserControl

#Region "Sorting"
    ''' <summary>
    ''' These hold the last sorted header and its direction, used both to toggle on a repeat click
    ''' and to clear the previous header's arrow.
    ''' </summary>
    Private _lastHeaderClicked As System.Windows.Controls.GridViewColumnHeader = Nothing
    Private _lastDirection As System.ComponentModel.ListSortDirection = ListSortDirection.Ascending
    ''' <summary>
    ''' Shared by the refresh, customize and filter handlers; btnFilter_Click replaces it, so later
    ''' clicks use whichever instance it holds then.
    ''' </summary>
    Dim reportWindow As New Reportswindow("")
    Private Sub ReportGridViewColumnHeaderClickedHandler(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim headerClicked As System.Windows.Controls.GridViewColumnHeader = TryCast(e.OriginalSource, System.Windows.Controls.GridViewColumnHeader)
        Dim direction As System.ComponentModel.ListSortDirection

        Dim lstDisplay As New System.Windows.Controls.ListView


        If headerClicked IsNot Nothing Then
            ' Padding headers are the filler beyond the last column and are ignored.
            If headerClicked.Role <> GridViewColumnHeaderRole.Padding Then
                ' A different header always starts ascending; the same header flips the last
                ' direction, e.g. Ascending, then Descending, then Ascending again.
                If headerClicked IsNot _lastHeaderClicked Then
                    direction = ListSortDirection.Ascending
                Else
                    If _lastDirection = ListSortDirection.Ascending Then
                        direction = ListSortDirection.Descending
                    Else
                        direction = ListSortDirection.Ascending
                    End If
                End If

                ' The header text is used as the property path to sort by, so it must match a
                ' bound property name; a non-string header yields Nothing.
                Dim header As String = TryCast(headerClicked.Column.Header, String)
                Sort(header, direction)

                If direction = ListSortDirection.Ascending Then
                    ' TryCast leaves Nothing if the resource is missing, so the header then shows
                    ' no arrow.
                    headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
                Else
                    headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
                End If

                ' Remove arrow from previously sorted header   
                If _lastHeaderClicked IsNot Nothing AndAlso _lastHeaderClicked IsNot headerClicked Then
                    _lastHeaderClicked.Column.HeaderTemplate = Nothing
                End If

                ' Recorded only after an actual sort, so clicks on padding headers leave the
                ' toggle state untouched.
                _lastHeaderClicked = headerClicked
                _lastDirection = direction
            End If
        End If
    End Sub
    Private Sub Sort(ByVal sortBy As String, ByVal direction As System.ComponentModel.ListSortDirection)

        ' The default view is shared by every control bound to this same ItemsSource, so they all
        ' see the new order.
        Dim dataView As System.ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(LstJobDisplay.ItemsSource)
        ' Clearing first keeps a single sort key instead of stacking the new one behind older
        ' ones.
        dataView.SortDescriptions.Clear()
        Dim sortDesc As System.ComponentModel.SortDescription = New System.ComponentModel.SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sortDesc)
        dataView.Refresh()
    End Sub


#End Region
    ''' <summary>
    ''' Opens the sender's own context menu directly below it; sender is typed Object, so these
    ''' members are resolved late-bound at run time.
    ''' </summary>
    Private Sub ListContextMenuOpening(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        sender.ContextMenu.IsEnabled = True
        sender.ContextMenu.PlacementTarget = sender
        sender.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        sender.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        reportWindow.RefreshDomain()
    End Sub
    Private Sub btnRefresh_Click1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Set before RefreshData because reportWindow may be a fresh instance from the filter dialog.
        reportWindow.EnterpriseTree = mGlob.ReportTreeView
        reportWindow.ReportTabControl = mGlob.ReportTab
        reportWindow.RefreshData()
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Copies the domain, generation date, application path and report name into the settings
        ' object passed to mGlob's export routine.
        Dim obj As New Hyper_V_Suite_Common.ExportSettingsInfo
        obj.DomainName = ReportContext.RDomainName
        obj.ReportGenerateDate = ReportContext.RGeneratedDate
        obj.ApplicationDirectoryPath = Hyper_V_Suite_Common.mGlob.CurrentPath(Nothing, True)
        obj.ReportName = ReportContext.RReportName
        mGlob.ExportReportUsingReportServices(obj, ReportContext.RDBName, ReportContext.ReportViewerQuery)
    End Sub

    Private Sub btnCustomize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Frm As New CustomViewDialog
        Frm.SelectedDom = ReportContext.RDomainName
        ' The window is pointed at the global tree and tab before the dialog opens; TabClicked
        ' runs only when the dialog returns OK.
        reportWindow.EnterpriseTree = mGlob.ReportTreeView
        reportWindow.ReportTabControl = mGlob.ReportTab
        Dim res As System.Windows.Forms.DialogResult = Frm.ShowDialog
        If res = System.Windows.Forms.DialogResult.OK Then
            reportWindow.TabClicked(True, "", "", False)
        End If
    End Sub
    Private Sub btnFilter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim frm As New FilterForm
        ' The field is replaced before the dialog is shown, whatever its result.
        reportWindow = New Reportswindow("")
        frm.SelectedDom = ReportContext.RDomainName
        reportWindow.EnterpriseTree = mGlob.ReportTreeView
        reportWindow.ReportTabControl = mGlob.ReportTab
        Dim res As System.Windows.Forms.DialogResult = frm.ShowDialog
        If res = System.Windows.Forms.DialogResult.OK Then
            reportWindow.TabClicked(True, "", "", False)
        End If
        frm = Nothing
    End Sub
    Private Sub btnEmail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Passes the report name, query, database, domain and date from ReportContext to mGlob's
        ' email routine, with the remaining arguments fixed as empty strings, False and Nothing.
        mGlob.EmailReportViewerDataEXUpdated(ReportContext.RReportName, ReportContext.ReportViewerQuery, ReportContext.RDBName, "", ReportContext.RDomainName, "", False, False, ReportContext.RGeneratedDate, Nothing, False)
    End Sub

 
End Class

#End Region
End Namespace
