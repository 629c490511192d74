' Wraps WPF input behind interfaces: mouse args carry the raw args, Handled, button states and
' positions; drag args carry the raw args, the data and the drop effects.
Imports System.Windows
Imports System.Windows.Input

Namespace Models
	Public Interface ICCIMouseArgs

        Property Handled As Boolean

        Property RawMouseButtonEventArgs As MouseButtonEventArgs
        Property RawMouseEventArgs As MouseEventArgs

        ReadOnly Property LeftButton As MouseButtonState
        ReadOnly Property RightButton As MouseButtonState

        Function GetPosition(relativeTo As IInputElement) As Point

	End Interface


	Public Interface ICCIDragArgs

        Property RawDragEventArgs As DragEventArgs
        ReadOnly Property Data As IDataObject
        Property Effects As DragDropEffects

	End Interface


End Namespace
