' Picks the editor template for a cue link from its view model type, taking the completion, time,
' motor position and FX input link editors from the container's resources.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.CueLinks
Imports System.Windows
Imports System.Windows.Controls

Namespace ViewModels.TemplateSelectors

	Public Class CueLinkEditorDTS
		Inherits DataTemplateSelector

		Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
			Dim element As FrameworkElement = CType(container, FrameworkElement)

            ' figure out which type of link we have
			If TypeOf item Is CompletionCueLinkViewModel Then
				Return CType(element.FindResource("CompletionLinkEditorTemplate"), DataTemplate)

			ElseIf TypeOf item Is TimeCueLinkViewModel Then
				Return CType(element.FindResource("TimeLinkEditorTemplate"), DataTemplate)

			ElseIf TypeOf item Is MotorPositionCueLinkViewModel Then
				Return CType(element.FindResource("PositionLinkEditorTemplate"), DataTemplate)

            ElseIf TypeOf item Is FxInputCueLinkViewModel Then
                Return CType(element.FindResource("InputLinkEditorTemplate"), DataTemplate)

            Else
				' Any other item, including Nothing, gets the empty link trigger, which is taken
				' from application resources rather than from the container.
				Return CType(Application.Current.FindResource("EmptyLinkTrigger"), DataTemplate)

			End If
		End Function

	End Class
End Namespace
