Imports SpikemarkCore
Imports ZENLETIX.DataStructures.CollectionExtensions
Imports ZENLETIX.Logging

#Region "Commands"

''' <summary>
''' Pop-out window of the control devices panel; ControlDevicesPopOut.xaml holds the panel.
''' </summary>
Partial Public Class ControlDevicesPopOut

End Class

#End Region
