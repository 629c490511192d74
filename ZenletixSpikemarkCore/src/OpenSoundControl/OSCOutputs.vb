' Defines show-control outputs that follow a motor and publish its position.
' BaseCommunicationOutput supplies the active flag, the name, change notification and a list of
' property observers, and BaseStagehandCommunicationOutput adds the connection that messages are
' queued on. BaseMotorCommunicationOutput watches the motor's State and, when a movement starts,
' rebuilds a trajectory simulation used to estimate position and speed between motor reports.
' MotorPositionOSCOutput's Update takes a millisecond tick and builds a one-float OSC message from
' the estimate while the motor runs, or from the reported position otherwise.
' UnregisterFromUpdates detaches the observers and drops the motor, after which Update does
' nothing.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.ShowControlOutput

Namespace OpenSoundControl

    Public Class MotorPositionOSCOutput
        Inherits BaseMotorCommunicationOutput

        Private _Address As String
        Private _OSCMessage As OpenSoundControl.Message
        Private _scaling As Single = 1.0

        Public Sub New(motor As Stagehand)
            MyBase.New(motor)
            ' Each Update builds its message to this address.
            Address = "/cue/2/translation/x/live"
        End Sub

#Region "Properties"
        Public Property Address As String
            Get
                Return _Address
            End Get
            Set(ByVal value As String)
                _Address = value
            End Set
        End Property
        Public Property OSCMessage As Message
            Get
                Return _OSCMessage
            End Get
            Set(value As Message)
                _OSCMessage = value
            End Set
        End Property
        Public Property Scaling As Single
            Get
                Return _scaling
            End Get
            Set(value As Single)
                ' Changes below 0.0001 are treated as no change and raise no notification.
                If Math.Abs(_scaling - value) < 0.0001 Then Exit Property
                _scaling = value
                NotifyPropertyChanged("Scaling")
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Does nothing until the output is active and a motor is attached. Each call replaces
        ''' OSCMessage with a new message to Address holding one float, the position times Scaling:
        ''' position 250 with Scaling 0.01 gives 2.5.
        ''' </summary>
        Public Overrides Sub Update(tick As Integer)
            If _motor Is Nothing Then Exit Sub
            If IsActive = False Then Exit Sub

            Dim motorPosition As Double
            ' While running, the position is estimated from the simulation for this tick; when
            ' stopped, the reported value is used directly.
            If _motor.IsRunning Then
                motorPosition = GetFreshestMotorPositionValue(tick)
            Else
                motorPosition = _motor.Position.Value
            End If

            OSCMessage = New Message(Address)
            OSCMessage.AddFloatArgument(CSng(motorPosition * Scaling))
        End Sub

#End Region

    End Class

End Namespace


Namespace ShowControlOutput

    Public MustInherit Class BaseMotorCommunicationOutput
        Inherits BaseStagehandCommunicationOutput

        Private _isRunningComplexMotion As Boolean

#Region "Constructor"
        Public Sub New(motor As Stagehand)
            ' CType requires the stagehand to be a Motor, and any other type makes construction
            ' fail. The implicit base constructor has already created the observer list that
            ' AddObserver uses below.
            _motor = CType(motor, Motor)
            _outputName = _motor.Name
            ' Starts with a simulation built from default builder settings until the first
            ' movement is cached.
            Simulator = New Simulation.TrajectorySimulation.Builder().Build()

            ' ProcessMotorStateChange is called whenever the motor's State property changes.
            AddObserver(_motor, "State", AddressOf ProcessMotorStateChange)
        End Sub
#End Region

#Region "Properties"
        Protected _motor As Motor
        Public Overrides ReadOnly Property Stagehand() As Stagehand
            Get
                Return _motor
            End Get
        End Property

        Private _simulator As Simulation.TrajectorySimulation
        Public Property Simulator() As Simulation.TrajectorySimulation
            Get
                Return _simulator
            End Get
            Private Set(ByVal value As Simulation.TrajectorySimulation)
                If value Is _simulator Then Exit Property
                _simulator = value
                NotifyPropertyChanged("Simulator")
            End Set
        End Property
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Runs for inactive outputs too, so an output switched on during a move estimates from that
        ''' move rather than from the empty starting simulation.
        ''' </summary>
        Private Sub ProcessMotorStateChange()
            ' The movement is cached before _isRunningComplexMotion is updated, so
            ' CacheMovementIntoSimulator sees the flag from the previous state change. A movement
            ' that starts right after one that had another movement loaded is therefore chained
            ' onto the current simulation.
            If _motor.IsRunningWithoutAnotherMovementLoaded Then
                CacheMovementIntoSimulator()
            End If
            _isRunningComplexMotion = _motor.IsRunningWithAnotherMovementLoaded
        End Sub

        Private Sub CacheMovementIntoSimulator()
            ' This branch passes the simulation in use to the builder as the previous trajectory.
            ' Start times come from Environment.TickCount, so ticks given to the estimates must
            ' come from the same millisecond clock to line up with the trajectory.
            If _isRunningComplexMotion And Simulator IsNot Nothing Then
                Simulator = New Simulation.TrajectorySimulation.Builder() _
                    .SetPreviousTrajectory(Simulator) _
                    .SetStartTimeMS(Environment.TickCount) _
                    .SetStartPosition(_motor.Position.Value) _
                    .SetTargetPosition(_motor.CurrentMovement.Position.Value) _
                    .SetSpeed(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Speed) _
                    .SetAccel(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Acceleration) _
                    .SetDecel(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Deceleration) _
                    .Build()
            ElseIf _motor.CurrentMovement IsNot Nothing Then
                ' CurrentMovement must be a MotorMovement to supply speed and ramp settings; any
                ' other type makes DirectCast throw.
                Simulator = New Simulation.TrajectorySimulation.Builder() _
                    .SetStartTimeMS(Environment.TickCount) _
                    .SetStartPosition(_motor.Position.Value) _
                    .SetTargetPosition(_motor.CurrentMovement.Position.Value) _
                    .SetSpeed(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Speed) _
                    .SetAccel(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Acceleration) _
                    .SetDecel(DirectCast(_motor.CurrentMovement, Movements.MotorMovement).Deceleration) _
                    .Build()
            Else
                ' A move outside any movement (e.g. MoveToPosition) has no trajectory to estimate
                ' from, so the reported values are used until the next movement is cached.
                Simulator = Nothing
            End If
        End Sub
#End Region

#Region "Protected Methods"
        Protected Function GetFreshestMotorPositionValue(tickCount As Object) As Double
            If Simulator IsNot Nothing Then
                ' The tick must convert to Integer for CInt. The simulation is asked for the value
                ' at that millisecond, and the reported position is the fallback when no
                ' simulation is cached.
                Return Simulator.GetPositionAtMillisecond(CInt(tickCount))
            Else
                Return _motor.Position.Value
            End If
        End Function

        Protected Function GetFreshestMotorSpeedValue(tickCount As Object) As Double
            If Simulator IsNot Nothing Then
                Return Simulator.GetVelocityAtMillisecond(CInt(tickCount))
            Else
                Return _motor.Speed.Value
            End If
        End Function
#End Region

#Region "Public Methods"
        Public Overrides Sub UnregisterFromUpdates()
            ' A second call finds _motor already Nothing and returns, and Update also stops once
            ' _motor is cleared.
            If _motor Is Nothing Then Exit Sub

            RemoveAllObservers()
            _motor = Nothing
        End Sub
#End Region

    End Class

    Public MustInherit Class BaseStagehandCommunicationOutput
        Inherits BaseCommunicationOutput

#Region "Properties"
        Public MustOverride ReadOnly Property Stagehand As Stagehand

        Private _showControlConnection As IShowControlConnection
        Public Property ShowControlConnection As IShowControlConnection
            Get
                Return _showControlConnection
            End Get
            Set(value As IShowControlConnection)
                If value Is _showControlConnection Then Exit Property

                _showControlConnection = value
            End Set
        End Property
#End Region

#Region "Protected Methods"
        ''' <summary>
        ''' Queues text on ShowControlConnection, which must be set. If the connection is disposed
        ''' or in an invalid state, the message is dropped without raising.
        ''' </summary>
        Protected Sub SendOutputMessage(positionOutput As String)
            Try
                ShowControlConnection.AddOutputMessageToQueue(positionOutput)
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
        End Sub

#End Region

    End Class

    Public MustInherit Class BaseCommunicationOutput
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _observers As List(Of Observer)
        Public Sub New()
            _observers = New List(Of Observer)
        End Sub

#Region "Properties"
        Private _active As Boolean = False
        ''' <summary>
        ''' Starts False, so subclasses that check it produce nothing until switched on; a
        ''' notification is raised only on a real change.
        ''' </summary>
        Public Property IsActive As Boolean
            Get
                Return _active
            End Get
            Set(ByVal value As Boolean)
                If value = _active Then Exit Property

                _active = value
                NotifyPropertyChanged("IsActive")
            End Set
        End Property

        Protected _outputName As String
        Public Overridable Property OutputName As String
            Get
                Return _outputName
            End Get
            Set(ByVal value As String)
                If value = _outputName Then Exit Property

                _outputName = value
                NotifyPropertyChanged("OutputName")
            End Set
        End Property
#End Region

#Region "Public Methods"
        Public Sub AddObserver(item As BaseComponent, prop As String, method As Observer.SendMethod)
            Dim o As Observer = New Observer(item, prop, method)
            _observers.Add(o)
        End Sub

        Public Sub RemoveObserver(item As Observer)
            item.Unregister()
            _observers.Remove(item)
        End Sub

        Public Sub RemoveAllObservers()
            ' Iterates over a copy because RemoveObserver removes from _observers, and changing a
            ' List during For Each over it would throw.
            For Each o In _observers.ToArray
                RemoveObserver(o)
            Next
        End Sub
#End Region

#Region "Update and Unregister"
        Public MustOverride Sub Update(tick As Integer)
        Public MustOverride Sub UnregisterFromUpdates()
#End Region

#Region "Event Handling"
        Protected Overridable Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub
#End Region

    End Class
End Namespace
