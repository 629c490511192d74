' Base for secured commands that act on one selected motor. The constructor subscribes to the
' selection manager's PropertyChanged. When "SelectedStagehand" changes,
' SingleStagehandSelectionChanged caches the selected stagehand's backing Motor, or Nothing, in
' SelectedMotor and raises CanExecuteChanged. CanExecute returns False when there is no motor,
' otherwise defers to SecureCanExecute, and maps UnauthorizedAccessException to False.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.StagehandCommands
Public MustInherit Class BaseMotorCommand
    Inherits SecuredCommand

    Public Sub New(ByVal selectionManager As IStagehandSelectionManager)
        MyBase.New()
        Me._SelectionManager = selectionManager
        ' SelectedMotor stays Nothing, and so CanExecute stays False, until the selection manager
        ' raises its first SelectedStagehand change after construction.
        AddHandler Me._SelectionManager.PropertyChanged, AddressOf Me.SingleStagehandSelectionChanged
    End Sub

    Private _SelectionManager As IStagehandSelectionManager
    Protected ReadOnly Property SelectionManager As IStagehandSelectionManager
        Get
            Return _SelectionManager
        End Get
    End Property

    Private _SelectedMotor As Motor
    Protected Property SelectedMotor As Motor
        Get
            Return _SelectedMotor
        End Get
        Set(value As Motor)
            _SelectedMotor = value
        End Set
    End Property

    Protected Overridable Sub SingleStagehandSelectionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Any other property name is ignored, so SelectedMotor updates only on this exact name.
        If e.PropertyName = "SelectedStagehand" Then
            If Me.SelectionManager.SelectedStagehand Is Nothing Then
                Me.SelectedMotor = Nothing
            Else
                Me.SelectedMotor = TryCast(Me.SelectionManager.SelectedStagehand.BackingStagehand, Motor)
            End If
            Me.RaiseCanExecuteChanged(Me, Nothing)
        End If

    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        If Me.SelectedMotor Is Nothing Then
            Return False
        Else
            Try
                Return SecureCanExecute(parameter)
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End If
    End Function

End Class
End Namespace
