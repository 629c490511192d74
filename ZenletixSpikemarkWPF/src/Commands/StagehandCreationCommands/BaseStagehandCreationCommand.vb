' Shared base for the stagehand-creation commands. It holds the StagehandCollection they add to
' and keeps them always enabled, leaving naming and execution to subclasses.
Namespace Commands.StagehandCreationCommands
Public MustInherit Class BaseStagehandCreationCommand
    Inherits SecuredCommand

    Protected ReadOnly _stagehandSource As SpikemarkCore.StagehandCollection

    Public Sub New(stagehandSource As SpikemarkCore.StagehandCollection)
        MyBase.New()
        _stagehandSource = stagehandSource
    End Sub

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        Return True
    End Function

End Class
End Namespace
