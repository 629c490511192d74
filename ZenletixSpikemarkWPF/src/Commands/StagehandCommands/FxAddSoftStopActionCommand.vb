' Adds a SoftStopStagehandFxAction to the selected Fx's input named by the parameter; CInt maps
' Nothing to input 0 and throws on non-numeric values after the log entry is written.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddSoftStopActionCommand
    Inherits BaseFxCommand

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
        MyBase.New(stagehandSelectionManager)
    End Sub
    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Fx Add Soft Stop Command", "Execute")
        Dim input As Integer = CInt(param)

        Me.SelectedFx.AddInputAction(input, New SoftStopStagehandFxAction())
    End Sub
End Class
End Namespace
