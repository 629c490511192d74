' Base of the quick-cue chain of responsibility. Each handler's HandleQuickCue either takes a
' selection and returns itself, or forwards it to NextResponder and returns Nothing at the end of
' the chain. Load, run, unload, end and SetSpike default to doing nothing, so handlers without a
' cue manager need not override them.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Spikes
Imports System.ComponentModel

Namespace ViewModels.QuickCue
	Public MustInherit Class QuickCueViewModel
		Inherits BaseViewModel

		''' <summary>
		''' Starts as True and no member here changes it, so handlers that do not override IsRunning
		''' report a running state.
		''' </summary>
		Private _IsRunning As Boolean = True
		Private _control As System.Windows.Controls.Control
		Private _message As String
		Private _quickCueEnabled As Boolean

		Private _NextResponder As QuickCueViewModel

		Public MustOverride Function HandleQuickCue(sender As Object, previousHandler As QuickCueViewModel, stagehandsToMove As IdentityStagehandList) As QuickCueViewModel

		Protected Sub New()

		End Sub

		Public Overridable Sub LoadQuickCue()
        End Sub

		Public Overridable Sub RunQuickCue()
        End Sub

		Public Overridable Sub UnloadQuickCue()
        End Sub

		Public Overridable Sub EndQuickCue()
        End Sub

		Public Overridable Sub SetSpike(spike As Spike)
        End Sub

		Public Overridable ReadOnly Property IsRunning As Boolean
			Get
				Return Me._IsRunning
			End Get
		End Property

		Public Property Control As System.Windows.Controls.Control
			Get
				Return Me._control
			End Get
			Set(value As System.Windows.Controls.Control)
				If Not value Is Me._control Then
					Me._control = value
					' Setting the control makes this view model its DataContext, so assigning a
					' control is what binds the two.
					Me._control.DataContext = Me
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property Message As String
			Get
				Return Me._message
			End Get
			Set(value As String)
				If Not value = Me._message Then
					Me._message = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Overridable Property QuickCueEnabled As Boolean
			Get
				Return Me._quickCueEnabled
			End Get
			Set(value As Boolean)
				If Not value = Me._quickCueEnabled Then
					Me._quickCueEnabled = value
					Me.NotifyPropertyChanged()
				End If
			End Set
		End Property

		Public Property NextResponder As QuickCueViewModel
			Get
				Return Me._NextResponder
			End Get
			Set(value As QuickCueViewModel)
				' No change event is raised here, unlike the other setters in this class.
				Me._NextResponder = value
			End Set
		End Property

	End Class
End Namespace
