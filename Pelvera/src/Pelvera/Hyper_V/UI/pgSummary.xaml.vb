Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Pelvera.Hyper_V.UI
''' <summary>
''' Summary page whose list can be sorted by clicking a column header.
''' </summary>
Public Class pgSummary

    ' Declare the necessary variables
    Dim lastHeaderClicked As GridViewColumnHeader = Nothing
    Dim lastDirection As ListSortDirection = ListSortDirection.Ascending

    Private Sub ColumnHeader_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim direction As ListSortDirection


        ' Check to see if the column header was clicked
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)

        ' Ensure the column header was clicked on, not on padding 
        If headerClicked IsNot Nothing AndAlso headerClicked.Role <> GridViewColumnHeaderRole.Padding Then

            ' Determine if the listview should be sorted ascending or descending
            If headerClicked IsNot lastHeaderClicked Then
                ' A newly clicked column always starts ascending. Clicking the same column again
                ' toggles the direction.
                direction = ListSortDirection.Ascending
            ElseIf lastDirection = ListSortDirection.Ascending Then
                direction = ListSortDirection.Descending
            Else
                direction = ListSortDirection.Ascending
            End If

            ' Get the property name that is being clicked
            Dim sortBy As String = TryCast(headerClicked.Column.Header, String)

            ' Sort the header ascending/descending
            Sort(sortBy, direction)

            If direction = ListSortDirection.Ascending Then
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If

            ' Remove the old sort arrows by reseting the template
            If lastHeaderClicked IsNot Nothing AndAlso lastHeaderClicked IsNot headerClicked Then
                ' Only the current sort column keeps an arrow.
                lastHeaderClicked.Column.HeaderTemplate = Nothing
            End If

            ' Track the last column clciked and the last direction of the sort
            lastHeaderClicked = headerClicked
            lastDirection = direction
        End If
    End Sub

    Private Sub Sort(ByVal sortBy As String, ByVal direction As ListSortDirection)
        ' Create a new SortDescription object
        Dim dataView As ICollectionView = CollectionViewSource.GetDefaultView(Me.SummaryList.ItemsSource)

        ' Clearing first leaves a single sort key rather than stacking keys from earlier clicks.
        dataView.SortDescriptions.Clear()
        Dim sd As SortDescription = New SortDescription(sortBy, direction)
        dataView.SortDescriptions.Add(sd)
        dataView.Refresh()
    End Sub

End Class
End Namespace
