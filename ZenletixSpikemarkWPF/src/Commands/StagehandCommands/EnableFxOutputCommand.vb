' Enables one numbered output on the Fx supplied by ConnectedFxCommand, taking the output number
' from the command parameter and logging it only after EnableOutput returns.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class EnableFxOutputCommand
    Inherits ConnectedFxCommand

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ' CInt turns Nothing into output 0 and throws on non-numeric input before anything is
        ' enabled.
        Dim output As Integer = CInt(param)
        Me.SelectedFx.EnableOutput(output)
        ActivityLog.LogInfo("Enable Fx Output Command", String.Format("Execute  output {0}", output))
    End Sub

End Class
End Namespace
