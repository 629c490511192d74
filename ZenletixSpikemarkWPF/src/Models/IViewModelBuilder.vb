' A factory builds a TU from a T plus extra parameters and updates lists of TU, and a builder
' exposes one such factory.
Namespace Models

	Public Interface IViewModelFactory(Of T, TU)

		Function Build(obj As T, ParamArray params() As Object) As TU

		Sub UpdateAll(obj As IList(Of TU))

	End Interface


	Public Interface IViewModelBuilder(Of T, TU)

		Property ViewModelBuilder As IViewModelFactory(Of T, TU)

	End Interface


End Namespace
