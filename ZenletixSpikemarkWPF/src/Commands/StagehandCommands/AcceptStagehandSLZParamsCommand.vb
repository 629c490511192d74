Imports PostSharp.Aspects
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands

''' <summary>
''' Command to set the stagehand's speed limited zone parameters with the spikemark's SLZ parameters
''' </summary>
Public Class AcceptStagehandSLZParamsCommand
    Inherits SecuredCommand

    ''' <summary>
    ''' Which motor's State and Speed settings this command reads and writes; fixed at construction.
    ''' </summary>
    Private _mtr As Motor
    Private _Name As String = "Accept Stagehand SLZ Params"

    Public Sub New(ByVal mtr As Motor)
        _mtr = mtr
        AddHandler _mtr.PropertyChanged, AddressOf HandleMotorPropertyChanged
    End Sub

    Protected Overrides ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
        ' Enabled only while the motor is held in the speed limited zone mismatch state, so zone
        ' settings are never copied during a move.
        Return _mtr.State Is _mtr.States(MotorStates.MotorState.MotorStateEnum.SpeedLimitedZoneMismatch)
    End Function

    <AuthorizationAspect(PermissionName:="Configure SLZ Params")>
    Protected Overrides Sub SecureExecute(parameter As Object)
        ' The four stagehand values are copied first because the update command reads its values
        ' from these Speed properties.
        _mtr.Speed.ForwardSLZSpeed = _mtr.Speed.StagehandFwdSLZSpeed
        _mtr.Speed.ForwardSLZPosition = _mtr.Speed.StagehandFwdSLZPosition
        _mtr.Speed.ReverseSLZSpeed = _mtr.Speed.StagehandRevSLZSpeed
        _mtr.Speed.ReverseSLZPosition = _mtr.Speed.StagehandRevSLZPosition
        Dim update = New UpdateSLZPramsCommand
        ' If the motor is running the update is skipped, but the copied values and the log entry
        ' below remain.
        If update.CanExecute(_mtr) Then
            update.Execute(_mtr)
        End If

        ActivityLog.LogInfo("Accept Stagehand SLZ Params", "Executed command")
    End Sub

    Private Sub HandleMotorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Only State affects SecureCanExecute, so other property changes do not requery the
        ' command.
        If e.PropertyName = "State" Then
            RaiseCanExecuteChanged(Nothing, Nothing)
        End If
    End Sub
End Class

End Namespace
