' Adapts a WPF MouseEventArgs to ICCIMouseArgs by forwarding every member to the wrapped event.
' Setting Handled writes through, so it stops WPF routing just as setting it on the original
' would. The button-state setters discard values, and GetPosition delegates directly.
Imports System.Windows
Imports System.Windows.Input

Namespace Models

    Public Class WPFMouseArgs
        Implements ICCIMouseArgs

        Public Sub New(e As MouseEventArgs)
            ' TryCast gives Nothing for mouse events that are not button events, such as a plain
            ' move, so RawMouseButtonEventArgs may be Nothing while RawMouseEventArgs is always
            ' set.
            RawMouseButtonEventArgs = TryCast(e, MouseButtonEventArgs)
            RawMouseEventArgs = e
        End Sub

        Public Property RawMouseButtonEventArgs As MouseButtonEventArgs Implements ICCIMouseArgs.RawMouseButtonEventArgs

        Public Property RawMouseEventArgs As MouseEventArgs Implements ICCIMouseArgs.RawMouseEventArgs

        Public Property Handled As Boolean Implements ICCIMouseArgs.Handled
            Get
                Return RawMouseEventArgs.Handled
            End Get
            Set(value As Boolean)
                RawMouseEventArgs.Handled = value
            End Set
        End Property

        Public Property LeftButton As MouseButtonState Implements ICCIMouseArgs.LeftButton
            Get
                Return RawMouseEventArgs.LeftButton
            End Get
            Private Set(value As MouseButtonState)
            End Set
        End Property

        Public Property RightButton As MouseButtonState Implements ICCIMouseArgs.RightButton
            Get
                Return RawMouseEventArgs.RightButton
            End Get
            Private Set(value As MouseButtonState)
            End Set
        End Property

        Public Function GetPosition(relativeTo As IInputElement) As Point Implements ICCIMouseArgs.GetPosition
            Return RawMouseEventArgs.GetPosition(relativeTo)
        End Function

    End Class
End Namespace
