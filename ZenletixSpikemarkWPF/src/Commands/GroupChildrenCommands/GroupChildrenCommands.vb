' Exposes two group-child commands both as plain ICommand objects and as routed UI commands. The
' constructor builds the delete and remove commands with the same providers. It then registers
' each routed command with handlers that forward Execute and CanExecute to those objects, passing
' the routed event parameter through unchanged.
Imports System.Windows.Input

Namespace Commands.GroupChildrenCommands
Public Class GroupChildrenCommands

    Private _groupProvider As SpikemarkCore.IMotorGroupProvider
    Private _authorizationProvider As SpikemarkCore.IAuthorizationProvider

    Public Property DeleteMotorFromGroupAndShowCmd As ICommand
    Public Property RemoveMotorFromGroupCmd As ICommand

    Public Sub New(ByVal groupProvider As SpikemarkCore.IMotorGroupProvider, ByVal authorizationProvider As SpikemarkCore.IAuthorizationProvider)
        _groupProvider = groupProvider
        _authorizationProvider = authorizationProvider

        DeleteMotorFromGroupAndShowCmd = New DeleteMotorFromGroupAndShowCommand(_groupProvider, _authorizationProvider)
        RemoveMotorFromGroupCmd = New RemoveMotorFromGroupCommand(_groupProvider, _authorizationProvider)

        ' The routed command fields are Shared, so every instance exposes the same routed
        ' commands, and each construction passes them to registration again with its own handlers.
        BrararenCommands.RegisterCommand(_deleteWorldAndGroup, "DeleteMotorFromGroupAndWorld", "Delete from the Show", Nothing, AddressOf ExecuteDeleteFromGroupAndShow, AddressOf CanExecuteDeleteFromGroupAndShow)
        BrararenCommands.RegisterCommand(_removeFromGroup, "RemoveMotorFromGroup", "Leave Group", Nothing, AddressOf ExecuteRemoveMotorFromGroup, AddressOf CanExecuteRemoveMotorFromGroup)

    End Sub

#Region "DeleteMotorFromGroupAndShow Command Parameters"

    Public ReadOnly Property DeleteMotorFromGroupAndShow As RoutedUICommand
        Get
            Return _deleteWorldAndGroup
        End Get
    End Property
    Private Shared _deleteWorldAndGroup As RoutedUICommand

    Public Sub ExecuteDeleteFromGroupAndShow(sender As Object, e As ExecutedRoutedEventArgs)
        Me.DeleteMotorFromGroupAndShowCmd.Execute(e.Parameter)
    End Sub

    Public Sub CanExecuteDeleteFromGroupAndShow(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Marking the query handled stops it routing further, so this answer alone decides whether
        ' the bound control is enabled.
        e.CanExecute = Me.DeleteMotorFromGroupAndShowCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

#Region "RemoveMotorFromGroup Command Parameters"

    Public ReadOnly Property RemoveMotorFromGroup As RoutedUICommand
        Get
            Return _removeFromGroup
        End Get
    End Property
    Private Shared _removeFromGroup As RoutedUICommand

    ''' <summary>
    ''' The parameter must be a Motor for the wrapped command to act. Anything else makes the delete
    ''' command exit without changes.
    ''' </summary>
    Public Sub ExecuteRemoveMotorFromGroup(sender As Object, e As ExecutedRoutedEventArgs)
        Me.RemoveMotorFromGroupCmd.Execute(e.Parameter)
    End Sub

    Public Sub CanExecuteRemoveMotorFromGroup(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Mirrors the delete handler, answering from the remove command and stopping further
        ' routing.
        e.CanExecute = Me.RemoveMotorFromGroupCmd.CanExecute(e.Parameter)
        e.Handled = True
    End Sub

#End Region

End Class
End Namespace
