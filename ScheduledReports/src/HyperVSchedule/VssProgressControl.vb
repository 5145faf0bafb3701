Namespace HyperVSchedule
''' <summary>
''' Progress bar of the scheduled runner, drawn on ScheduleForm's vssProgBar grid: one row of
''' Maximum cells, and each Increment fills the next cell.
''' </summary>
Public Class VssProgressControl
    Private _Grid As System.Windows.Forms.DataGridView
    Private _Value As Integer

    Public Sub Initialize()
        _Grid = My.Forms.ScheduleForm.vssProgBar
        _Value = 0
    End Sub

    Public Property Maximum() As Integer
        Get
            Maximum = _Grid.ColumnCount
        End Get
        Set(ByVal value As Integer)
            _Grid.Rows.Clear()
            _Grid.ColumnCount = Math.Max(value, 1)
            _Grid.Rows.Add()
            _Grid.ClearSelection()
        End Set
    End Property

    Public Sub Increment()
        If _Value >= _Grid.ColumnCount Then Exit Sub
        _Grid.Rows(0).Cells(_Value).Style.BackColor = _Grid.DefaultCellStyle.SelectionBackColor
        _Value = _Value + 1
        _Grid.Refresh()
    End Sub
End Class
End Namespace
