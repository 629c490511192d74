' Keeps a working copy of one motor movement's target spike, speed, acceleration and deceleration
' apart from the backing MotorMovement, until SaveChanges writes it back or CancelChanges reloads
' it. Edits come in as numbers, as text that is parsed or solved as an equation, or as ramp and
' total times. Times are converted into speed and acceleration values, and all motion values end
' in the Speed, Accel and Decel setters, which clamp through the backing movement. UpdateTimes
' then recomputes the derived times, and NotifyTrajectoryChanged redraws the trajectory graph and
' raises notifications for every dependent property. The constructor must seed the private fields
' and build the graph model before Position is first set, because setting Position both
' recalculates and redraws. The small command classes at the end hold the editor and forward spike
' add, delete, selection and cancel actions to it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands
Imports ZENLETIX.Logging

Namespace ViewModels.Movements

    Public Class MotorMovementEditorVM
        Inherits MovementEditorVM

        ''' <summary>
        ''' The movement under edit. It is read for limits, the previous position, travel distance
        ''' and abort values, and only SaveChanges writes to it.
        ''' </summary>
        Private ReadOnly _backingMotorMovement As SpikemarkCore.Movements.MotorMovement

#Region "Commands"

        ''' <summary>
        ''' Adds a spike named "New Spike" with a NaN value to the motor's spike list through
        ''' BackingMotorVm; Position stays as it is.
        ''' </summary>
        Public ReadOnly Property AddSpikeCmd As ICommand = New AddSpikeCommand(Me)

        Public ReadOnly Property CancelMovementChangesCmd As ICommand = New CancelMovementChangesCommand(Me)

        ''' <summary>
        ''' Assigned only in the two-argument constructor, because it needs the playback manager.
        ''' </summary>
        Public Overrides ReadOnly Property AnalyzeMovementCmd As System.Windows.Input.ICommand

        ''' <summary>
        ''' Unlike the other commands here, it is built without a reference to this editor.
        ''' </summary>
        Public Overrides ReadOnly Property CopyToGroupCmd As ICommand = New CueCommands.CopyToGroupCommand

        Public ReadOnly Property DeleteSpikeCmd As ICommand = New DeleteSpikeThruMovementVMCommand(Me)

        ''' <summary>
        ''' Choosing a spike in a list replaces Position with it, which recalculates the times and
        ''' redraws the graph.
        ''' </summary>
        Public ReadOnly Property SpikeSelectionChangedCmd As ICommand = New SpikeSelectionChangedCommand(Me)

