' Quick cues move stagehands directly from a position, speed and acceleration set on a manager,
' outside the normal cue list. A manager clamps each value against bounds taken from its motors
' and pushes it down through its quick cue to every movement in it, which then loads and runs on
' the motor's quick-movement path. Each concrete manager copies its cue's Status into its own, and
' the base reacts to that Status by setting or clearing Message. The expected call order is Load,
' then Run once Status is loaded, then Unload, with Destroy last to detach handlers and remove
' movements. QuickGroupsAndMotorsCueManager drives three sub-managers in step and derives one
' combined Status from theirs.
Namespace QuickCue
Public MustInherit Class BaseQuickCueManager
    Inherits BaseComponent : Implements IQuickCueManager

    Public MustOverride Sub Load() Implements IQuickCueManager.Load
    Public MustOverride Sub Run() Implements IQuickCueManager.Run
    Public MustOverride Sub Unload() Implements IQuickCueManager.Unload

    ''' <summary>
    ''' The stagehand list is kept for the object's lifetime; subclasses read their motors and
    ''' groups from it when building and tearing down their cues.
    ''' </summary>
    Public Sub New(ByVal stagehands As IdentityStagehandList)
        mStagehands = stagehands
    End Sub

#Region " Destroy "
    ''' <summary>
    ''' Destroy soft-stops every stagehand when Status is running or loaded; derived Destroy
    ''' overrides call this first, before detaching handlers.
    ''' </summary>
    Public Overridable Sub Destroy() Implements IQuickCueManager.Destroy
        If IsRunning Then Stagehands.Items.ForEach(Sub(hand) hand.SoftStop())
    End Sub

#End Region

#Region " Properties "
    Private mStagehands As IdentityStagehandList
    Public ReadOnly Property Stagehands As IdentityStagehandList Implements IQuickCueManager.Stagehands
        Get
            Return mStagehands
        End Get
    End Property

    Protected mIsRunning As Boolean = False
    Public ReadOnly Property IsRunning As Boolean Implements IQuickCueManager.IsRunning
        Get
            ' Loaded counts as running here, so Destroy also stops stagehands that are loaded but
            ' not yet started.
            Return Me.Status = MovementStateEnum.running Or Me.Status = MovementStateEnum.loaded
        End Get
    End Property

    Protected mStatus As MovementStateEnum = MovementStateEnum.unloaded
    Public ReadOnly Property Status As MovementStateEnum Implements IQuickCueManager.Status
        Get
            Return mStatus
        End Get
    End Property

    Protected mActive As Boolean = True
    ''' <summary>
    ''' Switching Active changes Status: false moves it to inactive, and true moves it back to
    ''' unloaded rather than to any earlier state.
    ''' </summary>
    Public Property Active As Boolean Implements IQuickCueManager.Active
        Get
            Return mActive
        End Get
        Set(ByVal value As Boolean)
            If mActive <> value Then
                mActive = value
                If Not mActive Then SetStatus(MovementStateEnum.inactive)
                If mActive Then SetStatus(MovementStateEnum.unloaded)
            End If
        End Set
    End Property

    Protected mMessage As String = ""
    Public ReadOnly Property Message As String Implements IQuickCueManager.Message
        Get
            Return mMessage
        End Get
    End Property

    ''' <summary>
    ''' Notifies only on a real change, so setting the same text twice raises PropertyChanged once.
    ''' </summary>
    Protected Sub SetMessage(ByVal newMessage As String)
        If mMessage <> newMessage Then
            mMessage = newMessage
            NotifyPropertyChanged("Message")
        End If
    End Sub

    Protected Sub ClearMessage()
        SetMessage("")
    End Sub

    ''' <summary>
    ''' Status and IsRunning are notified together because IsRunning is derived entirely from
    ''' Status.
    ''' </summary>
    Protected Sub SetStatus(ByVal value As MovementStateEnum)
        If mStatus <> value Then
            mStatus = value
            NotifyPropertyChanged("Status")
            NotifyPropertyChanged("IsRunning")
        End If
    End Sub

    Protected Overridable Sub DoCueCompletion()
        ClearMessage()
    End Sub
    Protected Overridable Sub DoCueFaulted()
        SetMessage("Quick cue faulted")
    End Sub

    ''' <summary>
    ''' The manager listens to its own PropertyChanged, so any SetStatus to complete clears Message
    ''' and any SetStatus to faulted replaces it, whatever made the change.
    ''' </summary>
    Private Sub HandlePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
        If e.PropertyName = "Status" Then
            If Me.Status = MovementStateEnum.complete Then DoCueCompletion()
            If Me.Status = MovementStateEnum.faulted Then DoCueFaulted()
        End If
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return "Quick Cue Manager"
    End Function
End Class

''' <summary>
''' Represent a quick cue that has to be execute the way motors are executed. In essence, this is
''' only for moving the stage but something more generic could be developed if need be. The way this
''' is done, not fore a partially loaded motor group all the constituent motors must be loaded
''' before the cue can be run.
''' </summary>
Public MustInherit Class BaseQuickMotorCueManager
    Inherits BaseQuickCueManager

#Region " Construtor "
    ''' <summary>
    ''' The quick cue is created by each derived constructor; the base methods use it without a null
    ''' check, so a subclass must assign it there.
    ''' </summary>
    Protected _cue As BaseQuickCue
    Protected _cueExecutionManager As CueExecutionManager
    Public Sub New(ByVal stagehands As IdentityStagehandList, ByVal cueExecutionManager As CueExecutionManager)
        MyBase.New(stagehands)
        _cueExecutionManager = cueExecutionManager
    End Sub

    ''' <summary>
    ''' This field exists so that the Load method can reset the default position after load.
    ''' Otherwise when the position is changed to move, the motor does not load unless the
    ''' position is changed so that it is not at all possible to move to the default set point.
    ''' </summary>
    Protected _quickQueHasRun As Boolean = False
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Loading is refused when any motor reached through the cue is already loaded, and the refusal
    ''' is only reported in Message.
    ''' </summary>
    Public Overrides Sub Load()
        If IsLoaded() Then SetMessage("Error something is all ready loaded.") : Exit Sub

        _cue.Load()
        SetLoadingMessage()
        _quickQueHasRun = False
    End Sub

    Public Overrides Sub Unload()
        _cue.UnLoad()
        ClearMessage()
    End Sub

    Public Overrides Sub Run()
        ' Run proceeds only when Status is exactly loaded; in derived managers that value is
        ' copied from the cue, so it tracks the cue's own loading.
        If Not Status = MovementStateEnum.loaded Then _
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Did not run because quick cue was not fully loaded.", TraceEventType.Warning)) : ClearMessage() : Exit Sub
        _cueExecutionManager.Execute(_cue)

        ' Execution is asynchronous, so this polls every 10 ms for up to 100 tries, about one
        ' second, until the cue reports running or complete; the running message is set only if it
        ' is seen running when polling stops.
        Dim i As Integer = 0
        ' Try to sync nicely with the desired state
        While Not _cue.Status = MovementStateEnum.running And Not _cue.Status = MovementStateEnum.complete And i < 100
            Threading.Thread.Sleep(10)
            i = i + 1
        End While

        If _cue.Status = MovementStateEnum.running Then SetRunningMessage() : _quickQueHasRun = True
    End Sub
