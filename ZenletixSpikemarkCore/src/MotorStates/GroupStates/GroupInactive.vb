Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.MotorStates.FaultedStateBase
Namespace MotorStates.GroupStates
''' <summary>
''' Inactive state for a motor group. Leaving it goes straight to a group-specific Idle or
''' Disconnected state, instead of any state from the motor States table.
''' </summary>
Public Class GroupInactive
    Inherits Inactive

    Public Sub New(mg As MotorGroup)
        MyBase.New(mg)
        ' The group is kept with its own type so group state objects can be assigned to its State.
        _group = mg
    End Sub

    Private _group As MotorGroup

    Public Overrides Sub SetActive()
        ' No cleared fault is involved when reactivating, so Nothing is passed; the override below
        ' ignores the argument.
        FallBackToFaultedOrIdle(Nothing)
    End Sub

    Public Overrides ReadOnly Property StateName As String
        Get
            Return "GroupInactive"
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"{_group.Name} Inactive"
    End Function

    Protected Overrides Sub FallBackToFaultedOrIdle(clearedState As FaultedStateBase)
        ' Only a Connected status leads to GroupIdle. Any other status yields a new
        ' GroupDisconnected.
        If _motor.Connection.Status = Zenletix.SpikemarkCore.ConnectionState.Connected Then
            _group.State = New GroupIdle(_group)
        Else
            _group.State = New GroupDisconnected(_group)
        End If
    End Sub
End Class
End Namespace
