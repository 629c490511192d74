Imports Zenletix.SpikemarkWPF.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Controls
Public Class StagehandListControl

    Public ReadOnly Property ViewModel As IStagehandListViewModelSource

    Public Sub New(vm As IStagehandListViewModelSource)
        ' This call is required by the designer.
        InitializeComponent()
        ' The read-only property can only be set here. DataContext points at it so that XAML
        ' bindings resolve against the view model.
        ViewModel = vm
        DataContext = ViewModel
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The pressed stagehand's view model starts dragging it once the mouse has moved far enough;
    ''' dropped on a cue's playback, its movement is added to that playback's step.
    ''' </summary>
    Private Sub StagehandListLv_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim stagehandVm = TryCast(TryCast(e.OriginalSource, FrameworkElement)?.DataContext, StagehandVM)
        If stagehandVm IsNot Nothing Then stagehandVm.MouseDownCmd.Execute(e)
    End Sub

    Private Sub StagehandListLv_MouseMove(sender As Object, e As MouseEventArgs)
        Dim stagehandVm = TryCast(TryCast(e.OriginalSource, FrameworkElement)?.DataContext, StagehandVM)
        If stagehandVm IsNot Nothing Then stagehandVm.MouseMoveCmd.Execute(e)
    End Sub

End Class
End Namespace
