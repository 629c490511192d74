Imports Zenletix.SpikemarkCore

Namespace ViewModels

	Public Interface IQuickCueManagerProvider

		''' <summary>
		''' Raised when QuickCueManager is replaced.
		''' </summary>
		Delegate Sub QuickCueManagerChangedEventHandler()

		Event QuickCueManagerChanged As QuickCueManagerChangedEventHandler

		Property QuickCueManager As QuickCueManager

	End Interface

End Namespace
