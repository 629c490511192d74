Imports System.Windows

''' <summary>
''' Plain window whose XAML is an empty grid.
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
