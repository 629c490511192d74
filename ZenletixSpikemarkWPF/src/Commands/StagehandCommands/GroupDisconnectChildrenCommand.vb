' Disconnects the selected group by casting it to Stagehand and calling Disconnect on its
' connection; CType throws InvalidCastException if the group is not a Stagehand.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class GroupDisconnectChildrenCommand
    Inherits BaseGroupCommand

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Group Disconnect Children Command", "Execute")
        CType(Me.SelectedGroup, Stagehand).Connection.Disconnect()
    End Sub
End Class
End Namespace
