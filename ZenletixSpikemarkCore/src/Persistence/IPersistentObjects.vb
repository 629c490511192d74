' Bundles the top-level mappers for stagehands, groups, cues, links, Fx actions, presets, show
' control, PSN, OSC and Showstoppers. ILoader and ISaver both inherit it, so loading and saving
' use the same mapper properties.
Imports Zenletix.SpikemarkCore.Persistence

Namespace Persistence
    Public Interface IPersistentObjects
        Property MotorMapper As IMotorDataMapper
        Property FxMapper As IFxDataMapper
        Property MsgMapper As IMessengerDataMapper
        Property OSCStagehandMapper As IOSCStagehandDataMapper
        Property ModbusMapper As IModbusDataMapper
        Property MotorGroupMapper As IMotorGroupDataMapper
        Property OldCueMapper As IOldCueDataMapper
        Property LinkMapper As IBaseCueLinkDataMapper
        Property FxActionMapper As IFxBaseActionDataMapper
        Property PresetMapper As IPresetDataMapper
        Property WatchoutMapper As IWatchoutDataMapper
        Property UDPShowControlMapper As IUDPShowControlDataMapper
        Property PSNMapper As IPSNDataMapper
        Property OSCMapper As IOSCDataMapper
        ''' <summary>
        ''' ShowstopperMapper is typed only as IDataMapper, while AddressableEStopMapper carries the
        ''' IShowstopperDataMapper type.
        ''' </summary>
        Property ShowstopperMapper As IDataMapper
        Property AddressableEStopMapper As IShowstopperDataMapper
        Property OSCInputTrigger As IOSCInputDataMapper
    End Interface
End Namespace
