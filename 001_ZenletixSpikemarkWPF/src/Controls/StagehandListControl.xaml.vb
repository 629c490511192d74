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

End Class
End Namespace
