' Command that disables one output of the selected Fx, taking the output index from the command
' parameter.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
    Public Class DisableFxOutputCommand : Inherits ConnectedFxCommand

        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            MyBase.New(selectionManager)
        End Sub

        Public Overrides Sub Execute(param As Object)
            ' CType turns a Nothing parameter into 0, so output 0 is targeted when no index is
            ' bound.
            Dim i As Integer = CType(param, Integer)
            SelectedFx.DisableOutput(i)
            ' Logged after the call, so no entry is written if DisableOutput throws.
            ActivityLog.LogInfo("Disable Fx Output Command", $"Execute output {i}")
        End Sub

    End Class
End Namespace
