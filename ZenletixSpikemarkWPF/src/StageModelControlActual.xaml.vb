''' <summary>
''' One stage view as a control. Its VisualizerVM (the DataContext) fills ViewportBorder with the
''' 3D view and drives Camera.
''' </summary>
Public Class StageModelControlActual
End Class
