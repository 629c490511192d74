' Two show control mappers, each tied to a Show: one loads a Watchout controller and the other a
' UDP show control controller.
Imports Zenletix.SpikemarkCore.UDPShowControl

Namespace Persistence
    Public Interface IWatchoutDataMapper
        Inherits IDataMapper
        Property Show As Show
        Function Load(e As XElement) As WatchoutController
    End Interface
    Public Interface IUDPShowControlDataMapper
        Inherits IDataMapper
        Property Show As Show
        Function Load(e As XElement) As UDPShowControlController
    End Interface
End Namespace
