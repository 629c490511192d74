''' <summary>
''' Shown in place of the scenery material editor for wagon styles that take no custom material.
''' </summary>
Public Class CustomMaterialUnavailableControl
End Class
