''' <summary>
''' Tracks a current selection and its display string, loads the next, previous or current item for
''' the go button, and raises SelectionChanged.
''' </summary>
Public Interface ISelectionManager
    ReadOnly Property SelectedString As String
    Sub SetCurrentSelection(selected As Object)
    Sub LoadNextForGoButton()
    Sub LoadPreviousForGoButton()
    Sub LoadCurrentForGoButton()
    Function IsCurrentSelectionSet() As Boolean

    Event SelectionChanged(sender As Object)
End Interface
