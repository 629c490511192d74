''' <summary>
''' Empty window; the constructor only builds its XAML content.
''' </summary>
Public Class TestWindow
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
