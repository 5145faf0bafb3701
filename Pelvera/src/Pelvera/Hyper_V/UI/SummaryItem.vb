' Plain data holder with four settable string properties and an empty constructor; it has no
' validation or other logic.
Namespace Pelvera.Hyper_V.UI
Public Class SummaryItem

    Public Sub New()

    End Sub
    Public Property ReportName As String

    Public Property ExportAs As String

    Public Property ExportFolder As String

    Public Property Email As String

End Class
End Namespace
