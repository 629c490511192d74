''' <summary>
''' Event data saying whether an item became selected or deselected.
''' </summary>
Public Class SelectionEventArgs
    Inherits EventArgs

    Public Property IsSelected As Boolean

    Public Sub New(isSelected As Boolean)
        Me.IsSelected = isSelected
    End Sub

End Class
