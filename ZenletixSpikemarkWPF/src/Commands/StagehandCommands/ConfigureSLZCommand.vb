' Opens the SLZ configuration dialog modally, bound to a MotorVM's speed view model; any other
' parameter does nothing.
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.StagehandCommands
''' <summary>
''' Launches the configure SLZ dialog
''' </summary>
Public Class ConfigureSLZCommand
    Inherits BaseCommand

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        Return True
    End Function

    Public Overrides Sub Execute(ByVal param As Object)
        Dim mvm = TryCast(param, MotorVM)
        If mvm Is Nothing = False Then
            ' Copies PositionSymbol from the position view model before binding, so the dialog has
            ' it when it opens.
            mvm.SpeedVM.PositionSymbol = mvm.PositionVM.PositionSymbol
            Dim view As New ConfigureSpeedLimitedZone
            view.DataContext = mvm.SpeedVM
            view.ShowDialog()
        End If
    End Sub
End Class

End Namespace
