' Represents a motor group's step within a cue and owns one child MotorMovement per motor. Numeric
' motion parameters read as the largest value among the children and write by pushing one value to
' every child. Status is recomputed from the children's statuses whenever a child reports a Status
' change. Load and Run are refused while the group is not allowed to be grouped, and are otherwise
' passed to the stagehand. LoadChildren, UnloadChildren and RunChildren act on every child
' directly. ID and Description come from the parent cue. The group also listens to the previous
' movement on its stagehand so that TotalTime and RampTime notifications follow its position.
Option Explicit On
Option Strict On


Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Math

Public Class GroupMovement
    Inherits Movement

    ''' <summary>
    ''' ID always mirrors the parent cue. The setter always throws.
    ''' </summary>
    Public Overrides Property ID() As Double
        Get
            Return _cue.ID
        End Get
        Set(ByVal value As Double)
            Throw New InvalidOperationException("Can't set ID on MotorMovement. Set ID on parent cue instead.")
        End Set
    End Property

    Public Overrides ReadOnly Property Stagehand() As Stagehand
        Get
            Return _stagehand
        End Get
    End Property

    Public ReadOnly Property MotorGroup() As MotorGroup
        Get
            Return CType(_stagehand, MotorGroup)
        End Get
    End Property

    Private _cue As Cue
    Private _movements As New ChildMoveCollection
    Private _stagehand As Stagehand

    Public Overrides ReadOnly Property Parent() As Movement
        Get
            Return _cue
        End Get
    End Property

    Public Overrides ReadOnly Property Children() As ChildMoveCollection
        Get
            Return _movements
        End Get
    End Property

    ''' <summary>
    ''' The setter logs and notifies only on a real change. Status.ToString is read after
    ''' assignment, so the log shows the new value.
    ''' </summary>
    Public Overrides Property Status() As MovementStateEnum
        Get
            Return _state
        End Get
        Protected Set(ByVal value As MovementStateEnum)
            If Not value = _state Then
                _state = value
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Status changed to " & Status.ToString, TraceEventType.Information))
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading gives the largest child value, and 0 when there are no children or every child is
    ''' negative. Example: children at 4.0 and 6.5 give 6.5. Writing sets every child to the same
    ''' value.
    ''' </summary>
    Public Overrides Property TotalTime() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.TotalTime > max Then max = m.TotalTime
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.TotalTime = value
            Next

            NotifyPropertyChanged("TotalTime")
        End Set
    End Property

    Public Overrides Property RampTime() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.RampTime > max Then max = m.RampTime
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.RampTime = value
            Next

            NotifyPropertyChanged("RampTime")
        End Set
    End Property

    Public Overrides Property Acceleration() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.Acceleration > max Then max = m.Acceleration
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.Acceleration = value
            Next

            ' This is raised as "Accel", not "Acceleration", and the matching setter below raises
            ' "Decel"; listeners such as MovementPropertyChanged must use these names.
            NotifyPropertyChanged("Accel")
        End Set
    End Property

    Public Overrides Property Deceleration() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.Deceleration > max Then max = m.Deceleration
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.Deceleration = value
            Next

            NotifyPropertyChanged("Decel")
        End Set
    End Property

    Public Overrides Property DecelRampTime() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.DecelRampTime > max Then max = m.DecelRampTime
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.DecelRampTime = value
            Next

            NotifyPropertyChanged("DecelRampTime")
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new Spike from the largest child value, so changing the returned object
    ''' does not reach the children. Example: children at 1.2 and 3.0 give Spike(3.0). Writing hands
    ''' the same Spike object to every child.
    ''' </summary>
    Public Overrides Property Position() As Spikes.Spike
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.Position.Value > max Then max = m.Position.Value
            Next

            Return New Spikes.Spike(max)
        End Get
        Set(ByVal value As Spikes.Spike)
            For Each m In _movements
                m.Position = value
            Next

            NotifyPropertyChanged("Position")
        End Set
    End Property

    Public Overrides Property Speed() As Double
        Get
            Dim max As Double = 0

            For Each m In _movements
                If m.Speed > max Then max = m.Speed
            Next

            Return max
        End Get
        Set(ByVal value As Double)
            For Each m In _movements
                m.Speed = value
            Next

            NotifyPropertyChanged("Speed")
        End Set
    End Property

    ''' <summary>
    ''' Each child is refreshed first, so the group's value is the largest up-to-date child value.
    ''' </summary>
    Public Overrides Sub UpdateTimeRemaining()
        Dim max As Double = 0

        For Each m In _movements
            m.UpdateTimeRemaining()
            If m.TimeRemaining > max Then max = m.TimeRemaining
        Next

        TimeRemaining = max
    End Sub

    Private _timeRemaining As Double
    Public Overrides Property TimeRemaining As Double
        Get
            Return _timeRemaining
        End Get
        Protected Set(ByVal value As Double)
            ' Changes smaller than 0.01 are dropped without notification. Example: 5.004 after 5.0
            ' keeps 5.0.
            If Math.Abs(value - _timeRemaining) < 0.01 Then Return

            _timeRemaining = value
            NotifyPropertyChanged("TimeRemaining")
        End Set
    End Property

    Public Overrides Property Owner() As IMovementList
        Get
            Return _stagehand.Movements
        End Get
        Set(ByVal value As IMovementList)
            Throw New InvalidOperationException("Cannot change owner of movement after creation.")
        End Set
    End Property


    ''' <summary>
    ''' The listener is moved from the old previous movement to the new one. It is skipped when the
    ''' previous movement is this group, so the group never listens to itself.
    ''' </summary>
    Public Overrides Property Previous As Movement
        Get
            Return MyBase.Previous
        End Get
        Set(value As Movement)
            If value Is _prevMovement Then Return
            If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
                RemoveHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
            End If
            _prevMovement = value
            If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
                AddHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
            End If
            NotifyPropertyChanged("Previous")
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
        End Set
    End Property

    Public Overrides Property Description() As String
        Get
            Return _cue.Description
        End Get
        Set(value As String)

            If _cue.Description <> value Then
                _cue.Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This notifies on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Overrides Property IsDirty As Boolean
        Get
            Return MyBase.IsDirty
        End Get
        Set(value As Boolean)
            MyBase.IsDirty = value
            NotifyPropertyChanged("IsDirty")
        End Set
    End Property


    ''' <summary>
    ''' The movement registers in the stagehand's list, optionally creates one MotorMovement per
    ''' motor with this group as parent, and adds itself to the cue last.
    ''' </summary>
    Public Sub New(ByVal s As MotorGroup, ByVal c As Cue, Optional ByVal addMoves As Boolean = True)
        MyClass.New(c, s)

        _stagehand.Movements.InsertOrdered(Me)

        If addMoves Then
            For Each m As Motor In s.Motors
                Dim move As New MotorMovement(m, Me, True)
                Add(move)
            Next
        End If

        _cue.Add(Me)
    End Sub

    ''' <summary>
    ''' This only stores the cue and the group. It registers the movement in no list or cue and
    ''' creates no children.
    ''' </summary>
    Public Sub New(cue As Cue, group As MotorGroup)
        MyBase.new()
        _cue = cue
        _stagehand = group
    End Sub

    Public Overrides Sub Load()
        ' A group that is not allowed to be grouped is logged as an error and left unloaded.
        If Not MotorGroup.AllowedToBeGrouped Then
            ActivityLog.Instance.LogError(Me, "Motors not allowed to be grouped")
            Return
        End If

        _stagehand.LoadMovement(Me)
    End Sub

    Public Sub LoadChildren()
        For Each o As Movement In _movements
            o.Load()
        Next
    End Sub

    Public Overrides Sub UnLoad()
        _stagehand.UnloadMovement(Me)
    End Sub

    Public Sub UnloadChildren()
        For Each o As Movement In _movements
            o.UnLoad()
        Next
    End Sub

    Public Overrides Sub Run()
        If Not MotorGroup.AllowedToBeGrouped Then
            ActivityLog.Instance.LogError(Me, "Motors not allowed to be grouped")
            Return
        End If

        ' Running requires the group's own Status to be loaded. See DetermineStatus for when that
        ' holds.
        If Status <> MovementStateEnum.loaded Then
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Did not run because group movement was not fully loaded.", TraceEventType.Warning))
            Return
        End If

        _stagehand.RunMovement(Me)
    End Sub

    ''' <summary>
    ''' Every child must be a MotorMovement. Enabling is begun on each motor before the group
    ''' profile is started once for the whole group.
    ''' </summary>
    Public Sub RunChildren()
        For Each o As MotorMovement In _movements
            o.Motor.State.BeginEnable()
        Next

        MotorGroup.State.StartGroupProfile()

    End Sub

    ''' <summary>
    ''' Returns True when every active child stagehand has sent its enable. Inactive ones are
    ''' ignored, and no children also gives True.
    ''' </summary>
    Private Function HaveMotorsSentEnable() As Boolean
        For Each move In _movements
            If move.Stagehand.Active AndAlso move.Stagehand.EnableOppSent = False Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Subscribing lets child status, time and dirty changes reach the group. Remove detaches the
    ''' same handlers before dropping the child.
    ''' </summary>
    Public Overrides Sub Add(movement As Movement)
        _movements.Add(movement)

        AddHandler movement.PropertyChanged, AddressOf MovementPropertyChanged
        AddHandler movement.IsDirtyChanged, AddressOf MovementIsDirtyChanged
        IsDirty = True
    End Sub

    Public Overrides Sub Remove(movement As Movement)
        RemoveHandler movement.PropertyChanged, AddressOf MovementPropertyChanged
        RemoveHandler movement.IsDirtyChanged, AddressOf MovementIsDirtyChanged
        _movements.Remove(movement)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' The previous movement is looked up again in the stagehand's list, and the position listener
    ''' is moved to it.
    ''' </summary>
    Public Overrides Sub PreviousMovementChanged()
        If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
            RemoveHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
        End If

        _prevMovement = _stagehand.Movements.GetPrevMovement(Me)

        If _prevMovement IsNot Nothing AndAlso _prevMovement IsNot Me Then
            AddHandler _prevMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
        End If

        NotifyPropertyChanged("TotalTime")
        NotifyPropertyChanged("RampTime")
    End Sub

    ''' <summary>
    ''' The group is reinserted into the stagehand's ordered list, and the change is passed on to
    ''' each child.
    ''' </summary>
    Public Overrides Sub ParentIDChanged()
        _stagehand.Movements.Remove(Me)
        _stagehand.Movements.InsertOrdered(Me)

        For Each move In Children
            move.ParentIDChanged()
        Next
        NotifyPropertyChanged("ID")
    End Sub

    Public Overrides Sub SetDuration(aRampTime As Double, dRampTime As Double, toteTime As Double)
        For Each move In _movements
            move.SetDuration(aRampTime, dRampTime, toteTime)
        Next
    End Sub

    ''' <summary>
    ''' The source must be a GroupMovement whose children are all MotorMovements. New children are
    ''' added alongside any existing ones, each built for the same motor with the cue as parent.
    ''' </summary>
    Public Overrides Sub CopyFrom(movementToCopy As Movement)
        Dim gToCopy = CType(movementToCopy, GroupMovement)
        For Each move As MotorMovement In gToCopy.Children
            Dim newMotorMove = New MotorMovement(CType(move.Stagehand, Motor), _cue, True)
            newMotorMove.CopyFrom(move)
            Me.Add(newMotorMove)
        Next
    End Sub

    Public Sub SetChildrenMovements(moveToCopy As MotorMovement)
        ' Loaded state is captured before the loop, because unloading children changes Status as
        ' they are processed.
        Dim isLoaded As Boolean = Status = MovementStateEnum.loaded
        Dim fakeSpike As Spikes.Spike = moveToCopy.Position
        ' moveToCopy temporarily holds a new Spike with the same value while the children copy
        ' from it, and its original spike is put back afterwards.
        moveToCopy.Position = New Spikes.Spike(fakeSpike.Value)

        For Each ch As MotorMovement In Children
            ch.CopyFrom(moveToCopy)
            ' A child is unloaded and loaded again only when the group was loaded before copying.
            If isLoaded Then
                ActivityLog.Instance.AddLogItem(New LogItem(ch.ToString(), "Reloading move after copy to group", TraceEventType.Information))
                ch.UnLoad()
                ch.Load()
            End If
        Next
        moveToCopy.Position = fakeSpike
    End Sub

    Public Overrides Function ToString() As String
        Return "Group Movement " & CStr(ID) & " : "
    End Function

    ''' <summary>
    ''' The new child takes its settings from oldMotor's movement through CloneMove, keyed by the
    ''' parent cue's ID.
    ''' </summary>
    Public Sub CreateNewChildMovement(ByVal newMotor As Motor, ByVal oldMotor As Motor)
        Dim motorMove = New MotorMovement(newMotor, Me, True)
        motorMove.CloneMove(oldMotor, Parent.ID)
        Add(motorMove)
    End Sub

    Public Function FindChildMoveByMotor(motor As Motor) As MotorMovement
        ' The match is by reference on the child's stagehand. The result is Nothing when no child
        ' drives the motor.
        Return CType(Children.FirstOrDefault(Function(childMove) childMove.Stagehand Is motor), MotorMovement)
    End Function

    Public Sub SafelyRemoveChild(motorMove As MotorMovement)
        If motorMove IsNot Nothing Then Remove(motorMove)
    End Sub

    Public Sub LogStats()

    End Sub

    Private Function DetermineStatus() As MovementStateEnum
        ' Precedence: the first running or faulted child decides. Children that are all inactive
        ' or partiallyLoaded give inactive. Some loaded together with complete or unloaded
        ' children give partiallyLoaded. Loaded with no complete or unloaded children gives
        ' loaded. Then come all-complete and all-unloaded. Example: loaded, loaded, inactive gives
        ' loaded; loaded, unloaded gives partiallyLoaded.
        If _movements.Count = 0 Then Return MovementStateEnum.unloaded

        Dim canBeLoaded As Boolean = True
        Dim canBeUnLoaded As Boolean = True
        Dim hasLoaded As Boolean = False
        Dim hasComplete As Boolean = True
        Dim hasUnloaded As Boolean = True

        For Each m In _movements
            Select Case m.Status
                Case MovementStateEnum.running
                    Return MovementStateEnum.running

                Case MovementStateEnum.faulted
                    Return MovementStateEnum.faulted

                Case MovementStateEnum.inactive
                    'has no effect on this or any other group

                Case MovementStateEnum.complete
                    canBeLoaded = False
                    hasUnloaded = False
                    canBeUnLoaded = False

                Case MovementStateEnum.loaded
                    hasLoaded = True
                    hasComplete = False
                    hasUnloaded = False
                    canBeUnLoaded = False

                Case MovementStateEnum.partiallyLoaded
                    'has no effect on this or any other group

                Case MovementStateEnum.unloaded
                    canBeLoaded = False
                    hasComplete = False
                    canBeUnLoaded = False

            End Select
        Next

        If canBeUnLoaded Then Return MovementStateEnum.inactive
        If hasLoaded And Not canBeLoaded Then Return MovementStateEnum.partiallyLoaded
        If canBeLoaded Then Return MovementStateEnum.loaded
        If hasComplete Then Return MovementStateEnum.complete
        If hasUnloaded Then Return MovementStateEnum.unloaded

    End Function

    ''' <summary>
    ''' A child's Speed or Accel change also re-raises TotalTime and RampTime, because the group
    ''' reports those as child maxima.
    ''' </summary>
    Private Sub MovementPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Status") Then
            Status = DetermineStatus()
        End If

        If e.PropertyName.Equals("TotalTime") Then
            NotifyPropertyChanged("TotalTime")
        End If

        If e.PropertyName.Equals("RampTime") Then
            NotifyPropertyChanged("RampTime")

        End If

        If e.PropertyName.Equals("Speed") Or e.PropertyName.Equals("Accel") Then
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
        End If
    End Sub

    Private Sub MovementIsDirtyChanged(ByVal sender As IPersistable)
        If sender.IsDirty Then IsDirty = True
    End Sub

    ''' <summary>
    ''' Only "Value" changes on the previous movement matter here, and they re-raise the group's
    ''' time notifications.
    ''' </summary>
    Private Sub PreviousMovementPositionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
        End If
    End Sub
End Class
