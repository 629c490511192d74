Imports Zenletix.SpikemarkCore.MotorStates
Namespace MotorStates.GroupStates
''' <summary>
''' Stopping state for a motor group. It inherits SoftStopping's refusal of new motion requests but
''' ends differently.
''' </summary>
Public Class GroupStopping
    Inherits SoftStopping

    Public Sub New(mg As MotorGroup)
        MyBase.New(mg)
        _group = mg
    End Sub

    Private _group As MotorGroup

    Public Overrides ReadOnly Property IsIdle As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsLoaded As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsRunning As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property IsComplete As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Reports faulted while the stop is in progress, like SoftStopping. All the "ready" flags
    ''' above are False.
    ''' </summary>
    Public Overrides ReadOnly Property IsFaulted As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Unlike SoftStopping, this does not abort motion or inspect fault switches when the stop time
    ''' runs out. It simply installs a new GroupIdle.
    ''' </summary>
    Public Overrides Sub MovementTimeExpired()
        _group.State = New GroupIdle(_group)
    End Sub
End Class
End Namespace
