Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Controls.SpikemarkActionToolbox
''' <summary>
''' This control holds ToolIconRec and the tool's name. ActionControlToolbox sets its DataContext and
''' icon fill.
''' </summary>
Public Class ActionToolControl

    Public Sub New()

        ' This call is required by the InitializeComponent method.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The tool's view model starts dragging its action once the pressed mouse has moved far
    ''' enough; dropped on a cue's playback, the action is added to that playback's step.
    ''' </summary>
    Private Sub ActionToolControl_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        CType(DataContext, BaseViewModel).MouseDownCmd.Execute(e)
    End Sub

    Private Sub ActionToolControl_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        CType(DataContext, BaseViewModel).MouseMoveCmd.Execute(e)
    End Sub

End Class
End Namespace