#End Region

#Region " Bounds Checking "
    Public MustOverride ReadOnly Property MaxForwardPosition As Double

    Public MustOverride ReadOnly Property MinReversePosition As Double

    Public MustOverride ReadOnly Property MaxSpeed As Double

#End Region

#Region " Position, Speed, Acceleration "
    Private mPosition As Double
    ''' <summary>
    ''' Position is clamped into [MinReversePosition, MaxForwardPosition]; e.g. with bounds -2 and
    ''' 10, setting 12 stores 10. When a bound is NaN the comparison is false and no clamp applies
    ''' on that side.
    ''' </summary>
    Public Property Position As Double
        Get
            Return mPosition
        End Get
        Set(ByVal value As Double)
            If value > MaxForwardPosition Then value = MaxForwardPosition
            If value < MinReversePosition Then value = MinReversePosition
            ' Changes under 0.001 are ignored, so storing 10.0005 over 10 raises nothing; this
            ' also ends the feedback loops in which a manager re-sets a value to itself.
            If Not Doubles.AreEqual(mPosition, value, 0.001) Then
                Dim oldPos As Double = mPosition
                mPosition = value
                NotifyPropertyChanged("Position")
                ' PositionChanged is called only after the new value is stored and notified, so
                ' overrides see the clamped value.
                PositionChanged(oldPos, mPosition)
            End If
        End Set
    End Property
    Protected MustOverride Sub PositionChanged(ByVal oldValue As Double, ByVal newValue As Double)

    Private mSpeed As Double
    Public Property Speed As Double
        Get
            Return mSpeed
        End Get
        Set(ByVal value As Double)
            ' The sign is dropped before capping; with MaxSpeed 2, setting -3 gives 3 and then 2.
            value = Math.Abs(value)
            If value > MaxSpeed Then value = MaxSpeed
            If Not Doubles.AreEqual(mSpeed, value, 0.001) Then
                Dim oldSpeed As Double = mSpeed
                mSpeed = value
                NotifyPropertyChanged("Speed")
                SpeedChanged(oldSpeed, mSpeed)
            End If
        End Set
    End Property
    Protected MustOverride Sub SpeedChanged(ByVal oldValue As Double, ByVal newValue As Double)

    Private mAcceleration As Double
    Public Property Acceleration As Double
        Get
            Return mAcceleration
        End Get
        Set(ByVal value As Double)
            value = Math.Abs(value)
            If value > MaxSpeed Then value = MaxSpeed
            If Not Doubles.AreEqual(mAcceleration, value, 0.001) Then
                Dim oldAcceleration As Double = mAcceleration
                mAcceleration = value
                NotifyPropertyChanged("Acceleration")
                AccelerationChanged(oldAcceleration, mAcceleration)
            End If
        End Set
    End Property
    Protected MustOverride Sub AccelerationChanged(ByVal oldValue As Double, ByVal newValue As Double)

#End Region

#Region " Status Message Functions "
    ''' <summary>
    ''' Each property is re-assigned to itself so the setter re-clamps it against bounds that have
    ''' just changed; a value already in range is left untouched by the 0.001 check.
    ''' </summary>
    Protected Sub BoundsChanged()
        If Position > MaxForwardPosition Then Position = Position
        If Position < MinReversePosition Then Position = Position
        If Speed > MaxSpeed Then Speed = Speed
        If Acceleration > MaxSpeed Then Acceleration = Acceleration
        NotifyPropertyChanged("MaxForwardPosition") : NotifyPropertyChanged("MinReversePosition")
        NotifyPropertyChanged("Acceleration") : NotifyPropertyChanged("Speed")
    End Sub

    ''' <summary>
    ''' With the base count string empty this yields "Loaded " with a trailing space; subclasses
    ''' append a count such as "3 motors".
    ''' </summary>
    Protected Sub SetLoadingMessage()
        Dim msg As String = "Loaded "
        msg = msg & "" & Me.BuildStagehandCountString()
        SetMessage(msg)
    End Sub

    Protected Sub SetRunningMessage()
        Dim msg As String = "Running "
        msg = msg & "" & Me.BuildStagehandCountString()
        SetMessage(msg)
    End Sub

    Protected Overridable Function BuildStagehandCountString() As String
        Return ""
    End Function
#End Region

#Region " Helper Function "
    ''' <summary>
    ''' Returns true as soon as one motor is loaded, either a direct motor movement or one inside a
    ''' group movement, so a single loaded motor is enough to block Load.
    ''' </summary>
    Protected Function IsLoaded() As Boolean
        For Each mov As Movement In _cue.Children
            If TypeOf mov Is MotorMovement AndAlso DirectCast(mov, MotorMovement).Motor.IsLoaded Then Return True
            If TypeOf mov Is GroupMovement Then
                ' Every child of a group movement is cast to MotorMovement, so group movements
                ' must hold only motor movements.
                For Each motorMove As MotorMovement In DirectCast(mov, GroupMovement).Children
                    If motorMove.Motor.IsLoaded Then Return True
                Next
            End If
        Next
        Return False
    End Function
#End Region

End Class


''' <summary>
''' Represent a quick motor cue that only moves motor groups.
''' </summary>
Public MustInherit Class BaseQuickMotorGroupCueManager
    Inherits BaseQuickMotorCueManager

