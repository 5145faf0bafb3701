' Stand-in for the control arrays of Microsoft.VisualBasic.Compatibility.VB6 (ButtonArray, RadioButtonArray,
' GroupBoxArray): controls kept under an index; the array raises its controls' events with the control as sender.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public MustInherit Class BaseControlArray(Of T As Control)
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly m_Controls As New SortedDictionary(Of Short, T)

        Public Sub New(ByVal Container As IContainer)
            Container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Sub SetIndex(ByVal o As T, ByVal Index As Short)
            m_Controls(Index) = o
            HookUpEvents(o)
        End Sub

        Public Function GetIndex(ByVal o As T) As Short
            For Each pair As KeyValuePair(Of Short, T) In m_Controls
                If pair.Value Is o Then Return pair.Key
            Next
            Throw New ArgumentException("The control is not in this control array.")
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Short) As T
            Get
                Dim o As T = Nothing
                m_Controls.TryGetValue(Index, o)
                Return o
            End Get
        End Property

        Public Function Count() As Short
            Return CShort(m_Controls.Count)
        End Function

        Public Function UBound() As Short
            Dim result As Short = -1
            For Each Index As Short In m_Controls.Keys
                result = Index
            Next
            Return result
        End Function

        Protected MustOverride Sub HookUpEvents(ByVal o As T)
    End Class

    Public Class ButtonArray
        Inherits BaseControlArray(Of Button)

        ''' <summary>
        ''' Only Click is raised here; the library's ButtonArray also passes on its buttons' other
        ''' control events.
        ''' </summary>
        Public Event Click As EventHandler

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub

        Protected Overrides Sub HookUpEvents(ByVal o As Button)
            AddHandler o.Click, Sub(sender, e) RaiseEvent Click(sender, e)
        End Sub
    End Class

    Public Class RadioButtonArray
        Inherits BaseControlArray(Of RadioButton)

        ''' <summary>
        ''' Only CheckedChanged here; the library's array also passes on its radio buttons' other
        ''' events.
        ''' </summary>
        Public Event CheckedChanged As EventHandler

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub

        Protected Overrides Sub HookUpEvents(ByVal o As RadioButton)
            AddHandler o.CheckedChanged, Sub(sender, e) RaiseEvent CheckedChanged(sender, e)
        End Sub
    End Class

    Public Class GroupBoxArray
        Inherits BaseControlArray(Of GroupBox)

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub

        ''' <summary>
        ''' Hooks nothing here, while the library's GroupBoxArray raises its group boxes' events.
        ''' </summary>
        Protected Overrides Sub HookUpEvents(ByVal o As GroupBox)
        End Sub
    End Class

End Namespace
