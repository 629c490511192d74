' Empty view model with only a parameterless constructor and no state.
Namespace ViewModels
Public Class PresetsControlViewModel
	Public Sub New()
	End Sub
End Class
End Namespace
