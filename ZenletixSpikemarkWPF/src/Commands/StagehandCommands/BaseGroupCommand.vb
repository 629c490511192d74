' Provides the base for commands that act on a selected motor group. It listens to the selection
' manager and caches the group behind the selected stagehand. It then signals that CanExecute may
' have changed, and the command is enabled only while such a group exists.
Imports System.ComponentModel
Imports Zenletix.SpikeMarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands

    Public MustInherit Class BaseGroupCommand : Inherits BaseCommand

        Private _SelectionManager As ViewModels.IStagehandSelectionManager

        Sub New(selectionManager As IStagehandSelectionManager)
            Me._SelectionManager = selectionManager
            ' The handler is attached through the SelectionManager property, which reads the field
            ' set on the line above, so that assignment must come first.
            AddHandler SelectionManager.PropertyChanged, AddressOf SelectedStagehandChanged
        End Sub

        Protected ReadOnly Property SelectionManager As ViewModels.IStagehandSelectionManager
            Get
                Return _SelectionManager
            End Get
        End Property

        Private _SelectedGroup As MotorGroup
        Protected Property SelectedGroup As MotorGroup
            Get
                Return _SelectedGroup
            End Get
            Set(value As MotorGroup)
                _SelectedGroup = value
            End Set
        End Property

        Private Sub SelectedStagehandChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "SelectedStagehand" Then
                If SelectionManager.SelectedStagehand Is Nothing Then
                    SelectedGroup = Nothing
                Else
                    ' A backing stagehand that is not a MotorGroup yields Nothing, which disables
                    ' the command.
                    SelectedGroup = TryCast(SelectionManager.SelectedStagehand.BackingStagehand, MotorGroup)
                End If

                RaiseCanExecuteChanged(Me, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' The result depends only on the cached group, so it stays stale until the next
        ''' SelectedStagehand notification.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If SelectedGroup Is Nothing Then
                Return False
            End If

            Return True
        End Function
    End Class

End Namespace