#Region " Constructors "
    Public Sub New(ByVal stagehands As IdentityStagehandList, ByVal cueExecutionManager As CueExecutionManager)
        MyBase.New(stagehands, cueExecutionManager)
        ' Each group manager owns one QuickMotorGroupCue, and its status is mirrored into the
        ' manager through HandleCuePropertyChanged.
        _cue = New QuickMotorGroupCue
        AddHandler _cue.PropertyChanged, AddressOf HandleCuePropertyChanged
    End Sub
#End Region

#Region " Properties "
    Protected ReadOnly Property MyCue() As QuickMotorGroupCue
        Get
            Return DirectCast(_cue, QuickMotorGroupCue)
        End Get
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' After the base stops stagehands, each group in the list is unhooked and its movement removed
    ''' from the cue; groups with no movement are skipped.
    ''' </summary>
    Public Overrides Sub Destroy()
        MyBase.Destroy()
        For Each grp As MotorGroup In Stagehands.Groups
            UnregisterGroup(grp)
            Dim move As Movement = _cue.Children.GetMoveByStagehandId(grp.ID)
            If move IsNot Nothing Then _cue.Remove(move)
        Next
    End Sub
#End Region

#Region " Position, Speed, Acceleration "
    ''' <summary>
    ''' The clamped value goes to every group movement in the cue, which passes it on to each motor
    ''' movement.
    ''' </summary>
    Protected Overrides Sub PositionChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetPosition(newValue)
    End Sub

    Protected Overrides Sub SpeedChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetSpeed(newValue)
    End Sub

    Protected Overrides Sub AccelerationChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetAcceleration(newValue)
    End Sub

