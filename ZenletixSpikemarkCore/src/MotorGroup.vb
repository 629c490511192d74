#Region " Imports "

Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.MotorStates.GroupStates
Imports Zenletix.SpikemarkCore.StagehandHardware

#End Region

''' <summary>
''' Several motors that move as one. Commands go to the group's current state (the classes in
''' MotorStates.GroupStates), which passes them on to the child motors; a start of motion or a jog
''' message reaches all active motors at the same moment through the connection synchronizer.
''' The group follows its children: it is connected when all active motors are, and it moves on
''' from loading, running, jogging or stopping once all active motors have.
''' Outside simulation a switchboard watches the motors while they move as a group.
''' </summary>
Public Class MotorGroup

    Inherits Motor

    ''' <summary>
    ''' What HandleSwitchboard is asked to do with the switchboard.
    ''' </summary>
    Public Enum SwitchboardActionEnum
        StartSwitchboard
        ScheduleStop
        TerminateSwitchboard
    End Enum

    Private _motors As ObservableCollection(Of Motor)
    Private _groupHardwareInfo As GroupHardwareInfo
    Private _synchronizer As ConnectionSynchronizer
    Private ReadOnly _groupConnection As GroupConnection

    Private ReadOnly _isLocked As Boolean
    Private _allowIndependantGroupChildMotion As Boolean = False
    Private _fastWatchDogTimeout As Integer = 300
    Private _slowWatchDogTimeout As Integer = 1000
    Private _switchboardKillTime As Integer = 2000
    Private _mySwitchboard As Switchboard
    Private _switchboardStopTimer As Threading.Timer
    Private ReadOnly _switchboardLock As New Object
    Private _incrementAmount As Double = 0.0

    ''' <summary>
    ''' Set when a load, run or jog has been passed to the children and the group waits for all of
    ''' them to get there.
    ''' </summary>
    Private _awaitingLoad As Boolean = False
    Private _awaitingRun As Boolean = False
    Private _awaitingJogStart As Boolean = False
    Private ReadOnly _childStateLock As New Object

    ''' <summary>
    ''' A locked group only moves as a whole: its motors may not be moved apart from it.
    ''' </summary>
    Public Sub New(ByVal id As Guid, ByVal isLocked As Boolean)
        MyBase.New()
        _guid = id
        _isLocked = isLocked
        Name = "Group " & counter
        HasChildren = True

        ' The group's position, faults and speed stand over those of its motors. They follow
        ' Motors through its CollectionChanged, so they are made before any motor joins.
        _position = New GroupPosition(Me, Function() State)
        _faults = New GroupFaults(Me, Function() State)
        _speed = New GroupSpeed(Me, Function() State)
        AddHandler _position.IsDirtyChanged, AddressOf GroupPartIsDirtyChanged
        AddHandler _speed.IsDirtyChanged, AddressOf GroupPartIsDirtyChanged

        _synchronizer = New ConnectionSynchronizer(Me)
        _groupConnection = New GroupConnection(Me)
        Connection = _groupConnection
        AddHandler Motors.CollectionChanged, AddressOf HandleMotorsCollectionChanged

        State = New GroupDisconnected(Me)
        IsDirty = False
    End Sub

