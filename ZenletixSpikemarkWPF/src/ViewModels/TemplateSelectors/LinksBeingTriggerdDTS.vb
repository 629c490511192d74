Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.CueLinks
Imports System.Windows
Imports System.Windows.Controls

Namespace ViewModels.TemplateSelectors

	''' <summary>
	''' how to draw a thing that may be a child of the control (in a cue, for example) 
	''' </summary>
	Public Class LinksBeingTriggerdDTS
		Inherits DataTemplateSelector

		''' <summary>
		''' Only application-wide resources are used, so the container is ignored. Each known link
		''' type gets its child-row template. Nothing and unknown types share EmptyLinkTrigger
		''' rather than throwing.
		''' </summary>
		Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate

            ' figure out which type of link we have
			If TypeOf item Is CompletionCueLinkViewModel Then
            	Return CType(Application.Current.FindResource("CompletionLinkAsAChild"), DataTemplate)

			ElseIf TypeOf item Is TimeCueLinkViewModel Then
				Return CType(Application.Current.FindResource("TimeLinkAsAChild"), DataTemplate)

			ElseIf TypeOf item Is MotorPositionCueLinkViewModel Then
				Return CType(Application.Current.FindResource("PositionLinkAsAChild"), DataTemplate)

            ElseIf TypeOf item Is FxInputCueLinkViewModel Then
                Return CType(Application.Current.FindResource("FxInputLinkAsAChild"), DataTemplate)

            Else
				Return CType(Application.Current.FindResource("EmptyLinkTrigger"), DataTemplate)

			End If
		End Function

	End Class
End Namespace
