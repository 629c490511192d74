Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports ZENLETIX.Logging

Namespace Commands
    ''' <summary>
    ''' Disconnects every stagehand of the show and the motors of each group.
    ''' </summary>
    Public Class DisconnectAllCommand : Implements ICommand

        ''' <summary>
        ''' Nothing in this class raises CanExecuteChanged, which fits a CanExecute that never
        ''' changes.
        ''' </summary>
        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Executed")
            ' ToList makes a copy first, so the loop walks a list taken before any disconnect
            ' runs.
            For Each stagehand In Show.Instance.Stagehands.ToList()
                stagehand.Connection.Disconnect()
                ' For a group, its own connection is dropped first and then each motor's, each
                ' through a copy of the motor list. Other stagehands only drop their own
                ' connection.
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then
                    For Each mtr In group.Motors.ToList()
                        mtr.Connection.Disconnect()
                    Next
                End If
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return "Disconnect All Command"
        End Function
    End Class
End Namespace
