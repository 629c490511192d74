' Exposes a motor's travel limits as single-axis minimum and maximum values: offsets are converted
' to feet from the position's units, while angles pass through unconverted. The constructor
' subscribes to the backing motor, and whenever the motor reports a new Position it detaches from
' the old Position object, reads the new one, recomputes both limits and attaches to it. Later
' changes to MinReverse, MaxForward or Units on that Position recompute only the affected limit.
' Each recompute raises MinimumLimitChanged or MaximumLimitChanged.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Public Class MotorSingleAxisLimitsAdapter
    Implements ISingleAxisLimitsProvider

    Protected _motorVM As MotorVM
    Protected _motor As Motor
    Public Sub New(motorVM As MotorVM)
        _motorVM = motorVM
        _motor = motorVM.BackingMotor
        AddHandler _motor.PropertyChanged, AddressOf OnMotorPropertyChanged
        ' With no Position yet, all four limits stay at zero until the motor reports a Position
        ' change.
        If _motor.Position IsNot Nothing Then UpdateMotorLimitsFromSource()
    End Sub

    Public Property Position As Position
        Get
            Return _position
        End Get
        Set(value As Position)
            ' Setters here only store the value; change notification comes from the Convert
            ' methods, not from these properties.
            If value IsNot _position Then
                _position = value
            End If
        End Set
    End Property
    Private _position As Position

    Public Property MinimumOffset As Double Implements ISingleAxisLimitsProvider.MinimumOffset
        Get
            Return _minOffset
        End Get
        Set(value As Double)
            If value <> _minOffset Then
                _minOffset = value
            End If
        End Set
    End Property
    Private _minOffset As Double

    Public Property MaximumOffset As Double Implements ISingleAxisLimitsProvider.MaximumOffset
        Get
            Return _maxOffset
        End Get
        Set(value As Double)
            If value <> _maxOffset Then
                _maxOffset = value
            End If
        End Set
    End Property
    Private _maxOffset As Double

    Public Property MinimumAngle As Double Implements ISingleAxisLimitsProvider.MinimumAngle
        Get
            Return _minAngle
        End Get
        Set(value As Double)
            If value <> _minAngle Then
                _minAngle = value
            End If
        End Set
    End Property
    Private _minAngle As Double

    Public Property MaximumAngle As Double Implements ISingleAxisLimitsProvider.MaximumAngle
        Get
            Return _maxAngle
        End Get
        Set(value As Double)
            If value <> _maxAngle Then
                _maxAngle = value
            End If
        End Set
    End Property
    Private _maxAngle As Double

    Public Event MinimumLimitChanged As EventHandler Implements ISingleAxisLimitsProvider.MinimumLimitChanged
    Public Event MaximumLimitChanged As EventHandler Implements ISingleAxisLimitsProvider.MaximumLimitChanged


    Private Sub UpdateMotorLimitsFromSource()
        ' The old Position must be detached before the swap, or its later edits would still
        ' trigger conversions against the new Position.
        If _position IsNot Nothing Then RemoveHandler _position.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
        Position = _motor.Position
        ConvertMinimumPosition()
        ConvertMaximumPosition()
        ' The handler is attached only after both limits are computed, so listeners see the events
        ' once with a fully updated pair.
        If _position IsNot Nothing Then AddHandler _position.PropertyChanged, AddressOf OnMotorPositionPropertyChanged
    End Sub
    Private Sub ConvertMinimumPosition()
        ' Example: a MinReverse of 24 in inch units would give an offset of 2 feet, while
        ' MinimumAngle keeps the raw 24.
        MinimumOffset = MeasurementConverter.ConvertToFeet(Position.MinReverse, Position.Units)
        MinimumAngle = Position.MinReverse
        ' Raised on every conversion, even when the converted values did not change.
        RaiseEvent MinimumLimitChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub ConvertMaximumPosition()
        MaximumOffset = MeasurementConverter.ConvertToFeet(Position.MaxForward, Position.Units)
        MaximumAngle = Position.MaxForward
        RaiseEvent MaximumLimitChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnMotorPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Position" Then UpdateMotorLimitsFromSource()
    End Sub
    Private Sub OnMotorPositionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "MinReverse" Then
            ConvertMinimumPosition()
        ElseIf e.PropertyName = "MaxForward" Then
            ConvertMaximumPosition()
        ElseIf e.PropertyName = "Units" Then
            ConvertMinimumPosition()
            ConvertMaximumPosition()
        End If
    End Sub
End Class
