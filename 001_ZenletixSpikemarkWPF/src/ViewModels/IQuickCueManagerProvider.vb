Namespace ViewModels

	Public Interface IQuickCueManagerProvider

		''' <summary>
		''' Declares only a parameterless delegate type; implementing the interface adds no members.
		''' </summary>
		Delegate Sub QuickCueManagerChangedEventHandler()

	End Interface

End Namespace
