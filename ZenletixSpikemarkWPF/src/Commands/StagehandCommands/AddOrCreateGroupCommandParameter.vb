' Bundles the motors, the optional target group and the optional sender motor that
' AddOrCreateGroupCommand regroups.
Namespace Commands.StagehandCommands
Public Class AddOrCreateGroupCommandParameter
    Public Property Sender As ViewModels.Stagehands.MotorVM
    Public Property Group As ViewModels.Stagehands.MotorGroupVM
    Public Property Motors As New List(Of ViewModels.Stagehands.MotorVM)
End Class
End Namespace
