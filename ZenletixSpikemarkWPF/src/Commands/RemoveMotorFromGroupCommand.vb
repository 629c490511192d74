' Moves a motor out of its motor group and back into the show, taking the motor from the first
' item of the command parameter.
Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class RemoveMotorFromGroupCommand
    Implements System.Windows.Input.ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean _
         Implements System.Windows.Input.ICommand.CanExecute
        If Show.Instance.RunOnlyMode Then Return False

        ' The parameter is used late-bound as a collection, so it must expose Count and Item; an
        ' empty one disables the command.
        If (parameter.Count = 0) Then
            Return False
        End If

        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim m = CType(parameter.Item(0), Motor)

        ' The owning group is found from the child motor, and that group performs the move.
        Show.Instance.Stagehands.GetGroupMotorFromChildMotor(m).MoveMotorToShow(m)
    End Sub
    Public Overrides Function ToString() As String
        Return "Remove from group"
    End Function

End Class
End Namespace
