' Stand-in for Microsoft.VisualBasic.Compatibility.VB6.Support and FixedLengthString (the VB6 compatibility
' library, not on Mono nor on any registry): only the members the suite calls.
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Private Function TwipsPerPixel(ByVal horizontal As Boolean) As Double
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return 1440.0 / If(horizontal, g.DpiX, g.DpiY)
            End Using
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X / TwipsPerPixel(True)
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / TwipsPerPixel(False)
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * TwipsPerPixel(True)
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * TwipsPerPixel(False)
        End Function

        Public Function FontChangeUnderline(ByVal CurrentFont As Font, ByVal Underline As Boolean) As Font
            Dim style As FontStyle = If(Underline, CurrentFont.Style Or FontStyle.Underline, CurrentFont.Style And Not FontStyle.Underline)
            Return New Font(CurrentFont, style)
        End Function

        ' The items of a ListBox or ComboBox.
        Private Function ItemsOf(ByVal LB As Control) As IList
            If TypeOf LB Is ComboBox Then Return DirectCast(LB, ComboBox).Items
            Return DirectCast(LB, ListBox).Items
        End Function

        Public Function GetItemData(ByVal LB As Control, ByVal Index As Integer) As Integer
            Dim item As Object = ItemsOf(LB)(Index)
            If TypeOf item Is ListBoxItem Then Return DirectCast(item, ListBoxItem).ItemData
            Return 0
        End Function

        Public Sub SetItemData(ByVal LB As Control, ByVal Index As Integer, ByVal ItemData As Integer)
            Dim items As IList = ItemsOf(LB)
            If TypeOf items(Index) Is ListBoxItem Then
                DirectCast(items(Index), ListBoxItem).ItemData = ItemData
            Else
                items(Index) = New ListBoxItem(GetItemString(LB, Index), ItemData)
            End If
        End Sub

        Public Function GetItemString(ByVal LB As Control, ByVal Index As Integer) As String
            Dim item As Object = ItemsOf(LB)(Index)
            If TypeOf item Is ListBoxItem Then Return DirectCast(item, ListBoxItem).ItemString
            Return If(TypeOf LB Is ComboBox, DirectCast(LB, ComboBox).GetItemText(item), DirectCast(LB, ListBox).GetItemText(item))
        End Function

        Public Sub SetItemString(ByVal LB As Control, ByVal Index As Integer, ByVal ItemString As String)
            Dim items As IList = ItemsOf(LB)
            If TypeOf items(Index) Is ListBoxItem Then
                items(Index) = New ListBoxItem(ItemString, DirectCast(items(Index), ListBoxItem).ItemData)
            Else
                items(Index) = ItemString
            End If
        End Sub

    End Module

    ' A list item that keeps its ItemData with its text.
    Public Class ListBoxItem
        Public ItemString As String
        Public ItemData As Integer

        Public Sub New(ByVal ItemString As String, ByVal ItemData As Integer)
            Me.ItemString = ItemString
            Me.ItemData = ItemData
        End Sub

        Public Overrides Function ToString() As String
            Return ItemString
        End Function
    End Class

    ' VB6's "String * n": starts as n Chr(0); a value set is padded with spaces or cut to n.
    Public Class FixedLengthString
        Private m_MaxChars As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_MaxChars = MaxChars
            m_Value = New String(ChrW(0), MaxChars)
        End Sub

        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                m_Value = If(value.Length >= m_MaxChars, value.Substring(0, m_MaxChars), value.PadRight(m_MaxChars))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return m_Value
        End Function
    End Class

End Namespace
