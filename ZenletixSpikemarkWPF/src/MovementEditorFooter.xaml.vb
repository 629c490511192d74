' Declares the code-behind class for this control; it adds no members or behavior.
Imports SpikemarkCore


Public Class MovementEditorFooter

End Class
