' Defines one StagehandHardwareInfo subclass per kind of device hardware, each answering the base
' class's questions with fixed values: major version, firmware folder under BASE_DIRECTORY, status
' opcode, description and the opcode strings to poll. Capabilities are switched on by setting the
' base class's protected _supports… fields in the constructor, so they hold from construction
' onward. Command strings are built as an opcode followed by comma-separated arguments. Versions 6
' to 8 also keep the stagehand as a Motor so they can push commands at once through its
' Connection, and they rebuild their first-connect commands on every read so those commands carry
' the current time and name.
Imports System.IO
Imports Zenletix.SpikemarkCore.MotorStates.MotionTraits

Namespace StagehandHardware
    ''' <summary>
    ''' Hardware info for a group rather than a single device: version 0, no firmware folder, no
    ''' status opcode, and no polling opcodes of its own.
    ''' </summary>
    Public Class GroupHardwareInfo
        Inherits StagehandHardwareInfo

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Group hardware"
            End Get
        End Property

        ''' <summary>
        ''' The only class here that lets asymmetric-acceleration support be changed after
        ''' construction; it writes the base field directly, so the new value takes effect on the
        ''' next read.
        ''' </summary>
        Public Overrides Sub SetAsymmetricSupport(isSupported As Boolean)
            _supportsAsymmetricAcceleration = isSupported
        End Sub
    End Class

    ''' <summary>
    ''' Version 5 polls with the plain fast-status opcode and adds a fixed load-cell-config read to
    ''' the first-connect commands.
    ''' </summary>
    Public Class MotorHardwareVersion5Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()
        Private ReadOnly _firstRunOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            ' Both arrays are built once, because their contents depend on nothing that changes,
            ' unlike the first-connect list of versions 6 to 8.
            _pollingOpcodes = {MotorOpcodes.FAST_STATUS + ",1"}
            _firstRunOpcodes = {MotorOpcodes.READ_LOAD_CELL_CONFIG + ",1,1"}
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 5
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-5")
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                ' MajorHardwareVersion is always 5 here, so only the minor part can read
                ' "Unknown"; for example, minor 2 gives "Stagehand Unipolar 5.2", and minor -1
                ' gives "Stagehand Unipolar 5.Unknown".
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Unipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property FirstConnectedOpcodes As String()
            Get
                Return _firstRunOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Version 6 polls with the extended fast-status opcode, and it turns on asymmetric
    ''' acceleration, absolute encoders and drive fluxing.
    ''' </summary>
    Public Class MotorHardwareVersion6Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()
        ''' <summary>
        ''' Holds the same object passed in as stagehand, typed as Motor, so that FluxDrive can
        ''' reach its Connection.
        ''' </summary>
        Dim _Motor As Motor
        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.EXTENDED_FAST_STATUS + ",1"}
            ' Sets the backing field of the read-only PlatformMotionTrait auto-property declared
            ' below, since that property can only be assigned inside the class.
            _PlatformMotionTrait = New PMDMotionTrait(stagehand)
            _supportsAsymmetricAcceleration = True
            _supportsAbsoluteEncoders = True
            _supportsDriveFluxing = True

            _Motor = stagehand
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 6
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-6")
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.EXTENDED_FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Unipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property FirstConnectedOpcodes As String()
            Get
                ' Whole seconds elapsed in UTC since the Unix epoch; Floor drops the fraction, so
                ' 12345.7 seconds is sent as "12345" and no decimal point reaches the device.
                Dim nowSeconds As Double = Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds())
                ' Rebuilt on each read, so every connect sends the clock value at that moment and
                ' the stagehand's current Name; the commands go in this order: set time, read
                ' load-cell config, set name, then the encoder and speed-limited-zone queries.
                Return {
                    MotorOpcodes.SET_TIME + ",1," + String.Format("{0}", nowSeconds),
                    MotorOpcodes.READ_LOAD_CELL_CONFIG + ",1,1",
                    MotorOpcodes.SET_NAME + ",1," + _stagehand.Name,
                    MotorOpcodes.GET_ENCODER_INFO + ",1",
                    MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS + ",1"
                }
            End Get
        End Property

        ''' <summary>
        ''' Auto-property with no setter; its value comes from the constructor's assignment to
        ''' _PlatformMotionTrait.
        ''' </summary>
        Public Overrides ReadOnly Property PlatformMotionTrait() As IPlatformMotionTrait

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Sends FLUX_DRIVE with a last argument of 1 when flux is True and 0 otherwise, through
        ''' IssueRequestNow rather than through the polling list.
        ''' </summary>
        Public Overrides Sub FluxDrive(flux As Boolean)
            If flux Then
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,1")
            Else
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,0")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Version 7 matches version 6 in every shown member except the major version number and the
    ''' firmware folder.
    ''' </summary>
    Public Class MotorHardwareVersion7Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()
        Dim _Motor As Motor
        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.EXTENDED_FAST_STATUS + ",1"}
            _PlatformMotionTrait = New PMDMotionTrait(stagehand)
            _supportsAsymmetricAcceleration = True
            _supportsAbsoluteEncoders = True
            _supportsDriveFluxing = True

            _Motor = stagehand
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 7
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-7")
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.EXTENDED_FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Unipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property FirstConnectedOpcodes As String()
            Get
                ' Same whole-second UTC timestamp as version 6, worked out again on each read of
                ' the property.
                Dim nowSeconds As Double = Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds())
                Return {
                    MotorOpcodes.SET_TIME + ",1," + String.Format("{0}", nowSeconds),
                    MotorOpcodes.READ_LOAD_CELL_CONFIG + ",1,1",
                    MotorOpcodes.SET_NAME + ",1," + _stagehand.Name,
                    MotorOpcodes.GET_ENCODER_INFO + ",1",
                    MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS + ",1"
                }
            End Get
        End Property

        Public Overrides ReadOnly Property PlatformMotionTrait() As IPlatformMotionTrait

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub FluxDrive(flux As Boolean)
            If flux Then
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,1")
            Else
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,0")
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Version 8 matches version 7 and adds CAT1 deceleration support, together with the
    ''' RequestCAT1Stop command that goes with it.
    ''' </summary>
    Public Class MotorHardwareVersion8Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()
        Dim _Motor As Motor
        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.EXTENDED_FAST_STATUS + ",1"}
            _PlatformMotionTrait = New PMDMotionTrait(stagehand)
            _supportsAsymmetricAcceleration = True
            _supportsAbsoluteEncoders = True
            _supportsDriveFluxing = True
            ' The only flag that sets version 8 apart from versions 6 and 7 in its constructor.
            _supportsCAT1Deceleration = True

            _Motor = stagehand
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 8
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-8")
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.EXTENDED_FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Unipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property FirstConnectedOpcodes As String()
            Get
                Dim nowSeconds As Double = Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds())
                Return {
                    MotorOpcodes.SET_TIME + ",1," + String.Format("{0}", nowSeconds),
                    MotorOpcodes.READ_LOAD_CELL_CONFIG + ",1,1",
                    MotorOpcodes.SET_NAME + ",1," + _stagehand.Name,
                    MotorOpcodes.GET_ENCODER_INFO + ",1",
                    MotorOpcodes.GET_SPEED_LIMITED_ZONE_PARAMS + ",1"
                }
            End Get
        End Property

        Public Overrides ReadOnly Property PlatformMotionTrait() As IPlatformMotionTrait

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub FluxDrive(flux As Boolean)
            If flux Then
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,1")
            Else
                _Motor.Connection.IssueRequestNow(MotorOpcodes.FLUX_DRIVE & ",1,0")
            End If
        End Sub

        ''' <summary>
        ''' Sends REQUEST_CAT1_STOP right away on the motor's connection; it takes no arguments
        ''' beyond the ",1" suffix.
        ''' </summary>
        Public Overrides Sub RequestCAT1Stop()
            _Motor.Connection.IssueRequestNow(MotorOpcodes.REQUEST_CAT1_STOP & ",1")
        End Sub
    End Class
    ''' <summary>
    ''' Fx device of unknown version: major version -1, no firmware folder, and asymmetric
    ''' acceleration turned on.
    ''' </summary>
    Public Class FxHardwareVersionUnknownInfo
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            ' Polls both input and output states on each cycle, while StatusOpcode below names
            ' only the input read.
            _pollingOpcodes = {FxOpcodes.READ_ALL_INPUTS + ",1", FxOpcodes.READ_ALL_OUTPUTS + ",1"}
            _supportsAsymmetricAcceleration = True
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Unknown Version"
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return -1
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", FxOpcodes.READ_ALL_INPUTS)
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Version 1 is the only motor version here that overrides MinorHardwareVersion, and it does
    ''' not override CanReset.
    ''' </summary>
    Public Class MotorHardwareVersion1Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.FAST_STATUS + ",1"}
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 1
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.FAST_STATUS)
            End Get
        End Property

        Public Overrides Property MinorHardwareVersion As Integer
            Get
                Return _minorHardwareVersion
            End Get
            Set(ByVal value As Integer)
                ' A minor version of -1 marks the hardware Outdated; nothing here sets Outdated
                ' back to False when a valid value arrives later.
                If value = -1 Then
                    Outdated = True
                End If
                ' Skips the change notification when the value is the same, so setting -1 twice
                ' flags Outdated both times but notifies only once.
                If value <> _minorHardwareVersion Then
                    _minorHardwareVersion = value
                    NotifyPropertyChanged("MinorHardwareVersion")
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                ' Joins with a literal backslash, giving BASE_DIRECTORY followed by
                ' \Motors\Version-1.
                Return BASE_DIRECTORY + "\Motors\Version-1"
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Version 2 is the only motor version described as Bipolar; apart from that it polls fast
    ''' status like versions 1, 3 and 5.
    ''' </summary>
    Public Class MotorHardwareVersion2Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.FAST_STATUS + ",1"}
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 2
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-2")
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Bipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Version 3 is the same as version 2 except for its number, its folder and the Unipolar
    ''' description.
    ''' </summary>
    Public Class MotorHardwareVersion3Info
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _pollingOpcodes = {MotorOpcodes.FAST_STATUS + ",1"}
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 3
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.FAST_STATUS)
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return Path.Combine(BASE_DIRECTORY, "Motors", "Version-3")
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Dim major = If(MajorHardwareVersion <> -1, MajorHardwareVersion, "Unknown")
                Dim minor = If(MinorHardwareVersion <> -1, MinorHardwareVersion, "Unknown")
                Return $"Stagehand Unipolar {major}.{minor}"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

        Public Overrides ReadOnly Property CanReset() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Motor of unknown version: it reports -1 for both major version and current firmware version,
    ''' and it never counts as outdated.
    ''' </summary>
    Public Class MotorHardwareVersionUnknownInfo
        Inherits StagehandHardwareInfo

        Private ReadOnly _pollingOpcodes As String()

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            ' Polls position, velocity, limit status and signals as four separate reads instead of
            ' one fast-status opcode.
            _pollingOpcodes = {MotorOpcodes.READ_ACTUAL_POSITION + ",1", MotorOpcodes.READ_ACTUAL_VELOCITY + ",1", MotorOpcodes.LIMIT_STATUS + ",1",
                                MotorOpcodes.READ_SIGNALS + ",1"}
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Still reports fast status as its status opcode, even though fast status is not among the
        ''' polled opcodes.
        ''' </summary>
        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return String.Format("{0},1", MotorOpcodes.FAST_STATUS)
            End Get
        End Property

        ''' <summary>
        ''' Always reads False, and the setter throws away any value assigned to it.
        ''' </summary>
        Public Overrides Property Outdated As Boolean
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Overrides ReadOnly Property CurrentFirmwareVersion() As Integer
            Get
                Return -1
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Unknown Version"
            End Get
        End Property

        Public Overrides ReadOnly Property PollingOpcodes As String()
            Get
                Return _pollingOpcodes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Hardware info for a virtual device: version 0, empty firmware folder and status opcode, with
    ''' asymmetric acceleration turned on.
    ''' </summary>
    Public Class NoHardwareInfo
        Inherits StagehandHardwareInfo

        Public Sub New(stagehand As Stagehand)
            MyBase.New(stagehand)
            _supportsAsymmetricAcceleration = True
        End Sub

        Public Overrides ReadOnly Property MajorHardwareVersion As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FirmwareDirectory As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property StatusOpcode As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Virtual hardware"
            End Get
        End Property
    End Class

End Namespace
