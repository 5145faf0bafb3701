Imports System.Windows
Imports System.Windows.Media

Namespace Pelvera.Hyper_V.UI
    ''' <summary>
    ''' Walks up the visual tree, for example from a tab's close button to its TabItem.
    ''' </summary>
    Public NotInheritable Class LogicalTreeUser
        ''' <summary>
        ''' The nearest ancestor of type T, or Nothing when none encloses the element.
        ''' </summary>
        Public Shared Function FindVisualParent(Of T As DependencyObject)(ByVal child As DependencyObject) As T
            Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
            While parentObject IsNot Nothing AndAlso Not TypeOf parentObject Is T
                parentObject = VisualTreeHelper.GetParent(parentObject)
            End While
            Return CType(parentObject, T)
        End Function
    End Class
End Namespace
