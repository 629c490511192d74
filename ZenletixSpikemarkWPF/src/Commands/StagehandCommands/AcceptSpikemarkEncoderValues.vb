' Wraps the position's spikemark-encoder acceptance in a secured command bound to one Position.
' The constructor subscribes to the position's PropertyChanged. Each IsEncoderError change then
' raises CanExecuteChanged, and bound controls ask SecureCanExecute again. That check enables the
' command only while the position reports an encoder error.
Imports PostSharp.Aspects
Imports System.Windows
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
''' <summary>
''' Accepts the current encoder value as the best measure of where the stagehand is actually at. Sets the
''' spikemark encoder values to match the stagehand
''' </summary>
Public Class AcceptSpikemarkEncoderValues
    Inherits SecuredCommand

    Private _position As Position
    Private _Name As String = "Accept Spikemark Encoder Values"

    Public Sub New(ByVal pos As Position)
        _position = pos
        AddHandler _position.PropertyChanged, AddressOf HandlePositionPropertyChanged
    End Sub

    Private Sub HandlePositionPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsEncoderError" Then
            Me.RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' The attribute tags this execution with the permission name "Accept Spikemark Encoder
    ''' Values".
    ''' </summary>
    <AuthorizationAspect(PermissionName:="Accept Spikemark Encoder Values")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        If _position Is Nothing = False Then

            ActivityLog.LogInfo("Accept Spikemark Encoder Values Command", "Execute")
            ' The call runs through the dispatcher returned by BaseCommand.GetADispatcher rather
            ' than directly on the calling thread.
            BaseCommand.GetADispatcher.Invoke(Sub() _position.AcceptSpikemarkEncoderValues())

        End If
    End Sub

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' Returns IsEncoderError directly, so with no error reported there is nothing to accept
        ' and the command stays disabled.
        Return _position.IsEncoderError
    End Function
End Class

End Namespace
