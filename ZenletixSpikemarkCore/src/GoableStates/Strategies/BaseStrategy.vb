' Common base for state strategies. Subclasses implement Load, Unload and Go, and set the
' protected _name in their constructor so that Name returns it.
Namespace GoableStates.Strategies
Public MustInherit Class BaseStrategy
	Implements IGoableStateStrategy

	Protected _name As String

	Public MustOverride Sub Load() Implements IGoableStateStrategy.Load
	Public MustOverride Sub Unload() Implements IGoableStateStrategy.Unload
	Public MustOverride Sub Go() Implements IGoableStateStrategy.Go

	Public ReadOnly Property Name As String Implements IGoableStateStrategy.Name
		Get
			Return _name
		End Get
	End Property
End Class
End Namespace
