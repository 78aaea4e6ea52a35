' Stand-in for ComponentOne's C1MultiSelect (C1.Win.Input), which no package registry serves here.
' It holds only the members that Form1 and its designer use: a Windows Forms CheckedListBox in which
' a person ticks items with the mouse.
Namespace Global.C1.Win.Input

    Public Class C1MultiSelect
        Inherits CheckedListBox

        Private wrap As Boolean

        Public Sub New()
            CheckOnClick = True
            IntegralHeight = False
        End Sub

        ''' <summary>
        ''' When set True, the list grows to show every item, one to a line.
        ''' </summary>
        Public Property TagWrap As Boolean
            Get
                Return wrap
            End Get
            Set(value As Boolean)
                wrap = value
                If wrap Then
                    Height = Math.Max(Height, ItemHeight * Items.Count + 4)
                End If
            End Set
        End Property

        ''' <summary>The ticked items, in list order.</summary>
        Public Shadows ReadOnly Property SelectedItems As List(Of MultiSelectItem)
            Get
                Return CheckedItems.Cast(Of Object).Select(Function(item) New MultiSelectItem(item)).ToList()
            End Get
        End Property
    End Class

    Public Class MultiSelectItem
        ''' <summary>The item as it was added.</summary>
        Public ReadOnly Property Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

End Namespace
