' Lets the user shift a grouped motor's movement position by an amount typed into a modal dialog.
' CanExecute and Execute both read the first item of the parameter as an OldMotorMovement.
' CanExecute allows the command only when Show.Instance.Stagehands finds a group for that
' movement's motor. Execute opens PositionIncrementDialog over the main window. On confirmation it
' parses the typed amount, adds it to the movement's position, and clamps the sum to the motor's
' MinReverse to MaxForward range.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports ZENLETIX.Logging
Namespace Commands
    Public Class IcrementGroupChildCommand
        Implements ICommand

        Public Sub New()
        End Sub

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            ' The parameter is read late-bound through Item(0), so it must be indexable and its
            ' first element must cast to OldMotorMovement.
            Dim movement = DirectCast(parameter.Item(0), OldMotorMovement)
            If Show.Instance.Stagehands.GetGroupMotorFromChildMotor(movement.Motor) Is Nothing Then
                Return False
            End If

            Return True
        End Function
        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ActivityLog.LogInfo(Me, "Execute")
            Dim movement = DirectCast(parameter.Item(0), OldMotorMovement)

            If Not movement Is Nothing Then
                Dim IncrementPositionDialog = New PositionIncrementDialog(movement)
                IncrementPositionDialog.Owner = My.Application.MainWindow
                IncrementPositionDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner


                ' ShowDialog returns a nullable Boolean, so a cancelled or closed dialog (False or
                ' Nothing) skips the whole update.
                If IncrementPositionDialog.ShowDialog() Then
                    Dim IncAmount As Double = 0
                    ' If the text does not parse, TryParse leaves IncAmount at 0. The position is
                    ' then written back unchanged.
                    Double.TryParse(IncrementPositionDialog.txtInc.Text, IncAmount)
                    ActivityLog.LogInfo(Me, $"Incrementing Move Position By: {IncAmount}")
                    'Increment movement position
                    Dim NewPosition As Double = movement.Position.Value + IncAmount
                    ' Example: position 90 plus an increment of 20 gives 110, which is clamped to
                    ' a MaxForward of 100. Likewise, -40 plus -30 gives -70, which is raised to a
                    ' MinReverse of -50.
                    If NewPosition > movement.Motor.Position.MaxForward Then
                        NewPosition = movement.Motor.Position.MaxForward
                    End If

                    If NewPosition < movement.Motor.Position.MinReverse Then
                        NewPosition = movement.Motor.Position.MinReverse
                    End If

                    movement.Position.Value = NewPosition

                End If

            End If


        End Sub
        ''' <summary>
        ''' Returns the same display text as LoadGroupChildCommand and RunGroupChildCommand.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Load Group Child"
        End Function

    End Class
End Namespace
