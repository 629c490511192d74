''' <summary>
''' Quick cue panel: moves the selected stagehands to a typed position on a chosen playback. Its
''' QuickCueViewModel is the DataContext.
''' </summary>
Public Class MoveToPositionControl
End Class
