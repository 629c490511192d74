' Groups one motor movement per motor of a MotorGroup under a single cue entry. Reading a timing,
' speed or position property returns the largest value among the child movements, and writing one
' copies the same value to every child. Each child added through Add is watched. A status change
' recomputes the group status from all children, timing changes are re-raised on the group, and a
' dirty child marks the group dirty. ID and description live on the parent cue. The group also
' listens for "Value" changes on the previous movement to refresh its displayed times.
Imports Zenletix.SpikemarkCore.Spikes
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models

    Public Class OldGroupMovement : Inherits OldMovement
        Public Overrides Property ID() As Double
            Get
                ' The group's ID is the parent cue's ID; the setter always throws.
                Return _OldCue.ID
            End Get
            Set(value As Double)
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
                ' Casts the stored stagehand; both constructors store a MotorGroup there.
                Return CType(_stagehand, MotorGroup)
            End Get
        End Property

        Public Overrides ReadOnly Property Parent() As OldMovement
            Get
                Return _OldCue
            End Get
        End Property

        Public Overrides ReadOnly Property Children() As ChildMoveCollection
            Get
                Return _movements
            End Get
        End Property

        Public Overrides Property Status() As MovementStateEnum
            Get
                Return _state
            End Get
            Protected Set(value As MovementStateEnum)
                ' Logs and raises Status only on a real change, so repeated recomputation from
                ' child events stays quiet when nothing moved.
                If value <> _state Then
                    _state = value
                    ActivityLog.LogInfo(Me, String.Format("Status changed to {0}", Status))
                    NotifyPropertyChanged("Status")
                End If
            End Set
        End Property

        Public Overrides Property TotalTime() As Double
            Get
                ' Starts at 0, so an empty group, or children with only negative values, reads as
                ' 0. Children at 4.5 and 6 give 6.
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.TotalTime > max Then max = move.TotalTime
                Next
                Return max
            End Get
            Set(value As Double)
                ' Each child gets the same value. Any TotalTime a child raises is also re-raised
                ' by MovementPropertyChanged, so listeners may see the event more than once.
                For Each move As OldMovement In _movements
                    move.TotalTime = value
                Next
                NotifyPropertyChanged("TotalTime")
            End Set
        End Property

        Public Overrides Property RampTime() As Double
            Get
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.RampTime > max Then max = move.RampTime
                Next
                Return max
            End Get
            Set(value As Double)
                For Each move As OldMovement In _movements
                    move.RampTime = value
                Next
                NotifyPropertyChanged("RampTime")
            End Set
        End Property

        Public Overrides Property Acceleration() As Double
            Get
                ' Same max-of-children rule as TotalTime.
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.Acceleration > max Then max = move.Acceleration
                Next
                Return max
            End Get
            Set(value As Double)
                For Each move As OldMovement In _movements
                    move.Acceleration = value
                Next
                ' Raised as "Accel", the same name MovementPropertyChanged listens for from
                ' children.
                NotifyPropertyChanged("Accel")
            End Set
        End Property

        Public Overrides Property Deceleration() As Double
            Get
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.Deceleration > max Then max = move.Deceleration
                Next
                Return max
            End Get
            Set(value As Double)
                For Each move As OldMovement In _movements
                    move.Deceleration = value
                Next
                ' Raised as "Decel" rather than under the property name.
                NotifyPropertyChanged("Decel")
            End Set
        End Property

        Public Overrides Property DecelRampTime() As Double
            Get
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.DecelRampTime > max Then
                        max = move.DecelRampTime
                    End If
                Next
                Return max
            End Get
            Set(value As Double)
                For Each move As OldMovement In _movements
                    move.DecelRampTime = value
                Next
                NotifyPropertyChanged("DecelRampTime")
            End Set
        End Property

        Public Overrides Property Position() As Spikes.Spike
            Get
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.Position.Value > max Then
                        max = move.Position.Value
                    End If
                Next
                ' A new Spike is built on each read, so changing the returned spike reaches no
                ' child.
                Return New Spike(max)
            End Get
            Set(value As Spikes.Spike)
                For Each move As OldMovement In _movements
                    ' Every child is handed the very same spike instance that was passed in.
                    move.Position = value
                Next
                NotifyPropertyChanged("Position")
            End Set
        End Property

        Public Overrides Property Speed() As Double
            Get
                Dim max As Double = 0
                For Each move As OldMovement In _movements
                    If move.Speed > max Then
                        max = move.Speed
                    End If
                Next
                Return max
            End Get
            Set(value As Double)
                For Each move As OldMovement In _movements
                    move.Speed = value
                Next
                NotifyPropertyChanged("Speed")
            End Set
        End Property

        Public Overrides Sub UpdateTimeRemaining()
            ' Each child refreshes its own remaining time first, then the group keeps the largest;
            ' an empty group gets 0.
            Dim max As Double = 0
            For Each move As OldMovement In _movements
                move.UpdateTimeRemaining()
                If move.TimeRemaining > max Then
                    max = move.TimeRemaining
                End If
            Next
            TimeRemaining = max
        End Sub

        Public Overrides Property TimeRemaining() As Double
            Get
                Return _timeRemaining
            End Get
            Protected Set(value As Double)
                ' Changes smaller than 0.01 are dropped. Moving from 5.000 to 5.004 raises
                ' nothing, while 5.0 to 5.02 stores the value and raises.
                If Not (Math.Abs(value - _timeRemaining) < 0.01) Then
                    _timeRemaining = value
                    NotifyPropertyChanged("TimeRemaining")
                End If
            End Set
        End Property

        Public Overrides Property Owner() As IMovementList
            Get
                Return Nothing
            End Get
            Set(value As IMovementList)
                Throw New InvalidOperationException("Cannot change owner of movement after creation.")
            End Set
        End Property

        Public Overrides Property Previous() As OldMovement
            Get
                Return MyBase.Previous
            End Get
            Set(value As OldMovement)
                ' The handler is detached from the old previous movement and attached to the new
                ' one, skipping the group itself so it never listens to its own events. TotalTime
                ' and RampTime are the same two values PreviousMovementPositionChanged refreshes.
                If value IsNot PrevOldMovement Then
                    If PrevOldMovement IsNot Nothing AndAlso PrevOldMovement IsNot Me Then
                        RemoveHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                    End If
                    PrevOldMovement = value
                    If PrevOldMovement IsNot Nothing AndAlso PrevOldMovement IsNot Me Then
                        AddHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
                    End If
                    NotifyPropertyChanged("Previous")
                    NotifyPropertyChanged("TotalTime")
                    NotifyPropertyChanged("RampTime")
                End If
            End Set
        End Property

        Public Overrides Property Description() As String
            Get
                Return _OldCue.Description
            End Get
            Set(value As String)
                If _OldCue.Description <> value Then
                    _OldCue.Description = value
                    NotifyPropertyChanged("Description")
                End If
            End Set
        End Property

        Public Overrides Property IsDirty() As Boolean
            Get
                Return MyBase.IsDirty
            End Get
            Set(value As Boolean)
                ' IsDirty is raised on every assignment, even when the value is unchanged.
                MyBase.IsDirty = value
                NotifyPropertyChanged("IsDirty")
            End Set
        End Property