#End Region

        Public Overrides ReadOnly Property WindowTitle As String = "Motor Movement Editor"

        ''' <summary>
        ''' Created in the constructor before the graph model, because the model takes its initial
        ''' width and height from it.
        ''' </summary>
        Public Property TrajectoryGraphControlVM As TrajectoryGraph.TrajectoryGraphControlVM

        ''' <summary>
        ''' No backing movement, motor view model or graph model is set here, so members that read
        ''' them need an instance made by the other constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Sub New(motorMovementVM As MotorMovementVM, pbManager As SpikemarkCore.IPlaybackManager)
            MyBase.New(motorMovementVM)
            ' Assigns the hidden backing field of the read-only auto-property
            ' BackingMotorMovementVM.
            _BackingMotorMovementVM = motorMovementVM
            _backingMotorMovement = motorMovementVM.BackingMotorMovement
            _backingStagehandVm = New ViewModels.Stagehands.MotorVM(_backingMotorMovement.Motor)
            ' Fields are set directly instead of through the setters, because the setters call
            ' UpdateTimes and DrawGraph, and both read Position and the graph model, which do not
            ' exist yet.
            _accel = _backingMotorMovement.Acceleration
            _speed = _backingMotorMovement.Speed
            _decel = _backingMotorMovement.Deceleration

            Me._AnalyzeMovementCmd = New CueCommands.AnalyzeMovementCommand(pbManager)
            TrajectoryGraphControlVM = New TrajectoryGraph.TrajectoryGraphControlVM()
            ' The argument order used here is repeated in the Position setter and in
            ' NotifyTrajectoryChanged: start at the previous position, target value, speed, accel,
            ' decel, the motor's maximum speed, graph size, then the abort time and speed at the
            ' target.
            Me._trajectoryGraphModel = New TrajectoryGraph.TrajectoryGraphModel(_backingMotorMovement.GetPreviousPosition(), _backingMotorMovement.Position.Value, Speed, Accel, Decel, _backingMotorMovement.Motor.Speed.Max, TrajectoryGraphControlVM.GraphWidth, TrajectoryGraphControlVM.GraphHeight, Me._backingMotorMovement.SLZAbortTimeMS(_backingMotorMovement.Position.Value, Me._speed, Me._accel, Me._decel), Me._backingMotorMovement.GetSLZAbortSpeed(_backingMotorMovement.Position.Value))
            TrajectoryGraphControlVM.AddTrajectory(TrajectoryGraphModel, True, True, True)
            ' Only width changes are forwarded, so the model's height stays at the value it was
            ' given here.
            AddHandler TrajectoryGraphControlVM.PropertyChanged, AddressOf HandleTrajectoryGraphControlVMPropertyChanged

            ' Setting Position subscribes to the spike's changes, fills the display text and draws
            ' the graph again with the seeded values.
            Position = _backingMotorMovement.Position
            UpdateTimes()
        End Sub

        Private Sub HandleTrajectoryGraphControlVMPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "GraphWidth" Then
                TrajectoryGraphModel.GraphWidth = TrajectoryGraphControlVM.GraphWidth
            End If
        End Sub

        ''' <summary>
        ''' Clamped by the backing movement. On hardware without asymmetric acceleration,
        ''' deceleration is forced to the same value so both ramps stay equal.
        ''' </summary>
        Public Property Accel As Double
            Get
                Return _accel
            End Get
            Set(value As Double)
                _accel = _backingMotorMovement.BoundToValidAccel(value)
                If Not _backingMotorMovement.Motor.HardwareInfo.SupportsAsymmetricAcceleration Then
                    _decel = _accel
                End If
                UpdateTimes()
                NotifyPropertyChanged("Accel")
                NotifyTrajectoryChanged(Speed, _accel, Decel)
                NotifyPropertyChanged(DisplayAccel)
            End Set
        End Property
        Private _accel As Double

        ''' <summary>
        ''' Returns the same object as BackingStagehandVm, typed as MotorVM so spike and position
        ''' members can be reached.
        ''' </summary>
        Public ReadOnly Property BackingMotorVm As ViewModels.Stagehands.MotorVM
            Get
                Return _backingStagehandVm
            End Get
        End Property
        Private ReadOnly _backingStagehandVm As ViewModels.Stagehands.MotorVM

        Public Overrides ReadOnly Property BackingStagehandVm As ViewModels.Stagehands.StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        Public ReadOnly Property BackingMovement As SpikemarkCore.Movements.MotorMovement
            Get
                Return _backingMotorMovement
            End Get
        End Property

        Public ReadOnly Property BackingMotorMovementVM As MotorMovementVM

        ''' <summary>
        ''' Tests whether the movement's executor is a GroupMovement, while ShowCopyToGroupButton
        ''' tests the type of the movement view model instead.
        ''' </summary>
        Public ReadOnly Property CanCopyToGroup As System.Windows.Visibility
            Get
                Return If(Me.IsAGroup = True, Visibility.Visible, Visibility.Collapsed)
            End Get
        End Property

        ''' <summary>
        ''' The getter shows two decimals with thousands separators, for example 1234.5 as
        ''' "1,234.50", and Double.TryParse with the current culture reads that text back. Text that
        ''' is not a number is solved as an equation, and a NaN result leaves Accel unchanged. The
        ''' other Display properties below follow the same pattern.
        ''' </summary>
        Public Property DisplayAccel As String
            Get
                Return Format(_accel, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim accel As Double
                If Double.TryParse(value, accel) = False Then
                    accel = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(accel) Then GoTo ExitSimply
                End If
                Me.Accel = accel
ExitSimply:
            End Set
        End Property

        ''' <summary>
        ''' Uses the same acceleration bounds as Accel, but unlike Accel it never copies its value
        ''' to the other ramp.
        ''' </summary>
        Public Property Decel As Double
            Get
                Return _decel
            End Get
            Set(value As Double)
                _decel = _backingMotorMovement.BoundToValidAccel(value)
                UpdateTimes()
                NotifyPropertyChanged("Decel")
                NotifyTrajectoryChanged(Speed, Accel, _decel)
                NotifyPropertyChanged(DisplayDecel)
            End Set
        End Property
        Private _decel As Double

        ''' <summary>
        ''' While a simulated motor is connected, only the hardware version being simulated decides
        ''' this. Otherwise the stagehand's reported support for asymmetric acceleration decides it.
        ''' </summary>
        Public ReadOnly Property DecelerationEnabled As Boolean
            Get
                ' Both conditions must hold: a simulating motor that is not connected falls
                ' through to the stagehand's own hardware info.
                If _backingStagehandVm.BackingMotor.IsSimulating AndAlso _backingStagehandVm.BackingMotor.Connection.Status = SpikemarkCore.ConnectionState.Connected Then
                    Return _backingStagehandVm.BackingMotor.SimulatingHardwareVersion = SpikemarkCore.StagehandHardware.StagehandHardwareInfo.ASYMMETRIC_ACCEL_DECEL_HARDWARE_VERSION
                ElseIf _backingStagehandVm.BackingStagehand.HardwareInfo.SupportsAsymmetricAcceleration Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property


#Region "New Trajectory Classes"

        ''' <summary>
        ''' The setter stores nothing itself. SetRampTimes turns the time into new motion values,
        ''' and UpdateTimes then recomputes _decelRampTime from them, so after clamping the stored
        ''' time can differ from the one entered.
        ''' </summary>
        Public Property DecelRampTime As Double
            Get
                Return _decelRampTime
            End Get
            Set(value As Double)
                SetRampTimes(RampTime, value)
            End Set
        End Property
        Private _decelRampTime As Double = 0

        Public Property DisplayDecel As String
            Get
                Return Format(_decel, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim decel As Double
                If Double.TryParse(value, decel) = False Then
                    decel = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(decel) Then GoTo ExitSimply
                End If
                Me.Decel = decel
ExitSimply:
            End Set
        End Property

        Public Property DisplayDecelRampTime As String
            Get
                Return Format(DecelRampTime, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim decelRampTime As Double
                If Double.TryParse(value, decelRampTime) = False Then
                    decelRampTime = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(decelRampTime) Then GoTo ExitSimply
                End If
                Me.DecelRampTime = decelRampTime
ExitSimply:
            End Set
        End Property

        ''' <summary>
        ''' Parsed values are clamped to the motor's MinReverse..MaxForward range; with a range of 0
        ''' to 100, typing 150 yields a new unnamed spike at 100. That spike is not added to the
        ''' motor's spike list.
        ''' </summary>
        Public Property DisplayPosition As String
            Get
                Return _displayPosition
            End Get
            Set(value As String)
                Dim spikePosition As Double
                If Double.TryParse(value, spikePosition) = False Then
                    spikePosition = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(spikePosition) Then GoTo ExitSimply
                End If

                spikePosition = If(spikePosition < BackingMotorVm.BackingMotor.Position.MinReverse, BackingMotorVm.BackingMotor.Position.MinReverse, spikePosition)
                spikePosition = If(spikePosition > BackingMotorVm.BackingMotor.Position.MaxForward, BackingMotorVm.BackingMotor.Position.MaxForward, spikePosition)

                Me.Position = New SpikemarkCore.Spikes.Spike(spikePosition)
                ' The Position setter may already have shown the spike's name; this replaces it
                ' with the formatted clamped number.
                _displayPosition = Format(spikePosition, "###,###,###,##0.00")
                NotifyPropertyChanged("DisplayPosition")
ExitSimply:
            End Set
        End Property
        Private _displayPosition As String

        ''' <summary>
        ''' Edits the acceleration ramp time; a failed parse or a NaN equation result leaves it
        ''' unchanged.
        ''' </summary>
        Public Property DisplayRampTime As String
            Get
                Return Format(RampTime, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim rampTime As Double
                If Double.TryParse(value, rampTime) = False Then
                    rampTime = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(rampTime) Then GoTo ExitSimply
                End If
                Me.RampTime = rampTime
ExitSimply:
            End Set
        End Property

        Public Property DisplaySpeed As String
            Get
                Return Format(_speed, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim speed As Double
                If Double.TryParse(value, speed) = False Then
                    speed = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(speed) Then GoTo ExitSimply
                End If
                Me.Speed = speed
ExitSimply:
            End Set
        End Property

        ''' <summary>
        ''' Text is parsed or solved like the others, then handed to the TotalTime setter, which
        ''' turns it into speed, accel and decel.
        ''' </summary>
        Public Property DisplayTotalTime As String
            Get
                Return Format(TotalTime, "###,###,###,##0.00")
            End Get
            Set(value As String)
                Dim totalTime As Double
                If Double.TryParse(value, totalTime) = False Then
                    totalTime = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                    If Double.IsNaN(totalTime) Then GoTo ExitSimply
                End If
                Me.TotalTime = totalTime
ExitSimply:
            End Set
        End Property

        ''' <summary>
        ''' Written only by UpdateTimes; the TotalTime getter reports 0 instead whenever speed,
        ''' accel or decel is within 0.001 of zero.
        ''' </summary>
        Private _totalTime As Double = 0
        ''' <summary>
        ''' Only a real change reaches the base property and recolors the graph.
        ''' </summary>
        Public Overrides Property DisplayTimeUnits As Boolean
            Get
                Return _displayTimeUnits
            End Get
            Set(value As Boolean)
                If _displayTimeUnits <> value Then
                    MyBase.DisplayTimeUnits = value
                    UpdateGraphColor()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Moves the change subscription from the old spike to the new one, so edits to a spike no
        ''' longer held stop reaching this editor. The value must not be Nothing, because
        ''' UpdateTimes and the redraw read Position.Value.
        ''' </summary>
        Public Property Position As SpikemarkCore.Spikes.Spike
            Get
                Return _position
            End Get
            Set(value As SpikemarkCore.Spikes.Spike)
                If _position IsNot Nothing Then
                    RemoveHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                End If
                _position = value
                If _position IsNot Nothing Then
                    AddHandler _position.PropertyChanged, AddressOf SpikePropertyChanged
                    ' A named spike shows its name; an unnamed one shows its value, for example
                    ' 12.5 as "12.50".
                    If _position.Name <> "" Then
                        _displayPosition = _position.Name
                    Else
                        _displayPosition = Format(value.Value, "###,###,###,##0.00")
                    End If
                End If
                NotifyPropertyChanged("Position")
                NotifyPropertyChanged("DisplayPosition")
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("DisplayTotalTime")
                NotifyPropertyChanged("RampTime")
                NotifyPropertyChanged("DisplayRampTime")
                UpdateTimes()
                Me._trajectoryGraphModel.DrawGraph(Me._backingMotorMovement.GetPreviousPosition(), Me.Position.Value, Speed, Accel, Decel, Me._backingMotorMovement.Motor.Speed.Max, TrajectoryGraphControlVM.GraphWidth, TrajectoryGraphControlVM.GraphHeight, Me._backingMotorMovement.SLZAbortTimeMS(Me.Position.Value, Speed, Accel, Decel), Me._backingMotorMovement.GetSLZAbortSpeed(Me.Position.Value))
            End Set
        End Property
        Private _position As SpikemarkCore.Spikes.Spike

        Public ReadOnly Property PosSymbol As String
            Get
                Return _backingMotorMovement.Motor.Position.Symbol
            End Get
        End Property

        ''' <summary>
        ''' True when the movement runs under a GroupMovement executor; CanCopyToGroup reads it.
        ''' </summary>
        Public ReadOnly Property IsAGroup As Boolean
            Get
                Return TypeOf _backingMotorMovement.Executor Is SpikemarkCore.Movements.GroupMovement
            End Get
        End Property

        ''' <summary>
        ''' Written only by UpdateTimes, from the computed top speed and the current acceleration.
        ''' </summary>
        Private _acelRampTime As Double = 0
        ''' <summary>
        ''' Converts the new time through SetRampTimes while keeping the current deceleration ramp.
        ''' On symmetric hardware it then sets DecelRampTime too, which runs SetRampTimes a second
        ''' time with both ramps equal.
        ''' </summary>
        Public Property RampTime As Double
            Get
                Return _acelRampTime
            End Get
            Set(value As Double)
                SetRampTimes(value, DecelRampTime)
                If Not _backingMotorMovement.Motor.HardwareInfo.SupportsAsymmetricAcceleration Then DecelRampTime = value
            End Set
        End Property

        Public Property Speed As Double
            Get
                Return _speed
            End Get
            Set(value As Double)
                ' Clamped by the backing movement before anything is recalculated or redrawn.
                _speed = _backingMotorMovement.BoundToValidSpeed(value)
                UpdateTimes()
                NotifyPropertyChanged("Speed")
                NotifyTrajectoryChanged(_speed, Accel, Decel)
                NotifyPropertyChanged(DisplaySpeed)
            End Set
        End Property
        Private _speed As Double

        Public Property TotalTime As Double
            Get
                ' Or evaluates all three comparisons. A zero value would make ramp times
                ' meaningless, so 0 is reported.
                If Doubles.AreEqual(Speed, 0, 0.001) Or Doubles.AreEqual(Accel, 0, 0.001) Or Doubles.AreEqual(Decel, 0, 0.001) Then
                    Return 0
                Else
                    Return _totalTime
                End If
            End Get
            Set(value As Double)
                'recalculate values
                Dim speed = SpikemarkCore.TrajectoryCalculation.CalculateSpeedFromTimeValues(_backingMotorMovement.GetTravelDistance(Position.Value), value, RampTime, DecelRampTime)
                Dim accel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(RampTime, speed)
                Dim decel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(DecelRampTime, speed)
                Me.Speed = speed
                Me.Accel = accel
                Me.Decel = decel
                UpdateTimes()
                NotifyTrajectoryChanged(Me.Speed, Me.Accel, Me.Decel)
            End Set
        End Property

#End Region


        Public ReadOnly Property TrajectoryGraphModel As TrajectoryGraph.TrajectoryGraphModel
            Get
                Return _trajectoryGraphModel
            End Get
        End Property
        Private ReadOnly _trajectoryGraphModel As TrajectoryGraph.TrajectoryGraphModel



        Public Overrides ReadOnly Property ShowCopyToGroupButton As Visibility
            Get
                Return If(TypeOf Me.BackingMotorMovementVM Is SynchronousGroupChildMovementVM, Visibility.Visible, Visibility.Collapsed)
            End Get
        End Property

        Public Overrides ReadOnly Property ShowAnalyzeMovementButton As Visibility
            Get
                Return Visibility.Visible
            End Get
        End Property

        ''' <summary>
        ''' Previous values are captured before the write so the log can compare them. All seven
        ''' values are written back, but only position, speed, accel and decel changes larger than
        ''' 0.001 are logged.
        ''' </summary>
        Public Overrides Sub SaveChanges()
            Dim prevSpike As SpikemarkCore.Spikes.Spike = BackingMovement.Position
            Dim prevSpeed As Double = BackingMovement.Speed
            Dim prevAccel As Double = BackingMovement.Acceleration
            Dim prevDecel As Double = BackingMovement.Deceleration

            BackingMovement.Position = Position
            BackingMovement.AccelRampTime = RampTime
            BackingMovement.DecelRampTime = DecelRampTime
            BackingMovement.TotalTime = TotalTime
            BackingMovement.Speed = Speed
            BackingMovement.Acceleration = Accel
            BackingMovement.Deceleration = Decel

            '  Log changes
            If Doubles.AreNotEqual(prevSpike.Value, Position.Value, 0.001) Then
                ActivityLog.LogTrace(BackingMovement, String.Format("Changed Position from {0} {1} to {2} {3}",
                                                          prevSpike.Name,
                                                          prevSpike.Value,
                                                          BackingMovement.Position.Name,
                                                          BackingMovement.Position.Value))
            End If
            If Doubles.AreNotEqual(prevSpeed, Speed, 0.001) Then
                ActivityLog.LogTrace(BackingMovement, String.Format("Changed Speed from {0} to {1}", prevSpeed, Speed))
            End If
            If Doubles.AreNotEqual(prevAccel, Accel, 0.001) Then
                ActivityLog.LogTrace(BackingMovement, String.Format("Changed Accel from {0} to {1}", prevAccel, Accel))
            End If
            If Doubles.AreNotEqual(prevDecel, Decel, 0.001) Then
                ActivityLog.LogTrace(BackingMovement, String.Format("Changed Decel from {0} to {1}", prevDecel, Decel))
            End If
        End Sub

        ''' <summary>
        ''' Reloads in this order, and each setter recalculates and redraws. Decel comes last so it
        ''' overrides the copy that the Accel setter makes on symmetric hardware. The stored values
        ''' are clamped again on the way in.
        ''' </summary>
        Public Overrides Sub CancelChanges()
            Position = BackingMovement.Position
            Speed = BackingMovement.Speed
            Accel = BackingMovement.Acceleration
            Decel = BackingMovement.Deceleration
        End Sub

        Public Overrides Sub Delete()
        End Sub

        ''' <summary>
        ''' Each call builds a new control bound to this instance.
        ''' </summary>
        Public Overrides Function GetEditorControl() As ContentControl
            Dim ctrl As New Controls.CueList.MotorMovementEditorControl()
            ctrl.DataContext = Me
            Return ctrl
        End Function

        ''' <summary>
        ''' Takes explicit values so each setter can pass its freshly clamped field. Every numeric
        ''' and display property is notified, since a change to any one motion value shifts the ramp
        ''' and total times.
        ''' </summary>
        Private Sub NotifyTrajectoryChanged(spd As Double, acl As Double, dcl As Double)
            Me._trajectoryGraphModel.DrawGraph(Me._backingMotorMovement.GetPreviousPosition(), Me.Position.Value, spd, acl, dcl, Me._backingMotorMovement.Motor.Speed.Max, TrajectoryGraphControlVM.GraphWidth, TrajectoryGraphControlVM.GraphHeight, Me._backingMotorMovement.SLZAbortTimeMS(Me.Position.Value, spd, acl, dcl), Me._backingMotorMovement.GetSLZAbortSpeed(Me.Position.Value))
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
        ''' The local named preTime holds the previous position, which is where the move starts.
        ''' Ramp and total times come from the top speed computed for this distance, not from Speed
        ''' directly. Only the Display time properties are notified here; callers raise the rest.
        ''' </summary>
        Private Sub UpdateTimes()
            Dim preTime As Double = Me._backingMotorMovement.GetPreviousPosition()
            Dim topSpeed = SpikemarkCore.TrajectoryCalculation.CalculateTopSpeed(preTime, Me.Position.Value, Me._speed, Me._accel, Me._decel, 0, 0, False)
            Me._totalTime = Me._backingMotorMovement.CalculateTotalRunningTime(preTime, Me.Position.Value, topSpeed, Me.Accel, Me.Decel)
            Me._acelRampTime = SpikemarkCore.TrajectoryCalculation.CalculateRampTime(topSpeed, Me.Accel, 0.0)
            Me._decelRampTime = SpikemarkCore.TrajectoryCalculation.CalculateRampTime(0.0, Me.Decel, topSpeed)
            NotifyPropertyChanged("DisplayTotalTime")
            NotifyPropertyChanged("DisplayRampTime")
            NotifyPropertyChanged("DisplayDecelRampTime")
        End Sub

        ''' <summary>
        ''' First converts both ramp times into accel and decel at the current speed. If the travel
        ''' distance exceeds the two ramp distances by more than 0.01, the speed is solved again
        ''' from the existing TotalTime, so the total time is kept and the cruise speed changes.
        ''' Otherwise the current speed stands.
        ''' </summary>
        Private Sub SetRampTimes(accelRamp As Double, decelRamp As Double)
            Dim speed = Me.Speed
            Dim accel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(accelRamp, speed)
            Dim decel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(decelRamp, speed)

            Dim aRampDist = SpikemarkCore.TrajectoryCalculation.CalculateRampDistance(speed, accel, 0)
            Dim dRampDist = SpikemarkCore.TrajectoryCalculation.CalculateRampDistance(0, decel, speed)

            If Doubles.IsGreaterThan(_backingMotorMovement.GetTravelDistance(Position.Value), aRampDist + dRampDist, 0.01) Then
                speed = SpikemarkCore.TrajectoryCalculation.CalculateSpeedFromTimeValues(_backingMotorMovement.GetTravelDistance(Position.Value), TotalTime, accelRamp, decelRamp)
                accel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(accelRamp, speed)
                decel = SpikemarkCore.TrajectoryCalculation.CalculateAcceleration(decelRamp, speed)
            End If
            Me.Speed = speed
            Me.Accel = accel
            Me.Decel = decel
            UpdateTimes()
            NotifyTrajectoryChanged(Me.Speed, Me.Accel, Me.Decel)
        End Sub
        ''' <summary>
        ''' Handles edits to the spike currently held. A value change recalculates and redraws, and
        ''' a name change updates the display text.
        ''' </summary>
        Private Sub SpikePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            NotifyPropertyChanged("Position")
            If e.PropertyName = "Value" Then
                UpdateTimes()
                NotifyTrajectoryChanged(Speed, Accel, Decel)
            End If
            If e.PropertyName = "Name" Then
                _displayPosition = CType(sender, SpikemarkCore.Spikes.Spike).Name
                ' A cleared name falls back to the formatted value, for example "12.50".
                _displayPosition = If(_displayPosition = "", Format(CType(sender, SpikemarkCore.Spikes.Spike).Value, "###,###,###,##0.00"), _displayPosition)
                NotifyPropertyChanged("DisplayPosition")
            End If
        End Sub
        ''' <summary>
        ''' FindResource throws when a brush key is missing from the application resources.
        ''' </summary>
        Private Sub UpdateGraphColor()
            If DisplayTimeUnits Then
                TrajectoryGraphModel.GraphColor = CType(Application.Current.FindResource("TimeUnitsBackgroundBrush"), Brush)
            Else
                TrajectoryGraphModel.GraphColor = CType(Application.Current.FindResource("SpeedUnitsBackgroundBrush"), Brush)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Always enabled; the new spike starts with a NaN value.
    ''' </summary>
    Friend Class AddSpikeCommand
        Inherits BaseCommand

        Public Sub New(vm As MotorMovementEditorVM)
            _vm = vm
        End Sub
        Private ReadOnly _vm As MotorMovementEditorVM

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            _vm.BackingMotorVm.AddNewSpike("New Spike", Double.NaN)
            ActivityLog.LogInfo("Add Spike Command", "Executed")
        End Sub
    End Class

    Friend Class CancelMovementChangesCommand
        Inherits BaseCommand

        Public Sub New(vm As MotorMovementEditorVM)
            _vm = vm
        End Sub
        Private ReadOnly _vm As MotorMovementEditorVM

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            _vm.CancelChanges()
        End Sub
    End Class

    ''' <summary>
    ''' Any parameter that is not a SpikeVM is ignored, and a spike missing from the motor's list is
    ''' left alone. The editor's Position is not changed even when it held the removed spike.
    ''' </summary>
    Friend Class DeleteSpikeThruMovementVMCommand
        Inherits BaseCommand

        Public Sub New(vm As MotorMovementEditorVM)
            _vm = vm
        End Sub
        Private ReadOnly _vm As MotorMovementEditorVM

        Public Overrides Sub Execute(parameter As Object)
            Dim spikeVm As SpikeVM = TryCast(parameter, SpikeVM)
            If spikeVm IsNot Nothing Then
                ' motor view model
                Dim motorViewModel As ViewModels.Stagehands.MotorVM = _vm.BackingMotorVm
                Dim spike As SpikemarkCore.Spikes.Spike = spikeVm.BackingSpike
                Dim backing = motorViewModel.BackingMotor
                If backing.Spikes.Contains(spike) Then
                    backing.Spikes.Remove(spike)
                End If
            End If
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Only the first newly selected item is used; a pure deselection, with no added items, leaves
    ''' Position unchanged.
    ''' </summary>
    Friend Class SpikeSelectionChangedCommand
        Inherits BaseCommand
        Private ReadOnly _vm As MotorMovementEditorVM

        Public Sub New(vm As MotorMovementEditorVM)
            _vm = vm
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            Dim args As SelectionChangedEventArgs = TryCast(parameter, SelectionChangedEventArgs)
            If args Is Nothing OrElse args.AddedItems.Count = 0 Then Return

            Dim spkvm As SpikeVM = TryCast(args.AddedItems(0), SpikeVM)
            If spkvm Is Nothing Then Return

            _vm.Position = spkvm.BackingSpike
        End Sub
    End Class


End Namespace
