' A WPF user control whose only code is a constructor that calls InitializeComponent to build the
' content declared in its markup.
#region "Imports"
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.DataVisualization.Charting
#End Region

Namespace Pelvera.Hyper_V.UI
Partial Public Class chartcontrol
    Inherits System.Windows.Controls.UserControl
 
 
    Public Sub New()
        Me.InitializeComponent()
    End Sub
 
End Class
End Namespace
