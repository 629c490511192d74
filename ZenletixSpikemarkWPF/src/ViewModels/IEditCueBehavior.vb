' Asks the user to edit a cue and returns a Boolean result.
Imports Zenletix.SpikemarkCore

Namespace ViewModels

    Public Interface IEditCueBehavior
        Function GetUserInput(cue As Cue) As Boolean
    End Interface

End Namespace
