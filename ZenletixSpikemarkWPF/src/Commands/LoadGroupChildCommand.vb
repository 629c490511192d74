' Loads one grouped motor's own movement onto that motor, apart from the group. CanExecute finds
' the motor's group and allows the command only when a group exists and its
' AllowIndependantGroupChildMotion flag is set. Execute passes the movement to the motor's
' LoadMovement.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports ZENLETIX.Logging


Namespace Commands
    Public Class LoadGroupChildCommand
        Implements ICommand

        Public Sub New()
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            Dim motorMovement = DirectCast(parameter.Item(0), OldMotorMovement)
            Dim group = Show.Instance.Stagehands.GetGroupMotorFromChildMotor(motorMovement.Motor)
            If group Is Nothing Then
                Return False
            End If

            ' With no group the command is disabled. Otherwise the group's flag alone decides.
            Return group.AllowIndependantGroupChildMotion
        End Function

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Execute")
            ' CanExecute casts the same first item to OldMotorMovement, but Execute casts it to
            ' MotorMovement. The item must convert to both types, or an InvalidCastException is
            ' thrown.
            Dim movement = DirectCast(parameter.Item(0), MotorMovement)
            movement.Motor.LoadMovement(movement)
        End Sub

        Public Overrides Function ToString() As String
            Return "Load Group Child"
        End Function
    End Class
End Namespace
