' This code-behind adds no logic of its own beyond the markup.
Namespace Controls.Presets
Public Class PresetsControl

End Class
End Namespace
