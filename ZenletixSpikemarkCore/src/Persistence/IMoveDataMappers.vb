' Mappers for stagehand movements. Most Load methods are generic in T, so the caller names the
' movement type it gets back. Each Load takes an IStagehandMoveLoadParameters that bundles the
' stagehand and an owner object. Only the locked group mapper returns a fixed type,
' LockedGroupMovement.
Namespace Persistence
    ''' <summary>
    ''' Bundles the arguments every move mapper's Load takes here: the stagehand and an untyped
    ''' owner.
    ''' </summary>
    Public Interface IStagehandMoveLoadParameters

        Property Stagehand As Stagehand
        Property Owner As Object

    End Interface

    ''' <summary>
    ''' Holds the amperage and hertz mappers alongside the Show.
    ''' </summary>
    Public Interface IMotorMoveDataMapper
        Inherits IDataMapper

        Property AmpMapper As IAmpDataMapper
        Property HzMapper As IHzDataMapper
        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    Public Interface IFxMoveDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    Public Interface IMessengerMoveDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    Public Interface IOSCMovementDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    Public Interface IModbusMovementDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    ''' <summary>
    ''' Holds a motor move mapper in addition to the Show.
    ''' </summary>
    Public Interface IGroupMoveDataMapper
        Inherits IDataMapper

        Property MotorMoveMapper As IMotorMoveDataMapper
        Property Show As Show

        Function Load(Of T)(e As XElement, params As IStagehandMoveLoadParameters) As T

    End Interface

    Public Interface ILockedGroupMoveDataMapper
        Inherits IDataMapper

        Property Show As Show

        Function Load(e As XElement, params As IStagehandMoveLoadParameters) As Movements.LockedGroupMovement

    End Interface
End Namespace
