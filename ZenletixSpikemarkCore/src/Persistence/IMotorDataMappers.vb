' Mappers for motors and their parts. The motor mapper holds a mapper for each part: scenery,
' position, speed, PID tuning, drive, spike, connection and load cell. Part mappers whose Load
' takes a Motor receive that motor alongside the element.
Namespace Persistence
    Public Interface IMotorDataMapper
        Inherits IDataMapper

        Property SceneryMapper As ISceneryDataMapper
        Property PositionMapper As IPositionDataMapper
        Property SpeedMapper As ISpeedDataMapper
        Property PidTuningMapper As IPidTuningDataMapper
        Property DriveMapper As IDriveDataMapper
        Property SpikeMapper As ISpikeDataMapper
        Property ConnectionMapper As IConnectionDataMapper
        Property LoadCellMapper As ILoadCellDataMapper

        Function Load(e As XElement) As Motor

    End Interface

    ''' <summary>
    ''' Holds its own spike mapper besides the motor mapper.
    ''' </summary>
    Public Interface IMotorGroupDataMapper
        Inherits IDataMapper

        Property MotorMapper As IMotorDataMapper
        Property SpikeDataMapper As ISpikeDataMapper

        Function Load(e As XElement) As MotorGroup

    End Interface

    ''' <summary>
    ''' Takes no Motor; IMotorMoveDataMapper holds this mapper as its AmpMapper.
    ''' </summary>
    Public Interface IAmpDataMapper
        Inherits IDataMapper

        Function Load(e As XElement) As Amperage

    End Interface

    Public Interface ILoadCellDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As LoadCell

    End Interface

    ''' <summary>
    ''' Like the amperage mapper, it needs no Motor; IMotorMoveDataMapper holds it as HzMapper.
    ''' </summary>
    Public Interface IHzDataMapper
        Inherits IDataMapper

        Function Load(e As XElement) As Hertz
    End Interface

    Public Interface IPositionDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As Position

    End Interface

    Public Interface ISceneryDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As Scenery

    End Interface

    Public Interface ISpeedDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As Speed

    End Interface

    Public Interface IPidTuningDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As PIDTuning

    End Interface

    Public Interface IDriveDataMapper
        Inherits IDataMapper

        Function Load(e As XElement, m As Motor) As Drive

    End Interface

End Namespace
