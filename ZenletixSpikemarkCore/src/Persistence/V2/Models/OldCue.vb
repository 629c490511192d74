' Represents a cue that owns a list of child movements and presents them to callers as one
' movement. Its setters and commands (Load, Run, SetDuration, the timing and motion properties)
' push each value down to every child. Its getters take the largest value among the children. The
' cue listens to three events on each child: PropertyChanged, IsDirtyChanged and the child
' stagehand's PropertyChanged. From these it recomputes its own Status, re-announces aggregate
' properties, marks itself dirty and re-raises stagehand changes. The owning list is consulted so
' that cue numbers stay unique.
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models

    ''' <summary>
    ''' This class represents a single cue.  It groups together a set of
    ''' movements.
    ''' </summary>
    Public Class OldCue
        Inherits OldMovement

#Region "Constructor"

        ''' <summary>
        ''' Cue Constructor.  A Cue just requires an ID number at creation.
        ''' </summary>
        ''' <param name="cueList">Owner of the cue</param>
        ''' <param name="cueNumber">Unique cue ID number within the owner's list of cues</param>
        Public Sub New(cueList As IMovementList, cueNumber As Double)

            ' The field is set directly rather than through the ID setter, so no duplicate check
            ' against the owner's list is made at construction.
            _id = cueNumber
            _cueList = cueList
            _movements = New ChildMoveCollection()
            _description = ""

            ' Subscribing here means each later change to the child collection, including adds
            ' made through Add, updates the stagehand subscriptions before anything else reacts.
            AddHandler _movements.CollectionChanged, AddressOf HandleChildCollectionChanged
        End Sub

        ''' <summary>
        ''' Keeps one stagehand PropertyChanged subscription per child in step with the collection.
        ''' Added items are subscribed and removed items unsubscribed. Replace matches both the
        ''' first and second Select, so the outgoing item is unsubscribed and the incoming one
        ''' subscribed. A Reset event carries no old items, so the private _stagehandSubscribed list
        ''' is the only record of what to detach; everything in it is detached and the current
        ''' contents are subscribed afresh.
        ''' </summary>
        Private Sub HandleChildCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add, Specialized.NotifyCollectionChangedAction.Replace
                    For Each new_item As OldMovement In e.NewItems
                        AddHandler new_item.Stagehand.PropertyChanged, AddressOf Me.HandleChildMoveStagehandPropertyChanged
                        _stagehandSubscribed.Add(new_item)
                    Next
            End Select

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Remove, Specialized.NotifyCollectionChangedAction.Replace
                    For Each new_item As OldMovement In e.OldItems
                        RemoveHandler new_item.Stagehand.PropertyChanged, AddressOf Me.HandleChildMoveStagehandPropertyChanged
                        _stagehandSubscribed.Remove(new_item)
                    Next
            End Select

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Reset
                    For Each old_item As OldMovement In _stagehandSubscribed
                        RemoveHandler old_item.Stagehand.PropertyChanged, AddressOf Me.HandleChildMoveStagehandPropertyChanged
                    Next
                    _stagehandSubscribed.Clear()
                    For Each new_item As OldMovement In _movements
                        AddHandler new_item.Stagehand.PropertyChanged, AddressOf Me.HandleChildMoveStagehandPropertyChanged
                        _stagehandSubscribed.Add(new_item)
                    Next
            End Select
        End Sub

#End Region

        ''' <summary>
        ''' Raised at the start of Load, before any child is loaded, so handlers see the cue before
        ''' its children change state.
        ''' </summary>
        Public Event AttemptingToLoad(ByVal sender As OldCue)
        Private _cueList As MovementCollection
        Private _movements As ChildMoveCollection
        ''' <summary>
        ''' Mirrors the children whose stagehand events this cue is subscribed to; it is needed
        ''' because Reset notifications do not list the removed items.
        ''' </summary>
        Private _stagehandSubscribed As New List(Of OldMovement)
        ''' <summary>
        ''' Backing value for TimeRemaining, refreshed by UpdateTimeRemaining as the largest
        ''' remaining time among the children.
        ''' </summary>
        Private _timeRemaining As Double

        Public Event MovementStagehandChanged(ByVal stagehand As Stagehand)

        ''' <summary>
        ''' Forwards any stagehand property change from any child as the stagehand object itself;
        ''' the property name is not passed on.
        ''' </summary>
        Private Sub HandleChildMoveStagehandPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            RaiseEvent MovementStagehandChanged(CType(sender, Stagehand))
        End Sub

        ''' <summary>
        ''' Copies the description and color, then builds a new child movement for each source
        ''' child. The new child has the same concrete type, uses the same stagehand cast to the
        ''' matching stagehand type, and has this cue as its parent. Each new child then copies its
        ''' own settings from the source child.
        ''' </summary>
        Public Overrides Sub CopyFrom(ByVal anotherOldMovement As OldMovement)
            Description = anotherOldMovement.Description
            Color = anotherOldMovement.Color

            ' copy its children
            For Each old_child As OldMovement In anotherOldMovement.Children
                Dim s As Stagehand = old_child.Stagehand
                Dim child_copy As OldMovement = Nothing

                If TypeOf old_child Is OldMotorMovement Then
                    child_copy = New OldMotorMovement(CType(s, Motor), Me, False)
                ElseIf TypeOf old_child Is OldFxMovement Then
                    child_copy = New OldFxMovement(CType(s, Fx), Me)
                ElseIf TypeOf old_child Is OldGroupMovement Then
                    child_copy = New OldGroupMovement(CType(s, MotorGroup), Me, False)
                ElseIf TypeOf old_child Is OldModbusWriteCoilMovement Then
                    child_copy = New OldModbusWriteCoilMovement(CType(s, ModbusEffect), Me)
                ElseIf TypeOf old_child Is OldMessengerMovement Then
                    child_copy = New OldMessengerMovement(CType(s, Messenger), Me)
                ElseIf TypeOf old_child Is OldOSCMessageMovement Then
                    child_copy = New OldOSCMessageMovement(CType(s, OSCStagehand), Me)
                End If

                child_copy.CopyFrom(old_child)
            Next
        End Sub

        ''' <summary>
        ''' Cue numbers must be unique within the owner. Setting the current value again is a no-op
        ''' and skips the check. A value the owner already has throws InvalidOperationException and
        ''' leaves the ID unchanged. On success, every child is told its parent ID changed before
        ''' listeners are notified and the cue is marked dirty.
        ''' </summary>
        Public Overrides Property ID As Double
            Get
                Return _id
            End Get
            Set(value As Double)
                If value <> _id Then
                    If _cueList.HasKey(value) Then Throw New InvalidOperationException("Duplicate cue number not allowed")
                    _id = value

                    For Each m As OldMovement In _movements
                        m.ParentIDChanged()
                    Next

                    NotifyPropertyChanged("ID")
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' No per-cue state is set here; the cue's Status moves only as children report their own
        ''' Status changes through MovementPropertyChanged.
        ''' </summary>
        Public Overrides Sub Load()
            RaiseEvent AttemptingToLoad(Me)

            For Each m As OldMovement In _movements
                m.Load()
            Next
        End Sub

        Public Overrides Sub UnLoad()
            For Each m As OldMovement In _movements
                m.UnLoad()
            Next
        End Sub

#Region "Commands"

        ''' <summary>
        ''' Reports the longest child time, so a cue with children of 3 and 7 seconds reports 7;
        ''' with no children it reports 0. A value that Doubles.IsZero treats as zero is ignored,
        ''' and any other value is written to every child.
        ''' </summary>
        Public Overrides Property TotalTime As Double
            Get
                Dim result As Double = 0

                For Each m As OldMovement In _movements
                    If m.TotalTime > result Then
                        result = m.TotalTime
                    End If
                Next

                Return result
            End Get
            Set(value As Double)
                If Not Doubles.IsZero(value) Then
                    For Each m As OldMovement In _movements
                        m.TotalTime = value
                    Next
                    NotifyPropertyChanged("TotalTime")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Running needs the aggregate Status to be loaded, which DetermineStatus yields only when
        ''' all active children are loaded. Otherwise the call only logs a warning. A fresh run id
        ''' from the shared counter is stamped on the cue before any child starts.
        ''' </summary>
        Public Overrides Sub Run()
            If Status <> MovementStateEnum.loaded Then
                ActivityLog.LogWarn(Me, "Did not run because cue was not fully loaded.")
                Return
            End If

            RunId = GetNextRunId()
            For Each m As OldMovement In _movements
                m.Run()
            Next
        End Sub

        Public Overrides Sub SetDuration(ByVal aRampTime As Double, ByVal dRampTime As Double, ByVal toteTime As Double)
            For Each m As OldMovement In _movements
                m.SetDuration(aRampTime, dRampTime, toteTime)
            Next
        End Sub

        ''' <summary>
        ''' Same max-of-children and ignore-zero rules as TotalTime.
        ''' </summary>
        Public Overrides Property RampTime As Double
            Get
                Dim result As Double = 0

                For Each m As OldMovement In _movements
                    If m.RampTime > result Then result = m.RampTime
                Next

                Return result
            End Get
            Set(value As Double)
                If Not Doubles.IsZero(value) Then
                    For Each m As OldMovement In _movements
                        m.RampTime = value
                    Next
                    NotifyPropertyChanged("RampTime")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same max-of-children and ignore-zero rules as TotalTime.
        ''' </summary>
        Public Overrides Property DecelRampTime As Double
            Get
                Dim result As Double = 0

                For Each m As OldMovement In _movements
                    If m.DecelRampTime > result Then result = m.DecelRampTime
                Next

                Return result
            End Get
            Set(value As Double)
                If Not Doubles.IsZero(value) Then
                    For Each m As OldMovement In _movements
                        m.DecelRampTime = value
                    Next
                    NotifyPropertyChanged("DecelRampTime")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the time properties, the setter has no zero guard, so 0 is passed to every child.
        ''' The notification name is "Accel", which is the name MovementPropertyChanged tests for.
        ''' </summary>
        Public Overrides Property Acceleration As Double
            Get
                Dim result As Double = 0

                For Each m As OldMovement In _movements
                    If m.Acceleration > result Then result = m.Acceleration
                Next

                Return result
            End Get
            Set(value As Double)
                For Each m As OldMovement In _movements
                    m.Acceleration = value
                Next
                NotifyPropertyChanged("Accel")
            End Set
        End Property

        ''' <summary>
        ''' Returns a new Spike holding the largest child position value. The search starts from 0,
        ''' so children at -2 and -5 yield a Spike of 0, and no children also yields 0. Setting the
        ''' position writes the same Spike to every child.
        ''' </summary>
        Public Overrides Property Position As Spikes.Spike
            Get
                Dim result As Double = 0
                For Each mm As OldMovement In _movements
                    If mm.Position.Value > result Then
                        result = mm.Position.Value
                    End If
                Next
                Return New Spikes.Spike(result)
            End Get
            Set(value As Spikes.Spike)
                For Each m As OldMovement In _movements
                    m.Position = value
                Next
                NotifyPropertyChanged("Position")
            End Set
        End Property

        ''' <summary>
        ''' Reports the fastest child speed, 0 when empty; the setter writes the same speed to every
        ''' child.
        ''' </summary>
        Public Overrides Property Speed As Double
            Get
                Dim result As Double = 0
                For Each mm As OldMovement In _movements
                    If mm.Speed > result Then
                        result = mm.Speed
                    End If
                Next
                Return result
            End Get
            Set(value As Double)
                For Each m As OldMovement In _movements
                    m.Speed = value
                Next
                NotifyPropertyChanged("Speed")
            End Set
        End Property

        ''' <summary>
        ''' Each child refreshes its own remaining time first, then the largest is kept. The loop
        ''' runs over a ToList snapshot, so the collection can change while children update without
        ''' breaking enumeration.
        ''' </summary>
        Public Overrides Sub UpdateTimeRemaining()
            Dim max As Double = 0

            For Each m As OldMovement In _movements.ToList
                m.UpdateTimeRemaining()
                If m.TimeRemaining > max Then max = m.TimeRemaining
            Next

            TimeRemaining = max
        End Sub

        ''' <summary>
        ''' Changes smaller than 0.01 are dropped without storing them. From 5.00, a value of 5.004
        ''' leaves 5.00 and raises nothing, while 5.02 is stored and notified. This limits
        ''' notification traffic while UpdateTimeRemaining is called repeatedly.
        ''' </summary>
        Public Overrides Property TimeRemaining As Double
            Get
                Return _timeRemaining
            End Get
            Protected Set(value As Double)
                If Not (Math.Abs(value - _timeRemaining) < 0.01) Then
                    _timeRemaining = value
                    NotifyPropertyChanged("TimeRemaining")
                End If
            End Set
        End Property

