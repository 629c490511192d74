Imports ZENLETIX.Logging.ActivityLog
Imports Zenletix.SpikemarkCore.MotorStates

''' <summary>
''' Speed settings and readings of one motor, in user units per second (position units, as the
''' motor's Position scale defines them). The stagehand counts in encoder counts per sample; the
''' conversions below turn user values into the 16.16 fixed-point numbers its commands carry.
''' </summary>
Public Class Speed
    Inherits PersistableComponent

    ''' <summary>
    ''' The stagehand's servo loop runs 3906.25 samples a second (3.90625 per millisecond).
    ''' </summary>
    Public Const SAMPLES_PER_SECOND As Double = 3906.25
    ''' <summary>
    ''' Speeds and accelerations travel as counts per sample (per sample squared) times 65536.
    ''' </summary>
    Public Const FIXED_POINT_ONE As Double = 65536

    Public Delegate Function GetState() As IStateSpeed

    Protected ReadOnly _stagehand As Stagehand
    Protected ReadOnly _state As GetState

    Public Sub New(hand As Stagehand, state As GetState)
        _stagehand = hand
        _state = state
    End Sub

    ReadOnly Property Stagehand As Stagehand
        Get
            Return _stagehand
        End Get
    End Property

    Private _value As Double = 0
    ''' <summary>
    ''' The actual speed the motor last reported. Negative while moving in reverse.
    ''' </summary>
    Overridable Property Value As Double
        Get
            Return _value
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _value, 0.001) Then
                _value = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _desiredSpeed As Double = 0
    ''' <summary>
    ''' The speed the trajectory generator currently commands.
    ''' </summary>
    Property DesiredSpeed As Double
        Get
            Return _desiredSpeed
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _desiredSpeed, 0.001) Then
                _desiredSpeed = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _desiredAcceleration As Double = 0
    Property DesiredAcceleration As Double
        Get
            Return _desiredAcceleration
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _desiredAcceleration, 0.001) Then
                _desiredAcceleration = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _motorCommand As Double = 0
    ''' <summary>
    ''' The drive output as a fraction of full scale, so 0.5 shows as 50%.
    ''' </summary>
    Property MotorCommand As Double
        Get
            Return _motorCommand
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _motorCommand, 0.0001) Then
                _motorCommand = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Private _max As Double = 10000
    ''' <summary>
    ''' Movement speeds and accelerations are held to this. A negative value is stored as its
    ''' magnitude.
    ''' </summary>
    Overridable Property Max As Double
        Get
            Return _max
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _max, 0.001) Then
                LogTrace(Me, $"Changing max speed from {_max} to {value}")
                _max = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(MaxJoggingVelocity))
                NotifyPropertyChanged(NameOf(MinJoggingVelocity))
                IsDirty = True
            End If
        End Set
    End Property

    Private _defaultValue As Double = 1000
    Overridable Property DefaultValue As Double
        Get
            Return _defaultValue
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _defaultValue, 0.001) Then
                LogTrace(Me, $"Changing default speed from {_defaultValue} to {value}")
                _defaultValue = value
                NotifyPropertyChanged()
                IsDirty = True
            End If
        End Set
    End Property

    Private _defaultAccel As Double = 1000
    Overridable Property DefaultAccel As Double
        Get
            Return _defaultAccel
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _defaultAccel, 0.001) Then
                LogTrace(Me, $"Changing default acceleration from {_defaultAccel} to {value}")
                _defaultAccel = value
                NotifyPropertyChanged()
                IsDirty = True
            End If
        End Set
    End Property

    Private _defaultDecel As Double = 1000
    Overridable Property DefaultDecel As Double
        Get
            Return _defaultDecel
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _defaultDecel, 0.001) Then
                LogTrace(Me, $"Changing default deceleration from {_defaultDecel} to {value}")
                _defaultDecel = value
                NotifyPropertyChanged()
                IsDirty = True
            End If
        End Set
    End Property

    Private _maxJoggingPercentage As Integer = 100
    ''' <summary>
    ''' Percent of Max that a full paddle deflection jogs at.
    ''' </summary>
    Overridable Property MaxJoggingPercentage As Integer
        Get
            Return _maxJoggingPercentage
        End Get
        Set(value As Integer)
            If value <> _maxJoggingPercentage Then
                _maxJoggingPercentage = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(MaxJoggingVelocity))
                IsDirty = True
            End If
        End Set
    End Property

    Private _minJoggingPercentage As Integer = 0
    ''' <summary>
    ''' Percent of Max that the smallest paddle deflection jogs at.
    ''' </summary>
    Overridable Property MinJoggingPercentage As Integer
        Get
            Return _minJoggingPercentage
        End Get
        Set(value As Integer)
            If value <> _minJoggingPercentage Then
                _minJoggingPercentage = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(MinJoggingVelocity))
                IsDirty = True
            End If
        End Set
    End Property

    ReadOnly Property MaxJoggingVelocity As Double
        Get
            Return Max * MaxJoggingPercentage / 100.0
        End Get
    End Property

    ReadOnly Property MinJoggingVelocity As Double
        Get
            Return Max * MinJoggingPercentage / 100.0
        End Get
    End Property

