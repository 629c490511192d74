' Shared base for the quick-cue panels that move motors. It owns one cue manager at a time and
' exposes its position, speed and acceleration as text for binding. Swapping CueManager ends the
' old cue (soft stop if running, then unload and destroy), moves the PropertyChanged relay to the
' new manager and refreshes every dependent property. Subclasses call GetPreviousValues, end the
' previous handler, assign a new manager and then call SetDefaultValues, so the motion settings of
' the panel being replaced carry over to the new one.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.EquationSolver
Imports Zenletix.SpikemarkCore.QuickCue
Imports Zenletix.SpikemarkCore.Spikes
Imports Zenletix.SpikemarkWPF.ViewModels.QuickCue

Namespace ViewModels.QuickCue

	Public MustInherit Class BaseMotorQuickCueViewModel
		Inherits QuickCueViewModel

		''' <summary>
		''' Settings captured from the previous handler by GetPreviousValues and applied by
		''' SetDefaultValues; subclasses reset them to 0 when they pass a selection on.
		''' </summary>
		Protected _previousPosition As Double = 0 'needed for quick cue view model
		Protected _previousSpeed As Double = 0 'needed for quick cue view model
		Protected _previousAcceleration As Double = 0 'needed for quick cue view model

		Private _softStopCmd As Commands.CueCommands.SoftStopCommand
		Protected _cueExecutionManager As CueExecutionManager

		Private _cueManager As BaseQuickMotorCueManager

		Public Sub New(softStop As Commands.CueCommands.SoftStopCommand, cueExecutionManager As CueExecutionManager)
			Me._cueExecutionManager = cueExecutionManager
			Me.QuickCueEnabled = True
			Me._softStopCmd = softStop
		End Sub

		Public Property CueManager As BaseQuickMotorCueManager
			Get
				Return Me._cueManager
			End Get
			Set(value As BaseQuickMotorCueManager)
				If value IsNot Me._cueManager Then
					' The handler is removed before the old manager is ended, so changes it raises
					' while stopping or being destroyed no longer reach this view model.
					If Me._cueManager IsNot Nothing Then RemoveHandler CType(Me._cueManager, BaseComponent).PropertyChanged, AddressOf Me.HandelCueManagerPropertyChanged

					If Me._cueManager IsNot Nothing Then
						Me.EndQuickCue()
					End If

					Me._cueManager = value
					AddHandler CType(Me._cueManager, BaseComponent).PropertyChanged, AddressOf Me.HandelCueManagerPropertyChanged
					Me.NotifyPropertyChanged()
					' Message is copied once here and kept in step afterwards by the handler for
					' the manager's Message property.
					Me.Message = Me._cueManager.Message
					Me.NotifyPropertiesChanged()

				End If
			End Set
		End Property

		Public ReadOnly Property PositionHelpText As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"{Me.CueManager.MinReversePosition} units : {Me.CueManager.MaxForwardPosition} units")
			End Get
		End Property

		Public Property Position As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"{Me.CueManager.Position:###,###,##0.0#}")
			End Get

			Set(value As String)
				Dim setTo As Double
				' Plain numbers are used as they are; any other text goes to the equation solver,
				' and a NaN result leaves the position unchanged.
				If Not Double.TryParse(value, setTo) Then
					setTo = EquationSolver.Solve(value)
					If Double.IsNaN(setTo) Then Return
				End If

				' A difference of 0.001 or less counts as equal, e.g. entering 12.0005 for a
				' position of 12 does nothing.
				If Not Doubles.AreEqual(Me.CueManager.Position, setTo, 0.001) Then
					Me.CueManager.Position = setTo
				End If
			End Set
		End Property

		Public ReadOnly Property SpeedHelpText As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"0 units/s : {Me.CueManager.MaxSpeed} units/s")
			End Get
		End Property

		Public Property Speed As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"{Me.CueManager.Speed:##0.0}")
			End Get

			Set(value As String)
				Dim setTo As Double
				' Speed and acceleration accept only plain numbers; text that fails to parse is
				' dropped without feedback.
				If Double.TryParse(value, setTo) Then
					If Not Doubles.AreEqual(Me.CueManager.Speed, setTo, 0.001) Then
						Me.CueManager.Speed = setTo
					End If
				End If
			End Set
		End Property

		Public ReadOnly Property AccelerationHelpText As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"0 units/s² : {Me.CueManager.MaxSpeed} units/s²")
			End Get
		End Property

		Public Property Acceleration As String
			Get
				Return If(Me.CueManager Is Nothing, _
						  "", _
						  $"{Me.CueManager.Acceleration:##0.0}")
			End Get

			Set(value As String)
				Dim setTo As Double
				If Double.TryParse(value, setTo) Then
					If Not Doubles.AreEqual(Me.CueManager.Acceleration, setTo, 0.001) Then
						Me.CueManager.Acceleration = setTo
					End If
				End If
			End Set
		End Property

		Public Overrides ReadOnly Property IsRunning As Boolean
			Get
				Return If(Me.CueManager Is Nothing, _
				          False, _
						  Me.CueManager.IsRunning)
			End Get
		End Property

		Public Overrides Sub LoadQuickCue()
			If Me.CueManager IsNot Nothing Then
				Me.CueManager.Load()
			End If
		End Sub

		Public Overrides Sub RunQuickCue()
			If Me.CueManager IsNot Nothing Then
				Me.CueManager.Run()
			End If
		End Sub

		Public Overrides Sub UnloadQuickCue()
			If Me.CueManager IsNot Nothing Then
				Me.CueManager.Unload()
			End If
		End Sub

		Public Overrides Sub EndQuickCue()
			If Me.CueManager IsNot Nothing Then
				' A running cue is soft-stopped before it is unloaded and destroyed.
				If Me.CueManager.IsRunning Then
					Me.SoftStop()
				End If
				Me.CueManager.Unload()
				Me.CueManager.Destroy()
			End If
		End Sub

		Public Overrides Sub SetSpike(spike As Spike)
			' A spike sets the target only while no cue is running, so this method does not
			' retarget a move in progress.
			If Me.CueManager IsNot Nothing AndAlso Not Me.CueManager.IsRunning Then
				Me.CueManager.Position = spike.Value
			End If
		End Sub

		Public Sub SoftStop()
			' Execution is gated by CanExecute; when the command is unavailable the call does
			' nothing.
			If Me._softStopCmd.CanExecute(Nothing) Then Me._softStopCmd.Execute(Nothing)
		End Sub

		Protected Sub GetPreviousValues(previousHandler As QuickCueViewModel)
			Dim previousMotorQcVm As BaseMotorQuickCueViewModel = TryCast(previousHandler, BaseMotorQuickCueViewModel)
			' Values are read only from another motor handler that has a manager; otherwise the
			' fields keep what they held, which is 0 after a subclass reset.
			If previousMotorQcVm IsNot Nothing Then
				Dim previousQcm As BaseQuickMotorCueManager = previousMotorQcVm.CueManager

				If previousQcm IsNot Nothing Then
					Me._previousPosition = previousQcm.Position
					Me._previousSpeed = previousQcm.Speed
					Me._previousAcceleration = previousQcm.Acceleration
				End If
			End If
		End Sub

		''' <summary>
		''' Requires CueManager to be set. The zero checks read values back from the manager, e.g.
		''' with MaxSpeed 10 and all previous values 0, speed becomes 5 and acceleration 2.5.
		''' </summary>
		Protected Sub SetDefaultValues()
			Me.CueManager.Position = Me._previousPosition
			Me.CueManager.Speed = Me._previousSpeed
			Me.CueManager.Acceleration = Me._previousAcceleration

			If Doubles.AreEqual(Me.CueManager.Speed, 0, 0.001) Then
				Me.CueManager.Speed = Me.CueManager.MaxSpeed / 2
			End If
			If Doubles.AreEqual(Me.CueManager.Acceleration, 0, 0.001) Then
				Me.CueManager.Acceleration = Me.CueManager.Speed / 2
			End If
		End Sub

		Private Sub NotifyPropertiesChanged()
			Me.NotifyPropertyChanged("PositionHelpText")
			Me.NotifyPropertyChanged("SpeedHelpText")
			Me.NotifyPropertyChanged("AccelerationHelpText")

			Me.NotifyPropertyChanged("Position")
			Me.NotifyPropertyChanged("Speed")
			Me.NotifyPropertyChanged("Acceleration")

			Me.NotifyPropertyChanged("IsRunning")
		End Sub

		''' <summary>
		''' Translates manager property names into this view model's names. A MaxSpeed change
		''' refreshes both help texts because the acceleration help text is also built from
		''' MaxSpeed.
		''' </summary>
		Private Sub HandelCueManagerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
			If e.PropertyName = "Position" Then Me.NotifyPropertyChanged("Position")
			If e.PropertyName = "Speed" Then Me.NotifyPropertyChanged("Speed")
			If e.PropertyName = "Acceleration" Then Me.NotifyPropertyChanged("Acceleration")

			If e.PropertyName = "MaxForwardPosition" Then Me.NotifyPropertyChanged("PositionHelpText")
			If e.PropertyName = "MinReversePosition" Then Me.NotifyPropertyChanged("PositionHelpText")
			If e.PropertyName = "MaxSpeed" Then Me.NotifyPropertyChanged("SpeedHelpText")
			If e.PropertyName = "MaxSpeed" Then Me.NotifyPropertyChanged("AccelerationHelpText")

			If e.PropertyName = "IsRunning" Then Me.NotifyPropertyChanged("IsRunning")
			If e.PropertyName = "Message" Then Me.Message = Me.CueManager.Message
		End Sub

	End Class
End Namespace