#End Region

#Region " Regestration "
    ''' <summary>
    ''' Only Position and Speed of each motor are watched; their bound changes trigger BoundsChanged
    ''' so stored values are re-clamped.
    ''' </summary>
    Protected Sub RegisterGroup(ByVal group As MotorGroup)
        For Each motor As Motor In group.Motors
            AddHandler motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
            AddHandler motor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
        Next
    End Sub

    ''' <summary>
    ''' Must receive the same groups that were registered, since RemoveHandler needs the identical
    ''' delegate target to detach.
    ''' </summary>
    Protected Sub UnregisterGroup(ByVal group As MotorGroup)
        For Each motor As Motor In group.Motors
            RemoveHandler motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
            RemoveHandler motor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
        Next
    End Sub

    ''' <summary>
    ''' "Max" is the speed limit name; all three names lead to the same re-clamp.
    ''' </summary>
    Private Sub HandleMotorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "MaxForward" Then BoundsChanged()
        If e.PropertyName = "MinReverse" Then BoundsChanged()
        If e.PropertyName = "Max" Then BoundsChanged()
    End Sub

    Private Sub HandleCuePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then SetStatus(_cue.Status)
    End Sub
#End Region

End Class

Public MustInherit Class BaseQuickMotorGroupMovement
    Inherits GroupMovement

    ''' <summary>
    ''' The group movement points Previous and Next_ at itself, so it stands alone rather than
    ''' linking to neighbouring movements.
    ''' </summary>
    Public Sub New(ByVal group As MotorGroup, ByVal cue As BaseQuickCue)
        MyBase.New(DirectCast(cue, Cue), group)
        Me.Previous = Me
        Me.Next_ = Me
    End Sub

    ''' <summary>
    ''' Each motor movement gets a new Spike built from the same position, so all motors in the
    ''' group aim at one value.
    ''' </summary>
    Public Sub SetPosition(ByVal newPosition As Double)
        For Each mov As BaseQuickMotorMovement In Children
            mov.Position = New Spikes.Spike(newPosition)
        Next
    End Sub

    ''' <summary>
    ''' Every child is cast to BaseQuickMotorMovement in the loop, so group children must be quick
    ''' motor movements.
    ''' </summary>
    Public Sub SetSpeed(ByVal newSpeed As Double)
        For Each mov As BaseQuickMotorMovement In Children
            mov.Speed = newSpeed
        Next
    End Sub

    Public Sub SetAcceleration(ByVal newAccel As Double)
        For Each mov As BaseQuickMotorMovement In Children
            mov.Acceleration = newAccel
        Next
    End Sub


End Class

Public MustInherit Class BaseQuickMotorMovement
    Inherits MotorMovement

    Public Sub New(ByVal motor As Motor, ByVal cue As BaseQuickCue)
        MyBase.New(DirectCast(cue, Movement), motor)
        Me.Previous = Me
        Me.Next_ = Me
    End Sub

    ''' <summary>
    ''' Loading and running go through the motor's quick-movement methods rather than the ordinary
    ''' cue path.
    ''' </summary>
    Public Overrides Sub Load()
        Me.Motor.LoadQuickMovement(Me)
    End Sub

    Public Overrides Sub Run()
        Me.Motor.RunQuickMovement(Me)
    End Sub
End Class

Public MustInherit Class BaseQuickCue
    Inherits Cue

    Public Sub New()
        ' Each quick cue is built on a fresh CueCollection whose providers are all the empty
        ' kinds, so it is not shared with other cues.
        MyBase.New(New CueCollection(New EmptyFxProvider, New EmptyCueLinkProvider, _
                                    New EmptyPresetProvider, New EmptyStagehandProvider), Double.MinValue)
    End Sub
End Class

''' <summary>
''' A movement of this kind loads and runs nothing; it only holds a motor's Active flag so it can be
''' switched off and later restored.
''' </summary>
Public Class QuickDeactivatedMotorMovement
    Inherits BaseQuickMotorMovement

    Public Sub New(ByVal motor As Motor, ByVal cue As BaseQuickCue)
        MyBase.New(motor, cue)
        ' The cache starts with the motor's Active value at construction, so Activate before any
        ' Deactivate restores that value.
        mActiveCache = motor.Active
    End Sub

    ''' <summary>
    ''' Each call overwrites the cache, so the value restored later is whatever Active was at the
    ''' most recent Deactivate.
    ''' </summary>
    Public Sub Deactivate()
        mActiveCache = Me.Motor.Active
        Me.Motor.Active = False
    End Sub

    Public Sub Activate()
        Me.Motor.Active = mActiveCache
    End Sub

    Private mActiveCache As Boolean
    Public Overrides Sub Load()
    End Sub
    Public Overrides Sub Run()
    End Sub
    ''' <summary>
    ''' Unloading puts the motor's Active flag back to the cached value.
    ''' </summary>
    Public Overrides Sub UnLoad()
        Activate()
    End Sub
