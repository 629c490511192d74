' Command that resets every selected motor, expanding selected motor groups into their child
' motors. Availability is simply a non-empty selection, re-evaluated on each selection change.
' Each motor is reset only if connected and resettable, and its drive also gets a reset unless its
' family is CPM.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.Windows.Input

Namespace Commands.StagehandCommands
    Public Class DriveResetCommand : Implements System.Windows.Input.ICommand

        Private Sub SelectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
            ' Passing Nothing as event args is enough here; listeners only need the notice to
            ' re-query CanExecute.
            RaiseEvent CanExecuteChanged(Me, Nothing)
        End Sub


        Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
            _selectionManager = selectionManager
            AddHandler _selectionManager.SelectedStagehands.CollectionChanged, AddressOf SelectionChanged
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            ' Any non-empty selection enables the command, even one with no connected motors; the
            ' per-motor checks happen later in ResetMotor.
            Return _selectionManager.SelectedStagehands.Count > 0
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' A copy of the selection is iterated, so changes during the resets do not disturb the
            ' loop.
            For Each item As StagehandVM In _selectionManager.SelectedStagehands.ToList()
                If TypeOf item.BackingStagehand Is Motor Then
                    Me.ResetMotor(CType(item.BackingStagehand, Motor))
                End If
                ' The two type checks are separate If blocks, so a stagehand that is neither type
                ' is skipped.
                If TypeOf item.BackingStagehand Is MotorGroup Then
                    ' Each child motor goes through the same checks, so a group of three with one
                    ' disconnected motor resets two.
                    For Each childMotor In item.BackingStagehand.Motors
                        Me.ResetMotor(childMotor)
                    Next
                End If
            Next
        End Sub

        Private Sub ResetMotor(ByVal hand As Motor)
            ' Motors that are disconnected or cannot reset are skipped silently, with no log
            ' entry.
            If (hand.Connection.Status = ConnectionState.Connected) AndAlso hand.HardwareInfo.CanReset Then
                ZENLETIX.Logging.ActivityLog.LogInfo(Me, $"Drive Reset Command sent to {hand.Name}")
                hand.Reset()

                ' For CPM drives only the motor reset is sent; every other family also gets a
                ' drive reset.
                If hand.Drive.DriveFamily <> Drive.DriveFamilyEnum.CPM Then
                    hand.Drive.Reset()
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return "Drive Reset Command"
        End Function


        Private ReadOnly _selectionManager As IStagehandSelectionManager
        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    End Class
End Namespace
