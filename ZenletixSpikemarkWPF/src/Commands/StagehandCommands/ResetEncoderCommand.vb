' Resets a position's encoder as an unsecured command, logging the action and running the reset
' through the dispatcher. It is enabled only for an absolute encoder that currently reports an
' error. The PropertyChanged subscription prompts a new check whenever either flag changes.
Imports Zenletix.SpikemarkCore
Imports System.Windows
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
''' <summary>
''' Aligns the motor's encoder readings to 0 by resetting the motor's encoder
''' </summary>
Public Class ResetEncoderCommand
    Inherits BaseCommand

    Private _position As Position

    Public Sub New(ByVal pos As Position)
        _position = pos
        AddHandler _position.PropertyChanged, AddressOf HandlePositionPropertyChanged
    End Sub

    Private Sub HandlePositionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a change to IsAbsoluteEncoder or IsEncoderError raises a requery here.
        If e.PropertyName = "IsAbsoluteEncoder" OrElse e.PropertyName = "IsEncoderError" Then
            Me.RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub

    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        ' With a non-absolute encoder the command stays disabled even when an encoder error is
        ' reported.
        If _position.IsAbsoluteEncoder = False Then Return False
        Return _position.IsEncoderError
    End Function

    Public Overrides Sub Execute(ByVal parameter As Object)
        If _position Is Nothing = False Then

            ActivityLog.LogInfo("Clear Encoder Offset Command", "Execute")
            ' The log entry is written before the reset is dispatched, so it appears even if the
            ' reset throws.
            BaseCommand.GetADispatcher.Invoke(Sub() _position.ResetEncoder())

        End If
    End Sub

End Class
End Namespace
