''' <summary>
''' The empty editor shown while no movement or trigger is selected.
''' </summary>
Public Class NullGoableEditorControl
End Class
