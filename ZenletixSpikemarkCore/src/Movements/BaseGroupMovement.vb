' Base for movements that move a whole motor group. The group acts as the stagehand, and the
' executees are child movements that subclasses load, unload and run. Load and Go first check that
' the group is allowed to be grouped, then hand off to the current state.
Imports System.Collections.Immutable
Imports Zenletix.SpikemarkCore.GoableStates.Strategies

Namespace Movements
Public MustInherit Class BaseGroupMovement
	Inherits MotorMovement

	Public MustOverride Sub LoadChildren()
	Public MustOverride Sub UnloadChildren()
	Public MustOverride Sub RunChildren()

	Public Sub New(group As MotorGroup, guid As Guid)
		MyBase.New(group, guid)
	End Sub

	Public ReadOnly Property MotorGroup As MotorGroup
		Get
			Return Stagehand
		End Get
	End Property
	Public ReadOnly Property Children As GoableCollections.MotorGroupExecuteeCollection
		Get
			Return Executees
		End Get
	End Property

	Overrides Property IsDirty As Boolean
		Get
			Return MyBase.IsDirty
		End Get
		Set(value As Boolean)
			MyBase.IsDirty = value
			' Setting the flag also raises a change notification for IsDirty.
			NotifyPropertyChanged("IsDirty")
		End Set
	End Property

	Public Overrides Sub Load()
		' When grouping is not allowed, the request is logged and dropped, and the state stays
		' unchanged.
		If Not MotorGroup.AllowedToBeGrouped Then
			Logging.ActivityLog.LogError(Me,"Motors not allowed to be grouped")
			Return
		End If
		_State.BeginLoad()
	End Sub

	Overrides Sub Go()
		If Not MotorGroup.AllowedToBeGrouped Then
			Logging.ActivityLog.LogError(Me,"Motors not allowed to be grouped")
			Return
		End If
		_State.BeginGo()
	End Sub

	Public Overridable Sub CreateNewChildMovement(newMotor As Motor, oldMoves As Dictionary(Of Guid, MotorMovement))

	End Sub

End Class
End Namespace
