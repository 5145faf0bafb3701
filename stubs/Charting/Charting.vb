' Compile stand-in for System.Windows.Controls.DataVisualization.Toolkit (namespace
' System.Windows.Controls.DataVisualization.Charting), the WPF chart that 002's chartcontrol.xaml and
' Reportswindow use: Chart with its Title and Series, and the five series kinds with their bindings.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace System.Windows.Controls.DataVisualization.Charting

    ''' <summary>
    ''' Declares a chart whose Series collection takes series elements as XAML content, and five
    ''' series kinds that only hold an ItemsSource and two value paths; unlike the toolkit, nothing
    ''' here draws.
    ''' </summary>
    <ContentProperty("Series")>
    Public Class Chart
        Inherits Control

        Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(Object), GetType(Chart))
        Private ReadOnly m_Series As New Collection(Of Series)

        Public Property Title() As Object
            Get
                Return GetValue(TitleProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(TitleProperty, value)
            End Set
        End Property

        Public ReadOnly Property Series() As Collection(Of Series)
            Get
                Return m_Series
            End Get
        End Property
    End Class

    Public MustInherit Class Series
        Inherits Control
    End Class

    ' A series drawn from ItemsSource, each item giving a dependent and an independent value.
    Public MustInherit Class DataPointSeries
        Inherits Series

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(DataPointSeries))

        Public Property ItemsSource() As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(ByVal value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property DependentValuePath() As String
        Public Property IndependentValuePath() As String
    End Class

    Public Class PieSeries
        Inherits DataPointSeries
    End Class

    Public Class ColumnSeries
        Inherits DataPointSeries
    End Class

    Public Class AreaSeries
        Inherits DataPointSeries
    End Class

    Public Class BarSeries
        Inherits DataPointSeries
    End Class

    Public Class LineSeries
        Inherits DataPointSeries
    End Class

End Namespace
