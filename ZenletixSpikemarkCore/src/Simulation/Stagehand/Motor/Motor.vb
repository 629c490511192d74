' Simulates a motor axis that answers text requests and advances its position over time.
' ProcessRequest splits a comma-separated request, picks a handler by its first field and forwards
' it to the current StateBase object, so replies depend on the axis state. Update is driven by an
' outside tick and takes acceleration, position and speed from that same state. Both run under
' _simulationLock, so a request never sees a half-finished update.
Imports Zenletix.SpikemarkCore.Simulation.Stagehand.Motor.States

Namespace Simulation.Stagehand.Motor
Partial Public Class MotorSim
    Inherits StagehandSim

    ''' <summary>
    ''' Manual speeds use a 0 to 255 scale. Standstill is at 128, full reverse at 0 and full forward
    ''' at 255.
    ''' </summary>
    Public Const FULL_REV_MANUAL_SPEED As Integer = 0
    Public Const ZERO_MANUAL_SPEED As Integer = 128
    Public Const FULL_FWD_MANUAL_SPEED As Integer = 255

    ''' <summary>
    ''' Converts elapsed milliseconds into samples for CalculatePosition. An 8 ms tick gives 31.25,
    ''' which CInt rounds to 31.
    ''' </summary>
    Public Const SAMPLES_PER_MILLISECOND As Double = 3.90625

    ''' <summary>
    ''' Maps each opcode to its handler. It is filled once by InitProcessors, which must run before
    ''' any request is processed.
    ''' </summary>
    Private ReadOnly _processors As New Dictionary(Of String, RequestProcessor)

    Private _actualPosition As Integer
    Private _maxSpeed As Integer

    ''' <summary>
    ''' The axis starts in Idle. Every request handler and limit setter calls whichever state is
    ''' held here.
    ''' </summary>
    Private _state As StateBase = New Idle(Me)

    Public Sub New()
        InitProcessors()
        InitSimulation()
    End Sub

    ''' <summary>
    ''' newTick is an absolute time, not a delta. The elapsed time is its difference from the tick
    ''' stored on the previous call.
    ''' </summary>
    Public Overrides Sub Update(ByVal newTick As Integer)
        SyncLock _simulationLock
        _deltaMillisecondsTime = newTick - CurrentMilliseondsTime
        _currentMillisecondTime = newTick
        ' Order matters here. The position step uses this tick's acceleration but still the
        ' previous tick's speed. The state may then overwrite the position before the new speed is
        ' read.
        Acceleration = State.GetAcceleration()
        CalculatePosition()
        ' A state that follows a trajectory sets the position from it here.
        State.Update(newTick)
        Speed = State.GetSpeed() 'which can be signed, after accel(which can be signed)
        End SyncLock
    End Sub

#Region "update vars: speed, accel, position"

    Private _speed As Integer
    Private _accel As Integer

    Private _deltaMillisecondsTime As Integer
    Private _currentMillisecondTime As Integer

    Private Function CalculatePosition() As Integer
        'use speed and delta time to calculate a delta position.
        Dim deltasamples As Integer = CInt(DeltaMillisecondsTime * SAMPLES_PER_MILLISECOND)
        ' This is a constant-acceleration step counted in samples. With 31 samples, Speed 10 and
        ' Acceleration 2 it gives 310 + 961 = 1271. The division is floating-point, so with
        ' Acceleration 1 it gives 310 + 480.5 = 790.5, which CInt rounds to 790. Negative values
        ' move the position backward.
        Dim deltapos = CInt(Speed * deltasamples + Acceleration * deltasamples * deltasamples / 2)
        ActualPosition = ActualPosition + deltapos
    End Function

#End Region

    Public Overrides Sub ProcessRequest(ByVal request As String)
        ' The handler receives the whole array, with the opcode still at index 0 and every
        ' argument still a string.
        Dim args As String() = request.Split({","c})
        ' args(0) selects the handler; an opcode with no registered processor throws
        ' KeyNotFoundException rather than producing a response.
        Dim response As String
        SyncLock _simulationLock
            response = _processors(args(0)).Invoke(args)
        End SyncLock
        ' The event is raised after the lock is released, so RequestProcessed subscribers run
        ' without holding _simulationLock.
        NotifyRequestProcessed(response)
    End Sub


