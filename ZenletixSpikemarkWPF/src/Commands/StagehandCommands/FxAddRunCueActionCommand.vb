' Fx command whose constructor passes the stagehand selection manager to BaseFxCommand, the base
' shared by the commands that add actions to the selected Fx.
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class FxAddRunCueActionCommand
    Inherits BaseFxCommand

    Public Sub New(stagehandSelectionManager As IStagehandSelectionManager)
        MyBase.New(stagehandSelectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
    End Sub

End Class
End Namespace
