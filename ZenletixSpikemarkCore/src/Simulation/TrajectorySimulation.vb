Imports Zenletix.SpikemarkCore.Simulation.Trajectory

Namespace Simulation
    ''' <summary>
    ''' A move from StartPosition to TargetPosition that begins at StartTimeMS with the speed the
    ''' previous trajectory had at that moment (zero without one): speed up (or slow down) to the
    ''' cruise speed with Accel, run at that speed, and slow to a stop on the target with Decel. A
    ''' move too short to reach the cruise speed peaks below it (a vee). A start speed away from
    ''' the target, or too fast to stop in time, is first brought to zero with Decel. Positions,
    ''' speeds and accelerations are in the caller's units per second; times are milliseconds
    ''' (Environment.TickCount). Built with TrajectorySimulation.Builder.
    ''' </summary>
    Public Class TrajectorySimulation
        Implements ITrajectorySimulation

        Private ReadOnly _startTimeMS As Integer
        Private ReadOnly _startPosition As Double
        Private ReadOnly _targetPosition As Double
        Private ReadOnly _accel As Double

        ''' <summary>
        ''' Nothing unless the move has to stop before it can head for the target.
        ''' </summary>
        Private ReadOnly _stopRamp As RampSimulation
        Private ReadOnly _accelRamp As RampSimulation
        Private ReadOnly _constantSpeed As ConstantSpeedSimulation
        Private ReadOnly _decelRamp As RampSimulation

        ''' <summary>
        ''' Each part starts on the millisecond after the previous part ends, at the position the
        ''' previous part has reached by then.
        ''' </summary>
        Private Sub New(startTimeMS As Integer, startPosition As Double, startSpeed As Double, targetPosition As Double,
                        speed As Double, accel As Double, decel As Double)
            _startTimeMS = startTimeMS
            _startPosition = startPosition
            _targetPosition = targetPosition
            _accel = accel

            Dim time As Integer = startTimeMS
            Dim position As Double = startPosition
            Dim velocity As Double = startSpeed
            Dim direction As Integer = Math.Sign(targetPosition - position)
            If velocity <> 0 AndAlso (direction * velocity <= 0 OrElse RampDistance(velocity, 0, decel) > Math.Abs(targetPosition - position)) Then
                _stopRamp = New RampSimulation With {.StartingPosition = position, .StartingSpeed = velocity, .StartingTimeMS = time, .TargetSpeed = 0, .Accel = decel}
                time = NextMillisecond(_stopRamp.GetEndTimeMS())
                position = _stopRamp.GetPositionAtMillisecond(time)
                velocity = 0
                direction = Math.Sign(targetPosition - position)
            End If

            Dim distance As Double = Math.Abs(targetPosition - position)
            Dim initialSpeed As Double = Math.Abs(velocity)
            Dim cruise As Double = Math.Abs(speed)
            If initialSpeed <= cruise AndAlso RampDistance(initialSpeed, cruise, accel) + RampDistance(cruise, 0, decel) > distance Then
                ' Vee: the peak speed whose speed-up and stop together cover the distance.
                cruise = Math.Sqrt((distance + initialSpeed * initialSpeed / (2 * accel)) / (1 / (2 * accel) + 1 / (2 * decel)))
            End If

            _accelRamp = New RampSimulation With {.StartingPosition = position, .StartingSpeed = direction * initialSpeed, .StartingTimeMS = time,
                                                  .TargetSpeed = direction * cruise, .Accel = If(initialSpeed <= cruise, accel, decel)}
            time = NextMillisecond(_accelRamp.GetEndTimeMS())
            position = _accelRamp.GetPositionAtMillisecond(time)

            Dim decelStartPosition As Double = targetPosition - direction * RampDistance(cruise, 0, decel)
            If direction * (decelStartPosition - position) > 0 Then
                _constantSpeed = New ConstantSpeedSimulation With {.StartingPosition = position, .EndingPosition = decelStartPosition, .StartingTimeMS = time, .Speed = cruise}
            Else
                _constantSpeed = New ZeroConstantSpeedSimulation(position) With {.StartingTimeMS = time}
            End If
            time = NextMillisecond(_constantSpeed.GetEndTimeMS())
            position = _constantSpeed.GetPositionAtMillisecond(time)

            ' The parts start on whole milliseconds, so the stop begins a little off its ideal
            ' position; its deceleration is matched to the distance left so it ends on the target.
            Dim remaining As Double = direction * (targetPosition - position)
            If remaining > 0 And cruise > 0 Then decel = cruise * cruise / (2 * remaining)
            _decelRamp = New RampSimulation With {.StartingPosition = position, .StartingSpeed = direction * cruise, .StartingTimeMS = time, .TargetSpeed = 0, .Accel = decel}
        End Sub

        Private Shared Function RampDistance(fromSpeed As Double, toSpeed As Double, accel As Double) As Double
            If fromSpeed = toSpeed Then Return 0
            Return Math.Abs(fromSpeed * fromSpeed - toSpeed * toSpeed) / (2 * Math.Abs(accel))
        End Function

        Private Shared Function NextMillisecond(millisecond As Integer) As Integer
            Return If(millisecond >= Integer.MaxValue, Integer.MaxValue, millisecond + 1)
        End Function

        ''' <summary>
        ''' The acceleration the move was built with; a soft stop from this move slows down with it.
        ''' </summary>
        Public ReadOnly Property Accel As Double Implements ITrajectorySimulation.Accel
            Get
                Return _accel
            End Get
        End Property

        Public Function GetPositionAtMillisecond(i As Integer) As Double Implements ITrajectorySimulation.GetPositionAtMillisecond
            If i >= GetEndTimeMS() Then Return _targetPosition
            If i <= _startTimeMS Then Return _startPosition
            If i < _accelRamp.StartingTimeMS Then Return _stopRamp.GetPositionAtMillisecond(i)
            If i < _constantSpeed.StartingTimeMS Then Return _accelRamp.GetPositionAtMillisecond(i)
            If i < _decelRamp.StartingTimeMS Then Return _constantSpeed.GetPositionAtMillisecond(i)
            Return _decelRamp.GetPositionAtMillisecond(i)
        End Function

        Public Function GetVelocityAtMillisecond(i As Integer) As Double Implements ITrajectorySimulation.GetVelocityAtMillisecond
            If i >= GetEndTimeMS() Then Return 0
            If i < _accelRamp.StartingTimeMS Then
                Return If(_stopRamp Is Nothing, _accelRamp.StartingSpeed, _stopRamp.GetVelocityAtMillisecond(i))
            End If
            If i < _constantSpeed.StartingTimeMS Then Return _accelRamp.GetVelocityAtMillisecond(i)
            If i < _decelRamp.StartingTimeMS Then Return _constantSpeed.GetVelocityAtMillisecond(i)
            Return _decelRamp.GetVelocityAtMillisecond(i)
        End Function

        Public Function GetEndTimeMS() As Integer Implements ITrajectorySimulation.GetEndTimeMS
            Return _decelRamp.GetEndTimeMS()
        End Function

        Public Function GetDecelStartPosition() As Double Implements ITrajectorySimulation.GetDecelStartPosition
            Return _decelRamp.StartingPosition
        End Function

        Public Function GetDecelStartTimeMS() As Integer Implements ITrajectorySimulation.GetDecelStartTimeMS
            Return _decelRamp.StartingTimeMS
        End Function

        Public Function IsVeeTrajectory() As Boolean Implements ITrajectorySimulation.IsVeeTrajectory
            Return TypeOf _constantSpeed Is ZeroConstantSpeedSimulation
        End Function

        Public Function IsMovingForward() As Boolean Implements ITrajectorySimulation.IsMovingForward
            Return _targetPosition > _startPosition
        End Function

        Public Function GetConstantSpeedTravelDistance() As Double Implements ITrajectorySimulation.GetConstantSpeedTravelDistance
            Return _constantSpeed.GetTotalDistance()
        End Function

        Public Function GetConstantSpeedStartTimeMS() As Integer Implements ITrajectorySimulation.GetConstantSpeedStartTimeMS
            Return _constantSpeed.StartingTimeMS
        End Function

        Public Function GetConstantSpeedStartPosition() As Double Implements ITrajectorySimulation.GetConstantSpeedStartPosition
            Return _constantSpeed.StartingPosition
        End Function

        ''' <summary>
        ''' Collects a move's values; each setter returns the builder so calls can be chained.
        ''' </summary>
        Public Class Builder
            Private _previousTrajectory As ITrajectorySimulation
            Private _startTimeMS As Integer
            Private _startPosition As Double
            Private _targetPosition As Double
            Private _speed As Double
            Private _accel As Double
            Private _decel As Double

            Public ReadOnly Property Speed As Double
                Get
                    Return _speed
                End Get
            End Property

            Public ReadOnly Property TargetPosition As Double
                Get
                    Return _targetPosition
                End Get
            End Property

            ''' <summary>
            ''' The move starts with this trajectory's speed at the start time. Its acceleration is
            ''' used when none is set (a load without acceleration).
            ''' </summary>
            Public Function SetPreviousTrajectory(previousTrajectory As ITrajectorySimulation) As Builder
                _previousTrajectory = previousTrajectory
                Return Me
            End Function

            Public Function SetStartTimeMS(startTimeMS As Integer) As Builder
                _startTimeMS = startTimeMS
                Return Me
            End Function

            Public Function SetStartPosition(startPosition As Double) As Builder
                _startPosition = startPosition
                Return Me
            End Function

            Public Function SetTargetPosition(targetPosition As Double) As Builder
                _targetPosition = targetPosition
                Return Me
            End Function

            Public Function SetSpeed(speed As Double) As Builder
                _speed = speed
                Return Me
            End Function

            Public Function SetAccel(accel As Double) As Builder
                _accel = accel
                Return Me
            End Function

            ''' <summary>
            ''' Without a deceleration the move stops with its acceleration.
            ''' </summary>
            Public Function SetDecel(decel As Double) As Builder
                _decel = decel
                Return Me
            End Function

            Public Function Build() As TrajectorySimulation
                Dim startSpeed As Double = 0
                Dim accel As Double = _accel
                If _previousTrajectory IsNot Nothing Then
                    startSpeed = _previousTrajectory.GetVelocityAtMillisecond(_startTimeMS)
                    If accel <= 0 Then accel = _previousTrajectory.Accel
                End If
                Dim decel As Double = If(_decel > 0, _decel, accel)
                Return New TrajectorySimulation(_startTimeMS, _startPosition, startSpeed, _targetPosition, _speed, accel, decel)
            End Function
        End Class
    End Class
End Namespace
