' Declares the code-behind class for this control; it adds no members or behavior.
Imports ZENLETIX.Logging
Imports SpikemarkCore

Public Class FxMovementEditorControl

#Region "Commands"

#End Region
End Class
