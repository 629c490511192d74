Imports Zenletix.SpikemarkWPF.ViewModels
Public Class RestoreCueWindow
    Sub New(vm As RestoreCueControlVM)

        ' This call is required by the designer.
        InitializeComponent()

        ' Bindings in the window resolve against this view model; it must be set after
        ' InitializeComponent so the named elements already exist.
        DataContext = vm
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' The list's selection is handed on to the view model's selected moves, which the restore cue
    ''' is built from.
    ''' </summary>
    Private Sub lstMovesToRestore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim vm As RestoreCueControlVM = CType(DataContext, RestoreCueControlVM)
        For Each removed In e.RemovedItems
            vm.SelectedMovesToRestoreVM.Remove(removed)
        Next
        For Each added In e.AddedItems
            If Not vm.SelectedMovesToRestoreVM.Contains(added) Then vm.SelectedMovesToRestoreVM.Add(added)
        Next
    End Sub
End Class
