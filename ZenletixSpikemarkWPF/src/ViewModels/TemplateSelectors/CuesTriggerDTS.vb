' Picks the trigger template for a cue link from its view model type, resolving every key in the
' application's resources, so the container argument is not used. Items of any other type, and
' Nothing, get the empty link trigger, which is the same fallback key the link editor selector
' uses.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.CueLinks
Imports System.Windows
Imports System.Windows.Controls

Namespace ViewModels.TemplateSelectors
	Public Class CuesTriggerDTS
		Inherits DataTemplateSelector

		Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate

			' figure out which type of link we have
			If TypeOf item Is CompletionCueLinkViewModel Then
				Return CType(Application.Current.FindResource("CompletionLinkTrigger"), DataTemplate)

			ElseIf TypeOf item Is TimeCueLinkViewModel Then
				Return CType(Application.Current.FindResource("TimeLinkTrigger"), DataTemplate)

			ElseIf TypeOf item Is MotorPositionCueLinkViewModel Then
				Return CType(Application.Current.FindResource("PositionLinkTrigger"), DataTemplate)

            ElseIf TypeOf item Is FxInputCueLinkViewModel Then
                Return CType(Application.Current.FindResource("FxInputLinkTrigger"), DataTemplate)

            Else
				Return CType(Application.Current.FindResource("EmptyLinkTrigger"), DataTemplate)

			End If
		End Function

	End Class
End Namespace
