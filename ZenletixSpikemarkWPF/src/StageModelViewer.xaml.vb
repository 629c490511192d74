''' <summary>
''' Holds no members or logic of its own in this code-behind.
''' </summary>
Public Class StageModelViewer
End Class