End Class

''' <summary>
''' Represent a quick motor cue that only moves motors.
''' </summary>
Public Class QuickMotorCue
    Inherits BaseQuickCue

    ''' <summary>
    ''' Every child is cast to QuickMotorMovement in the loop, so this cue must hold only that
    ''' movement type.
    ''' </summary>
    Public Sub SetPosition(ByVal newPosition As Double)
        For Each mov As QuickMotorMovement In Children
            mov.Position = New Spikes.Spike(newPosition)
        Next
    End Sub

    Public Sub SetSpeed(ByVal newSpeed As Double)
        For Each mov As QuickMotorMovement In Children
            mov.Speed = newSpeed
        Next
    End Sub

    Public Sub SetAcceleration(ByVal newAccel As Double)
        For Each mov As QuickMotorMovement In Children
            mov.Acceleration = newAccel
        Next
    End Sub
End Class

Public Class QuickGroupsAndMotorsCueManager
    Inherits BaseQuickMotorCueManager

#Region " Constructors "
    ''' <summary>
    ''' The composite owns three sub-managers sharing its stagehand list: ungrouped motors, whole
    ''' groups, and partial groups with motors.
    ''' </summary>
    Public Sub New(ByVal stagehands As IdentityStagehandList, ByVal cueExecutionManager As CueExecutionManager)
        MyBase.New(stagehands, cueExecutionManager)
        mMotorManager = New QuickMotorCueManager(stagehands, cueExecutionManager)
        mGroupManager = New QuickMotorGroupCueManager(stagehands, cueExecutionManager)
        mPartialManager = New QuickPartialPlusMotorsGroupCueManager(stagehands, cueExecutionManager)

        ' A sub-manager with nothing to move is set inactive, which DetermineStatus skips.
        ' Handlers are attached afterwards, so these initial changes do not reach the composite.
        If stagehands.UngroupedMotors.Count < 1 Then mMotorManager.Active = False
        If stagehands.Groups.Count < 1 Then mGroupManager.Active = False
        If stagehands.PartialGroups.Count < 1 Then mPartialManager.Active = False

        AddHandler mMotorManager.PropertyChanged, AddressOf HandleChildManagerPropertyChanged
        AddHandler mGroupManager.PropertyChanged, AddressOf HandleChildManagerPropertyChanged
        AddHandler mPartialManager.PropertyChanged, AddressOf HandleChildManagerPropertyChanged
    End Sub

#End Region

#Region " Public Methods "
    Public Overrides Sub Load()
        ' DoneCoordinating is cleared before loading and set again only when the combined Status
        ' reaches complete.
        mPartialManager.DoneCoordinating = False
        mMotorManager.Load()
        mGroupManager.Load()
        mPartialManager.Load()
        SetLoadingMessage()
    End Sub

    Public Overrides Sub Run()
        ' The combined Status is loaded only when every active sub-manager is loaded or running,
        ' so one partly loaded sub-manager blocks the whole run and the log records all three
        ' statuses.
        If Not Status = MovementStateEnum.loaded Then _
            ActivityLog.Instance.AddLogItem(New LogItem(Me, $"Did not run because quick cue was not fully loaded. mStatus-{mMotorManager.Status} gStatus-{mGroupManager.Status} pStatus-{mPartialManager.Status}", TraceEventType.Warning)) : ClearMessage() : Exit Sub
        ' Each sub-manager checks its own Status and waits up to about a second for its cue, so
        ' they start one after another, not at once.
        mMotorManager.Run()
        mGroupManager.Run()
        mPartialManager.Run()
        SetRunningMessage()
    End Sub

    Public Overrides Sub Unload()
        mMotorManager.Unload()
        mGroupManager.Unload()
        mPartialManager.Unload()
        ClearMessage()
    End Sub

    ''' <summary>
    ''' The base first soft-stops every stagehand if the composite is running or loaded; then each
    ''' sub-manager detaches its own handlers and movements.
    ''' </summary>
    Public Overrides Sub Destroy()
        MyBase.Destroy()
        mMotorManager.Destroy()
        mGroupManager.Destroy()
        mPartialManager.Destroy()
    End Sub
#End Region

#Region " Vairables "
    Private mMotorManager As QuickMotorCueManager
    Private mGroupManager As QuickMotorGroupCueManager
    Private mPartialManager As QuickPartialPlusMotorsGroupCueManager
#End Region

#Region " Bounds Checking "
    ''' <summary>
    ''' NaN comes from a sub-manager with no stagehands and is skipped; the smallest remaining limit
    ''' wins so one position suits all. E.g. limits 8 and 5 with one NaN give 5.
    ''' </summary>
    Public Overrides ReadOnly Property MaxForwardPosition() As Double
        Get
            Dim ls As New List(Of Double)
            If Not Double.IsNaN(mMotorManager.MaxForwardPosition) Then ls.Add(mMotorManager.MaxForwardPosition)
            If Not Double.IsNaN(mGroupManager.MaxForwardPosition) Then ls.Add(mGroupManager.MaxForwardPosition)
            If Not Double.IsNaN(mPartialManager.MaxForwardPosition) Then ls.Add(mPartialManager.MaxForwardPosition)
            Return ls.Min
        End Get
    End Property

    ''' <summary>
    ''' The largest reverse limit among sub-managers that report one is used, so the range is the
    ''' one every sub-manager can reach.
    ''' </summary>
    Public Overrides ReadOnly Property MinReversePosition() As Double
        Get
            Dim ls As New List(Of Double)
            If Not Double.IsNaN(mMotorManager.MinReversePosition) Then ls.Add(mMotorManager.MinReversePosition)
            If Not Double.IsNaN(mGroupManager.MinReversePosition) Then ls.Add(mGroupManager.MinReversePosition)
            If Not Double.IsNaN(mPartialManager.MinReversePosition) Then ls.Add(mPartialManager.MinReversePosition)
            Return ls.Max
        End Get
    End Property

    ''' <summary>
    ''' The smallest speed limit among reporting sub-managers caps the shared speed.
    ''' </summary>
    Public Overrides ReadOnly Property MaxSpeed() As Double
        Get
            Dim ls As New List(Of Double)
            If Not Double.IsNaN(mMotorManager.MaxSpeed) Then ls.Add(mMotorManager.MaxSpeed)
            If Not Double.IsNaN(mGroupManager.MaxSpeed) Then ls.Add(mGroupManager.MaxSpeed)
            If Not Double.IsNaN(mPartialManager.MaxSpeed) Then ls.Add(mPartialManager.MaxSpeed)
            Return ls.Min
        End Get
    End Property