#Region "Speed limited zones"

    ''' <summary>
    ''' Beyond ForwardSLZPosition (and below ReverseSLZPosition) the motor may run no faster than
    ''' the zone's speed. A zone speed of 0 means the zone is off.
    ''' </summary>
    Private _forwardSLZSpeed As Double = 0
    Overridable Property ForwardSLZSpeed As Double
        Get
            Return _forwardSLZSpeed
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _forwardSLZSpeed, 0.001) Then
                _forwardSLZSpeed = value
                NotifyPropertyChanged()
                IsDirty = True
                CheckSLZMismatch()
            End If
        End Set
    End Property

    Private _forwardSLZPosition As Double = 0
    Overridable Property ForwardSLZPosition As Double
        Get
            Return _forwardSLZPosition
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _forwardSLZPosition, 0.001) Then
                _forwardSLZPosition = value
                NotifyPropertyChanged()
                IsDirty = True
                CheckSLZMismatch()
            End If
        End Set
    End Property

    Private _reverseSLZSpeed As Double = 0
    Overridable Property ReverseSLZSpeed As Double
        Get
            Return _reverseSLZSpeed
        End Get
        Set(value As Double)
            value = Math.Abs(value)
            If Not Doubles.AreEqual(value, _reverseSLZSpeed, 0.001) Then
                _reverseSLZSpeed = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(RawReverseSLZSpeed))
                IsDirty = True
                CheckSLZMismatch()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The reverse zone speed as the stagehand takes it: signed, since the zone is run in reverse.
    ''' </summary>
    ReadOnly Property RawReverseSLZSpeed As Double
        Get
            Return -ReverseSLZSpeed
        End Get
    End Property

    Private _reverseSLZPosition As Double = 0
    Overridable Property ReverseSLZPosition As Double
        Get
            Return _reverseSLZPosition
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _reverseSLZPosition, 0.001) Then
                _reverseSLZPosition = value
                NotifyPropertyChanged()
                IsDirty = True
                CheckSLZMismatch()
            End If
        End Set
    End Property

    Private _stagehandFwdSLZSpeed As Double = 0
    Private _stagehandFwdSLZPosition As Double = 0
    Private _stagehandRevSLZSpeed As Double = 0
    Private _stagehandRevSLZPosition As Double = 0
    Private _stagehandSLZKnown As Boolean = False

    ''' <summary>
    ''' The zone settings stored in the stagehand, as it last reported them.
    ''' </summary>
    ReadOnly Property StagehandFwdSLZSpeed As Double
        Get
            Return _stagehandFwdSLZSpeed
        End Get
    End Property

    ReadOnly Property StagehandFwdSLZPosition As Double
        Get
            Return _stagehandFwdSLZPosition
        End Get
    End Property

    ReadOnly Property StagehandRevSLZSpeed As Double
        Get
            Return _stagehandRevSLZSpeed
        End Get
    End Property

    ReadOnly Property StagehandRevSLZPosition As Double
        Get
            Return _stagehandRevSLZPosition
        End Get
    End Property

    Private _slzMismatch As Boolean = False
    ''' <summary>
    ''' True while the stagehand's zone settings differ from these. Nothing is compared before the
    ''' stagehand has reported its settings.
    ''' </summary>
    ReadOnly Property SLZMismatch As Boolean
        Get
            Return _slzMismatch
        End Get
    End Property

    ''' <summary>
    ''' Takes the stagehand's zone settings in its own units: positions in counts, speeds in the
    ''' fixed-point form; the reverse speed arrives signed.
    ''' </summary>
    Public Sub UpdateStagehandSLZParams(fwdPosition As Integer, fwdSpeed As Integer, revPosition As Integer, revSpeed As Integer)
        _stagehandFwdSLZPosition = ConvertPositionToUserUnits(fwdPosition)
        _stagehandFwdSLZSpeed = Math.Abs(ConvertSpeedToUserUnits(fwdSpeed))
        _stagehandRevSLZPosition = ConvertPositionToUserUnits(revPosition)
        _stagehandRevSLZSpeed = Math.Abs(ConvertSpeedToUserUnits(revSpeed))
        _stagehandSLZKnown = True
        NotifyPropertyChanged(NameOf(StagehandFwdSLZSpeed))
        NotifyPropertyChanged(NameOf(StagehandFwdSLZPosition))
        NotifyPropertyChanged(NameOf(StagehandRevSLZSpeed))
        NotifyPropertyChanged(NameOf(StagehandRevSLZPosition))
        CheckSLZMismatch()
    End Sub

    ''' <summary>
    ''' Values are compared after rounding to the stagehand's units, so a difference smaller than
    ''' one count or one speed step is no mismatch. The state hears of every change.
    ''' </summary>
    Private Sub CheckSLZMismatch()
        If Not _stagehandSLZKnown Then Return
        Dim mismatch As Boolean =
            ConvertPositionToMotorUnits(ForwardSLZPosition) <> ConvertPositionToMotorUnits(StagehandFwdSLZPosition) OrElse
            ConvertSpeedToMotorUnits(ForwardSLZSpeed) <> ConvertSpeedToMotorUnits(StagehandFwdSLZSpeed) OrElse
            ConvertPositionToMotorUnits(ReverseSLZPosition) <> ConvertPositionToMotorUnits(StagehandRevSLZPosition) OrElse
            ConvertSpeedToMotorUnits(ReverseSLZSpeed) <> ConvertSpeedToMotorUnits(StagehandRevSLZSpeed)
        If mismatch <> _slzMismatch Then
            _slzMismatch = mismatch
            NotifyPropertyChanged(NameOf(SLZMismatch))
            _state.Invoke().SLZMismatch()
        End If
    End Sub

