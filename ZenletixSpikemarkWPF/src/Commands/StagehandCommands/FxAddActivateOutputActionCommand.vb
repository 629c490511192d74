' Attaches an ActivateOutputFxAction to one input of the selected Fx, taking the input number from
' the command parameter; the action is built with a reference to that same Fx.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddActivateOutputActionCommand
    Inherits BaseFxCommand

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
        MyBase.New(stagehandSelectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Fx Add Activate Output Command", "Execute")
        Dim input As Integer = CInt(param)

        Me.SelectedFx.AddInputAction(input, New ActivateOutputFxAction(Me.SelectedFx))
    End Sub
End Class
End Namespace
