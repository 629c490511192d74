' Hosts a stagehand list and a cue list, building both around the view model handed to the
' constructor.
Imports System.Windows

Namespace Controls
''' <summary>
''' Interaction logic for CuesControl.xaml
''' </summary>
Partial Public Class CuesControl 

    Public Sub New(vm As SpikemarkWPF.ViewModels.CuesControlViewModel)
        InitializeComponent()
        _CuesControlViewModel = vm

        ' Both child controls get the same view model instance, which CueListControl then casts to
        ' CuesControlViewModel.
        StagehandList.Content = New StagehandListControl(CuesControlViewModel)
        Me.CueList.Content = New Zenletix.SpikemarkWPF.Controls.CueList.CueListControl(CuesControlViewModel)

    End Sub

    Public ReadOnly Property CuesControlViewModel As SpikemarkWPF.ViewModels.CuesControlViewModel


    Private Sub TriggerToolboxControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub
End Class
End Namespace
