' Runs one grouped motor's own movement directly, apart from the group. CanExecute finds the
' motor's group and allows the command only when that group's AllowIndependantGroupChildMotion
' flag is set. Execute passes the movement to the motor's RunMovement.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports ZENLETIX.Logging


Namespace Commands
    Public Class RunGroupChildCommand
        Implements ICommand

        Public Sub New()
        End Sub
        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Dim motorMovement = DirectCast(parameter.Item(0), OldMotorMovement)
            Dim group = Show.Instance.Stagehands.GetGroupMotorFromChildMotor(motorMovement.Motor)
            If group Is Nothing Then
                Return False
            End If

            ' A motor with no group disables the command.
            Return group.AllowIndependantGroupChildMotion

        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo("Run Group Child Command", "Execute")
            ' Unlike CanExecute, which casts this item to OldMotorMovement, this cast targets
            ' MotorMovement, so the first item must convert to both types.
            Dim movement = DirectCast(parameter.Item(0), MotorMovement)
            movement.Motor.RunMovement(movement)
        End Sub

        ''' <summary>
        ''' Shares its display text with LoadGroupChildCommand.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Load Group Child"
        End Function

    End Class
End Namespace
