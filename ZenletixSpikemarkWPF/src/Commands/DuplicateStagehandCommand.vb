' Duplicates the selected stagehand by passing it to the matching AddNew method of the show's
' stagehand collection. That method receives the existing item as its source. The command is
' always enabled, and the selection stays on the original.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore

Namespace Commands
Public Class DuplicateStagehandCommand
    Implements ICommand

#Region "ICommand Members"
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim selectedStagehand As Stagehand = Show.Instance.SelectedStagehand
        ' Each test is a separate If rather than ElseIf, so a type passing several TypeOf tests
        ' would run every matching branch. A Nothing selection passes none of them, and nothing
        ' happens.
        If TypeOf (selectedStagehand) Is Motor Then
            Show.Instance.Stagehands.AddNewMotor(CType(selectedStagehand, Motor))
        End If
        If TypeOf (selectedStagehand) Is MotorGroup Then
            Show.Instance.Stagehands.AddNewMotorGroup(CType(selectedStagehand, MotorGroup))
        End If
        If TypeOf (selectedStagehand) Is Fx Then
            Show.Instance.Stagehands.AddNewFx(CType(selectedStagehand, Fx))
        End If
        If TypeOf (selectedStagehand) Is ModbusEffect Then
            Show.Instance.Stagehands.AddNewModbusEffect(CType(selectedStagehand, ModbusEffect))
        End If
        If TypeOf (selectedStagehand) Is Messenger Then
            Show.Instance.Stagehands.AddNewMessenger(CType(selectedStagehand, Messenger))
        End If
        If TypeOf (selectedStagehand) Is OSCStagehand Then
            Show.Instance.Stagehands.AddNewOSCStagehand(CType(selectedStagehand, OSCStagehand))
        End If
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return "Duplicate Stagehand Command"
    End Function
End Class
End Namespace
