' Deletes a motor from its parent motor group after the user confirms. The parameter is expected
' to be a collection, and only its first item is used. CanExecute requires the collection to be
' non-empty, and run-only mode disables the command.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class DeleteMotorFromGroupAndWorldCommand
    Implements ICommand

#Region "ICommand Members"

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute

        If Show.Instance.RunOnlyMode Then
            Return False
        Else
            ' Because parameter is late-bound, Count is resolved at run time; OrElse ensures it is
            ' never read on Nothing.
            If parameter Is Nothing OrElse parameter.Count = 0 Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim motorToDelete As Motor
        Dim groupMotorAbove As MotorGroup
        Dim result As MessageBoxResult
        ' The first item is implicitly narrowed to Motor, so any further items in the collection
        ' are ignored.
        motorToDelete = parameter.Item(0)
        groupMotorAbove = Show.Instance.Stagehands.GetGroupMotorFromChildMotor(motorToDelete)
        result = MessageBox.Show(String.Format("You are about to delete {0} from your show. This can not be undone. Do you want to continue?", motorToDelete.Name), "Spikemark", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
        ' Choosing Cancel or closing the box leaves the group and show untouched.
        If result = MessageBoxResult.OK Then
            groupMotorAbove.DuplicatedMotor = Nothing
            groupMotorAbove.SafelyRemoveMotor(motorToDelete)
        End If
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return "Delete from group and world"
    End Function
End Class
End Namespace
