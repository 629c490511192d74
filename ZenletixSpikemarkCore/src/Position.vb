' Represents one stagehand axis position and converts between raw encoder counts and user units
' through a scale factor, where user value equals counts divided by scale. Readings arrive through
' SetActualPosition, SetDesiredPosition, UpdatePositionError and UpdateEncoderInfo. These update
' the cached values, soft-limit flags and peak error, and raise property change notifications.
' Define home, clear offset and controller re-initialisation commands go out through the stagehand
' connection. The GetState delegate is invoked on every use to reach the current position state,
' which is told about position, scale and encoder error changes, and most configuration setters
' mark the component dirty for persistence.
Imports System.Diagnostics
Imports ZENLETIX.Logging.ActivityLog
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports PostSharp.Aspects

Public Class Position
    Inherits PersistableComponent
    Implements IPositionValueProvider

    'Keep in sync with Stagehand_Encoder_Implementation.cpp:#define STAGEHAND_CFG_MAX_FORWARD_LIMIT ((1 << 30) - 1)
    Public Const MAX_FWD_ENCODER_COUNTS As Integer = 1073741823    '((1 << 30) - 1)
    ''' <summary>
    ''' Lower encoder bound in counts; together with MAX_FWD_ENCODER_COUNTS it bounds both soft
    ''' limits through GetPositionWithinMaxMinBounds.
    ''' </summary>
    Public Const MIN_REV_ENCODER_COUNT As Integer = -1073741824    'Asserted to be negative -(1 << 30)
    ''' <summary>
    ''' Upper cap, in counts, for the reported maximum position error; larger results and conversion
    ''' overflows are clamped to it.
    ''' </summary>
    Private Const MAX_POSITION_ERROR_COUNT As Integer = 32767

    ''' <summary>
    ''' Invoked on each access instead of caching its result, so callers always reach the state
    ''' object current at that moment.
    ''' </summary>
    Public Delegate Function GetState() As IStatePosition

    ''' <summary>
    ''' Milliseconds, compared against Environment.TickCount differences in SetActualPosition.
    ''' </summary>
    Private Const POSITION_LOG_INTERVAL As Integer = 1000
    Private _loggedPositionTimestamp As Integer = 0
    Private _positionUpdateStopwatch As Stopwatch
    Private _lastUpdateTick As Integer
    ''' <summary>
    ''' Set when Value is written; tells the next UpdateEncoderInfo call to adopt the
    ''' stagehand-reported encoder settings instead of flagging a mismatch.
    ''' </summary>
    Private _wasChangingOffset As Boolean = False

    Protected ReadOnly _stagehand As Stagehand
    Protected ReadOnly _state As GetState

    Sub New(hand As Stagehand, state As GetState)
        _stagehand = hand
        _state = state
    End Sub

    Private _LastCommandedPosition As Double

    Property LastCommandedPosition As Double
        Get
            Return _LastCommandedPosition
        End Get
        Set(value As Double)
            _LastCommandedPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Return the max error in all motor units (Clamped to 32767)
    ''' </summary>
    ReadOnly Property MaxErrorInMotorUnits As Integer
        Get
            ' The allowed error depends on the movement state; CInt throws OverflowException when
            ' the counts exceed Integer range, which maps to the cap. Example: scale 100 and an
            ' allowed error of 500 user units give 50000 counts, returned as 32767.
            Dim encoderCounts As Integer

            Try
                encoderCounts = ConvertPositionToMotorUnitsNoOffset(CalculateMaxPositionError())
            Catch ex As OverflowException
                encoderCounts = MAX_POSITION_ERROR_COUNT
            End Try

            If encoderCounts <= MAX_POSITION_ERROR_COUNT Then
                Return encoderCounts
            Else
                Return MAX_POSITION_ERROR_COUNT
            End If
        End Get
    End Property

    Overridable Property Value As Double Implements IPositionValueProvider.Value
        Get
            ' Derived on every read from the last raw count; 1250 counts at scale 100 read as
            ' 12.5.
            Return ConvertPositionToUserUnits(_rawEncoderValue)
        End Get
        Set(value As Double)
            ' Nothing is stored locally: a define-home command goes to the stagehand, and Value
            ' changes only once a new count comes back through SetActualPosition. At scale 100,
            ' writing 12.5 sends 1250.
            DefineHome(ConvertPositionToMotorUnits(value))
            IsDirty = True
            _wasChangingOffset = True
        End Set
    End Property

    ''' <summary>
    ''' Delta here and STD below read 0 and ignore writes; GroupPosition overrides both with
    ''' computed aggregates.
    ''' </summary>
    Overridable Property Delta As Double
        Get
            Return 0
        End Get
        Set(value As Double)
        End Set
    End Property

    Overridable Property STD As Double
        Get
            Return 0
        End Get
        Set(value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Kept in user units as a non-negative magnitude.
    ''' </summary>
    Private _maxError As Double = MAX_POSITION_ERROR_COUNT
    Property MaxError As Double
        Get
            Dim encoderCounts As Integer

            Try
                encoderCounts = ConvertPositionToMotorUnitsNoOffset(_maxError)
            Catch ex As OverflowException
                encoderCounts = MAX_POSITION_ERROR_COUNT
            End Try

            ' When the stored error exceeds the cap in counts, the cap converted to user units is
            ' returned instead; at scale 10 with 5000 stored, that is 50000 counts, so the getter
            ' returns 3276.7.
            If encoderCounts > MAX_POSITION_ERROR_COUNT Then
                Return ConvertPositionToUserUnitsNoOffset(MAX_POSITION_ERROR_COUNT)
            Else
                Return _maxError
            End If
        End Get
        Set(value As Double)
            ' Compared with the getter's possibly clamped result, not the raw field, and before
            ' the sign is dropped.
            If MaxError = value Then
                Return
            End If

            value = Math.Abs(value)
            LogTrace(Me,
                     $"Changing max position error from {_maxError} to {value}")
            _maxError = value
            ' Marks the error settings as not loaded, then asks the platform motion trait to load
            ' the position error again.
            ErrorLoaded = False
            NotifyPropertyChanged()
            IsDirty = True
            _stagehand.HardwareInfo.PlatformMotionTrait.LoadPositionError()

        End Set
    End Property

    Private _wasLogged As Boolean = False
    Property WasLogged As Boolean
        Get
            Return _wasLogged
        End Get
        Set(value As Boolean)
            If (value = _wasLogged) Then
                Return
            End If

            _wasLogged = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _maxForward As Double = 1
    Overridable Property MaxForward As Double
        Get
            Return _maxForward
        End Get
        Set(value As Double)
            Dim oldMaxFwdPos = _maxForward
            ' Kept at or above MinReverse first, then clamped into the encoder range in user
            ' units. There is no equality check, so every write logs, notifies and marks dirty,
            ' which Scale relies on to re-clamp. At scale 1, 2000000000 becomes 1073741823.
            _maxForward = If(value < MinReverse, MinReverse, value)
            _maxForward = GetPositionWithinMaxMinBounds(_maxForward)
            LogTrace(Me,
                     $"Changing max forward from {oldMaxFwdPos} to {_maxForward} user wanted {value}")

            NotifyPropertyChanged()
            IsDirty = True
        End Set
    End Property

    Private _minReverse As Double = 0
    Overridable Property MinReverse As Double
        Get
            Return _minReverse
        End Get
        Set(value As Double)
            Dim oldMinRevPos = _minReverse
            ' Mirror of MaxForward: capped at MaxForward, then clamped into the encoder range.
            _minReverse = If(value > MaxForward, MaxForward, value)
            _minReverse = GetPositionWithinMaxMinBounds(_minReverse)
            LogTrace(Me,
                     $"Changing min reverse from {oldMinRevPos} to {_minReverse} user wanted {value}")

            NotifyPropertyChanged()
            IsDirty = True
        End Set
    End Property

    Private _positionUnits As PositionUnits = PositionUnits.counts

    Overridable Property Units As PositionUnits
        Get
            Return _positionUnits
        End Get
        <AuthorizationAspect(PermissionName:="Position Units")>
        Set(value As PositionUnits)
            If value = _positionUnits Then
                Return
            End If

            LogTrace(Me,
                     $"Changing position units from {_positionUnits} to {value}")
            _positionUnits = value
            NotifyPropertyChanged()

            IsDirty = True
        End Set
    End Property

    ReadOnly Property Symbol As String
        Get
            ' Short display symbol for the current unit, from ConvertEnumToSymbol.
            Return ConvertEnumToSymbol(Units)
        End Get
    End Property

    Private _targetTolerance As Double = 0.25
    Overridable Property Tolerance As Double Implements IPositionValueProvider.Tolerance
        Get
            Return _targetTolerance
        End Get
        Set(value As Double)
            ' Exact comparison here, unlike the 0.001 tolerance used by other setters; the
            ' notification name is TargetTolerance, not Tolerance.
            If value <> _targetTolerance Then
                LogTrace(Me,
                         $"Changing target tolerance from {_targetTolerance} to {value}")
                _targetTolerance = value
                NotifyPropertyChanged("TargetTolerance")

                IsDirty = True
            End If
        End Set
    End Property

    Private _abortPosError As Boolean = True
    Property AbortOnPositionError As Boolean
        Get
            Return _abortPosError
        End Get
        <AuthorizationAspect(PermissionName:="Abort On Position Error")>
        Set(value As Boolean)
            If _abortPosError = value Then
                Return
            End If

            LogTrace(Me,
                     $"Changing abort on position error from {_abortPosError} to {value}")
            _abortPosError = value

            ' Cleared as in MaxError, Scale and LagTime, so the error settings count as not yet
            ' loaded.
            ErrorLoaded = False
            NotifyPropertyChanged()

            IsDirty = True
        End Set
    End Property

    Private _errorLoaded As Boolean = False
    Property ErrorLoaded As Boolean
        Get
            Return _errorLoaded
        End Get
        Set(value As Boolean)
            If value = _errorLoaded Then
                Return
            End If

            _errorLoaded = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _passedSoftFwd As Boolean = False
    Property PassedSoftFwd As Boolean
        Get
            Return _passedSoftFwd
        End Get
        Protected Set(value As Boolean)
            ' The setter is protected; in this class only CalculateSoftLimits writes it, and each
            ' transition is logged.
            If (value = _passedSoftFwd) Then
                Return
            End If

            LogDebug(Me,
                     $"Is passed soft forward limit {value}")
            _passedSoftFwd = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _passedSoftRev As Boolean = False
    Property PassedSoftRev As Boolean
        Get
            Return _passedSoftRev
        End Get
        Protected Set(value As Boolean)
            If (value = _passedSoftRev) Then
                Return
            End If

            LogDebug(Me,
                     $"Is passed soft reverse limit {value}")
            _passedSoftRev = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _desiredPosition As Double
    Property DesiredPosition As Double
        Get
            Return _desiredPosition
        End Get
        Protected Set(value As Double)
            ' Written by SetDesiredPosition; changes within 0.001 raise no notification.
            If Not Doubles.AreEqual(value, _desiredPosition, 0.001) Then
                _desiredPosition = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ReadOnly Property PositionError As Double
        Get
            Return _positionError
        End Get
    End Property

    Private _peakPositionError As Double = 0

    Property PeakPositionError As Double
        Get
            Return _peakPositionError
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            ' Stores the magnitude of the error. The setter returns early when the new value is
            ' not above the current peak or within 0.001 of it, and ResetPeakPositionError writes
            ' the field directly to bring it back to zero.
            If Doubles.AreEqual(_peakPositionError, value, 0.001) OrElse Doubles.IsLessThanOrEqualTo(value, _peakPositionError, 0.01) Then
                Return
            End If

            ' Example: a peak of 2.0 and a new error of -2.5 stores 2.5; a later 1.0 leaves 2.5 in
            ' place.
            _peakPositionError = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _positionError As Double = 0

    ''' <summary>
    ''' Last count reported by the stagehand, written only by SetActualPosition; every user-unit
    ''' position reading derives from it.
    ''' </summary>
    Private _rawEncoderValue As Integer = 0

    ReadOnly Property RawEncoderValue As Integer
        Get
            Return _rawEncoderValue
        End Get
    End Property
    Private _scale As Double = 1
    ''' <summary>
    ''' Position scale. This is the number of counts/motor units per user unit set in the stagehand.
    ''' </summary>
    ''' <value>Position Scale</value>
    ''' <remarks>The motor position units are determined by the encoder resolution </remarks>
    Public Property Scale As Double
        Get
            Return GetPositionScale()
        End Get
        Set(value As Double)
            ' A zero or negative value leaves _scale unchanged, yet the limit re-clamping,
            ' notifications and state call after this block still run.
            If Not Doubles.AreEqual(value, _scale, 0.001) Then
                If value > 0 Then
                    LogInfo(Me, $"Old position scale {_scale} new position scale {value}")
                    _scale = value

                    'clearing ErrorLoaded so that Max Error is set to the correct motor units
                    ErrorLoaded = False
                End If
                'Soft limits need to be re-calculated
                MaxForward = MaxForward
                MinReverse = MinReverse
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(Value))
                NotifyPropertyChanged(NameOf(MaxError))
                ' The state is told only after the limits and notifications reflect the new scale.
                _state.Invoke().PositionScaleChanged()
                IsDirty = True
            End If
        End Set
    End Property

    Private _positionFPS As Integer

    Property PositionFPS As Integer
        Get
            Return _positionFPS
        End Get
        Private Set(value As Integer)
            If (value = _positionFPS) Then
                Return
            End If
            _positionFPS = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _lagTime As Double = 1
    Public Property LagTime As Double
        Get
            Return _lagTime
        End Get
        Set(ByVal value As Double)
            ' Equal or negative values are ignored, zero is accepted. Lag time multiplies movement
            ' speed to estimate the allowed error, so speed 20 with lag 1 gives 20.
            If value.Equals(_lagTime) OrElse value < 0 Then
                Return
            End If

            LogTrace(Me,
                     $"Changing lag time from {_lagTime} to {value}")
            _lagTime = value

            'clearing ErrorLoaded so that Max Error is set to the correct motor units
            ErrorLoaded = False
            NotifyPropertyChanged()
        End Set
    End Property

    ReadOnly Property Stagehand As Stagehand
        Get
            ' Read through the state delegate rather than the _stagehand field given to the
            ' constructor.
            Return _state.Invoke().Stagehand
        End Get
    End Property

    Private _isEncoderError As Boolean = False
    ReadOnly Property IsEncoderError As Boolean
        Get
            Return _isEncoderError
        End Get
    End Property

    Private _isAbsoluteEncoder As Boolean = False
    ReadOnly Property IsAbsoluteEncoder As Boolean
        Get
            Return _isAbsoluteEncoder
        End Get
    End Property

    ReadOnly Property RawAbsoluteEncoderOffsetValue As Integer
        Get
            Return _absoluteEncoderOffset
        End Get
    End Property

    Private _absoluteEncoderOffset As Integer = 0

    Property AbsoluteEncoderOffset As Double
        Get
            ' Stored as counts, so a user-unit write is rounded: at scale 100, 0.123 becomes 12
            ' counts and reads back as 0.12.
            Return ConvertPositionToUserUnits(_absoluteEncoderOffset)
        End Get
        Set(value As Double)
            Dim newUserUnitsOffset = ConvertPositionToMotorUnits(value)
            SetAbsoluteOffset(newUserUnitsOffset)
        End Set
    End Property

    Private Sub SetAbsoluteOffset(newPosition As Integer)
        ' Only the local copy changes and no command is sent, so a mismatch with the
        ' stagehand-reported offset appears on the next UpdateEncoderInfo.
        If newPosition = _absoluteEncoderOffset Then
            Return
        End If
        LogInfo(Me, $"Old absolute encoder offset {_absoluteEncoderOffset} new absolute encoder offset {newPosition}")
        _absoluteEncoderOffset = newPosition
        NotifyPropertyChanged(NameOf(AbsoluteEncoderOffset))
        IsDirty = True
    End Sub

    Private _stagehandIsAbsoluteEncoderValue As Boolean = False
    ReadOnly Property StagehandIsAbsoluteEncoderValue As Boolean
        Get
            Return _stagehandIsAbsoluteEncoderValue
        End Get
    End Property

    Private _stagehandEncoderOffsetValue As Integer = 0
    ReadOnly Property StagehandEncoderOffsetValue As Double
        Get
            Return ConvertPositionToUserUnits(_stagehandEncoderOffsetValue)
        End Get
    End Property

    Public Function ConvertPositionToUserUnits(position As Integer) As Double
        ' _scale starts at 1 and the Scale setter stores only positive values, so the divisor is
        ' never zero.
        Return position / _scale
    End Function
    Public Function ConvertPositionToUserUnitsNoOffset(position As Integer) As Double
        Return position / _scale
    End Function

    ''' <summary>
    ''' Convert from user units to motor units
    ''' </summary>
    ''' <param name="position">Position in user units to convert</param>
    ''' <returns>Position converted to motor units</returns>
    ''' <remarks>The reverse conversion is done in stagehand when the axis move
    ''' command is received. See command processor, case 'Axis Move', 
    ''' coding: command_object.CONVERTED_POSITION =command_object.POSITION/(1&lt;&lt;pStagehand->encoder_info.ENCODER_SHIFT);</remarks>
    Public Function ConvertPositionToMotorUnits(position As Double) As Integer
        ' CInt rounds to the nearest integer with halves to even and throws OverflowException
        ' outside Integer range; at scale 2, 1.25 gives 2.5 and then 2.
        Return CInt(position * _scale)
    End Function
    Public Function ConvertPositionToMotorUnitsNoOffset(position As Double) As Integer
        Return CInt(position * _scale)
    End Function

    Public Function GetPositionScale() As Double
        Return _scale
    End Function

    Public Sub DefineHome(newPosition As Integer)
        ' Command text is the opcode, the literal 1 and the count, comma separated, issued
        ' immediately.
        Dim command As String = String.Format("{0},1,{1}", MotorOpcodes.DEFINE_HOME, newPosition)
        _stagehand.Connection.IssueRequestNow(command)

    End Sub

    Public Sub CalculateSoftLimits()
        ' Calculate whether or not we've passed soft limits
        PassedSoftFwd = Value > MaxForward
        PassedSoftRev = Value < MinReverse
    End Sub


    Public Sub SetActualPosition(newEncoderValue As Integer)
        ' Masking clears the sign bit so the tick stays non-negative after TickCount wraps.
        _lastUpdateTick = (Environment.TickCount And Int32.MaxValue)
        If newEncoderValue <> RawEncoderValue Then
            _rawEncoderValue = newEncoderValue
            ' The state is notified before the soft-limit flags and change notifications are
            ' updated.
            _state.Invoke().PositionChanged()
            ' Written to the field directly, so no WasLogged notification is raised; it re-arms
            ' the idle log below.
            _wasLogged = False

            CalculateSoftLimits()
            NotifyPropertyChanged(NameOf(Value))
            NotifyPropertyChanged(NameOf(RawEncoderValue))

            Return
        End If

        ' While stationary, the position is logged at most once after each change, and only when
        ' more than 1000 ms have passed since the previous log; a log at tick 5000 blocks another
        ' until after 6000.
        If _wasLogged OrElse Math.Abs(_lastUpdateTick - _loggedPositionTimestamp) <= POSITION_LOG_INTERVAL Then
            Return
        End If
        _wasLogged = True
        _loggedPositionTimestamp = _lastUpdateTick
        LogInfo(Me,
                $"Value : {String.Format("{0:F}", Value)}" & " " & $"{Units}")
    End Sub

    Public Sub SetDesiredPosition(newEncoderValue As Integer)
        ' Converts the commanded count to user units before storing it.
        DesiredPosition = ConvertPositionToUserUnits(newEncoderValue)
    End Sub

    ''' <summary>
    ''' Used to update position error in the view
    ''' </summary>
    ''' <param name="newError">new position error in stagehand units</param>
    Public Sub UpdatePositionError(newError As Integer)
        ' Converted from counts; PeakPositionError then keeps the largest magnitude seen.
        Dim position As Double = ConvertPositionToUserUnits(newError)
        If Not Doubles.AreEqual(position, _positionError, 0.001) Then
            _positionError = position
            PeakPositionError = PositionError
            NotifyPropertyChanged(NameOf(PositionError))
        End If
    End Sub

    Public Sub ResetPeakPositionError()
        ' Reset peak position error
        _peakPositionError = 0
        NotifyPropertyChanged(NameOf(PeakPositionError))
    End Sub

    Public Sub NotifyValueChanged()
        NotifyPropertyChanged(NameOf(Value))
    End Sub

    Public Sub UpdateEncoderInfo(isAbsolute As Boolean, offset As Integer, isError As Boolean)
        ' Reported values are always recorded so StagehandIsAbsoluteEncoderValue and
        ' StagehandEncoderOffsetValue show them even when they disagree with local ones.
        _stagehandIsAbsoluteEncoderValue = isAbsolute
        _stagehandEncoderOffsetValue = offset
        If _wasChangingOffset Then 'This means that the group motor units setting came in and we should not check spikemark values against stagehand reported values
            'we locked out checking to prevent this function from being called between the set on the leader and the set on the followers
            'group property update the offset in the followers. clear the lock here when we have the current value to compare against
            _wasChangingOffset = False
            _isAbsoluteEncoder = isAbsolute
            SetAbsoluteOffset(offset)
        End If
        ' Each of the three checks raises EncoderError separately, so one update may notify the
        ' state up to three times. None clears the flag; only the two Accept methods,
        ' ClearEncoderOffset and ResetEncoder do.
        If _isAbsoluteEncoder <> _stagehandIsAbsoluteEncoderValue Then
            _isEncoderError = True
            _state.Invoke().EncoderError()
            NotifyPropertyChanged(NameOf(IsEncoderError))
        End If
        If _absoluteEncoderOffset <> _stagehandEncoderOffsetValue Then
            _isEncoderError = True
            _state.Invoke().EncoderError()
            NotifyPropertyChanged(NameOf(IsEncoderError))
        End If
        If isError Then
            _isEncoderError = True
            _state.Invoke().EncoderError()
            NotifyPropertyChanged(NameOf(IsEncoderError))
        End If
        NotifyPropertyChanged(NameOf(StagehandIsAbsoluteEncoderValue))
        NotifyPropertyChanged(NameOf(StagehandEncoderOffsetValue))
    End Sub

    Public Sub AcceptSpikemarkEncoderValues()
        _isAbsoluteEncoder = _stagehandIsAbsoluteEncoderValue
        ' Keeps the local offset and pushes it to the stagehand as a define-home command; the
        ' absolute-encoder flag is taken from the stagehand.
        DefineHome(_absoluteEncoderOffset)
        _isEncoderError = False
        NotifyPropertyChanged(NameOf(IsAbsoluteEncoder))
        NotifyPropertyChanged(NameOf(AbsoluteEncoderOffset))
        NotifyPropertyChanged(NameOf(IsEncoderError))
        ' Invoked after the flag is cleared, so the state sees the resolved status.
        _state.Invoke().EncoderError()
        IsDirty = True
    End Sub

    Public Sub AcceptStagehandEncoderValues()
        _isAbsoluteEncoder = _stagehandIsAbsoluteEncoderValue
        ' Adopts both reported values locally; no command is sent.
        _absoluteEncoderOffset = _stagehandEncoderOffsetValue
        _isEncoderError = False
        NotifyPropertyChanged(NameOf(IsAbsoluteEncoder))
        NotifyPropertyChanged(NameOf(AbsoluteEncoderOffset))
        NotifyPropertyChanged(NameOf(IsEncoderError))
        _state.Invoke().EncoderError()
        IsDirty = True
    End Sub

    Public Sub ClearEncoderOffset()
        ' Sends the clear command, then zeroes the local offset through SetAbsoluteOffset.
        _stagehand.Connection.IssueRequestNow($"{MotorOpcodes.CLEAR_ENCODER_OFFSET},1")
        _isEncoderError = False
        NotifyPropertyChanged(NameOf(IsEncoderError))
        SetAbsoluteOffset(0)
        NotifyPropertyChanged(NameOf(IsAbsoluteEncoder))
        NotifyPropertyChanged(NameOf(AbsoluteEncoderOffset))
        IsDirty = True
    End Sub

    Public Sub ResetEncoder()
        ' Sends the re-initialisation command and clears the error flag without waiting for a new
        ' encoder report.
        _stagehand.Connection.IssueRequestNow($"{MotorOpcodes.RE_INIT_MOTION_CONTROLLER},1")
        _isEncoderError = False
        NotifyPropertyChanged(NameOf(IsEncoderError))
        IsDirty = True
    End Sub

    Public Sub LoadForPersistence(isAbsEncoder As Boolean, offset As Integer)
        ' Fields are written directly, so loading saved values neither marks the component dirty
        ' nor sends anything to the stagehand.
        _isAbsoluteEncoder = isAbsEncoder
        _absoluteEncoderOffset = offset
        'Have to send notifications as the persistence occurs after creating motor object
        NotifyPropertyChanged(NameOf(IsAbsoluteEncoder))
        NotifyPropertyChanged(NameOf(AbsoluteEncoderOffset))
    End Sub

    Public Overrides Function ToString() As String
        Return _stagehand.Name & "'s" & " " & "Position"
    End Function
    Private Function GetPositionWithinMaxMinBounds(positionToCheck As Double) As Double
        ' Converted with the current scale, so the bounds shrink as scale grows: at scale 1000 the
        ' forward bound is about 1073741.823 user units.
        Dim maxFwdEncoderPosn =
            ConvertPositionToUserUnits(MAX_FWD_ENCODER_COUNTS)
        Dim minRevEncoderPosn =
            ConvertPositionToUserUnits(MIN_REV_ENCODER_COUNT)

        Dim newPosition As Double = If(positionToCheck > maxFwdEncoderPosn, maxFwdEncoderPosn, positionToCheck)
        Return If(newPosition < minRevEncoderPosn, minRevEncoderPosn, newPosition)
    End Function

    Private Function CalculateMaxPositionError() As Double
        ' No pending movement uses the configured maximum; a running current movement takes the
        ' larger of the current and pending estimates; otherwise the pending movement's estimate
        ' is used.
        If _stagehand.PendingMovement Is Nothing Then
            Return _maxError
        ElseIf _stagehand.CurrentMovement IsNot Nothing AndAlso CType(_stagehand.CurrentMovement, MotorMovement).State.IsRunning Then
            Return CalculatePositionErrorWhileRunning()
        Else
            Return CalculatePositionErrorForMovement(CType(_stagehand.PendingMovement, MotorMovement))
        End If
    End Function

    Private Function CalculatePositionErrorForMovement(move As MotorMovement) As Object
        ' Allowed error is speed times lag time, capped at the configured maximum; speed 20 and
        ' lag 1 give 20 unless the maximum is lower.
        Dim posError As Double = move.Speed * LagTime

        If posError < _maxError Then
            Return posError
        End If

        Return _maxError
    End Function

    Private Function CalculatePositionErrorWhileRunning() As Double
        If _stagehand.PendingMovement Is Nothing Then Return _maxError

        Dim posErrCurr As Object = CalculatePositionErrorForMovement(CType(_stagehand.CurrentMovement, MotorMovement))

        Dim posErrPend As Double = CType(_stagehand.PendingMovement, MotorMovement).Speed * LagTime

        If posErrPend > _maxError Then posErrPend = _maxError
        ' Both estimates are capped at the configured maximum and the larger wins: current 15 and
        ' pending 40 with a maximum of 30 give 30.
        If posErrPend > posErrCurr Then
            Return posErrPend
        Else
            Return posErrCurr
        End If
    End Function

    Public Shared Function ConvertEnumToSymbol(units As PositionUnits) As String
        Select Case units
            Case PositionUnits.counts
                Return "cts"
            Case PositionUnits.degrees
                ' Chr(176) is the degree sign and Chr(34) the double quote used for inches;
                ' unknown units give an empty string.
                Return Chr(176)
            Case PositionUnits.feet
                Return "'"
            Case PositionUnits.inches
                Return Chr(34)
            Case PositionUnits.millimeters
                Return "mm"
            Case PositionUnits.meters
                Return "m"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Short word forms for compact display; unknown units give an empty string.
    ''' </summary>
    Public Shared Function ConvertEnumToSmallWord(units As PositionUnits) As String
        Select Case units
            Case PositionUnits.counts
                Return "cts"
            Case PositionUnits.degrees
                Return "dg"
            Case PositionUnits.feet
                Return "ft"
            Case PositionUnits.inches
                Return "in"
            Case PositionUnits.millimeters
                Return "mm"
            Case PositionUnits.meters
                Return "m"
            Case Else
                Return ""
        End Select
    End Function
End Class
