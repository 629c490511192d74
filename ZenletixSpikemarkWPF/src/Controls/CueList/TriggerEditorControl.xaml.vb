Namespace Controls.CueList
Partial Public Class TriggerEditorControl

End Class
End Namespace