#End Region

#Region " Status Message Functions "
    ''' <summary>
    ''' With 1 ungrouped motor, 2 partial groups and 0 whole groups this yields "1 single 2 from
    ''' groups 0 whole groups".
    ''' </summary>
    Protected Overrides Function BuildStagehandCountString() As String
        Dim singleName As String = "singles"
        If Stagehands.UngroupedMotors.Count = 1 Then singleName = "single"
        Dim groupName As String = "groups"
        If Stagehands.Groups.Count = 1 Then groupName = "group"

        Return Stagehands.UngroupedMotors.Count & " " & singleName & _
            " " & Stagehands.PartialGroups.Count & " from groups" & _
            " " & Stagehands.Groups.Count & " whole " & groupName
    End Function
#End Region

#Region "Position, Speed, Acceleration"
    ''' <summary>
    ''' The composite value, already clamped to the tightest bounds, is sent to all three
    ''' sub-managers, which re-clamp against their own bounds.
    ''' </summary>
    Protected Overrides Sub PositionChanged(ByVal oldValue As Double, ByVal newValue As Double)
        mMotorManager.Position = newValue
        mGroupManager.Position = newValue
        mPartialManager.Position = newValue
    End Sub

    Protected Overrides Sub SpeedChanged(ByVal oldValue As Double, ByVal newValue As Double)
        mMotorManager.Speed = newValue
        mGroupManager.Speed = newValue
        mPartialManager.Speed = newValue
    End Sub

    Protected Overrides Sub AccelerationChanged(ByVal oldValue As Double, ByVal newValue As Double)
        mMotorManager.Acceleration = newValue
        mGroupManager.Acceleration = newValue
        mPartialManager.Acceleration = newValue
    End Sub

    ''' <summary>
    ''' Inactive sub-managers are ignored and any faulted one makes the result faulted. Otherwise:
    ''' all complete gives complete; all running or complete gives running; some loaded with another
    ''' complete, partly loaded or unloaded gives partiallyLoaded; all loaded or running gives
    ''' loaded; anything else gives unloaded.
    ''' </summary>
    Private Function DetermineStatus() As MovementStateEnum
        Dim Statuses As New List(Of MovementStateEnum)
        Statuses.Add(mMotorManager.Status)
        Statuses.Add(mGroupManager.Status)
        Statuses.Add(mPartialManager.Status)

        Dim mustUnload As Boolean = True
        Dim allInactive As Boolean = True
        Dim mustComplete As Boolean = False
        Dim cannotComplete As Boolean = True
        Dim mustFault As Boolean = True
        Dim mustRun As Boolean = True
        For Each s As MovementStateEnum In Statuses
            If s = MovementStateEnum.faulted Then Return MovementStateEnum.faulted
            If Not s = MovementStateEnum.inactive Then
                If Not s = MovementStateEnum.running And Not s = MovementStateEnum.complete Then mustRun = False

                If s = MovementStateEnum.complete Then
                    mustUnload = False : mustFault = False
                Else
                    cannotComplete = False
                End If

                If s = MovementStateEnum.partiallyLoaded Then mustUnload = False
                ' E.g. motors loaded, groups unloaded, partial inactive: mustComplete becomes true
                ' and unloaded clears mustUnload, so the result is partiallyLoaded. With groups
                ' loaded instead, mustUnload stays true and the result is loaded.
                If s = MovementStateEnum.loaded Then mustComplete = True : cannotComplete = False : mustFault = False
                If s = MovementStateEnum.unloaded Then mustUnload = False : cannotComplete = False
                allInactive = False
            End If
        Next
        If allInactive Then Return MovementStateEnum.inactive
        If cannotComplete Then Return MovementStateEnum.complete
        If mustRun Then Return MovementStateEnum.running
        If mustComplete And Not mustUnload Then Return MovementStateEnum.partiallyLoaded
        If mustUnload Then Return MovementStateEnum.loaded
        If mustFault Then Return MovementStateEnum.unloaded
        Return MovementStateEnum.unloaded
    End Function

