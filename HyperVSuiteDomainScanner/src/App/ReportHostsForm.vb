' Fills the flxHosts grid with either share names or account names with their first account type,
' and shows the profile name in txtReporName. Each public loader first calls flxHostsColumnWidth
' to set the column count and headings. It then sizes the grid to the input count and writes the
' non-empty names into consecutive rows. The Load handler sets nothing, so the grid shows only
' what a loader puts there.
Namespace App
Friend Class ReportHostsForm
    Private Const csModule As String = "frmReportHosts"
    Private Const COLUMN_COUNT_COMPUTERACCOUNTS As Short = 2
    Private Const COL_WIDTH As Short = 250
    Private Const COLUMN_HEADINGS_COMPUTERACCOUNTS As String = "Domain Name" & vbTab & "Server Name"
    Public gstrReportTitle As String
    Public gstrReportID As String
    Public gstrTaskName As String
    Public gblnIsForSchdule As Boolean
    Private mblnLoading As Boolean

    Private mblnActivating As Boolean
    Private mLngActiveRow As Integer
    Private Const COL_WIDTH_HIDDEN As Short = 1750
    Private mintTotalExcludedWidth As Short

#Region "Form Level Events"
    Private Sub frmReportHosts_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    End Sub

#End Region

    Public Sub LoadSelectedShares(ByVal SelectedShareAccounts As List(Of String), ByVal strprofilename As String)
        Dim strReportName As String
        Dim lngRowCounter As Long
        Call flxHostsColumnWidth(True, "Share Name", 1)
        ' The row count includes empty names, but those are skipped without taking a row, so they
        ' leave blank rows at the end. For example, three names with one empty give two filled
        ' rows and one blank row.
        flxHosts.RowCount = SelectedShareAccounts.Count
        lngRowCounter = 0
        txtReporName.Text = strprofilename
        For Each strReportName In SelectedShareAccounts
            If Not String.IsNullOrEmpty(strReportName) Then
                flxHosts.Rows(CInt(lngRowCounter)).Cells(0).Value = strReportName
                lngRowCounter = lngRowCounter + 1
            End If
        Next
    End Sub
    Public Sub LoadSelectedUserAccounts(ByVal SelectedUserAccounts As Dictionary(Of String, List(Of String)), ByVal strprofilename As String)
        Dim strReportName As String
        Dim ListAccountType As List(Of String)
        Dim lngRowCounter As Long
        Call flxHostsColumnWidth(True, "Account Name" & vbTab & "Account Type", 2)
        flxHosts.RowCount = SelectedUserAccounts.Count
        lngRowCounter = 0
        txtReporName.Text = strprofilename
        For Each strReportName In SelectedUserAccounts.Keys
            ListAccountType = New List(Of String)
            ' TryGetValue replaces the new list with the stored value, which may be Nothing, so it
            ' is checked before use. Only the first type of each account is shown.
            SelectedUserAccounts.TryGetValue(strReportName, ListAccountType)

            If Not String.IsNullOrEmpty(strReportName) Then
                flxHosts.Rows(CInt(lngRowCounter)).Cells(0).Value = strReportName
                If ListAccountType IsNot Nothing Then
                    If ListAccountType.Count > 0 Then
                        flxHosts.Rows(CInt(lngRowCounter)).Cells(1).Value = ListAccountType.Item(0).ToString
                    End If
                End If

                lngRowCounter = lngRowCounter + 1
            End If
            ListAccountType = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Splits the tab-separated headings and assigns each part to the column with the same index.
    ''' The heading string should have no more parts than intColumnCount. The defaults give the two
    ''' computer-account columns.
    ''' </summary>
    Private Sub flxHostsColumnWidth(ByRef blnHeadings As Boolean,
                                 Optional ByRef strColumnHeadings As String =
                                   COLUMN_HEADINGS_COMPUTERACCOUNTS,
                                 Optional ByRef intColumnCount As Short =
                                  COLUMN_COUNT_COMPUTERACCOUNTS)

        'set the column count and the column headings
        Dim lngIndex As Short
        Dim astrColumns() As String = Nothing

        With flxHosts
            .ColumnCount = intColumnCount
            If blnHeadings Then
                ' Wrapping is turned on only when headings are applied.
                .DefaultCellStyle.WrapMode = DataGridViewTriState.True
                astrColumns = strColumnHeadings.Split(CChar(vbTab))

                For lngIndex = 0 To astrColumns.GetLength(0) - 1
                    .Columns(CInt(lngIndex)).HeaderText = astrColumns(CInt(lngIndex))
                Next

                astrColumns = Nothing
            End If
        End With
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
End Class
End Namespace
