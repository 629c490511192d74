Imports System.Windows

''' <summary>
''' Holds the trigger toolbox, whose tools are dragged onto a cue's playback in the cue list.
''' </summary>
Public Class TriggerToolboxWindow

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub LinkToolboxControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
