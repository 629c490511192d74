''' <summary>
''' The code-behind only loads the XAML, which holds a MotorEditor.
''' </summary>
Public Class PropertyEditorWindow
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub
End Class
