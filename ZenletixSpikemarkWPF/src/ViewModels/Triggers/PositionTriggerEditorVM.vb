' Edits a position trigger through a local copy of its values: the motor to watch and the position
' to watch for. CancelChanges loads them from the trigger and SaveChanges writes them back. Motors
' offers only the MotorVM entries of the trigger's stagehand list, and the position can be typed
' as a number or as an expression.
Imports System.Collections.ObjectModel
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers

	Partial Public Class PositionTriggerEditorVM
		Inherits BaseTriggerEditorVM

		Public ReadOnly Property BackingPositionTriggerVM As PositionTriggerVM
			Get
				Return _BackingPositionTriggerVM
			End Get
		End Property
		Private _BackingPositionTriggerVM As PositionTriggerVM

		''' <summary>
		''' Motors lists the motors of the trigger's stagehand list; the fields start from the
		''' trigger's values.
		''' </summary>
		Public Sub New(ByVal triggerVM As PositionTriggerVM)
			MyBase.New(triggerVM)

			_BackingPositionTriggerVM = triggerVM
			' A missing stagehand list gives an empty Motors. The list must exist before
			' CancelChanges, which looks the trigger's motor up in it.
			_Motors = New ObservableCollection(Of MotorVM)(If(triggerVM.StagehandVMSource, New List(Of StagehandVM)).OfType(Of MotorVM))
			CancelChanges()
		End Sub

		Public ReadOnly Property Motors As ObservableCollection(Of MotorVM)
			Get
				Return _Motors
			End Get
		End Property
		Private _Motors As ObservableCollection(Of MotorVM)

		Public Property WatchPosition As Double
			Get
				Return _watchPosition
			End Get
			Set(value As Double)
				' Changes of 0.001 or less are ignored, so setting 12.0004 over 12 keeps the old
				' value and raises nothing.
				If Not Doubles.AreEqual(_watchPosition, value, 0.001) Then
					_watchPosition = value

					Me.NotifyPropertyChanged("WatchPosition")
					Me.NotifyPropertyChanged("DisplayWatchPosition")
				End If
			End Set
		End Property
		Private _watchPosition As Double

		Public Property DisplayWatchPosition As String
			Get
				' Shown with grouping and two decimals, so 1234.5 displays as "1,234.50".
				Return Format(Me._watchPosition, "###,###,###,##0.00")
			End Get
			Set(value As String)
				Dim newPosition As Double
				' Text that isn't a plain number goes to the equation solver, and a NaN result
				' leaves the position unchanged.
				If Not Double.TryParse(value, newPosition) Then
					newPosition = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
					If Double.IsNaN(newPosition) Then
						Return
					End If
				End If

				Me.WatchPosition = newPosition
			End Set
		End Property

		Public Property WatchMotor As MotorVM
			Get
				Return _watchMotor
			End Get
			Set(value As MotorVM)
				If Not _watchMotor Is value Then
					_watchMotor = value

					Me.NotifyPropertyChanged("WatchMotor")
					Me.NotifyPropertyChanged("WatchPositionUnits")
				End If
			End Set
		End Property
		Private _watchMotor As MotorVM

		Public ReadOnly Property WatchPositionUnits As String
			Get
				' Units come from the selected motor's position, so with no motor the label is
				' empty.
				If Me.WatchMotor Is Nothing Then
					Return ""
				Else
					Return Me.WatchMotor.BackingMotor.Position.Symbol
				End If
			End Get
		End Property

		Public Overrides Sub SaveChanges()
			Dim prevMotor As Motor = Me.BackingPositionTriggerVM.BackingPositionTrigger.Motor
			Dim prevPosition As Double = Me.BackingPositionTriggerVM.BackingPositionTrigger.WatchPosition

			' The position is always written, but the log entry only appears when it moved by more
			' than 0.001.
			Me.BackingPositionTriggerVM.BackingPositionTrigger.WatchPosition = Me.WatchPosition


			If Doubles.AreNotEqual(prevPosition, Me.BackingPositionTriggerVM.BackingPositionTrigger.WatchPosition, 0.001) Then
				ActivityLog.LogTrace("Update position trigger", String.Format("Changed position from {0} to {1}", prevPosition, Me.BackingPositionTriggerVM.BackingPositionTrigger.WatchPosition))
			End If


			' With no motor selected the trigger keeps its current motor; the log compares by
			' reference, so reselecting the same motor logs nothing.
			If Me.WatchMotor IsNot Nothing Then
				Me.BackingPositionTriggerVM.BackingPositionTrigger.Motor = Me.WatchMotor.BackingMotor

				If prevMotor IsNot Me.WatchMotor.BackingMotor Then
					ActivityLog.LogTrace("Update position trigger", String.Format("Changed motor from {0} to {1}", prevMotor, Me.WatchMotor.BackingMotor))
				End If
			End If
		End Sub

		Public Overrides Sub CancelChanges()
			Me.WatchPosition = Me.BackingPositionTriggerVM.BackingPositionTrigger.WatchPosition

			' If the trigger's motor isn't among Motors, WatchMotor becomes Nothing, and
			' SaveChanges then leaves the trigger's motor as it is.
			Me.WatchMotor = Me.Motors.FirstOrDefault(Function(m) m.BackingMotor Is Me.BackingPositionTriggerVM.BackingPositionTrigger.Motor)
		End Sub

		Public Overrides ReadOnly Property TriggerTypeLabel As String
			Get
				Return "Position Trigger"
			End Get
		End Property
	End Class
End Namespace