#Region " Properties "

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.MotorGroup
        End Get
    End Property

    ''' <summary>
    ''' The motors of the group.
    ''' </summary>
    Public Overrides Property Motors As ObservableCollection(Of Motor)
        Get
            If _motors Is Nothing Then
                _motors = New ObservableCollection(Of Motor)
            End If
            Return _motors
        End Get
        Set(ByVal value As ObservableCollection(Of Motor))
            Throw New NotSupportedException("The motors of a group are changed through its Motors collection.")
        End Set
    End Property

    ''' <summary>
    ''' The motors that take part in the group's motion.
    ''' </summary>
    Public ReadOnly Property ActiveMotors As List(Of Motor)
        Get
            Return Motors.Where(Function(m) m.Active).ToList()
        End Get
    End Property

    Public Overrides Property HardwareInfo As StagehandHardwareInfo
        Get
            If _groupHardwareInfo Is Nothing Then
                _groupHardwareInfo = New GroupHardwareInfo(Me)
            End If
            Return _groupHardwareInfo
        End Get
        Set(ByVal value As StagehandHardwareInfo)
        End Set
    End Property

    Public ReadOnly Property IsLocked As Boolean
        Get
            Return _isLocked
        End Get
    End Property

    ''' <summary>
    ''' Whether the motors of the group may also be loaded and run on their own.
    ''' </summary>
    Public Property AllowIndependantGroupChildMotion As Boolean
        Get
            Return _allowIndependantGroupChildMotion
        End Get
        Set(ByVal value As Boolean)
            If value <> _allowIndependantGroupChildMotion Then
                _allowIndependantGroupChildMotion = value
                NotifyPropertyChanged("AllowIndependantGroupChildMotion")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The active motors can move as a group: there is at least one and all of them use the same
    ''' kind of motion controller, so they understand the same group messages.
    ''' </summary>
    Public ReadOnly Property AllowedToBeGrouped As Boolean
        Get
            Dim motors As List(Of Motor) = ActiveMotors
            If motors.Count = 0 Then
                Return False
            End If
            Dim firstTrait As Type = TraitType(motors(0))
            Return motors.All(Function(m) TraitType(m) Is firstTrait)
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds the switchboard waits for a moving motor's first and later replies.
    ''' </summary>
    Public Property FastWatchDogTimeout As Integer
        Get
            Return _fastWatchDogTimeout
        End Get
        Set(ByVal value As Integer)
            If value <> _fastWatchDogTimeout Then
                _fastWatchDogTimeout = value
                NotifyPropertyChanged("FastWatchDogTimeout")
                IsDirty = True
            End If
        End Set
    End Property

    Public Property SlowWatchDogTimeout As Integer
        Get
            Return _slowWatchDogTimeout
        End Get
        Set(ByVal value As Integer)
            If value <> _slowWatchDogTimeout Then
                _slowWatchDogTimeout = value
                NotifyPropertyChanged("SlowWatchDogTimeout")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Milliseconds between a scheduled stop and the switchboard being shut down.
    ''' </summary>
    Public Property SwitchboardKillTime As Integer
        Get
            Return _switchboardKillTime
        End Get
        Set(ByVal value As Integer)
            If value <> _switchboardKillTime Then
                _switchboardKillTime = value
                NotifyPropertyChanged("SwitchboardKillTime")
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The switchboard watching the motors, Nothing while none has been started.
    ''' </summary>
    Public ReadOnly Property MySwitchboard As Switchboard
        Get
            Return _mySwitchboard
        End Get
    End Property

    ''' <summary>
    ''' True while no switchboard is running, so a new group jog can start.
    ''' </summary>
    Public ReadOnly Property SwitchBoardIsDeadJogIsGoodToStart As Boolean
        Get
            Return _mySwitchboard Is Nothing OrElse Not _mySwitchboard.IsActive
        End Get
    End Property

    Public Property DuplicatedMotor As Motor

    ''' <summary>
    ''' The offset gathered by incremental moves that have not been sent yet.
    ''' </summary>
    Public Property IncrementAmount As Double
        Get
            Return _incrementAmount
        End Get
        Set(ByVal value As Double)
            If value <> _incrementAmount Then
                _incrementAmount = value
                NotifyPropertyChanged("IncrementAmount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The last paddle speed sent for a group jog (0 to 255, 128 is stopped).
    ''' </summary>
    Public Property LastJogSpeed As Integer = 128

    ''' <summary>
    ''' Worked out from the state; the setter asks the state to switch. A group made active again
    ''' then follows its motors' connections.
    ''' </summary>
    Public Overrides Property Active As Boolean
        Get
            Return MyBase.Active
        End Get
        Set(ByVal value As Boolean)
            If value <> Active Then
                MyBase.Active = value
                IsDirty = True
                EvaluateChildStates()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A group has no device of its own: simulating switches those of its motors that are not
    ''' in the new mode yet.
    ''' </summary>
    Public Overrides Property IsSimulating As Boolean
        Get
            Return _isSimulating
        End Get
        Set(ByVal value As Boolean)
            If value <> _isSimulating Then
                _isSimulating = value
                For Each mtr As Motor In Motors
                    If mtr.IsSimulating <> value Then
                        mtr.IsSimulating = value
                    End If
                Next
                NotifyPropertyChanged("IsSimulating")
            End If
        End Set
    End Property

#End Region

#Region " Movements "

    Public Overrides Sub LoadMovement(ByVal move As Movements.Movement)
        State.BeginLoadMovement(move)
        _awaitingLoad = PendingMovement Is move
        EvaluateChildStates()
    End Sub

    Public Overrides Sub UnloadMovement(ByVal move As Movements.Movement)
        _awaitingLoad = False
        State.BeginUnloadMovement(move)
    End Sub

    ''' <summary>
    ''' Only the loaded movement can be run.
    ''' </summary>
    Public Overrides Sub RunMovement(ByVal move As Movements.Movement)
        If move Is LoadedMovement Then
            _awaitingRun = True
            State.BeginRunMovement()
            EvaluateChildStates()
        Else
            ActivityLog.LogError(Me, "Tried to run a movement that wasn't loaded.")
        End If
    End Sub

    Public Overrides Sub SoftStop()
        _awaitingLoad = False
        _awaitingRun = False
        _awaitingJogStart = False
        State.BeginSoftStop()
        EvaluateChildStates()
    End Sub

    Public Overrides Sub CAT1Stop()
        _awaitingLoad = False
        _awaitingRun = False
        _awaitingJogStart = False
        State.BeginCAT1Stop()
        EvaluateChildStates()
    End Sub

    Public Sub SoftStopChildren()
        For Each mtr As Motor In ActiveMotors
            mtr.SoftStop()
        Next
    End Sub

    Public Sub CAT1StopChildren()
        For Each mtr As Motor In ActiveMotors
            mtr.CAT1Stop()
        Next
    End Sub

#End Region

#Region " Jogging "

    ''' <summary>
    ''' Direction 1 is forward and 0 reverse. The jog runs once all active motors are ready for it.
    ''' </summary>
    Public Sub StartJog(ByVal direction As Integer)
        _awaitingJogStart = True
        State.BeginStartJog(direction)
        EvaluateChildStates()
    End Sub

    Public Sub ChangeJogSpeed(ByVal direction As Integer, ByVal speed As Double)
        State.BeginChangeJogSpeed(direction, speed)
    End Sub

    ''' <summary>
    ''' A group jogs on the paddle's distance from 128 (0 to 127), which its jog states place
    ''' between the jogging percentages themselves: the distance is only squared here, so small
    ''' deflections give fine control. For example, 127 stays 127 and 64 becomes 32.
    ''' </summary>
    Public Overrides Function CalculateNonLinearSpeed(ByVal newSpeed As Integer) As Integer
        Return CInt(Math.Round(newSpeed * newSpeed / 127.0))
    End Function

    Public Sub EndJog()
        _awaitingJogStart = False
        State.BeginEndJog()
    End Sub

    ''' <summary>
    ''' Moves every active motor by offset once no further offset has come for delayStartMS.
    ''' </summary>
    Public Sub StartIncrementalMove(ByVal offset As Double, ByVal delayStartMS As Integer)
        State.BeginIncrementalMove(offset, delayStartMS)
    End Sub

#End Region

#Region " Synchronized messages "

    ''' <summary>
    ''' Sends the same message to all active motors at once.
    ''' </summary>
    Public Sub SendSynchronizedMessageToAll(ByVal message As String)
        _synchronizer.SendSameSynchronizedMessageToAll(message)
    End Sub

    ''' <summary>
    ''' Sends each active motor its own message, all at once.
    ''' </summary>
    Public Sub SendSynchronizedMessage(ByVal messages As Dictionary(Of IConnection, String))
        _synchronizer.SendSynchronizedMessage(messages)
    End Sub

    ''' <summary>
    ''' Asks the state of each active motor for its message by calling the named state function
    ''' with the arguments given, and keys the answers by the motor's connection. Returns Nothing
    ''' when there is no active motor or a motor has no message to send.
    ''' </summary>
    Public Function BuildGroupSyncDictionary(ByVal stateFunctionName As String, ByVal ParamArray args() As Object) As Dictionary(Of IConnection, String)
        Dim motors As List(Of Motor) = ActiveMotors
        If motors.Count = 0 Then
            Return Nothing
        End If
        Dim messages As New Dictionary(Of IConnection, String)
        For Each mtr As Motor In motors
            Dim message As String = CStr(CallByName(mtr.State, stateFunctionName, CallType.Method, args))
            If String.IsNullOrEmpty(message) Then
                ' A stopped jog state only moves the motor on to its jog state, which gives the message.
                message = CStr(CallByName(mtr.State, stateFunctionName, CallType.Method, args))
            End If
            If String.IsNullOrEmpty(message) Then
                Return Nothing
            End If
            messages(mtr.Connection) = message
        Next
        Return messages
    End Function

#End Region

#Region " Switchboard "

    ''' <summary>
    ''' Starts the switchboard (and cancels a scheduled stop), schedules its stop after
    ''' SwitchboardKillTime, or shuts it down at once. Simulated motors have no hardware to watch,
    ''' so while they simulate there is no switchboard.
    ''' </summary>
    Public Sub HandleSwitchboard(ByVal action As SwitchboardActionEnum)
        If IsSimulating OrElse ActiveMotors.All(Function(m) m.IsSimulating) Then
            Return
        End If
        SyncLock _switchboardLock
            Select Case action
                Case SwitchboardActionEnum.StartSwitchboard
                    CancelScheduledSwitchboardStop()
                    If _mySwitchboard Is Nothing OrElse Not _mySwitchboard.IsActive Then
                        _mySwitchboard = New Switchboard(Motors, New UdpSwitchboardConnectionFactory().Create(), FastWatchDogTimeout, SlowWatchDogTimeout)
                        AddHandler _mySwitchboard.GroupFault, AddressOf HandleSwitchboardGroupFault
                        ActivityLog.LogInfo(Me, "Switchboard started")
                    End If
                Case SwitchboardActionEnum.ScheduleStop
                    If _mySwitchboard IsNot Nothing AndAlso _switchboardStopTimer Is Nothing Then
                        _switchboardStopTimer = New Threading.Timer(AddressOf ScheduledSwitchboardStop, Nothing, SwitchboardKillTime, Threading.Timeout.Infinite)
                    End If
                Case SwitchboardActionEnum.TerminateSwitchboard
                    CancelScheduledSwitchboardStop()
                    KillSwitchboard()
            End Select
        End SyncLock
        NotifyPropertyChanged("SwitchBoardIsDeadJogIsGoodToStart")
    End Sub

    Private Sub ScheduledSwitchboardStop(ByVal timerState As Object)
        SyncLock _switchboardLock
            CancelScheduledSwitchboardStop()
            KillSwitchboard()
        End SyncLock
        NotifyPropertyChanged("SwitchBoardIsDeadJogIsGoodToStart")
    End Sub

    Private Sub CancelScheduledSwitchboardStop()
        If _switchboardStopTimer IsNot Nothing Then
            _switchboardStopTimer.Dispose()
            _switchboardStopTimer = Nothing
        End If
    End Sub

    Private Sub KillSwitchboard()
        If _mySwitchboard IsNot Nothing Then
            RemoveHandler _mySwitchboard.GroupFault, AddressOf HandleSwitchboardGroupFault
            If _mySwitchboard.IsActive Then
                _mySwitchboard.Kill()
                ActivityLog.LogInfo(Me, "Switchboard stopped")
            End If
        End If
    End Sub

    Private Sub HandleSwitchboardGroupFault(ByVal sender As Object, ByVal e As EventArgs)
        State.BeginGroupFault()
    End Sub

#End Region

#Region " Group membership "

    ''' <summary>
    ''' A motor can join when it is not a group, not already a member, and uses the same kind of
    ''' motion controller as the motors already in the group.
    ''' </summary>
    Public Function MotorCanBeAdded(ByVal mtr As Motor) As Boolean
        If TypeOf mtr Is MotorGroup OrElse Motors.Contains(mtr) Then
            Return False
        End If
        Return Motors.Count = 0 OrElse TraitType(mtr) Is TraitType(Motors(0))
    End Function

    ''' <summary>
    ''' Takes the motor out of the show's own list and into this group.
    ''' </summary>
    Public Sub AddMotorFromShowToGroup(ByVal mtr As Motor)
        Show.Instance.Stagehands.Remove(mtr)
        mtr.AllowedToJog = AllowIndependantGroupChildMotion
        Motors.Add(mtr)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Takes the motor out of this group and back into the show's own list.
    ''' </summary>
    Public Sub MoveMotorToShow(ByVal mtr As Motor)
        If Motors.Remove(mtr) Then
            Show.Instance.Stagehands.Add(mtr)
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Removes the motor for good: it is stopped and disconnected before it leaves the group.
    ''' </summary>
    Public Sub SafelyRemoveMotor(ByVal mtr As Motor)
        If Motors.Contains(mtr) Then
            mtr.SoftStop()
            mtr.Connection.Disconnect()
            Motors.Remove(mtr)
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Takes the drives of all motors out of stats polling and back to idle.
    ''' </summary>
    Public Sub ExitDrivePollingState()
        For Each mtr As Motor In Motors
            mtr.Drive.LoggingMovement = Nothing
            mtr.Drive.State = mtr.Drive.States(Drive.DriveStateEnum.Idle)
        Next
    End Sub

    ''' <summary>
    ''' Copies the settings and makes a copy of every motor. Without copyIpAddress the group and
    ''' its motors are renamed and the motors keep their own addresses.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        Dim groupToCopy As MotorGroup = TryCast(stagehandToCopy, MotorGroup)
        If groupToCopy IsNot Nothing Then
            Name = groupToCopy.Name
            If Not copyIpAddress Then
                Name = String.Format("{0} - Copy", Name)
            End If
            FwdLabel = groupToCopy.FwdLabel
            RevLabel = groupToCopy.RevLabel
            FastWatchDogTimeout = groupToCopy.FastWatchDogTimeout
            SlowWatchDogTimeout = groupToCopy.SlowWatchDogTimeout
            SwitchboardKillTime = groupToCopy.SwitchboardKillTime
            AllowIndependantGroupChildMotion = groupToCopy.AllowIndependantGroupChildMotion
            Connection.IsAutoReconnect = groupToCopy.Connection.IsAutoReconnect
            If copyIpAddress Then
                Connection.Address = groupToCopy.Connection.Address
            End If
            Speed.Max = groupToCopy.Speed.Max
            Speed.DefaultValue = groupToCopy.Speed.DefaultValue
            Speed.DefaultAccel = groupToCopy.Speed.DefaultAccel
            Speed.DefaultDecel = groupToCopy.Speed.DefaultDecel
            Speed.MaxJoggingPercentage = groupToCopy.Speed.MaxJoggingPercentage
            Speed.MinJoggingPercentage = groupToCopy.Speed.MinJoggingPercentage
            Position.MaxForward = groupToCopy.Position.MaxForward
            Position.MinReverse = groupToCopy.Position.MinReverse
            Position.Tolerance = groupToCopy.Position.Tolerance
            AxisType = groupToCopy.AxisType
            For Each mtr As Motor In groupToCopy.Motors
                Dim newMotor As New Motor()
                newMotor.CopyFrom(mtr, copyIpAddress)
                newMotor.AllowedToJog = AllowIndependantGroupChildMotion
                Motors.Add(newMotor)
            Next
            CopySpikesFrom(groupToCopy)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Motor Group: " & Name
    End Function

    ''' <summary>
    ''' A change to the group's position or speed settings marks the group dirty.
    ''' </summary>
    Private Sub GroupPartIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then
            IsDirty = True
        End If
    End Sub

    Private Shared Function TraitType(ByVal mtr As Motor) As Type
        Return mtr.HardwareInfo.PlatformMotionTrait.GetType()
    End Function

    Private Sub HandleMotorsCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each mtr As Motor In e.NewItems
                AttachChild(mtr)
            Next
        End If
        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each mtr As Motor In e.OldItems
                DetachChild(mtr)
            Next
        End If
        ChildrenChanged()
    End Sub

    Private Sub AttachChild(ByVal mtr As Motor)
        AddHandler mtr.PropertyChanged, AddressOf HandleChildPropertyChanged
        AddHandler mtr.Connection.PropertyChanged, AddressOf HandleChildConnectionPropertyChanged
        _childConnections(mtr) = mtr.Connection
    End Sub

    Private Sub DetachChild(ByVal mtr As Motor)
        RemoveHandler mtr.PropertyChanged, AddressOf HandleChildPropertyChanged
        RemoveHandler _childConnections(mtr).PropertyChanged, AddressOf HandleChildConnectionPropertyChanged
        _childConnections.Remove(mtr)
    End Sub

    ''' <summary>
    ''' The connection each child was attached with, so the handler comes off the right one when
    ''' the child's connection is replaced.
    ''' </summary>
    Private ReadOnly _childConnections As New Dictionary(Of Motor, IConnection)

    Private Sub HandleChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim mtr As Motor = CType(sender, Motor)
        Select Case e.PropertyName
            Case "Connection"
                Dim oldConnection As IConnection = Nothing
                If _childConnections.TryGetValue(mtr, oldConnection) Then
                    RemoveHandler oldConnection.PropertyChanged, AddressOf HandleChildConnectionPropertyChanged
                End If
                AddHandler mtr.Connection.PropertyChanged, AddressOf HandleChildConnectionPropertyChanged
                _childConnections(mtr) = mtr.Connection
                EvaluateChildStates()
            Case "Active", "HardwareInfo"
                ChildrenChanged()
            Case "State"
                EvaluateChildStates()
        End Select
    End Sub

    Private Sub HandleChildConnectionPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then
            EvaluateChildStates()
        End If
    End Sub

    Private Sub ChildrenChanged()
        HardwareInfo.SetAsymmetricSupport(Motors.Count > 0 AndAlso Motors.All(Function(m) m.HardwareInfo.SupportsAsymmetricAcceleration))
        NotifyPropertyChanged("AllowedToBeGrouped")
        EvaluateChildStates()
    End Sub

#End Region

#Region " Following the child motors "

    ''' <summary>
    ''' Moves the group state on once all active motors have got where the group waits for them:
    ''' connected, loaded, running, complete, ready to jog or stopped. A motor that faults while
    ''' the group moves faults the group. Runs again after each step, so a quick child can carry
    ''' the group through several steps at once.
    ''' </summary>
    Private Sub EvaluateChildStates()
        SyncLock _childStateLock
            _groupConnection.FollowMotors()
            Dim stepTaken As Boolean = True
            While stepTaken
                stepTaken = TakeGroupStep()
            End While
        End SyncLock
    End Sub

    Private Function TakeGroupStep() As Boolean
        Dim motors As List(Of Motor) = ActiveMotors
        Dim groupState As MotorState = State
        If motors.Count = 0 OrElse groupState Is Nothing OrElse groupState.IsInactive Then
            Return False
        End If

        Dim allConnected As Boolean = motors.All(Function(m) m.Connection.Status = ConnectionState.Connected)
        If TypeOf groupState Is GroupDisconnected Then
            If allConnected Then
                groupState.NetworkConnected()
                Return True
            End If
            Return False
        End If
        If Not allConnected Then
            _awaitingLoad = False
            _awaitingRun = False
            _awaitingJogStart = False
            groupState.NetworkClosed()
            Return True
        End If

        If _awaitingJogStart AndAlso TypeOf groupState Is GroupIdle Then
            If motors.All(Function(m) TypeOf m.State Is GroupJogStopped) Then
                _awaitingJogStart = False
                groupState.EndStartJog()
                Return True
            End If
            Return False
        End If

        If _awaitingLoad AndAlso (TypeOf groupState Is GroupIdle OrElse TypeOf groupState Is GroupMoveRunning) Then
            If motors.All(Function(m) m.State.IsLoaded) Then
                _awaitingLoad = False
                groupState.EndLoadMovement()
                Return True
            End If
        End If

        If TypeOf groupState Is GroupMoveLoaded OrElse TypeOf groupState Is GroupMoveRunningWithAnotherLoaded Then
            If _awaitingRun AndAlso motors.All(Function(m) m.State.IsRunning OrElse m.State.IsComplete) Then
                _awaitingRun = False
                groupState.EndRunMovement()
                Return True
            End If
        End If

        If TypeOf groupState Is GroupMoveRunning AndAlso Not _awaitingLoad Then
            If motors.All(Function(m) m.State.IsComplete) Then
                groupState.BeginMovementCompleted()
                Return True
            End If
        End If

        If TypeOf groupState Is GroupMoveRunningWithAnotherLoaded AndAlso Not _awaitingRun Then
            If motors.All(Function(m) m.State.IsLoaded AndAlso Not m.State.IsRunning) Then
                groupState.BeginMovementCompleted()
                Return True
            End If
        End If

        If TypeOf groupState Is GroupStopping Then
            If motors.All(Function(m) Not m.IsSoftStoppingState AndAlso Not m.State.IsRunning) Then
                groupState.MovementTimeExpired()
                Return True
            End If
            Return False
        End If

        If groupState.IsLoaded OrElse groupState.IsRunning Then
            If motors.Any(Function(m) m.State.IsFaulted AndAlso Not m.IsSoftStoppingState) Then
                _awaitingLoad = False
                _awaitingRun = False
                groupState.BeginGroupFault()
                Return True
            End If
        End If

        Return False
    End Function

#End Region

#Region " Own connection "

    ''' <summary>
    ''' The group's connection stands for its motors' connections (GroupConnection); a change of
    ''' its status is passed on as MotorGroupConnectionStateChanged.
    ''' </summary>
    Protected Overrides Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then NotifyPropertyChanged("MotorGroupConnectionStateChanged")
    End Sub

    Protected Overrides Sub ParseNetworkResponse(ByVal sourceConnection As IConnection, ByVal response As String)
    End Sub

#End Region

End Class
