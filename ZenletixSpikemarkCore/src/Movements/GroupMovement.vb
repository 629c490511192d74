' Drives one motor movement per motor in a motor group as a single group move. Each aggregate
' getter reports the largest value among the children, with 0 as the floor. Each setter writes the
' same value to every child and then raises a change notification. Load, unload, run and duration
' calls are passed to the children, and run enables every child motor before the group profile
' starts. The group state is worked out from the child states, and child notifications are
' re-raised as group property changes.
Imports Zenletix.SpikemarkCore.GoableCollections
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Spikes
Imports ZENLETIX.Logging
Imports System.ComponentModel

Namespace Movements
Public Class GroupMovement
    Inherits BaseGroupMovement

    ''' <summary>
    ''' Largest remaining time among the children, cached. It is written only through
    ''' SetTimeRemaining so that small changes do not raise notifications.
    ''' </summary>
    Private _timeRemaining As Double

    ''' <summary>
    ''' Each call gets a fresh Guid. With addMoves left True, one child movement is built for each
    ''' motor in the group.
    ''' </summary>
    Public Sub New(ByVal group As MotorGroup, Optional ByVal addMoves As Boolean = True)
        MyClass.New(group, System.Guid.NewGuid(), addMoves)
    End Sub

    Public Sub New(ByVal group As MotorGroup, ByVal guid As System.Guid, ByVal addMoves As Boolean)
        MyBase.New(group, guid)

        ' A fresh collection is created before any children are added. With addMoves False the
        ' group starts with no children.
        Executees = New MotorGroupExecuteeCollection()

        If addMoves Then
            For Each m As Motor In group.Motors
                Executees.Add(New MotorMovement(m))
            Next
        End If

    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("Group movement ({0}) for {1}", Me.Guid, Me.MotorGroup.Name)
        End Get
    End Property

#Region "Time and positioning"
    Public Overrides Property TotalTime() As Double
        Get
            ' Casts each child to MotorMovement, so a child of any other type makes the cast
            ' throw. Prepend(0) makes an empty group return 0 and keeps the result at 0 or above.
            ' For example, children of 2.5 and 4.0 give 4.0, and children of -1 and -2 give 0.
            Return Me.Executees.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.TotalTime).Select(Function(childTotalTime) childTotalTime).Prepend(0).Max()
        End Get
        Set(value As Double)
            ' After this, the getter returns the same value, as long as there is at least one
            ' child and the value is not negative.
            For Each child In Children
                child.TotalTime = value
            Next

            MyBase.NotifyPropertyChanged("TotalTime")
        End Set
    End Property


    Public Overrides Property AccelRampTime() As Double
        Get
            Return Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.AccelRampTime).Select(Function(childValue) childValue).Prepend(0).Max()
        End Get

        Set(value As Double)
            For Each child As MotorMovement In Children
                child.AccelRampTime = value
            Next

            MyBase.NotifyPropertyChanged("AccelRampTime")
        End Set
    End Property

    Public Overrides Property DecelRampTime() As Double
        Get
            Return Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.DecelRampTime).Select(Function(childValue) childValue).Prepend(0).Max()
        End Get

        Set(value As Double)
            For Each child As MotorMovement In Children
                child.DecelRampTime = value
            Next

            MyBase.NotifyPropertyChanged("DecelRampTime")
        End Set
    End Property

    Public Overrides Property Acceleration() As Double
        Get
            Return Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.Acceleration).Select(Function(childValue) childValue).Prepend(0).Max()
        End Get

        Set(value As Double)
            For Each child As MotorMovement In Children
                child.Acceleration = value
            Next

            ' The name raised is "Accel", not "Acceleration". ChildPropertyChanged watches for
            ' this same name on children.
            MyBase.NotifyPropertyChanged("Accel")
        End Set
    End Property

    Public Overrides Property Deceleration() As Double
        Get
            Return Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.Deceleration).Select(Function(childValue) childValue).Prepend(0).Max()
        End Get

        Set(value As Double)
            For Each child As MotorMovement In Children
                child.Deceleration = value
            Next

            MyBase.NotifyPropertyChanged("Decel")
        End Set
    End Property

    Public Overrides Property Speed() As Double
        Get
            Return Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.Speed).Select(Function(childValue) childValue).Prepend(0).Max()
        End Get

        Set(ByVal value As Double)
            For Each child As MotorMovement In Children
                child.Speed = value
            Next

            MyBase.NotifyPropertyChanged("Speed")
        End Set
    End Property
    Public Overrides Property Position() As Spike
        Get
            ' Takes the largest child position value, or 0 if there are none, and wraps it in a
            ' new Spike on every read. For example, children at 10 and -5 give a Spike of 10.
            Dim val = Me.Children.Select(Function(m) CType(m, MotorMovement)).Select(Function(m) m.Position.Value).Select(Function(childValue) childValue).Prepend(0).Max()

            Return New Spike(val)

        End Get

        Set(value As Spike)
            For Each child As MotorMovement In Children
                child.Position = value
            Next

            MyBase.NotifyPropertyChanged("Position")
        End Set

    End Property

    Public Overrides ReadOnly Property TimeRemaining() As Double
        Get
            Return _timeRemaining
        End Get
    End Property

    ''' <summary>
    ''' Each child refreshes its own remaining time before it is compared. The result is the
    ''' maximum, starting from 0, so children with 1.2 and 3.4 left give 3.4.
    ''' </summary>
    Public Overrides Sub UpdateTimeRemaining()
        Dim remainTime As Double = 0

        For Each child In Children
            Dim miniMove As MotorMovement = child

            miniMove.UpdateTimeRemaining()

            If miniMove.TimeRemaining > remainTime Then
                remainTime = miniMove.TimeRemaining
            End If
        Next

        SetTimeRemaining(remainTime)
    End Sub