#End Region


#Region " Event Handler "
    ''' <summary>
    ''' Any child Status change recomputes the combined one. SetStatus notifies only on a real
    ''' change, so repeated child events settle without looping.
    ''' </summary>
    Private Sub HandleChildManagerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then
            SetStatus(DetermineStatus())
            If Status = MovementStateEnum.complete Then mPartialManager.DoneCoordinating = True
        End If

        ' When a child reports Position, Speed or Acceleration, the composite re-assigns its own
        ' value to re-clamp it against the recomputed combined bounds. A changed value flows back
        ' down, and the 0.001 check stops the loop.
        If e.PropertyName = "Position" Then Position = Position
        If e.PropertyName = "Speed" Then Speed = Speed
        If e.PropertyName = "Acceleration" Then Acceleration = Acceleration
    End Sub

#End Region

End Class

Public Class QuickMotorCueManager
    Inherits BaseQuickMotorCueManager

#Region " Constructors "
    ''' <summary>
    ''' One quick movement is added per ungrouped motor, and each motor is watched for bound
    ''' changes. SetPosition then pushes the current Position, since the setter only forwards values
    ''' that change.
    ''' </summary>
    Public Sub New(ByVal stagehands As IdentityStagehandList, ByVal cueExecutionManager As CueExecutionManager)
        MyBase.New(stagehands, cueExecutionManager)
        _cue = New QuickMotorCue
        For Each mtr As Motor In Stagehands.UngroupedMotors
            RegisterMotor(mtr)
            _cue.Add(New QuickMotorMovement(mtr, _cue))
        Next
        MyCue.SetPosition(Position)
        AddHandler _cue.PropertyChanged, AddressOf HandleCuePropertyChanged
    End Sub
#End Region

#Region " Properties "
    Private ReadOnly Property MyCue() As QuickMotorCue
        Get
            Return DirectCast(_cue, QuickMotorCue)
        End Get
    End Property

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Motors are unhooked and their movements removed by stagehand ID; a motor with no movement in
    ''' the cue is skipped.
    ''' </summary>
    Public Overrides Sub Destroy()
        MyBase.Destroy()
        For Each mtr As Motor In Stagehands.UngroupedMotors
            UnregisterMotor(mtr)
            Dim move As Movement = _cue.Children.GetMoveByStagehandId(mtr.ID)
            If move IsNot Nothing Then _cue.Remove(move)
        Next
    End Sub
#End Region

#Region " Bounds Checking "
    ''' <summary>
    ''' NaN when there are no ungrouped motors, which the composite skips. Otherwise the smallest
    ''' forward limit is used, e.g. motors at 8 and 5 give 5.
    ''' </summary>
    Public Overrides ReadOnly Property MaxForwardPosition() As Double
        Get
            If Stagehands.UngroupedMotors.Count < 1 Then Return Double.NaN
            Return Stagehands.UngroupedMotors.Select(Function(motor) motor.Position.MaxForward).Min
        End Get
    End Property

    ''' <summary>
    ''' The largest reverse limit wins, e.g. -1 and 0 give 0, so every motor can reach the position.
    ''' </summary>
    Public Overrides ReadOnly Property MinReversePosition() As Double
        Get
            If Stagehands.UngroupedMotors.Count < 1 Then Return Double.NaN
            Return Stagehands.UngroupedMotors.Select(Function(motor) motor.Position.MinReverse).Max
        End Get
    End Property

    Public Overrides ReadOnly Property MaxSpeed() As Double
        Get
            If Stagehands.UngroupedMotors.Count < 1 Then Return Double.NaN
            Return Stagehands.UngroupedMotors.Select(Function(motor) motor.Speed.Max).Min
        End Get
    End Property

