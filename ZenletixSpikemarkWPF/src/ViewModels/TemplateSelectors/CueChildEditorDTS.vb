' Picks the editor template for a cue child from the runtime type of its temporary movement view
' model and looks each template up by key in the container's resources. A null item gets the empty
' editor. Any type other than the five listed throws ArgumentException instead of falling back.
Imports System.Windows
Imports System.Windows.Controls

Namespace ViewModels.TemplateSelectors
	''' <summary>
	''' This class allows the CueChildEditorControl to choose its data template based on the type of the object to be represented.
	''' </summary>
	Public Class CueChildEditorDTS
		Inherits DataTemplateSelector

		Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
			' The container must be a FrameworkElement. FindResource searches upward from it
			' through the element tree to the application resources and throws if the key is not
			' found.
			Dim element As FrameworkElement = CType(container, FrameworkElement)

			If item Is Nothing Then
				Return CType(element.FindResource("EmptyCueChildEditorTemplate"), DataTemplate)
			ElseIf TypeOf item Is Zenletix.SpikemarkWPF.ViewModels.Movements.TemporaryMotorMovementVM Then
				Return CType(element.FindResource("MotorMoveCueChildEditorTemplate"), DataTemplate)
			ElseIf TypeOf item Is Zenletix.SpikemarkWPF.ViewModels.Movements.TemporaryFxMovementVM Then
				Return CType(element.FindResource("FxMoveCueChildEditorTemplate"), DataTemplate)
			ElseIf TypeOf item Is Zenletix.SpikemarkWPF.ViewModels.Movements.TemporaryModbusMovementVM Then
				Return CType(element.FindResource("ModbusMoveCueChildEditorTemplate"), DataTemplate)
			ElseIf TypeOf item Is Zenletix.SpikemarkWPF.ViewModels.Movements.TemporaryUdpMovementVM Then
				Return CType(element.FindResource("UdpMoveCueChildEditorTemplate"), DataTemplate)
			ElseIf TypeOf item Is Zenletix.SpikemarkWPF.ViewModels.Movements.TemporaryOscMovementVM Then
				Return CType(element.FindResource("OscMoveCueChildEditorTemplate"), DataTemplate)
			Else
				Throw New ArgumentException("Invalid child movement")
			End If
		End Function
	End Class
End Namespace
