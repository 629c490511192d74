' Attaches a new DeactivateStagehandFxAction to the selected Fx's input numbered by the parameter;
' CInt runs after the log entry, so a bad parameter still leaves an "Execute" line.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddDeactivateInputActionCommand
    Inherits BaseFxCommand

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
        MyBase.New(stagehandSelectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Fx Add Deactivate Input Command", "Execute")
        Dim input As Integer = CInt(param)
        Me.SelectedFx.AddInputAction(input, New DeactivateStagehandFxAction())
    End Sub

End Class
End Namespace
