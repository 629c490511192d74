' Persistence contract that builds a Cue from XML. It holds one sub-mapper per movement kind plus
' a Show reference.
Namespace Persistence
Public Interface ICueDataMapper
    Inherits IDataMapper

    Property MotorMoveMapper As IMotorMoveDataMapper
    Property FxMoveMpaper As IFxMoveDataMapper
    Property MesgMoveMapper As IMessengerMoveDataMapper
    Property OSCMoveMapper As IOSCMovementDataMapper
    Property ModbusMoveMapper As IModbusMovementDataMapper
    Property GroupMoveMapper As IGroupMoveDataMapper
    Property Show As Show
    Function Load(e As XElement) As Cue
End Interface
End Namespace
