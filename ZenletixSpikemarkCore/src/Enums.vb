''' <summary>
''' Enumerations shared across the core library: axis kinds, the rank used to order goables in the
''' cue tree, and two separate name sets for status fields, a fast set and an extended one. Each
''' enum numbers its members one after another from zero, so a member's value is its position in its
''' list. FastStatusFields also sets two of its members explicitly, to the same values that counting
''' would give them.
''' </summary>
Public Enum AxisTypes
    DeckWinch = 0
    Hoist
    Lift
    Rotator
    Other
End Enum

''' <summary>
''' Ranks goable kinds for the tree view, lower first: Cue is 0, Sequence 1, down to Trigger 5 and
''' None 6, so None sorts after every real kind.
''' </summary>
Public Enum GoableGroupingOrder
    Cue = 0
    Sequence
    SequenceStep
    Movement
    SpikemarkAction
    Trigger
    None
End Enum

''' <summary>
''' Members run from 0 to 65. A shared name has a different value in ExtendedFastStatusFields
''' (FwdInterlock is 11 here but 20 there), so a value must not be cast from one enum to the other.
''' </summary>
Public Enum FastStatusFields
    Opcode
    HardwareVersion
    FirmwareVersion
    Milliseconds
    EStop
    ActualPosition
    DesiredPosition
    ActualVelocity
    DesiredVelocity
    Limits
    UltLimit
    FwdInterlock
    RevInterlock
    AllStopInterlock
    DriveFault
    BrakeFault
    XGroove
    ExternalFault
    DetailStatus
    GroupMotionMotorStatus
    LoadCell1Value
    LoadCell1Alarm
    LoadCell1AuxWeightSafe
    LoadCell2Value
    LoadCell2Alarm
    LoadCell2AuxWeightSafe
    LoadCell3Value
    LoadCell3Alarm
    LoadCell3AuxWeightSafe
    ''' <summary>
    ''' The explicit 29 and 30 match what counting from Opcode gives. Inserting a member above this
    ''' line would shift the earlier names but not these two, leaving two names on one value.
    ''' </summary>
    LoadCell4Value = 29
    LoadCell4Alarm = 30
    LoadCell4AuxWeightSafe
    SafetyOverride
    AuxInput2
    AuxInput3
    AuxInput4
    AuxInput5
    AuxInput6
    AuxInput7
    AuxInput8
    AuxOutput1
    AuxOutput2
    AuxOutput3
    AuxOutput4
    AuxOutput5
    AuxOutput6
    AuxOutput7
    AuxOutput8
    ModbusRequestedReg
    ModbusNumRegs
    ModbusReg1
    ModbusReg2
    ModbusReg3
    ModbusReg4
    ModbusReg5
    ModbusReg6
    ModbusReg7
    ModbusReg8
    ModbusReg9
    ModbusReg10
    ModbusReg11
    ModbusReg12
    ModbusReg13
    ModbusReg14
    ModbusReg15
    ModbusReg16
End Enum

''' <summary>
''' Runs consecutively from Opcode at 0 to StagehandMenuOpen at 82. Appending new members at the end
''' keeps every existing value unchanged.
''' </summary>
Public Enum ExtendedFastStatusFields
    Opcode
    HardwareVersion
    FirmwareVersion
    Milliseconds
    EStop
    ActualPosition
    DesiredPosition
    ActualVelocity
    DesiredVelocity
    DesiredAcceleration
    PositionError
    MotorCommand
    ActivityStatus
    EventStatus
    SignalStatus
    OperatingMode
    FwdLimit
    RevLimit
    FwdUltLimit
    RevUltLimit
    FwdInterlock
    RevInterlock
    AllStopInterlock
    DriveFault
    BrakeFault
    ExternalFault
    XGroove
    GroupMotionMotorStatus
    LoadBrakeTestOutput
    MotorBrakeTestOutput
    ResetDriveOutput
    DelayedBrakeOutput
    WeightAlarmOutput
    UltLimitOverrideBtn
    FwdLimitOverrideBtn
    RevLimitOverrideBtn
    SensorOverrideBtn
    LoadCell1Value
    LoadCell1Alarm
    LoadCell1AuxWeightSafe
    LoadCell2Value
    LoadCell2Alarm
    LoadCell2AuxWeightSafe
    LoadCell3Value
    LoadCell3Alarm
    LoadCell3AuxWeightSafe
    LoadCell4Value
    LoadCell4Alarm
    LoadCell4AuxWeightSafe
    AuxInput0
    CAT1IsDecelingInput
    AuxInput2
    AuxInput3
    AuxInput4
    AuxInput5
    RequestCAT1Output
    OverweightOutput
    UnderweightOutput
    IsZeroSpeeding
    IsSoftStopping
    KiSumLoopValue
    KiContributionLoopValue
    KdLoopValue
    ModbusRequestedReg
    ModbusNumRegs
    ModbusReg1
    ModbusReg2
    ModbusReg3
    ModbusReg4
    ModbusReg5
    ModbusReg6
    ModbusReg7
    ModbusReg8
    ModbusReg9
    ModbusReg10
    ModbusReg11
    ModbusReg12
    ModbusReg13
    ModbusReg14
    ModbusReg15
    ModbusReg16
    SpeedLimitedZoneAbort
    StagehandMenuOpen
End Enum
