' Presents a delay trigger to the WPF views. It wraps a DelayTrigger, exposes its delay in
' milliseconds for editing, and supplies the text fragments that read as "<executor> starts after
' a <n>s delay". Edits flow down through the DelayMs setter into the backing trigger. They come
' back up when the trigger reports a DelayMs change, which is raised again for the delay and for
' the texts built from it.
Imports System.ComponentModel
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers

	Public Class DelayTriggerVM
		Inherits BaseTriggerVM

		Public Sub New(delayTrigger As DelayTrigger, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
			MyBase.New(delayTrigger, stagehandSource, pbManager)

			PasteCmd = New PasteSameGoableCommand(Of DelayTriggerVM)(Me)
			_BackingDelayTrigger = delayTrigger
		End Sub

		Public Overrides Property PasteCmd As ICommand
			Set(value As ICommand)
				_PasteCmd = value
			End Set
			Get
				Return _PasteCmd
			End Get
		End Property
		Private _PasteCmd As ICommand

		Public ReadOnly Property BackingDelayTrigger As DelayTrigger
			Get
				Return _BackingDelayTrigger
			End Get
		End Property
		Private _BackingDelayTrigger As DelayTrigger

		Public Property DelayMs As Double
			Get
				Return Me.BackingDelayTrigger.DelayMs
			End Get
			Set(value As Double)
				' Changes of 0.001 ms or less are dropped, so setting 1000.0005 over a stored 1000
				' leaves the trigger untouched.
				If Not Doubles.AreEqual(value, BackingDelayTrigger.DelayMs, 0.001) Then
					BackingDelayTrigger.DelayMs = value
				End If
			End Set
		End Property

		Public Overrides ReadOnly Property ExecutorDescription As String
			Get
				Dim SequenceStep As SpikemarkCore.SequenceStep = TryCast(Me.BackingDelayTrigger.Executor, SpikemarkCore.SequenceStep)
				If SequenceStep IsNot Nothing Then
					SequenceStep.StepNumber.ToString()
				End If

				Return String.Format("{0} starts", ExecutorLabel)
			End Get
		End Property

		Public Overrides ReadOnly Property SecondaryPrepositionDescription As String
			Get
				Return " after a "
			End Get
		End Property

		Public Overrides ReadOnly Property SecondaryActionDescription As String
			Get
				' Milliseconds are shown as seconds with grouping and up to three decimals: 1500
				' gives "1.5s delay", 1234567 gives "1,234.567s delay" and 0 gives "0s delay".
				Return String.Format("{0:##,##0.###}s delay", Me.DelayMs / 1000.0)
			End Get
		End Property

		Public Overrides Function GetEditorVM() As BaseGoableEditorVM
			Return New DelayTriggerEditorVM(Me)
		End Function

		Protected Overrides Sub HandleTriggerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			Select Case e.PropertyName
				' Description and SecondaryActionDescription both derive from the delay, so
				' bindings to them are refreshed along with DelayMs itself.
				Case "DelayMs"
					Me.NotifyPropertyChanged("DelayMs")
					Me.NotifyPropertyChanged("Description")
					Me.NotifyPropertyChanged("SecondaryActionDescription")
			End Select
		End Sub

		Public Overrides Function ToString() As String
			Return String.Format("Delay Trigger in {0} triggering {1} with {2}s delay viewmodel", Me.BackingDelayTrigger?.Executor, Me.BackingDelayTrigger?.Executee, Me.DelayMs / 1000.0)
		End Function
	End Class
End Namespace
