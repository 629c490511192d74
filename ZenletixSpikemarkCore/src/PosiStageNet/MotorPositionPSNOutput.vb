Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace PosiStageNet
    ''' <summary>
    ''' Reports one motor as a PosiStageNet tracker: its position, speed and target lie on the axis
    ''' given by Direction, the other two axes stay 0. The PSNController encodes the trackers.
    ''' </summary>
    Public Class MotorPositionPSNOutput
        Inherits BaseMotorCommunicationOutput

        Private ReadOnly _tracker As Tracker
        Private _direction As MotionDirection = MotionDirection.X

        Public Sub New(motor As Stagehand, trackerId As UShort)
            MyBase.New(motor)
            _tracker = New Tracker(trackerId, OutputName)
        End Sub

#Region "Properties"
        Public ReadOnly Property Tracker As Tracker
            Get
                Return _tracker
            End Get
        End Property

        Public Property Direction As MotionDirection
            Get
                Return _direction
            End Get
            Set(value As MotionDirection)
                If value = _direction Then Exit Property
                _direction = value
                NotifyPropertyChanged("Direction")
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Fills the tracker from the motor. While running, position and speed are the estimates
        ''' for this tick; otherwise the last reported values.
        ''' </summary>
        Public Overrides Sub Update(tick As Integer)
            If _motor Is Nothing OrElse Not IsActive Then Exit Sub

            Dim position, speed As Double
            If _motor.IsRunning Then
                position = GetFreshestMotorPositionValue(tick)
                speed = GetFreshestMotorSpeedValue(tick)
            Else
                position = _motor.Position.Value
                speed = _motor.Speed.Value
            End If

            _tracker.Name = OutputName
            Dim p As Single() = OnAxis(position)
            Dim s As Single() = OnAxis(speed)
            Dim t As Single() = OnAxis(_motor.Position.DesiredPosition)
            _tracker.SetPosition(p(0), p(1), p(2))
            _tracker.SetSpeed(s(0), s(1), s(2))
            _tracker.SetTargetPosition(t(0), t(1), t(2))
        End Sub
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' The value as an x, y, z vector along Direction.
        ''' </summary>
        Private Function OnAxis(value As Double) As Single()
            Dim vector As Single() = {0, 0, 0}
            vector(CInt(Direction)) = CSng(value)
            Return vector
        End Function
#End Region

    End Class
End Namespace