#Region "auto states"

    ''' <summary>
    ''' Replacing the state changes how every later request, tick and limit change is handled.
    ''' Assigning the instance already in place is ignored.
    ''' </summary>
    Public Property State As StateBase
        Get
            Return _state
        End Get
        Set(ByVal value As StateBase)
            If _state Is value Then
                Return
            End If
            _state = value
        End Set
    End Property

    Public Property MaxSpeed As Integer
        Get
            Return _maxSpeed
        End Get
        Set(ByVal value As Integer)
            If _maxSpeed = value Then
                Return
            End If
            _maxSpeed = value
        End Set
    End Property

    Public Property Speed As Integer
        Get
            Return _speed
        End Get
        Set(ByVal value As Integer)
            If _speed = value Then
                Return
            End If
            _speed = value
        End Set
    End Property

    Public Property Acceleration As Integer
        Get
            Return _accel
        End Get
        Set(ByVal value As Integer)
            If _accel = value Then
                Return
            End If
            _accel = value
        End Set
    End Property

    Public ReadOnly Property DeltaMillisecondsTime As Integer
        Get
            Return _deltaMillisecondsTime
        End Get
    End Property

    Public ReadOnly Property CurrentMilliseondsTime As Integer
        Get
            Return _currentMillisecondTime
        End Get
    End Property

    ''' <summary>
    ''' Nothing is stored here, so every write, even a repeated one, reaches the current state's
    ''' activate or deactivate method.
    ''' </summary>
    Public WriteOnly Property RevLimit As Boolean
        Set(ByVal value As Boolean)
            If value Then
                State.ActivateRevLimit()
            Else
                State.DeactivateRevLimit()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works like RevLimit, but for the forward limit.
    ''' </summary>
    Public WriteOnly Property FwdLimit As Boolean
        Set(ByVal value As Boolean)
            If value Then
                State.ActivateFwdLimit()
            Else
                State.DeactivateFwdLimit()
            End If
        End Set
    End Property

    Public Property ActualPosition As Integer
        Get
            Return _actualPosition
        End Get
        Set(ByVal value As Integer)
            If _actualPosition = value Then
                Return
            End If
            _actualPosition = value
        End Set
    End Property

#End Region

#Region "Requests"
    ''' <summary>
    ''' Each handler only forwards the split request, so the reply string comes entirely from the
    ''' current state.
    ''' </summary>
    Private Function ProcessActualPosition(ByVal args As String()) As String
        Return State.ReadActualPosition(args)
    End Function
    Private Function ProcessLimitStatus(ByVal args As String()) As String
        Return State.LimitStatus(args)
    End Function
    Private Function ProcessEnable(ByVal args As String()) As String
        Return State.Enable(args)
    End Function
    Private Function ProcessDisable(ByVal args As String()) As String
        Return State.Disable(args)
    End Function
    Private Function ProcessManualMode(ByVal args As String()) As String
        Return State.ManualMode(args)
    End Function
    Private Function ProcessAutoMode(ByVal args As String()) As String
        Return State.AutoMode(args)
    End Function
    Private Function ProcessKill(ByVal args As String()) As String
        Return State.Kill(args)
    End Function

    Private Function ProcessSetManualSpeed(ByVal args As String()) As String
        Return State.SetManualSpeed(args)
    End Function

    ''' <summary>
    ''' Handlers are assigned by key, so a repeated opcode would replace the earlier handler instead
    ''' of throwing.
    ''' </summary>
    Private Sub InitProcessors()
        _processors(MotorOpcodes.READ_ACTUAL_POSITION) = New RequestProcessor(AddressOf ProcessActualPosition)
        _processors(MotorOpcodes.LIMIT_STATUS) = New RequestProcessor(AddressOf ProcessLimitStatus)
        _processors(MotorOpcodes.ENABLE_AXIS) = New RequestProcessor(AddressOf ProcessEnable)
        _processors(MotorOpcodes.DISABLE_AXIS) = New RequestProcessor(AddressOf ProcessDisable)
        _processors(MotorOpcodes.MANUAL_MODE) = New RequestProcessor(AddressOf ProcessManualMode)
        _processors(MotorOpcodes.AUTO_MODE) = New RequestProcessor(AddressOf ProcessAutoMode)
        _processors(MotorOpcodes.KILL) = New RequestProcessor(AddressOf ProcessKill)
        _processors(MotorOpcodes.SET_MANUAL_SPEED) = New RequestProcessor(AddressOf ProcessSetManualSpeed)
    End Sub
#End Region

End Class
End Namespace