#Region "Fields"

        Private _OldCue As OldCue
        ''' <summary>
        ''' Created inline, so the collection exists before either constructor body runs.
        ''' </summary>
        Private _movements As ChildMoveCollection = New ChildMoveCollection
        Private _stagehand As Stagehand
        Private _timeRemaining As Double


#End Region

#Region "Constructor"

        ''' <summary>
        ''' Chains to the two-argument constructor, whose parameters come in the opposite order.
        ''' When addMoves is True it builds one child per motor in the group, and only then
        ''' registers the group with the cue, so the cue receives an already populated group.
        ''' </summary>
        Public Sub New(ByVal s As MotorGroup, ByVal c As OldCue, Optional ByVal addMoves As Boolean = True)
            Me.New(c, s)
            If addMoves Then
                For Each mtr As Motor In s.Motors
                    Dim move As New OldMotorMovement(mtr, Me, True)
                    Add(move)
                Next
            End If
            _OldCue.Add(Me)
        End Sub

        Public Sub New(oldCue As OldCue, group As MotorGroup)
            ' Stores the cue and group only; it neither adds children nor registers with the cue.
            _OldCue = oldCue
            _stagehand = group
        End Sub

#End Region

#Region "Methods"

        Public Overrides Sub Load()
        End Sub

        Public Sub LoadChildren()
            ' Load, UnLoad and Run on the group itself do nothing; these Children variants pass
            ' the call to each child in collection order.
            For Each move As OldMovement In _movements
                move.Load()
            Next
        End Sub

        Public Overrides Sub UnLoad()
        End Sub

        Public Sub UnloadChildren()
            For Each move As OldMovement In _movements
                move.UnLoad()
            Next
        End Sub

        Public Overrides Sub Run()
        End Sub

        Public Sub RunChildren()
            For Each move As OldMovement In _movements
                ' Every child must be an OldMotorMovement or the cast throws. Each motor is asked
                ' to begin enabling before the group profile is started.
                CType(move, OldMotorMovement).Motor.State.BeginEnable()
            Next
            Me.MotorGroup.State.StartGroupProfile()
        End Sub

        Private Function HaveMotorsSentEnable() As Boolean
            For Each move As OldMovement In _movements
                If move.Stagehand.Active AndAlso move.Stagehand.EnableOppSent = False Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Overrides Sub Add(oldMovement As OldMovement)
            ' Adding the same movement twice subscribes its handlers twice. Marking dirty tells
            ' the move item list that this group's moves changed.
            _movements.Add(oldMovement)
            AddHandler oldMovement.PropertyChanged, AddressOf MovementPropertyChanged
            AddHandler oldMovement.IsDirtyChanged, AddressOf MovementIsDirtyChanged
            IsDirty = True 'Tell Moveitemlist this cue has dirty moves.
        End Sub

        Public Overrides Sub Remove(oldMovement As OldMovement)
            ' Handlers are removed first, so the removed child's later events no longer reach the
            ' group.
            RemoveHandler oldMovement.PropertyChanged, AddressOf MovementPropertyChanged
            RemoveHandler oldMovement.IsDirtyChanged, AddressOf MovementIsDirtyChanged
            _movements.Remove(oldMovement)
            IsDirty = True
        End Sub

        Public Overrides Sub PreviousMovementChanged()
            ' Detaches and then reattaches the handler on the same previous movement, so repeated
            ' calls do not stack extra subscriptions.
            If PrevOldMovement IsNot Nothing AndAlso PrevOldMovement IsNot Me Then
                RemoveHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
            End If
            'children aren't affected by previous node until they're added to a parent mover.  At that time it'll be set.  Just expose total time to the UI.
            If PrevOldMovement IsNot Nothing AndAlso PrevOldMovement IsNot Me Then
                AddHandler PrevOldMovement.PropertyChanged, AddressOf PreviousMovementPositionChanged
            End If
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("RampTime")
        End Sub

        Public Overrides Sub ParentIDChanged()
            '_movements list is ordered by value.  Nothing has changed, moves havt changed order, just IDs have changed.  fire a handler 
            For Each move As OldMovement In Children
                move.ParentIDChanged()
            Next
            NotifyPropertyChanged("ID")
        End Sub

        Public Overrides Sub SetDuration(ByVal aRampTime As Double, ByVal dRampTime As Double, ByVal toteTime As Double) 'This sets durations for a whole group.
            ' Passes the same ramp and total times to each child; a group with no children is
            ' unaffected.
            For Each move As OldMovement In _movements
                move.SetDuration(aRampTime, dRampTime, toteTime)
            Next
        End Sub

        Public Overrides Sub CopyFrom(oldMovementToCopy As OldMovement)
            ' The source must be an OldGroupMovement whose children are all OldMotorMovements, or
            ' a cast throws. A new child is made for each source child on the same motor and
            ' appended. Existing children are kept, so copying into a non-empty group adds to it.
            Dim moveGroup As OldGroupMovement = CType(oldMovementToCopy, OldGroupMovement)
            For Each move As OldMovement In moveGroup.Children
                Dim mtrMove As OldMotorMovement = CType(move, OldMotorMovement)
                Dim newMtrMove As New OldMotorMovement(CType(mtrMove.Stagehand, Motor), Me, True)
                newMtrMove.CopyFrom(mtrMove)
                Me.Add(newMtrMove)
            Next
        End Sub

        Public Sub SetChildrenMovements(moveToCopy As OldMotorMovement) 'Because setting a child's move requires a reload.  
            ' Status is captured before the loop, so children reloading partway through do not
            ' change whether later children reload.
            Dim wasLoaded As Boolean = (Status = MovementStateEnum.loaded)
            Dim oldPos As Spike = moveToCopy.Position
            ' During the copy the source holds a fresh Spike with the same value; its original
            ' spike instance is put back at the end.
            moveToCopy.Position = New Spike(oldPos.Value)
            For Each move As OldMotorMovement In Children
                move.CopyFrom(moveToCopy)
                ' Each child is unloaded and loaded again after the copy only when the group read
                ' as loaded.
                If (wasLoaded) Then
                    ActivityLog.LogInfo(move, "Reloading move after copy to group")
                    move.UnLoad()
                    move.Load()
                End If
            Next
            moveToCopy.Position = oldPos
        End Sub

        Public Overrides Function ToString() As String
            ' With ID 3 this yields "Group Movement 3 : ".
            Return "Group Movement " & ID & " : "
        End Function

