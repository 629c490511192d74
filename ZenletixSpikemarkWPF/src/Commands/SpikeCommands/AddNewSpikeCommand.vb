' Adds a new spike named "New Spike" to a motor or motor group view model. CanExecute accepts only
' MotorVM or MotorGroupVM parameters. Execute repeats that check, casts the parameter to
' StagehandVM, and calls AddNewSpike with Double.NaN as the value.
Imports System.Windows.Input
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports ZENLETIX.Logging

Namespace Commands.SpikeCommands
    Public Class AddNewSpikeCommand
        Implements ICommand


#Region "Properties"
#End Region


#Region "Constructor"

        Public Sub New()
        End Sub


#End Region

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
            If TypeOf parameter Is MotorVM Then
                Return True
            End If

            If TypeOf parameter Is MotorGroupVM Then
                Return True
            End If


            Return False
        End Function

        Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
            ' Re-checking here makes a direct call with any other parameter do nothing rather than
            ' fail on the cast.
            If CanExecute(parameter) Then
                DirectCast(parameter, StagehandVM).AddNewSpike("New Spike", Double.NaN)
                ActivityLog.LogInfo("Add Spike Command", "Executed")
            End If
        End Sub
    End Class

End Namespace
