' Compile stand-in for RibbonControlsLibrary (namespace Microsoft.Windows.Controls.Ribbon), the WPF ribbon
' that 002's MainForm.xaml uses: the elements and properties it and its code set, each on the nearest WPF type.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Microsoft.Windows.Controls.Ribbon

    ' The ribbon: its tabs are its items.
    Public Class Ribbon
        Inherits Selector

        Public Shared ReadOnly ApplicationMenuProperty As DependencyProperty = DependencyProperty.Register("ApplicationMenu", GetType(RibbonApplicationMenu), GetType(Ribbon))
        Public Shared ReadOnly IsMinimizedProperty As DependencyProperty = DependencyProperty.Register("IsMinimized", GetType(Boolean), GetType(Ribbon), New PropertyMetadata(False))

        Public Property ApplicationMenu() As RibbonApplicationMenu
            Get
                Return CType(GetValue(ApplicationMenuProperty), RibbonApplicationMenu)
            End Get
            Set(ByVal value As RibbonApplicationMenu)
                SetValue(ApplicationMenuProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only stored; unlike the library's ribbon, True does not collapse the tab content.
        ''' </summary>
        Public Property IsMinimized() As Boolean
            Get
                Return CBool(GetValue(IsMinimizedProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsMinimizedProperty, value)
            End Set
        End Property
    End Class

    Public Class RibbonApplicationMenu
        Inherits MenuBase
    End Class

    Public Class RibbonTab
        Inherits HeaderedItemsControl
    End Class

    Public Class RibbonGroup
        Inherits HeaderedItemsControl
    End Class

    Public Class RibbonButton
        Inherits Button

        Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register("Label", GetType(String), GetType(RibbonButton))

        ''' <summary>
        ''' Only stored: the library's button draws its Label, this one only its Content.
        ''' </summary>
        Public Property Label() As String
            Get
                Return CStr(GetValue(LabelProperty))
            End Get
            Set(ByVal value As String)
                SetValue(LabelProperty, value)
            End Set
        End Property
    End Class

End Namespace