#End Region

#Region " Status Message Functions "
    ''' <summary>
    ''' Singular or plural follows the count, e.g. "1 motor" or "3 motors".
    ''' </summary>
    Protected Overrides Function BuildStagehandCountString() As String
        Dim mstr As String = "motors"
        If Stagehands.UngroupedMotors.Count = 1 Then mstr = "motor"
        Return Stagehands.UngroupedMotors.Count & " " & mstr
    End Function

#End Region

#Region " Position, Speed, Acceleration "
    Protected Overrides Sub PositionChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetPosition(newValue)
    End Sub

    Protected Overrides Sub SpeedChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetSpeed(newValue)
    End Sub

    Protected Overrides Sub AccelerationChanged(ByVal oldValue As Double, ByVal newValue As Double)
        MyCue.SetAcceleration(newValue)
    End Sub

#End Region

#Region " Register "
    Private Sub RegisterMotor(ByVal motor As Motor)
        AddHandler motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
        AddHandler motor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
    End Sub

    Private Sub UnregisterMotor(ByVal motor As Motor)
        RemoveHandler motor.Position.PropertyChanged, AddressOf HandleMotorPropertyChanged
        RemoveHandler motor.Speed.PropertyChanged, AddressOf HandleMotorPropertyChanged
    End Sub

    Private Sub HandleMotorPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "MaxForward" Then BoundsChanged()
        If e.PropertyName = "MinReverse" Then BoundsChanged()
        If e.PropertyName = "Max" Then BoundsChanged()
    End Sub

    ''' <summary>
    ''' The manager's Status copies the cue's, which is what Run checks and what the composite
    ''' combines.
    ''' </summary>
    Private Sub HandleCuePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Status" Then SetStatus(_cue.Status)
    End Sub

#End Region

End Class

Public Class QuickMotorGroupCue
    Inherits BaseQuickCue

    Public Sub SetPosition(ByVal newPosition As Double)
        ' Each child must be a BaseQuickMotorGroupMovement; the value is passed to each group,
        ' which hands it to its own motor movements.
        For Each mov As BaseQuickMotorGroupMovement In Children
            mov.SetPosition(newPosition)
        Next
    End Sub

    Public Sub SetSpeed(ByVal newSpeed As Double)
        For Each mov As BaseQuickMotorGroupMovement In Children
            mov.SetSpeed(newSpeed)
        Next
    End Sub

    Public Sub SetAcceleration(ByVal newAccel As Double)
        For Each mov As BaseQuickMotorGroupMovement In Children
            mov.SetAcceleration(newAccel)
        Next
    End Sub
End Class
End Namespace
