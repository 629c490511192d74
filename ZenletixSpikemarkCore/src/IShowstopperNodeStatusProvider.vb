''' <summary>
''' Change-notifying node ID, freshness requirement and ShowstopperNodeStatus for e-stop.
''' </summary>
Public Interface IShowstopperNodeStatusProvider

    Inherits ComponentModel.INotifyPropertyChanged

    ' Properties
    Property NodeId As Integer
    Property RequiresFreshness As Boolean
    Property EStopStatus As ShowstopperNode.ShowstopperNodeStatus

End Interface
