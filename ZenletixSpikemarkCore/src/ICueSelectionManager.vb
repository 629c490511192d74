''' <summary>
''' Cue-specific selection manager: tracks the selected cue and the run-only and simulation flags,
''' loads a cue onto the go buttons, and reports faulted and running cues and the goables for
''' restoring a cue.
''' </summary>
Public Interface ICueSelectionManager
    Inherits ISelectionManager
    Inherits ComponentModel.INotifyPropertyChanged
    ReadOnly Property IsRunOnlyMode As Boolean
    Property SelectedCue As Cue
    Property IsSimulating As Boolean
    Sub LoadCueForGoButtons(cue As Cue)
    Function IsAnyCueFaulted() As Boolean
    Function GetRunningCues() As IEnumerable(Of Persistence.V2.Models.OldMovement)
    Function GetMovementsToRestoreCue(cue As Cue) As List(Of IGoable)

End Interface
