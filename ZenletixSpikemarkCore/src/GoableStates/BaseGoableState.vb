Imports Zenletix.SpikemarkCore.GoableStates.Strategies

Namespace GoableStates
''' <summary>
''' One lifecycle state of a goable. The base ignores every Begin and End call, so each subclass
''' handles only the transitions it allows.
''' </summary>
Public MustInherit Class BaseGoableState

	''' <summary>
	''' Each new state receives this same strategy, so all states of one goable share a single
	''' instance.
	''' </summary>
	Protected ReadOnly _strategy As IGoableStateStrategy
	Public MustOverride Function StateName() As String
	Private ReadOnly _goable As IGoable

	Public Sub New(goable As IGoable,strategy As IGoableStateStrategy)
		_goable = goable
		_strategy = strategy
	End Sub

	''' <summary>
	''' In the states shown, each one sets only its own flag, so at most one flag is True.
	''' </summary>
	Public Overridable ReadOnly Property IsIdle As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsLoaded As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsPartiallyLoaded As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsRunning As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsComplete As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsFaulted As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property IsInactive As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overridable ReadOnly Property Goable As IGoable
		Get
			Return _goable
		End Get
	End Property

	Public ReadOnly Property ShortName As String
		Get
			Return StateName()
		End Get
	End Property

	Public Overridable Sub BeginIdle()
		' Only an ignored BeginIdle is logged. The other ignored calls pass silently.
		Logging.ActivityLog.LogDebug(StateName(), $"Begin Idle called for {_goable.Name} and no action taken.")

	End Sub

	Public Overridable Sub EndIdle()
		'Do nothing
	End Sub
	Public Overridable Sub BeginLoad()
		' This needs to be overridden by states that allow loading
		'Do nothing
	End Sub

	Public Overridable Sub EndLoad()
		'Do nothing
	End Sub
	Public Overridable Sub BeginUnload()
		' This needs to be overridden by states that allow unloading
		'Do nothing
	End Sub

	Public Overridable Sub EndUnload()
		'Do nothing
	End Sub
	Public Overridable Sub BeginGo()
		' This needs to be overridden by states that allow go
		'Do nothing
	End Sub

	Public Overridable Sub EndGo()
		'Do nothing
	End Sub
	Public Overridable Sub BeginComplete()
		'Do nothing
	End Sub

	Public Overridable Sub EndComplete()
		'Do nothing
	End Sub
	Public Overridable Sub BeginFault()
		'Do nothing
	End Sub

	Public Overridable Sub EndFault()
		'Do nothing
	End Sub
	Public Overridable Sub BeginDeactivate()
		'Do nothing
	End Sub

	Public Overridable Sub EndDeactivate()
		'Do nothing
	End Sub

	Public Overridable Sub BeginActivate()
		'Do nothing
	End Sub

	Public Overridable Sub EndActivate()
		'Do nothing
	End Sub

	Public Overrides Function ToString() As String
		' A goable named "Cue 1" in Loaded gives "Cue 1 Loaded".
		Return $"{_goable.Name} {StateName()}"
	End Function

End Class
End Namespace
