' Declares the code-behind class for this control; it adds no members or behavior.
Imports ZENLETIX.Logging
Imports SpikemarkCore
Imports SpikemarkCore.DisplaySerializer

Public Class OscMessengerMovementEditorControl

#Region "Commands"
#End Region


#Region "Class"

#End Region
End Class
