''' <summary>
''' Editor of a synchronous group movement: the timing and motion values shared by its children.
''' The view model is the DataContext.
''' </summary>
Public Class SynchronousGroupMovementEditorControl
End Class
