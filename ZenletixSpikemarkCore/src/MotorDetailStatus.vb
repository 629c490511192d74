''' <summary>
''' Decodes the motion controller's status byte that the stagehand reports as its detail status:
''' bit 2 trajectory complete, bit 5 excessive position error, bit 7 motor off.
''' </summary>
Public Class MotorDetailStatus
    Inherits BaseComponent

    Private Enum DetailStatusMask
        TrajectoryComplete = 4
        ExcessivePositionError = 32
        MotorOff = 128
    End Enum

    Private _value As Integer = 0

    ''' <summary>
    ''' The status byte as last reported, or as SetTrajectoryToIncomplete left it.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(value As Integer)
            If value <> _value Then
                _value = value
                NotifyPropertyChanged(NameOf(TrajectoryComplete))
                NotifyPropertyChanged(NameOf(ExcessivePositionError))
                NotifyPropertyChanged(NameOf(MotorOff))
            End If
        End Set
    End Property

    Public ReadOnly Property TrajectoryComplete As Boolean
        Get
            Return (_value And DetailStatusMask.TrajectoryComplete) <> 0
        End Get
    End Property

    Public ReadOnly Property ExcessivePositionError As Boolean
        Get
            Return (_value And DetailStatusMask.ExcessivePositionError) <> 0
        End Get
    End Property

    Public ReadOnly Property MotorOff As Boolean
        Get
            Return (_value And DetailStatusMask.MotorOff) <> 0
        End Get
    End Property

    ''' <summary>
    ''' Called when a trajectory starts or is stopped: the complete flag from before no longer
    ''' holds, so the next report that says complete is taken as the end of this trajectory.
    ''' </summary>
    Public Sub SetTrajectoryToIncomplete()
        Value = _value And Not DetailStatusMask.TrajectoryComplete
    End Sub

End Class
