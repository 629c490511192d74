#Region "Option Statements"

Option Explicit On

#End Region

#Region "Imports Statements"

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkCore.Stagehand
Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

#End Region

Namespace ViewModels.Movements

    ''' <summary>
    ''' View model for temporary motor move component.
    ''' </summary>
    Public Class TemporaryMotorMovementVM : Inherits MovementVM

#Region "Member Variables"

        Private ReadOnly _motorMove As MotorMovement
        Private ReadOnly _backingMotorMoveVm As MotorMovementVM
        Private ReadOnly _backingStagehandVm As MotorVM
        Private _trajectoryGraph As TrajectoryGraph
        Private _accel As Double
        Private _decel As Double
        Private _speed As Double
        Private _position As Spike
        Private _displayPosition As String
        Private _displayUnits As Boolean = False
        Private _ActionLabel As String
        Private _DirectionLabel As String
        Private _DirectionColor As String

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Initializes view model for motor move.
        ''' </summary>
        ''' <param name="motorMove">Motor move which view model represents.</param>
        Public Sub New(ByVal motorMove As MotorMovement, ByVal motorMoveVm As MotorMovementVM, ByVal authProvider As IAuthorizationProvider)

            MyBase.New(motorMove, authProvider)

            _backingMotorMoveVm = motorMoveVm
            _motorMove = motorMove
            _backingStagehandVm = New MotorVM(motorMove.Motor, Nothing, Nothing)

            _position = motorMove.Position
            ' For example, 1234.5 becomes "1,234.50" and 0.5 becomes "0.50". Separators follow the
            ' current culture.
            _displayPosition = Format(motorMove.Position.Value, "###,###,###,##0.00")
            _accel = motorMove.Accel
            _speed = motorMove.Speed
            _decel = motorMove.Decel

            ' Keeps the displayed position and the graph in step with edits made to the spike
            ' itself. The Position setter moves this handler to the new spike.
            PropertyChangedEventManager.AddHandler(_position, AddressOf SpikePropertyChanged, String.Empty)

            ' The graph is drawn from GetPreviousPosition to the target, with the motor's maximum
            ' speed passed alongside.
            _trajectoryGraph = New TrajectoryGraph(_motorMove.GetPreviousPosition(), Position.Value, Speed, Accel, Decel, _motorMove.Motor.Speed.Max)

        End Sub

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property BackingStagehandVm() As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        Public ReadOnly Property BackingMotorVm() As MotorVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        ''' <summary>
        ''' Returns a boolean indicating whether this motor move is in a motor group
        ''' </summary>
        Public ReadOnly Property IsAGroup() As Boolean
            Get
                ' This throws if no MotorMovementVM was passed to the constructor.
                Return _backingMotorMoveVm.HasParent
            End Get
        End Property

        ''' <summary>
        ''' Returns a boolean indicating whether this motor move can copy to a group, ungroup or go nothing
        ''' </summary>
        Public ReadOnly Property CanCopyToGroup() As Visibility
            Get
                If (IsAGroup) Then Return Visibility.Visible
                Return Visibility.Collapsed
            End Get
        End Property

        ''' <summary>
        ''' Returns parent ID.
        ''' </summary>
        Public ReadOnly Property ParentId() As Double
            Get
                Return Me.BackingMovement.Parent.ID
            End Get
        End Property

        ''' <summary>
        ''' Returns trajectory graph.
        ''' </summary>
        Public ReadOnly Property TrajectoryGraph() As TrajectoryGraph
            Get
                Return _trajectoryGraph
            End Get
        End Property

#Region "Time, Ramp Time, and Decel Ramp Time"

        ''' <summary>
        ''' Returns/sets time motor will take to complete move (based on current position).
        ''' </summary>
        Public Overloads Property TotalTime() As Double
            Get

                'return 0 if speed, accel, or decel is zero
                If (Doubles.AreEqual(Me.Speed, 0.0, 0.001) Or
                    Doubles.AreEqual(Me.Accel, 0.0, 0.001) Or
                    Doubles.AreEqual(Me.Decel, 0.0, 0.001)) Then Return 0

                'calculate total running time
                Dim currentPosition As Double = _motorMove.GetPreviousPosition()
                ' This is reached only when speed, accel and decel are all at least 0.001 away
                ' from zero.
                Dim totalRunningTime As Double = _motorMove.CalculateTotalRunningTime(currentPosition, Me.Position.Value, Me.Speed, Me.Accel, Me.Decel)

                Return totalRunningTime

            End Get
            Set(ByVal value As Double)

                'calculate speed for specified time value
                Dim speedForTimeValue = TrajectoryCalculation.CalculateSpeedFromTimeValues(_motorMove.GetTravelDistance(Me.Position.Value), value, Me.RampTime, Me.DecelRampTime)

                'calculate accel for speed (specified time value)
                Dim newAccel As Double = TrajectoryCalculation.CalculateAcceleration(Me.RampTime, speedForTimeValue)
                ' The current ramp times are kept. Speed is solved for the requested time, and the
                ' rates are derived from it.
                Dim newDecel As Double = TrajectoryCalculation.CalculateAcceleration(Me.DecelRampTime, speedForTimeValue)

                ' Speed is set first, and it may be clamped by BoundToValidSpeed. The resulting
                ' total time can therefore differ from the value written. Decel is set last: on
                ' hardware without asymmetric acceleration, the Accel setter copies accel into
                ' decel, and this later write replaces that copy.
                Me.Speed = speedForTimeValue
                Me.Accel = newAccel
                Me.Decel = newDecel

                'notify that speed, accel, and decel have changed
                NotifyTrajectoryChanged(Me.Speed, Me.Accel, Me.Decel)

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for time motor will take to complete move (based on current position).
        ''' </summary>
        Public Property DisplayTotalTime() As String
            Get
                Return Format(Me.TotalTime, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim time As Double
                ' Text that neither parses as a double (current culture) nor solves as an equation
                ' is dropped without error or notification. The same rule applies to every Display
                ' setter below.
                If Double.TryParse(value, time) = False Then

                    'if string was not a double, try to solve it as an equation
                    time = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(time) Then Exit Property

                End If

                Me.TotalTime = time

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets ramp time for speed movement.
        ''' </summary>
        Public Property RampTime() As Double
            Get
                ' Ramp times are not stored. They are recomputed from speed and rates on every
                ' read, so setting a ramp time means changing the rates.
                Return TrajectoryCalculation.CalculateRampTime(Speed, Accel, 0)
            End Get
            Set(ByVal value As Double)
                SetRampTimes(value, Me.DecelRampTime)
                ' SetRampTimes runs first with the old decel ramp time. On hardware without
                ' asymmetric acceleration, the decel ramp is then set to match, which runs
                ' SetRampTimes a second time.
                If (Not _motorMove.Motor.HardwareInfo.SupportsAsymmetricAcceleration) Then Me.DecelRampTime = value
            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for ramp time for speed movement.
        ''' </summary>
        Public Property DisplayRampTime() As String
            Get
                Return Format(Me.RampTime, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim time As Double
                If Double.TryParse(value, time) = False Then

                    'if string was not a double, try to solve it as an equation
                    time = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(time) Then Exit Property

                End If

                Me.RampTime = time

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets decel time for speed movement.
        ''' </summary>
        Public Property DecelRampTime() As Double
            Get
                Return TrajectoryCalculation.CalculateRampTime(0, Decel, Speed)
            End Get
            Set(value As Double)
                ' The current accel ramp time is kept.
                SetRampTimes(Me.RampTime, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for decel time for speed movement.
        ''' </summary>
        Public Property DisplayDecelRampTime() As String
            Get
                Return Format(Me.DecelRampTime, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim time As Double
                If Double.TryParse(value, time) = False Then

                    'if string was not a double, try to solve it as an equation
                    time = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(time) Then Exit Property

                End If

                Me.DecelRampTime = time

            End Set
        End Property

#End Region

#Region "Acceleration, Speed, and Deceleration"

        ''' <summary>
        ''' Returns/Set acceleration rate.
        ''' </summary>
        Public Property Accel() As Double
            Get
                Return _accel
            End Get
            Set(ByVal value As Double)

                'ramp time cannot exceed (distance / 2 * speed)
                _accel = _motorMove.BoundToValidAccel(value)

                ' Without asymmetric acceleration, decel always mirrors accel. The field is
                ' written directly because _accel has already been bounded.
                If (Not _motorMove.Motor.HardwareInfo.SupportsAsymmetricAcceleration) Then _decel = _accel

                'calculate ramp distance and ramp time
                NotifyTrajectoryChanged(Me.Speed, _accel, Me.Decel)

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for acceleration rate.
        ''' </summary>
        Public Property DisplayAccel() As String
            Get
                Return Format(_accel, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim newAccel As Double
                If Double.TryParse(value, newAccel) = False Then

                    'if string was not a double, try to solve it as an equation
                    newAccel = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(newAccel) Then Exit Property

                End If

                Me.Accel = newAccel

            End Set
        End Property

        ''' <summary>
        ''' Returns/Set deceleration rate.
        ''' </summary> 
        Public Property Decel() As Double
            Get
                Return _decel
            End Get
            Set(ByVal value As Double)

                'ramp time cannot exceed (distance / 2 * speed)
                _decel = _motorMove.BoundToValidAccel(value)

                'calculate ramp distance and ramp time
                NotifyTrajectoryChanged(Me.Speed, Me.Accel, _decel)

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for deceleration rate.
        ''' </summary>
        Public Property DisplayDecel() As String
            Get
                Return Format(_decel, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim newDecel As Double
                If Double.TryParse(value, newDecel) = False Then

                    'if string was not a double, try to solve it as an equation
                    newDecel = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(newDecel) Then Exit Property

                End If

                Me.Decel = newDecel

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets speed.
        ''' </summary> 
        Public Property Speed() As Double
            Get
                Return _speed
            End Get
            Set(ByVal value As Double)

                'ensures speed in proper bounds
                _speed = _motorMove.BoundToValidSpeed(value)

                'notify that speed has changed
                NotifyTrajectoryChanged(_speed, Me.Accel, Me.Decel)

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for speed.
        ''' </summary>
        Public Property DisplaySpeed() As String
            Get
                Return Format(_speed, "###,###,###,##0.00")
            End Get
            Set(ByVal value As String)

                Dim newSpeed As Double
                If Double.TryParse(value, newSpeed) = False Then

                    'if string was not a double, try to solve it as an equation
                    newSpeed = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(newSpeed) Then Exit Property

                End If

                Me.Speed = newSpeed

            End Set
        End Property

#End Region

#Region "Position"

        ''' <summary>
        ''' Returns number of revolutions or cycles to elapse before next movement.
        ''' </summary>
        Public Overloads Property Position() As Spike
            Get
                ' Reads go through GetValidPosition, so the value used for time and the graph can
                ' differ from the stored spike.
                Return _motorMove.GetValidPosition(_position)
            End Get
            Set(ByVal value As Spike)

                ' The handler must be removed before _position is reassigned, otherwise the old
                ' spike keeps raising SpikePropertyChanged.
                PropertyChangedEventManager.RemoveHandler(_position, AddressOf SpikePropertyChanged, String.Empty)
                _position = value
                PropertyChangedEventManager.AddHandler(_position, AddressOf SpikePropertyChanged, String.Empty)

                ' The display shows the spike's name. DisplayPosition's setter replaces this with
                ' the formatted number right after.
                _displayPosition = value.Name

                'position has changed - update other properties that depend on it
                NotifyPropertyChanged("Position")
                NotifyPropertyChanged("DisplayPosition")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("DisplayTotalTime")
                NotifyPropertyChanged("RampTime")
                NotifyPropertyChanged("DisplayRampTime")

                _trajectoryGraph.DrawGraph(_motorMove.GetPreviousPosition(), Position.Value, Speed, Accel, Decel, _motorMove.Motor.Speed.Max)

            End Set
        End Property

        ''' <summary>
        ''' Returns/sets formatted string for number of revolutions or cycles to elapse before next movement.
        ''' </summary>
        Public Property DisplayPosition() As String
            Get
                Return _displayPosition
            End Get
            Set(ByVal value As String)

                Dim pos As Double
                If Double.TryParse(value, pos) = False Then

                    'if string was not a double, try to solve it as an equation
                    pos = EquationSolver.EquationSolver.Solve(value)

                    'if specified value is not a double and not an equation, invalid input, so return
                    If Double.IsNaN(pos) Then Exit Property

                End If

                'if position is less than min, set to min
                pos = If(pos < BackingMotorVm.BackingMotor.Position.MinReverse, BackingMotorVm.BackingMotor.Position.MinReverse, pos)

                'if position is more than max, set to max
                pos = If(pos > BackingMotorVm.BackingMotor.Position.MaxForward, BackingMotorVm.BackingMotor.Position.MaxForward, pos)

                ' pos has been clamped to MinReverse..MaxForward. For example, with MaxForward at
                ' 100, entering 150 creates a spike at 100 and displays "100.00". A new unnamed
                ' spike always replaces the current one here.
                Me.Position = New Spike(pos)

                'format position
                _displayPosition = Format(pos, "###,###,###,##0.00")
                NotifyPropertyChanged("DisplayPosition")

            End Set
        End Property

#End Region

#Region "DisplayUnits"

        ''' <summary>
        ''' Returns visibility for engineering units.
        ''' </summary>
        Public ReadOnly Property EngineeringUnitsVisible() As Visibility
            Get
                ' Exactly one unit set is visible: False shows engineering units and True shows
                ' time units.
                If _displayUnits Then Return Visibility.Collapsed
                Return Visibility.Visible
            End Get
        End Property

        ''' <summary>
        ''' Returns visibility for time units.
        ''' </summary>
        Public ReadOnly Property TimeUnitsVisible() As Visibility
            Get
                If _displayUnits Then Return Visibility.Visible
                Return Visibility.Collapsed
            End Get
        End Property

        ''' <summary>
        ''' Returns/sets flag to display engineering or time units.
        ''' </summary>
        Public Property DisplayUnits() As Boolean
            Get
                Return _displayUnits
            End Get
            Set(ByVal value As Boolean)
                If _displayUnits = value Then Return
                _displayUnits = value
                NotifyPropertyChanged("DisplayUnits")
                NotifyPropertyChanged("EngineeringUnitsVisible")
                NotifyPropertyChanged("TimeUnitsVisible")
                ' FindResource throws if the brush resource key is missing from the application
                ' resources.
                UpdateGraphColor()
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Adjusts graph color based on which units have been selected.
        ''' </summary>
        Private Sub UpdateGraphColor()
            Dim color As Media.Brush

            If _displayUnits Then
                color = CType(System.Windows.Application.Current.FindResource("TimeUnitsBackgroundBrush"), Media.Brush)
            Else
                color = CType(System.Windows.Application.Current.FindResource("SpeedUnitsBackgroundBrush"), Media.Brush)
            End If

            TrajectoryGraph.GraphColor = color
        End Sub

        ''' <summary>
        ''' Old information: Gets the pos.symbol from the movement's motor.
        ''' </summary>
        Public ReadOnly Property PosSymbol() As String
            Get
                Return _motorMove.Motor.Position.Symbol
            End Get
        End Property

        Public Overrides ReadOnly Property ActionLabel As String
            Get
                Return _ActionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionLabel As String
            Get
                Return _DirectionLabel
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionColor As String
            Get
                Return _DirectionColor
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the movement allows editing deceleration.
        ''' </summary>
        Public ReadOnly Property DecelerationEnabled() As Boolean
            Get
                ' Simulated motors decide by their simulated hardware version, and HardwareInfo is
                ' not consulted.
                If (_backingStagehandVm.BackingMotor.Connection.Status = ConnectionState.Simulated) Then
                    Return (_backingStagehandVm.BackingMotor.SimulatingHardwareVersion = StagehandHardware.StagehandHardwareInfo.ASYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION)
                ElseIf (_backingStagehandVm.BackingStagehand.HardwareInfo.SupportsAsymmetricAcceleration) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Sets acceleration, speed, and deceleration for the specified ramp times.
        ''' </summary>
        ''' <param name="accelRamp">Accel ramp time.</param>
        ''' <param name="decelRamp">Decel ramp time.</param>
        Private Sub SetRampTimes(ByVal accelRamp As Double, ByVal decelRamp As Double)

            ' Starts from the current speed and derives the rates needed to reach it within the
            ' requested ramp times.
            Dim newSpeed = Me.Speed
            Dim newAccel = TrajectoryCalculation.CalculateAcceleration(accelRamp, newSpeed)
            Dim newDecel = TrajectoryCalculation.CalculateAcceleration(decelRamp, newSpeed)

            'calculate travel distance for accel ramp
            Dim accelDistance As Double = TrajectoryCalculation.CalculateRampDistance(newSpeed, newAccel, 0)

            'calculate travel distance for decel ramp
            Dim decelDistance As Double = TrajectoryCalculation.CalculateRampDistance(0, newDecel, newSpeed)

            'if total travel distance is greater than total distance, reduce speed (or lengthen total time)
            If Doubles.IsGreaterThan(_motorMove.GetTravelDistance(Position.Value), accelDistance + decelDistance, 0.01) Then
                ' This runs when the travel distance exceeds the distance both ramps cover by more
                ' than 0.01. Speed is then re-solved so the move keeps its current total time with
                ' the new ramp times. Me.TotalTime must be read here, before the setters below
                ' change speed and rates.
                newSpeed = CType(TrajectoryCalculation.CalculateSpeedFromTimeValues(_motorMove.GetTravelDistance(Position.Value), Me.TotalTime, accelRamp, decelRamp), Double)
                newAccel = TrajectoryCalculation.CalculateAcceleration(accelRamp, newSpeed)
                newDecel = TrajectoryCalculation.CalculateAcceleration(decelRamp, newSpeed)
            End If

            ' Every setter bounds its value and redraws the graph. Keep Decel after Accel, because
            ' the Accel setter overwrites decel on symmetric hardware.
            Me.Speed = newSpeed
            Me.Accel = newAccel
            Me.Decel = newDecel

            'speed is set; notify that trajectory has changed
            NotifyTrajectoryChanged(Me.Speed, Me.Accel, Me.Decel)

        End Sub


        ''' <summary>
        ''' NotifyTrajectoryChanged used to redraw the velocity profile graph 
        ''' </summary>
        ''' <param name="spd">New speed value.</param>
        ''' <param name="acl">New acceleration value.</param>
        ''' <param name="dcl">New deceleration value.</param>
        Private Sub NotifyTrajectoryChanged(spd As Double, acl As Double, dcl As Double)
            ' The graph uses the passed values, not the fields. Every trajectory field and its
            ' display string is then notified.
            _trajectoryGraph.DrawGraph(_motorMove.GetPreviousPosition(), Position.Value, spd, acl, dcl, _motorMove.Motor.Speed.Max)
            NotifyPropertyChanged("Speed")
            NotifyPropertyChanged("DisplaySpeed")
            NotifyPropertyChanged("Accel")
            NotifyPropertyChanged("DisplayAccel")
            NotifyPropertyChanged("Decel")
            NotifyPropertyChanged("DisplayDecel")
            NotifyPropertyChanged("RampTime")
            NotifyPropertyChanged("DisplayRampTime")
            NotifyPropertyChanged("DecelRampTime")
            NotifyPropertyChanged("DisplayDecelRampTime")
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("DisplayTotalTime")
        End Sub

        ''' <summary>
        ''' Position is notified on any spike property change. The trajectory is refreshed only on
        ''' "Value", and the display text only on "Name".
        ''' </summary>
        Private Sub SpikePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

            'position has changed
            NotifyPropertyChanged("Position")

            'if value has changed, recalculate trajectory
            If e.PropertyName = "Value" Then
                NotifyTrajectoryChanged(Me.Speed, Me.Accel, Me.Decel)
                _trajectoryGraph.DrawGraph(_motorMove.GetPreviousPosition(), Position.Value, Speed, Accel, Decel, _motorMove.Motor.Speed.Max)
            End If

            'if name has changed, update displayed position
            If e.PropertyName = "Name" Then
                _displayPosition = CType(sender, Spike).Name
                ' An empty name falls back to the value, so an unnamed spike at 2500 shows
                ' "2,500.00".
                _displayPosition = If(_displayPosition = "", Format(CType(sender, Spike).Value, "###,###,###,##0.00"), _displayPosition)
                NotifyPropertyChanged("DisplayPosition")
            End If

        End Sub

#End Region

    End Class

End Namespace
