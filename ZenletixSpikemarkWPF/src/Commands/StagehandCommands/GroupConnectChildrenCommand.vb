' Connects the selected group by casting it to Stagehand and calling Connect on its connection;
' CType throws InvalidCastException if the group is not a Stagehand.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
Public Class GroupConnectChildrenCommand
    Inherits BaseGroupCommand

    Public Sub New(selectionManager As IStagehandSelectionManager)
        MyBase.New(selectionManager)
    End Sub

    Public Overrides Sub Execute(param As Object)
        ActivityLog.LogInfo("Group Connect Children Command", "Execute")
        CType(Me.SelectedGroup, Stagehand).Connection.Connect()
    End Sub
End Class
End Namespace