#Region "Move Management"

        ''' <summary>
        ''' The collection add comes first, so the stagehand subscription exists before the child's
        ''' own events are wired. HasChildren is announced because it is derived from the collection
        ''' count.
        ''' </summary>
        Public Overrides Sub Add(ByVal oldMovement As OldMovement)
            _movements.Add(oldMovement)
            AddHandler oldMovement.PropertyChanged, AddressOf Me.MovementPropertyChanged
            AddHandler oldMovement.IsDirtyChanged, AddressOf Me.MovementIsDirtyChanged
            IsDirty = True

            NotifyPropertyChanged("HasChildren")
        End Sub

        Public Overrides Sub Remove(ByVal oldMovement As OldMovement)
            ' PropertyChanged and IsDirtyChanged are detached here. The stagehand handler is removed by the
            ' collection-change handler when the item leaves.
            RemoveHandler oldMovement.PropertyChanged, AddressOf Me.MovementPropertyChanged
            RemoveHandler oldMovement.IsDirtyChanged, AddressOf Me.MovementIsDirtyChanged
            ' Removing from the collection fires the collection-change handler, which detaches the
            ' stagehand subscription and drops the child from _stagehandSubscribed.
            _movements.Remove(oldMovement)
            IsDirty = True
            NotifyPropertyChanged("HasChildren")
        End Sub

        Public Overrides ReadOnly Property Children As ChildMoveCollection
            Get
                Return _movements
            End Get
        End Property

        ''' <summary>
        ''' A cue's owner is fixed by the constructor; assigning it always throws
        ''' NotSupportedException.
        ''' </summary>
        Public Overrides Property Owner As IMovementList
            Get
                Return _cueList
            End Get
            Set(value As IMovementList)
                Throw New NotSupportedException("Set Owner not allowed on Cue object")
            End Set
        End Property

#End Region

#Region "Status"

        ''' <summary>
        ''' Only real changes are logged and notified, so recomputing the same status in
        ''' MovementPropertyChanged raises nothing.
        ''' </summary>
        Public Overrides Property Status As MovementStateEnum
            Get
                Return _state
            End Get
            Protected Set(value As MovementStateEnum)
                If value <> _state Then
                    _state = value
                    ActivityLog.LogInfo(Me, String.Format("Status changed to {0}", Status.ToString))
                    NotifyPropertyChanged("Status")
                End If
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Scans the children from last to first and stops at the first motor movement or group
        ''' movement. A group yields its first child cast to OldMotorMovement. With children [motor
        ''' A, fx B, group G(m1, m2)], G is met first and m1 is returned. With no children, or with
        ''' neither kind present, the result is Nothing.
        ''' </summary>
        Public ReadOnly Property LastOldMotorMovement As OldMotorMovement
            Get
                Dim result As OldMotorMovement = Nothing

                If Children.Count = 0 Then Return Nothing
                For Counter As Integer = Children.Count - 1 To 0 Step -1
                    Dim mm As OldMotorMovement = TryCast(Children(Counter), OldMotorMovement)
                    If mm IsNot Nothing Then
                        result = mm
                        Exit For
                    End If
                    Dim gm As OldGroupMovement = TryCast(Children(Counter), OldGroupMovement)
                    If gm IsNot Nothing Then
                        result = CType(gm.Children.First, OldMotorMovement)
                        Exit For
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Derives the cue's status from its children. A faulted child wins at once, inactive
        ''' children are skipped, and flags record which "all"/"any" conditions still hold. The
        ''' order of the final tests matters. An all-inactive cue also leaves haveAllComplete and
        ''' haveAllRunning true, so inactive is tested first. An all-complete cue also leaves
        ''' haveAllRunning true, so complete comes before running.
        ''' </summary>
        Protected Function DetermineStatus() As MovementStateEnum
            If _movements.Count = 0 Then Return MovementStateEnum.unloaded

            Dim haveAllLoaded As Boolean = True
            Dim haveAllInactive As Boolean = True
            Dim haveAnyLoaded As Boolean = False
            Dim haveAllComplete As Boolean = True
            Dim haveAllUnLoaded As Boolean = True
            Dim haveAllRunning As Boolean = True

            For Each movement As OldMovement In _movements
                Select Case movement.Status
                    Case = MovementStateEnum.faulted
                        Return MovementStateEnum.faulted
                    Case = MovementStateEnum.inactive
                        'Inactive moves don't affect our status
                        Continue For
                    Case = MovementStateEnum.running, MovementStateEnum.complete
                        'do nothing -- don't update any bools
                        'running and complete will have the same effect: all will be complete when you're done
                    Case Else
                        'if we have any children who aren't running or complete, then we can't be reporting "running"
                        haveAllRunning = False
                End Select

                If movement.Status = MovementStateEnum.complete Then
                    haveAllLoaded = False
                    haveAllUnLoaded = False
                Else
                    haveAllComplete = False
                End If

                'any move of status unloaded can kill the possibility we're complete
                If movement.Status = MovementStateEnum.unloaded Then
                    haveAllLoaded = False
                    haveAllComplete = False
                End If

                'any move of status loaded is enough to make us at least partially loaded
                If movement.Status = MovementStateEnum.loaded Then
                    haveAnyLoaded = True
                    haveAllComplete = False
                    haveAllUnLoaded = False
                End If

                If movement.Status = MovementStateEnum.partiallyLoaded Then
                    haveAllLoaded = False
                End If

                If movement.Status <> MovementStateEnum.inactive Then
                    'this is an active movement
                    haveAllInactive = False
                End If
            Next

            'if every movement is inactive, then I'm inactive
            If haveAllInactive Then Return MovementStateEnum.inactive
            'if every movement has completed, then I have completed
            If haveAllComplete Then Return MovementStateEnum.complete

            'if every active movement is running or complete, then I'm running
            If haveAllRunning Then Return MovementStateEnum.running

            ' Example: children [loaded, unloaded] set haveAnyLoaded and clear haveAllLoaded,
            ' giving partiallyLoaded. Children [inactive, loaded] skip the inactive one and give
            ' loaded.
            If haveAnyLoaded And Not haveAllLoaded Then Return MovementStateEnum.partiallyLoaded

            If haveAllLoaded Then Return MovementStateEnum.loaded
            If haveAllUnLoaded Then Return MovementStateEnum.unloaded

            'returning nothing to flag an error case.. if none of the other conditions applied
        End Function
#End Region

        ''' <summary>
        ''' Returns False for any number the owner already holds, including this cue's own current
        ''' number if the owner stores it, even though the ID setter accepts that value as a no-op.
        ''' </summary>
        Public Function IsAValidID(ByVal newID As Double) As Boolean
            Return Not _cueList.HasKey(newID)
        End Function


        Public Event ChildMoveChanged(ByVal move As OldMovement)

        ''' <summary>
        ''' Subscribed by Add. It re-raises every child property change as ChildMoveChanged, then
        ''' reacts by name. A Status change recomputes the cue status. TotalTime and RampTime
        ''' changes are re-announced because the cue's values are read from the children. Speed and
        ''' Accel changes re-announce both TotalTime and RampTime. A dirty child marks the cue
        ''' dirty.
        ''' </summary>
        Private Sub MovementPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            RaiseEvent ChildMoveChanged(CType(sender, OldMovement))

            If e.PropertyName.Equals("Status") Then
                Status = DetermineStatus()
            End If
            If e.PropertyName.Equals("TotalTime") Then NotifyPropertyChanged("TotalTime")
            If e.PropertyName.Equals("RampTime") Then NotifyPropertyChanged("RampTime")
            If e.PropertyName.Equals("Speed") Or e.PropertyName.Equals("Accel") Then
                NotifyPropertyChanged("TotalTime")
                NotifyPropertyChanged("RampTime")
            End If
            If e.PropertyName.Equals("IsDirty") Then
                If sender.IsDirty Then IsDirty = True
            End If
        End Sub


        ''' <summary>
        ''' Dirtiness propagates only upward as true; a child becoming clean never clears the cue's
        ''' flag.
        ''' </summary>
        Private Sub MovementIsDirtyChanged(sender As IPersistable)
            If sender.IsDirty Then
                IsDirty = True
            End If
        End Sub


#Region "ToString"
        ''' <summary>
        ''' Example: a cue with ID 12.5 yields "Cue #12.5".
        ''' </summary>
        Public Overrides Function ToString() As String

            Return "Cue #" & ID
        End Function
#End Region


    End Class

End Namespace
