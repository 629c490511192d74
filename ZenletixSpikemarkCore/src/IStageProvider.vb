''' <summary>
''' Exposes a settable Stage with property-change notification.
''' </summary>
Public Interface IStageProvider
    Inherits ComponentModel.INotifyPropertyChanged
    Property Stage As Zenletix.SpikemarkCore.Stage
End Interface
