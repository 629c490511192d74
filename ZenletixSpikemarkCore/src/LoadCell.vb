Imports ZENLETIX.Logging.ActivityLog
Imports Zenletix.SpikemarkCore.MotorStates

''' <summary>
''' The load cell on one motor. The stagehand reports the raw reading, its weight alarm and the
''' auxiliary-weight flag in its status; the weight shown is ScalingFactor * raw + OffsetFactor.
''' The stagehand also holds a configuration of its own: while that differs from the one kept
''' here, the load cell is mismatched.
''' </summary>
Public Class LoadCell
    Inherits PersistableComponent

    ''' <summary>
    ''' A raw reading at or below this means no load cell is attached.
    ''' </summary>
    Public Const NO_LOAD_CELL_VALUE As Integer = -32768

    Public Delegate Function GetState() As IStateLoadCell

    ''' <summary>
    ''' The weight alarm as the stagehand reports it, by number.
    ''' </summary>
    Public Enum LoadCellStates
        UNKNOWN = 0
        SAFE_WEIGHT = 1
        UNDERWEIGHT = 2
        OVERWEIGHT = 3
        OVERRIDE_WEIGHT = 4
        NO_ALARMS_CALIBRATE = 5
    End Enum

    Protected ReadOnly _stagehand As Stagehand
    Protected ReadOnly _state As GetState

    Private _rawValue As Integer = NO_LOAD_CELL_VALUE
    Private _loadCellState As LoadCellStates = LoadCellStates.UNKNOWN
    Private _auxWeightSafe As Boolean = False
    Private _peakLoad As Double = Double.MinValue
    Private _minimumLoad As Double = Double.MaxValue
    Private _runningAverage As Double = 0
    Private _alarmsDisabled As Boolean = False
    Private _loadCellIsMismatched As Boolean = False

    ''' <summary>
    ''' The configuration the stagehand reported; Nothing until it has.
    ''' </summary>
    Private _stagehandConfig As Double() = Nothing

    Public Sub New(hand As Stagehand, state As GetState)
        _stagehand = hand
        _state = state
    End Sub

    ReadOnly Property RawValue As Integer
        Get
            Return _rawValue
        End Get
    End Property

    ReadOnly Property IsConnected As Boolean
        Get
            Return _rawValue > NO_LOAD_CELL_VALUE
        End Get
    End Property

    ''' <summary>
    ''' The weight in Units, rounded to 4 places.
    ''' </summary>
    ReadOnly Property ScaledValue As Double
        Get
            Return Scale(_rawValue)
        End Get
    End Property

    ReadOnly Property PeakLoad As Double
        Get
            Return _peakLoad
        End Get
    End Property

    ReadOnly Property MinimumLoad As Double
        Get
            Return _minimumLoad
        End Get
    End Property

    ''' <summary>
    ''' Raw readings averaged over time (each new reading weighs a tenth), steadier than RawValue.
    ''' </summary>
    ReadOnly Property RunningAverage As Double
        Get
            Return _runningAverage
        End Get
    End Property

    ReadOnly Property State As LoadCellStates
        Get
            Return _loadCellState
        End Get
    End Property

    ReadOnly Property AuxWeightSafe As Boolean
        Get
            Return _auxWeightSafe
        End Get
    End Property

    ''' <summary>
    ''' Nothing while no load cell is attached or its alarm is unknown. With alarms disabled the
    ''' motor is never overweight.
    ''' </summary>
    ReadOnly Property MotorIsOverweight As Boolean?
        Get
            If Not IsConnected OrElse _loadCellState = LoadCellStates.UNKNOWN Then Return Nothing
            Return (Not AlarmsDisabled) AndAlso _loadCellState = LoadCellStates.OVERWEIGHT
        End Get
    End Property

    ReadOnly Property MotorIsUnderweight As Boolean?
        Get
            If Not IsConnected OrElse _loadCellState = LoadCellStates.UNKNOWN Then Return Nothing
            Return (Not AlarmsDisabled) AndAlso _loadCellState = LoadCellStates.UNDERWEIGHT
        End Get
    End Property

    ReadOnly Property LoadCellIsMismatched As Boolean
        Get
            Return _loadCellIsMismatched
        End Get
    End Property

    ReadOnly Property AlarmsDisabled As Boolean
        Get
            Return _alarmsDisabled
        End Get
    End Property

    Private _scalingFactor As Double = 1
    Property ScalingFactor As Double
        Get
            Return _scalingFactor
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _scalingFactor, 0.0000001) Then
                LogTrace(Me, $"Changing load cell scaling from {_scalingFactor} to {value}")
                _scalingFactor = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(ScaledValue))
                IsDirty = True
                CheckMismatch()
            End If
        End Set
    End Property

    Private _offsetFactor As Double = 0
    Property OffsetFactor As Double
        Get
            Return _offsetFactor
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _offsetFactor, 0.0000001) Then
                LogTrace(Me, $"Changing load cell offset from {_offsetFactor} to {value}")
                _offsetFactor = value
                NotifyPropertyChanged()
                NotifyPropertyChanged(NameOf(ScaledValue))
                IsDirty = True
                CheckMismatch()
            End If
        End Set
    End Property

    Private _underweightThreshold As Double = 0
    ''' <summary>
    ''' Raised as "UnderWeightThreshold", the name the load cell view listens for.
    ''' </summary>
    Property UnderweightThreshold As Double
        Get
            Return _underweightThreshold
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _underweightThreshold, 0.0001) Then
                _underweightThreshold = value
                NotifyPropertyChanged("UnderWeightThreshold")
                IsDirty = True
                CheckMismatch()
            End If
        End Set
    End Property

    Private _overweightThreshold As Double = 0
    ''' <summary>
    ''' Raised as "OverWeightThreshold", the name the load cell view listens for.
    ''' </summary>
    Property OverweightThreshold As Double
        Get
            Return _overweightThreshold
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _overweightThreshold, 0.0001) Then
                _overweightThreshold = value
                NotifyPropertyChanged("OverWeightThreshold")
                IsDirty = True
                CheckMismatch()
            End If
        End Set
    End Property

    Private _auxWeightThreshold As Double = 0
    Property AuxWeightThreshold As Double
        Get
            Return _auxWeightThreshold
        End Get
        Set(value As Double)
            If Not Doubles.AreEqual(value, _auxWeightThreshold, 0.0001) Then
                _auxWeightThreshold = value
                NotifyPropertyChanged()
                IsDirty = True
                CheckMismatch()
            End If
        End Set
    End Property

    Private _units As LoadCellUnits = LoadCellUnits.Pounds
    Property Units As LoadCellUnits
        Get
            Return _units
        End Get
        Set(value As LoadCellUnits)
            If value <> _units Then
                _units = value
                NotifyPropertyChanged()
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies a whole configuration at once, as the configuration window edits it.
    ''' </summary>
    Public Sub ChangeValues(scaling As Double, offset As Double, underweight As Double, overweight As Double, auxWeight As Double)
        ScalingFactor = scaling
        OffsetFactor = offset
        UnderweightThreshold = underweight
        OverweightThreshold = overweight
        AuxWeightThreshold = auxWeight
    End Sub

    ''' <summary>
    ''' Takes over the configuration the stagehand holds, which ends a mismatch.
    ''' </summary>
    Public Sub AcceptStagehandValues()
        If _stagehandConfig Is Nothing Then Return
        ChangeValues(_stagehandConfig(0), _stagehandConfig(1), _stagehandConfig(2), _stagehandConfig(3), _stagehandConfig(4))
    End Sub

    ''' <summary>
    ''' True turns the alarms on (the Alarms On command), False turns them off.
    ''' </summary>
    Public Sub ToggleAlarms(alarmsOn As Boolean)
        If alarmsOn = _alarmsDisabled Then
            _alarmsDisabled = Not alarmsOn
            NotifyPropertyChanged(NameOf(AlarmsDisabled))
            NotifyPropertyChanged(NameOf(MotorIsOverweight))
            NotifyPropertyChanged(NameOf(MotorIsUnderweight))
            _state.Invoke().LoadCellStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Starts the peak again from value; Double.MinValue lets the next reading set it.
    ''' </summary>
    Public Sub ResetPeakLoad(value As Double)
        _peakLoad = value
        NotifyPropertyChanged(NameOf(PeakLoad))
    End Sub

    Public Sub ResetMinLoad(value As Double)
        _minimumLoad = value
        NotifyPropertyChanged(NameOf(MinimumLoad))
    End Sub

    ''' <summary>
    ''' Takes one status report. The state hears of a change of alarm only.
    ''' </summary>
    Public Sub UpdateStatus(raw As Integer, alarm As Integer, auxSafe As Boolean)
        If raw <> _rawValue Then
            _rawValue = raw
            NotifyPropertyChanged(NameOf(RawValue))
            NotifyPropertyChanged(NameOf(ScaledValue))
            NotifyPropertyChanged(NameOf(IsConnected))
        End If
        If IsConnected Then
            _runningAverage = _runningAverage + (raw - _runningAverage) / 10.0
            NotifyPropertyChanged(NameOf(RunningAverage))
            Dim weight As Double = ScaledValue
            If weight > _peakLoad Then ResetPeakLoad(weight)
            If weight < _minimumLoad Then ResetMinLoad(weight)
        End If
        If auxSafe <> _auxWeightSafe Then
            _auxWeightSafe = auxSafe
            NotifyPropertyChanged(NameOf(AuxWeightSafe))
        End If
        Dim newState As LoadCellStates = If([Enum].IsDefined(GetType(LoadCellStates), alarm), CType(alarm, LoadCellStates), LoadCellStates.UNKNOWN)
        If newState <> _loadCellState Then
            _loadCellState = newState
            NotifyPropertyChanged(NameOf(State))
            NotifyPropertyChanged(NameOf(MotorIsOverweight))
            NotifyPropertyChanged(NameOf(MotorIsUnderweight))
            _state.Invoke().LoadCellStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Takes the configuration the stagehand reported: scaling, offset, underweight, overweight
    ''' and auxiliary-weight threshold.
    ''' </summary>
    Public Sub UpdateStagehandConfig(scaling As Double, offset As Double, underweight As Double, overweight As Double, auxWeight As Double)
        _stagehandConfig = {scaling, offset, underweight, overweight, auxWeight}
        CheckMismatch()
    End Sub

    Private Sub CheckMismatch()
        If _stagehandConfig Is Nothing Then Return
        Dim mismatch As Boolean =
            Not Doubles.AreEqual(_stagehandConfig(0), ScalingFactor, 0.0000001) OrElse
            Not Doubles.AreEqual(_stagehandConfig(1), OffsetFactor, 0.0001) OrElse
            Not Doubles.AreEqual(_stagehandConfig(2), UnderweightThreshold, 0.0001) OrElse
            Not Doubles.AreEqual(_stagehandConfig(3), OverweightThreshold, 0.0001) OrElse
            Not Doubles.AreEqual(_stagehandConfig(4), AuxWeightThreshold, 0.0001)
        If mismatch <> _loadCellIsMismatched Then
            _loadCellIsMismatched = mismatch
            NotifyPropertyChanged(NameOf(LoadCellIsMismatched))
            _state.Invoke().LoadCellMismatch()
        End If
    End Sub

    Private Function Scale(raw As Double) As Double
        Return Math.Round(ScalingFactor * raw + OffsetFactor, 4, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Least-squares line through (raw, weight) pairs: returns (scaling, offset) so that weight =
    ''' scaling * raw + offset. For example (100, 10) and (200, 30) give (0.2, -10).
    ''' </summary>
    Public Shared Function CalculateScale(points As List(Of Tuple(Of Double, Double))) As Tuple(Of Double, Double)
        Dim n As Integer = points.Count
        Dim sumX As Double = points.Sum(Function(p) p.Item1)
        Dim sumY As Double = points.Sum(Function(p) p.Item2)
        Dim sumXY As Double = points.Sum(Function(p) p.Item1 * p.Item2)
        Dim sumXX As Double = points.Sum(Function(p) p.Item1 * p.Item1)
        Dim denominator As Double = n * sumXX - sumX * sumX
        If n = 0 OrElse Doubles.AreEqual(denominator, 0, 0.0000001) Then
            Return New Tuple(Of Double, Double)(1, 0)
        End If
        Dim slope As Double = (n * sumXY - sumX * sumY) / denominator
        Dim offset As Double = (sumY - slope * sumX) / n
        Return New Tuple(Of Double, Double)(slope, offset)
    End Function

    Public Overrides Function ToString() As String
        Return _stagehand.Name & "'s" & " " & "Load cell"
    End Function

End Class