#Region "Child Stuff"
        Public Sub CreateNewChildMovement(newMotor As Motor, oldMotor As Motor)
            ' The new child is cloned from the old motor's settings using the parent cue's ID,
            ' then added, which marks the group dirty.
            Dim newMove As OldMotorMovement = New OldMotorMovement(newMotor, Me, True)
            newMove.CloneMove(oldMotor, Parent.ID)
            Add(newMove)
        End Sub

        Public Function FindChildMoveByMotor(ByVal motor As Motor) As OldMotorMovement 'This is for editing a motor move in the groupmovedataentry page.
            ' Matches by reference on the stagehand and returns Nothing when no child drives that
            ' motor.
            Return CType(Children.FirstOrDefault(Function(childMove) childMove.Stagehand Is motor), OldMotorMovement)
        End Function

        Public Sub SafelyRemoveChild(oldMotorMove As OldMotorMovement)
            ' Nothing is ignored; any other value goes through Remove.
            If oldMotorMove IsNot Nothing Then
                Me.Remove(oldMotorMove)
            End If
        End Sub

        Public Sub LogStats()
        End Sub
#End Region

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Derives the group status from its children; an empty group is unloaded. The first
        ''' running or faulted child decides at once, so collection order picks between them.
        ''' Inactive children leave every flag alone, so an all-inactive group is inactive. Traces:
        ''' all loaded keeps isRunning True and gives loaded. Loaded plus unloaded gives
        ''' partiallyLoaded, and so does loaded plus complete. All complete gives complete. Complete
        ''' plus unloaded clears every flag and ends at unloaded.
        ''' </summary>
        Private Function DetermineStatus() As MovementStateEnum
            If _movements.Count = 0 Then Return MovementStateEnum.unloaded

            Dim isRunning As Boolean = True
            Dim isInactive As Boolean = True
            Dim isLoaded As Boolean = False
            Dim isComplete As Boolean = True
            Dim isUnloaded As Boolean = True
            For Each childMove As OldMovement In _movements
                Select Case childMove.Status
                    Case MovementStateEnum.running
                        Return MovementStateEnum.running
                    Case MovementStateEnum.faulted
                        Return MovementStateEnum.faulted
                    Case MovementStateEnum.inactive
                        'Do nothing
                    Case MovementStateEnum.complete
                        isRunning = False
                        isUnloaded = False
                        isInactive = False
                    Case MovementStateEnum.loaded
                        isLoaded = True
                        isComplete = False
                        isUnloaded = False
                        isInactive = False
                    Case MovementStateEnum.unloaded
                        isRunning = False
                        isComplete = False
                        isInactive = False
                End Select
            Next
            If isInactive Then Return MovementStateEnum.inactive
            If isLoaded And Not isRunning Then Return MovementStateEnum.partiallyLoaded
            If isRunning Then Return MovementStateEnum.loaded
            If isComplete Then Return MovementStateEnum.complete
            If isUnloaded Then Return MovementStateEnum.unloaded
            Return MovementStateEnum.unloaded
        End Function

#End Region


#Region "EventHandlers"

        Private Sub MovementPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Any child status change recomputes the group status from all children rather than
            ' copying the child's value.
            If e.PropertyName.Equals("Status") Then
                Status = DetermineStatus()
            End If
            If e.PropertyName.Equals("TotalTime") Then
                NotifyPropertyChanged("TotalTime")  'Bubble up property change for UI updating purposes.
            End If
            If e.PropertyName.Equals("RampTime") Then
                NotifyPropertyChanged("RampTime")  'Bubble up property change for UI updating purposes.
            End If
            ' A child speed or accel change also raises both TotalTime and RampTime on the group.
            If e.PropertyName.Equals("Speed") Or e.PropertyName.Equals("Accel") Then
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
            End If
        End Sub

        Private Sub MovementIsDirtyChanged(sender As IPersistable)
            ' Only a true flag is passed on; a child going clean never clears the group.
            If sender.IsDirty = True Then IsDirty = True
        End Sub

        Private Sub PreviousMovementPositionChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only "Value" changes on the previous movement are acted on.
            If e.PropertyName = "Value" Then
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
            End If
        End Sub

#End Region

    End Class

End Namespace
