Imports SpikemarkCore
Imports ZENLETIX.DataStructures.CollectionExtensions
Imports ZENLETIX.Logging

#Region "Commands"

''' <summary>
''' Empty class that adds no members or behaviour of its own.
''' </summary>
Public Class ControlDevicecsPopOut

End Class

#End Region
