Namespace Controls.CueList
Partial Public Class SpikemarkActionEditorControl

End Class
End Namespace