#End Region

#Region "Conversions"

    ''' <summary>
    ''' Counts per user unit, taken from the motor's Position.
    ''' </summary>
    Private Function GetPositionScale() As Double
        Return DirectCast(_stagehand, Motor).Position.Scale
    End Function

    Private Function ConvertPositionToMotorUnits(position As Double) As Integer
        Return CInt(position * GetPositionScale())
    End Function

    Private Function ConvertPositionToUserUnits(position As Integer) As Double
        Return position / GetPositionScale()
    End Function

    ''' <summary>
    ''' User units per second to counts per sample in 16.16 fixed point. For example, at scale 1000
    ''' a speed of 10 is 10000 counts/s, 2.56 counts per sample, sent as 167772.
    ''' </summary>
    Public Function ConvertSpeedToMotorUnits(speed As Double) As Integer
        Return CInt(speed * GetPositionScale() / SAMPLES_PER_SECOND * FIXED_POINT_ONE)
    End Function

    ''' <summary>
    ''' User units per second squared to counts per sample squared in 16.16 fixed point.
    ''' </summary>
    Public Function ConvertAccelToMotorUnits(accel As Double) As Integer
        Return CInt(accel * GetPositionScale() / (SAMPLES_PER_SECOND * SAMPLES_PER_SECOND) * FIXED_POINT_ONE)
    End Function

    Public Function ConvertSpeedToUserUnits(speed As Integer) As Double
        Return speed / FIXED_POINT_ONE * SAMPLES_PER_SECOND / GetPositionScale()
    End Function

    Public Function ConvertAccelToUserUnits(accel As Integer) As Double
        Return accel / FIXED_POINT_ONE * (SAMPLES_PER_SECOND * SAMPLES_PER_SECOND) / GetPositionScale()
    End Function

    ''' <summary>
    ''' Maps value from one range onto another, linearly. For example, 64 in 0..128 onto 10..20
    ''' gives 15.
    ''' </summary>
    Public Shared Function RemapValueToNewRange(value As Double, oldMin As Double, oldMax As Double, newMin As Double, newMax As Double) As Double
        If Doubles.AreEqual(oldMax, oldMin, 0.000001) Then Return newMin
        Return newMin + (value - oldMin) * (newMax - newMin) / (oldMax - oldMin)
    End Function

#End Region

    Public Overrides Function ToString() As String
        Return _stagehand.Name & "'s" & " " & "Speed"
    End Function

End Class
