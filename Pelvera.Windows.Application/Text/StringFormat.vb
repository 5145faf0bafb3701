Namespace Pelvera.Windows.Application.Text

    Public Class StringFormat

        ''' <summary>Frames a value in single quotes, doubling those inside, for filter expressions.</summary>
        Public Shared Function Quotes(ByVal value As String) As String
            Return "'" & Replace(value, "'", "''") & "'"
        End Function

    End Class

End Namespace
