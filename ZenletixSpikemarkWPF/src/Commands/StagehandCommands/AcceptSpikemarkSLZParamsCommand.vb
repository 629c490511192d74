' Lets an operator accept speed-limited-zone parameters for one motor, and is enabled only while
' that motor is in its SpeedLimitedZoneMismatch state. The command listens to the motor's
' PropertyChanged event and raises CanExecuteChanged whenever State changes. Executing it hands
' the motor to an UpdateSLZPramsCommand.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports ZENLETIX.Logging

Namespace Commands.StagehandCommands
    Public Class AcceptSpikemarkSLZParamsCommand
        Inherits SecuredCommand

        Private _mtr As Motor

        Public Sub New(ByVal mtr As Motor)
            _mtr = mtr
            ' The handler is never removed, so the motor keeps a reference to this command for as
            ' long as it lives.
            AddHandler _mtr.PropertyChanged, AddressOf HandleMotorPropertyChanged
        End Sub

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            ' Reference comparison against the state object in States; enabled only in the
            ' SpeedLimitedZoneMismatch state.
            Return _mtr.State Is _mtr.States(MotorStates.MotorState.MotorStateEnum.SpeedLimitedZoneMismatch)
        End Function

        Private _Name As String = "Accept Spikemark SLZ Params"

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        <AuthorizationAspect(PermissionName:="Configure SLZ Params")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            Dim configSLZ As UpdateSLZPramsCommand = New UpdateSLZPramsCommand
            ' The inner command's own CanExecute decides whether it runs. The log line below is
            ' written either way.
            If configSLZ.CanExecute(_mtr) Then
                configSLZ.Execute(_mtr)
            End If
            ActivityLog.LogInfo("Accept Spikemark SLZ Params", "Executed command")
        End Sub

        Private Sub HandleMotorPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "State" Then
                ' Property changes other than State leave CanExecute untouched.
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub
    End Class
End Namespace
