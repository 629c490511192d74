' Opens a modal CueNumberDialog, owned by the main window, over a CueCRUDVM in editing mode
' prefilled with the cue's current number, and returns the dialog's result.
Imports Zenletix.SpikemarkCore
Imports System.Windows
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace ViewModels
Public Class EditCueBehavior
  Implements IEditCueBehavior
  Public Function GetUserInput(cue As Cue) As Boolean Implements IEditCueBehavior.GetUserInput
    Dim cueCRUD = New CueCRUDVM(cue)
    cueCRUD.IsEditing = True
    cueCRUD.OtherCueNumber = cue.CueNumber

    Dim dlg As New CueNumberDialog(cueCRUD) With {.Owner = My.Application.MainWindow}
    'return value of dialog
    Return dlg.ShowDialog().Value
  End Function
End Class
End Namespace
