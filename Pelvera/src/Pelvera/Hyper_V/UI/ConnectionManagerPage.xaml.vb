' Shows the Active Directory connections held in ADConnectionManager.ConnectionTable as a sortable
' list and lets the user add, edit, delete and connect them. Each action calls ADConnectionManager
' and then rebuilds the list with LoadConnection, which copies every non-blank table row into a
' MyItem. Header clicks sort the list and store the column and direction in lastHeaderClicked and
' lastDirection, so LoadConnection can sort each new collection the same way. Failures are caught
' and passed to mGlob.WriteToLog with the page tag "pgConMGR".
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Hyper_V_Suite_Common

Namespace Pelvera.Hyper_V.UI
Public Class ConnectionManagerPage
    ''' <summary>
    ''' Header currently showing a sort arrow; Nothing until the first header click, and
    ''' LoadConnection skips re-sorting while it stays Nothing.
    ''' </summary>
    Dim lastHeaderClicked As GridViewColumnHeader = Nothing
    Dim lastDirection As ListSortDirection = ListSortDirection.Ascending
    Private Sub MakeNewConnection(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' frmEnumeration is a Windows Forms dialog, since ShowDialog returns
            ' System.Windows.Forms.DialogResult. The list is rebuilt only when the dialog returns
            ' OK.
            Dim Ofrm As New Hyper_V_Suite_Common.frmEnumeration
            Ofrm.Text = "Add domain"
            Ofrm.OperationMode = Hyper_V_Suite_Common.frmEnumeration.Mode.Create
            If Ofrm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                LoadConnection(ADConnectionManager.ConnectionTable)
            End If
        Catch ex As Exception
            ' Inside a Catch block, Err holds the number and description of the caught exception.
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "MakeNewConnection")
        End Try
    End Sub
    Private Sub EnumerateDomainsInForest(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddForestButton.Click
        Try
            ' The forest's domains are added to ConnectionTable, then the whole list is rebuilt
            ' from it.
            ADConnectionManager.EnumerateDomainsInForest()
            LoadConnection(ADConnectionManager.ConnectionTable)
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "EnumerateDomainsInForest")
        End Try
    End Sub
    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If ConnectionsList.Items.Count > 0 Then
            If ConnectionsList.SelectedItems.Count > 0 Then
                ' SelectedItems(0) is typed Object, so .Domain is found at run time on the bound
                ' MyItem. With several rows selected, only the first is edited.
                Dim DomainName As String = ConnectionsList.SelectedItems(0).Domain
                ADConnectionManager.EditExistingConnection(DomainName)
                LoadConnection(ADConnectionManager.ConnectionTable)
            End If
        End If
    End Sub
    Private Sub MainGrid_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MainGrid.Loaded
        InvalidateEditItems()
    End Sub
    ''' <summary>
    ''' The buttons depend only on whether the list has any rows, not on whether one is selected.
    ''' The button handlers therefore check SelectedItems themselves. This runs only when MainGrid
    ''' loads and when the selection changes.
    ''' </summary>
    Sub InvalidateEditItems()
        Try
            If ConnectionsList.Items.Count > 0 Then
                EditButton.IsEnabled = True
                DeleteButton.IsEnabled = True
                ConnectButton.IsEnabled = True
            Else
                EditButton.IsEnabled = False
                DeleteButton.IsEnabled = False
                ConnectButton.IsEnabled = False
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "InvalidateEditItems")
        End Try
    End Sub
    ''' <summary>
    ''' An empty table clears the list. Any error is logged under the name "LoadExistingConnection".
    ''' </summary>
    Sub LoadConnection(ByRef ConnectionTable As DataTable)
        Dim DRFiltered() As DataRow

        Dim data As New System.Collections.ObjectModel.ObservableCollection(Of MyItem)
        Try
            If ConnectionTable.Rows.Count > 0 Then
                ' Each load binds a new collection, so the last sort chosen from the headers is
                ' applied again to the reloaded list.
                ConnectionsList.ItemsSource = Nothing
                ' Rows whose Domain Name equals the value Hyper_V_Suite_Common.mGlob.Quotes returns for an empty string
                ' are left out of the list.
                DRFiltered = ConnectionTable.Select("[Domain Name]<>" & Hyper_V_Suite_Common.mGlob.Quotes(""))
                Dim iI As Integer = 0
                For Each DRow As DataRow In DRFiltered
                    Dim sPwdChar As String = String.Empty
                    ' sPwdChar starts empty and is passed to SetPassWordChar with the user and
                    ' domain. Whatever it holds afterwards becomes the Password column, not the
                    ' row's stored password.
                    ADConnectionManager.SetPassWordChar(DRow.Item("User Name").ToString, sPwdChar, DRow.Item("Domain Name").ToString())
                    Dim oItem As MyItem = New MyItem()
                    oItem.Domain = DRow.Item("Domain Name").ToString
                    oItem.Forest = DRow.Item("Forest Name").ToString
                    oItem.User = DRow.Item("User Name").ToString
                    oItem.Password = sPwdChar
                    oItem.Status = DRow.Item("Connection Status").ToString
                    data.Add(oItem)
                    iI += 1
                Next
                ConnectionsList.ItemsSource = data
                If lastHeaderClicked IsNot Nothing Then
                    ApplySort(TryCast(lastHeaderClicked.Column.Header, String), lastDirection)
                End If
            Else
                ConnectionsList.ItemsSource = Nothing
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "LoadExistingConnection")
        Finally
            DRFiltered = Nothing
        End Try
    End Sub
    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteButton.Click
        Try
            If ConnectionsList.Items.Count > 0 Then
                If ConnectionsList.SelectedItems.Count > 0 Then
                    ' Delete works by domain name, so the table's Domain Name column identifies
                    ' the entry to remove.
                    Dim DomainName As String = ConnectionsList.SelectedItems(0).Domain
                    ADConnectionManager.DeleteConnectionEntry(DomainName)
                    LoadConnection(ADConnectionManager.ConnectionTable)
                End If
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "delete_Click")
        End Try
    End Sub
    Private Sub ConnectButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ConnectButton.Click
        ' A fresh ADConnectionManager instance is used for the status call, while the list is
        ' still read from the shared ConnectionTable. Status is not read after the call.
        Dim oADConnectionManager As New ADConnectionManager
        Dim Status As Boolean
        Try
            If ConnectionsList.SelectedItems.Count > 0 Then
                oADConnectionManager.ShowProcessStatusForWPFUI("LDAPCONNECTIONFORWPFUI", ConnectionsList.SelectedItems(0).Domain, ConnectionsList.SelectedItems(0).User, Status)
                ' The list is reloaded so that the Connection Status column shows whatever the
                ' table now holds for the domain.
                LoadConnection(ADConnectionManager.ConnectionTable)
            End If
        Catch ex As Exception
            Hyper_V_Suite_Common.mGlob.WriteToLog(Err.Number, Err.Description, "pgConMGR", "Connect_Click")
        End Try
    End Sub
    Private Sub ListView1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim headerClicked As GridViewColumnHeader = TryCast(e.OriginalSource, GridViewColumnHeader)
        Dim direction As ListSortDirection
        ' Padding is the filler header to the right of the last column, so clicks on it are
        ' ignored.
        If (Not headerClicked Is Nothing) AndAlso _
         (headerClicked.Role <> GridViewColumnHeaderRole.Padding) Then
            If headerClicked IsNot lastHeaderClicked Then 'A new header? Default to ascending
                direction = ListSortDirection.Ascending
            Else
                ' A second click on the same header flips the direction: Ascending becomes
                ' Descending, and a third click returns it to Ascending.
                If lastDirection = ListSortDirection.Ascending Then
                    direction = ListSortDirection.Descending
                Else
                    direction = ListSortDirection.Ascending
                End If
            End If
            ' The header text is used as the sort property name. It therefore sorts MyItem
            ' correctly only when it matches a property name, such as "Domain" or "Status".
            Dim headerString As String = TryCast(headerClicked.Column.Header, String)
            ApplySort(headerString, direction)
            If direction = ListSortDirection.Ascending Then
                headerClicked.Column.HeaderTemplate = _
         TryCast(Me.Resources("HeaderTemplateArrowUp"), DataTemplate)
            Else
                headerClicked.Column.HeaderTemplate = _
         TryCast(Me.Resources("HeaderTemplateArrowDown"), DataTemplate)
            End If
            ' Only one header shows an arrow at a time: the previous header's template is cleared
            ' when a different column is sorted.
            If (Not lastHeaderClicked Is Nothing) AndAlso _
             (lastHeaderClicked IsNot headerClicked) Then
                lastHeaderClicked.Column.HeaderTemplate = Nothing
            End If
            ' Saved for LoadConnection, which reapplies this sort after each reload.
            lastHeaderClicked = headerClicked
            lastDirection = direction
        End If
    End Sub
    Private Sub ApplySort(ByVal headerString As String, ByVal direction As ListSortDirection)
        If Not (ConnectionsList.ItemsSource Is Nothing) Then
            Dim view As ICollectionView = CollectionViewSource.GetDefaultView(ConnectionsList.ItemsSource)
            ' The view keeps a single sort key, so a new column replaces the old sort rather than
            ' adding a second level.
            view.SortDescriptions.Clear()
            Dim sort As New SortDescription(headerString, direction)
            view.SortDescriptions.Add(sort)
            view.Refresh()
        End If
    End Sub
    Private Sub ConnectionManagerPage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Visual styles affect only Windows Forms controls created afterwards, such as the
        ' frmEnumeration dialog this page opens.
        System.Windows.Forms.Application.EnableVisualStyles()
    End Sub
    Private Sub ConnectionsList_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ConnectionsList.SelectionChanged
        InvalidateEditItems()
    End Sub
End Class
''' <summary>
''' One row of ConnectionsList. Its property names are the names that column headers must use for
''' ApplySort to sort by them.
''' </summary>
Public Class MyItem
    Public Property Domain As String
    Public Property Forest As String
    Public Property User As String
    Public Property Password As String
    Public Property Status As String
End Class
End Namespace
