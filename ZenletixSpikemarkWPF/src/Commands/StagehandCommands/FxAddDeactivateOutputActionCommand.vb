' Adds a deactivate-stagehand action to the selected Fx, at the input number passed as the command
' parameter. Availability comes from BaseFxCommand, which requires an Fx to be selected.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands

    Public Class FxAddDeactivateOutputActionCommand
        Inherits BaseFxCommand

        Public Sub New(ByVal stagehandSelectionManager As IStagehandSelectionManager)
            MyBase.New(stagehandSelectionManager)
        End Sub

        Public Overrides Sub Execute(ByVal param As Object)
            ActivityLog.LogInfo("Fx Add Deactivate Output Command", "Execute")

            ' CInt turns Nothing into 0 and throws on a value that cannot convert to Integer.
            Dim newInputActionInt As Integer = CInt(param)

            Me.SelectedFx.AddInputAction(newInputActionInt, New DeactivateStagehandFxAction(Me.SelectedFx))
        End Sub

    End Class
End Namespace
