Namespace Controls
Partial Public Class ShowDevicesStatusPanel
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''ControlsDevicePanel Name Field
    '''</summary>
    Friend WithEvents ControlsDevicePanel As Global.Zenletix.SpikemarkWPF.Controls.ControlDevices
    
    '''<summary>
    '''AddrEStopPanel Name Field
    '''</summary>
    Friend WithEvents AddrEStopPanel As Global.Zenletix.SpikemarkWPF.Controls.AddrEStopDevices
End Class
End Namespace
