''' <summary>
''' Quick cue panel shown while the quick cue manager is disabled for the selection.
''' </summary>
Partial Public Class InvalidQuickCueControl
End Class