#End Region

#Region "Children lifecycle management"

    Public Overrides Sub LoadChildren()
        For Each child In Children
            CType(child, MotorMovement).Load()
        Next
    End Sub

    Public Overrides Sub UnloadChildren()
        For Each child As MotorMovement In Children
            child.Unload()
        Next
    End Sub

#End Region

    Public Overrides Sub RunChildren()
        For Each child In Children
            ' Every child motor is asked to enable before the group profile is started on the
            ' motor group.
            CType(child, MotorMovement).Motor.State.BeginEnable()
        Next

        MotorGroup.State.StartGroupProfile()
    End Sub

    Public Overrides Sub SetDuration(ByVal aRampTime As Double, ByVal dRampTime As Double, toteTime As Double)
        For Each mini As MotorMovement In Children
            mini.SetDuration(aRampTime, dRampTime, toteTime)
        Next
    End Sub

    ''' <summary>
    ''' Children are matched by motor. A source child whose motor has no match here is skipped, and
    ''' a source that is not a GroupMovement changes nothing.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal anotherGroupMove As IGoable)
        Dim anotherGroupMovement = TryCast(anotherGroupMove, GroupMovement)

        If anotherGroupMovement IsNot Nothing Then
            For Each anotherChild As MotorMovement In anotherGroupMovement.Children
                Dim child As MotorMovement = FindChildMoveByMotor(anotherChild.Motor)
                If child IsNot Nothing Then
                    child.CopyFrom(anotherChild)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The copy gets a new Guid and one child per motor. Its settings are then copied motor by
    ''' motor from this group.
    ''' </summary>
    Public Overrides Function Duplicate(Optional newExecutor As IGoable = Nothing) As IGoable
        Dim dup = New GroupMovement(MotorGroup, True)
        dup.CopyFrom(Me)
        Return dup
    End Function

    ''' <summary>
    ''' The source's Position is swapped for a new Spike with the same value while the children copy
    ''' from it. The original Position object is put back at the end.
    ''' </summary>
    Public Sub SetChildrenMovements(moveToCopy As MotorMovement)
        Dim newPos = moveToCopy.Position
        moveToCopy.Position = New Spike(newPos.Value)
        For Each child As MotorMovement In Children
            child.CopyFrom(moveToCopy)

            'SPIKE-7: Situations where reload is necessary on a child when it is changed
            If State.IsLoaded Then
                ActivityLog.LogInfo(child, "Reloading move after copy to group")
                child.Unload()
                child.Load()
            End If

        Next

        moveToCopy.Position = newPos

    End Sub

    ''' <summary>
    ''' When a dictionary is given, settings come from the entry keyed by this group's Executor
    ''' Guid. The Dictionary indexer throws KeyNotFoundException if that key is missing.
    ''' </summary>
    Public Overrides Sub CreateNewChildMovement(newMotor As Motor, oldMoves As Dictionary(Of System.Guid, MotorMovement))
        Dim newChild = New MotorMovement(newMotor)

        Dim oldChild As MotorMovement = Nothing

        If oldMoves IsNot Nothing Then
            oldChild = oldMoves(Executor.Guid)
        End If

        If oldChild IsNot Nothing Then
            newChild.CopyFrom(oldChild)
        End If

        Children.Add(newChild)
    End Sub



    Public Function FindChildMoveByMotor(ByVal mtr As Motor) As MotorMovement
        ' Compares references with Is, so only the exact same motor object matches. Returns
        ' Nothing when no child matches.
        Return CType(Children.FirstOrDefault(Function(childMove) CType(childMove, MotorMovement).Stagehand Is mtr), MotorMovement)
    End Function

    ''' <summary>
    ''' The checks run one after another, and several can fire in a single pass. When every child is
    ''' inactive, the complete, go, load and deactivate checks all pass. An empty Executees makes
    ''' every All check true.
    ''' </summary>
    Protected Overrides Sub CalculateState()
        MyBase.CalculateState()

        If Executees.All(Function(child) child.State.IsComplete Or child.State.IsInactive) Then
            State.EndComplete()
        End If

        ' One faulted child is enough to fault the group, whatever the other children's states
        ' are.
        If Executees.Any(Function(child) child.State.IsFaulted) Then
            State.EndFault()
        End If

        If Executees.All(Function(child) child.State.IsRunning Or child.State.IsInactive) Then
            State.EndGo()
        End If

        If Executees.All(Function(child) child.State.IsLoaded Or child.State.IsInactive) Then
            State.EndLoad()
        End If


        If Executees.All(Function(child) child.State.IsInactive) Then
            State.BeginDeactivate()
        End If


        If Executees.All(Function(child) child.State.IsIdle) Then
            State.EndUnload()
        End If


    End Sub

    ''' <summary>
    ''' A change to a child's Speed or Accel affects its time profile. So the group re-announces
    ''' both TotalTime and AccelRampTime.
    ''' </summary>
    Protected Overrides Sub ChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        MyBase.ChildPropertyChanged(sender, e)

        If e.PropertyName.Equals("TotalTime") Then
            MyBase.NotifyPropertyChanged("TotalTime")
        End If

        If e.PropertyName.Equals("TimeRemaining") Then
            MyBase.NotifyPropertyChanged("TimeRemaining")
        End If

        If e.PropertyName.Equals("AccelRampTime") Then
            MyBase.NotifyPropertyChanged("AccelRampTime")
        End If

        If e.PropertyName.Equals("Speed") Or e.PropertyName.Equals("Accel") Then
            MyBase.NotifyPropertyChanged("TotalTime")
            MyBase.NotifyPropertyChanged("AccelRampTime")
        End If

    End Sub

    ''' <summary>
    ''' Makes this group the child's executor and subscribes to the child's Position object. A
    ''' change in position value then updates the group's timing properties.
    ''' </summary>
    Protected Overrides Sub ChildAdded(child As IGoable)
        MyBase.ChildAdded(child)
        child.Executor = Me
        AddHandler CType(child, MotorMovement).Position.PropertyChanged, AddressOf PreviousMovementPositionChanged
        RaiseTreeIsUpdatingEvent()

    End Sub

    Protected Overrides Sub ChildRemoved(child As IGoable)
        MyBase.ChildRemoved(child)
        ' Removes the handler that ChildAdded attached, so a removed child's position no longer
        ' raises notifications on this group.
        RemoveHandler CType(child, MotorMovement).Position.PropertyChanged, AddressOf PreviousMovementPositionChanged
        RaiseTreeIsUpdatingEvent()
    End Sub

    Protected Overrides Sub MotorStateChanged()
    End Sub
    Private Sub SetTimeRemaining(newValue As Double)
        ' Changes smaller than 0.01 are ignored. For example, going from 3.40 to 3.405 neither
        ' stores the value nor raises a notification.
        If Math.Abs(newValue - _timeRemaining) < 0.01 Then
            Return
        End If

        _timeRemaining = newValue
        NotifyPropertyChanged("TimeRemaining")
    End Sub

    Private Sub PreviousMovementPositionChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a change to the position Value counts. It re-announces the two properties that
        ' depend on the distance moved.
        If e.PropertyName = "Value" Then
            NotifyPropertyChanged("TotalTime")
            NotifyPropertyChanged("AccelRampTime")
        End If
    End Sub


End Class
End Namespace
