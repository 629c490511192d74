' Adds a DisableFXOutputAction to the selected Fx's input given by the parameter; unlike the
' activate-output action, this action is created without arguments.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddDisableOutActionCommand
    Inherits BaseFxCommand

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
        MyBase.New(stagehandSelectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Fx Add Disable Output Command", "Execute")
        Dim input As Integer = CInt(param)
        Me.SelectedFx.AddInputAction(input, New DisableFXOutputAction())
    End Sub

End Class
End Namespace
