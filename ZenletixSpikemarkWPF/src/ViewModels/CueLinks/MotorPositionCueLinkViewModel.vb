' Keeps a WPF editing view model in step with a cue link that fires when a motor reaches a set
' position. The list of motors to choose from comes from the parent cue's motor movements and
' follows that cue's child collection as movements are added or removed. InitializeTemporaryValue
' loads the link's motor and position into the Temporary* properties and UpdateFromTemporaryValue
' writes them back; the motor must be chosen before the position, because the position setter
' clamps against the chosen motor's limits. While the parent cue is watching, changes to the
' motor's position value are turned into a progress fraction that moves the background band.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.CueLinks
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.Movements

Namespace ViewModels.CueLinks
    Public Class MotorPositionCueLinkViewModel
        Inherits BaseCueLinkViewModel
        Private ReadOnly _backingMotorPositionLink As MotorPositionCueLink
        ''' <summary>
        ''' Motor view models taken from the parent cue's MotorMovementVM children, one entry per
        ''' such movement.
        ''' </summary>
        Private _MotorsInParent As New ObservableCollection(Of MotorVM)
        Private _temporaryPosition As Double
        Private _temporaryMotorToWatch As MotorVM

        ''' <summary>
        ''' Uses the parent cue view model's child list directly, so this view model has to be
        ''' constructed after the CueVM has its children loaded to start out complete.
        ''' </summary>
        Public Sub New(link As MotorPositionCueLink, parentVm As CueVM, childVm As CueVM)
            MyBase.New(link, parentVm, childVm)
            _backingMotorPositionLink = link

            For Each vm In ParentCueViewModel.Children.ToList
                AddMotorVm(vm)
            Next

            AddHandler ParentCueViewModel.Children.CollectionChanged, AddressOf HandleParentCueChildrenChanged
            AddHandler ParentCueViewModel.BackingCue.PropertyChanged, AddressOf HandleParentCueBackingCuePropertyChanged
            AddHandler _backingMotorPositionLink.PropertyChanged, AddressOf HandleBackingMotorPositionLinkPropertyChanged
            AddHandler _backingMotorPositionLink.MotorToWatch.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            ' The motor and its Position object share one handler, which routes on property name:
            ' Name from the motor, Symbol and Value from the position.
            AddHandler _backingMotorPositionLink.MotorToWatch.Position.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged

        End Sub

        Public ReadOnly Property BackingMotorPositionLink As MotorPositionCueLink
            Get
                Return _backingMotorPositionLink
            End Get
        End Property

        ''' <summary>
        ''' The format keeps one to two decimals with group separators and appends the motor's
        ''' position symbol, for example 1234.5 shows as 1,234.5 and 0.456 as 0.46, each followed by
        ''' the symbol.
        ''' </summary>
        Public ReadOnly Property DisplayPosition As String
            Get
                Return $"{BackingMotorPositionLink.Position:###,###,##0.0#}{PositionSymbol}"
            End Get
        End Property

        Public ReadOnly Property MotorsInParent As ObservableCollection(Of MotorVM)
            Get
                Return _MotorsInParent
            End Get

        End Property

        Public ReadOnly Property MotorName As String
            Get
                Return BackingMotorPositionLink.MotorToWatch.Name
            End Get
        End Property

        Public ReadOnly Property PositionSymbol As String
            Get
                Return BackingMotorPositionLink.MotorToWatch.Position.Symbol
            End Get
        End Property

        ''' <summary>
        ''' Reads TemporaryMotorToWatch.BackingMotor, so a motor must be selected before this is
        ''' set.
        ''' </summary>
        Public Property TemporaryPosition As Double
            Get
                Return _temporaryPosition
            End Get
            Set(ByVal value As Double)
                ' A new value within 0.001 of the current one is dropped, which also skips the
                ' clamping below.
                If Doubles.AreEqual(_temporaryPosition, value, 0.001) = True Then Return
                Dim maxPos, minPos, tempPos As Double
                maxPos = TemporaryMotorToWatch.BackingMotor.Position.MaxForward
                minPos = TemporaryMotorToWatch.BackingMotor.Position.MinReverse
                ' Clamps into the selected motor's travel range, for example with MinReverse 0 and
                ' MaxForward 100 a value of 120 becomes 100 and -5 becomes 0.
                tempPos = If(value > maxPos, maxPos, value)  'Cap value at maximum forward limit
                tempPos = If(tempPos < minPos, minPos, tempPos)  'Cap value at minimum reverse limit
                _temporaryPosition = tempPos
                NotifyPropertyChanged("TemporaryPosition")
            End Set
        End Property

        ''' <summary>
        ''' Nothing else is recomputed here, so an existing TemporaryPosition stays as it was
        ''' clamped against the motor selected at the time it was set.
        ''' </summary>
        Public Property TemporaryMotorToWatch As MotorVM
            Get
                Return _temporaryMotorToWatch
            End Get
            Set(ByVal value As MotorVM)
                If _temporaryMotorToWatch = value Then Return
                _temporaryMotorToWatch = value
                NotifyPropertyChanged("TemporaryMotorToWatch")
            End Set
        End Property

        ''' <summary>
        ''' Sets the motor first and the position second, because the position setter needs the
        ''' motor's limits; if no movement uses the watched motor it falls back to the first listed
        ''' motor, and with an empty list nothing is set.
        ''' </summary>
        Public Overrides Sub InitializeTemporaryValue()
            For Each motorVm In MotorsInParent.ToList
                If motorVm.BackingStagehand Is BackingMotorPositionLink.MotorToWatch Then
                    TemporaryMotorToWatch = motorVm
                    TemporaryPosition = BackingMotorPositionLink.Position
                    Return
                End If
            Next

            'Possibly could not find the hand that was being watched, if not then set to first available in the list.
            If (MotorsInParent.Count >= 1) Then
                TemporaryMotorToWatch = MotorsInParent(0)
                TemporaryPosition = BackingMotorPositionLink.Position
            End If

        End Sub

        ''' <summary>
        ''' The position is written before the motor is swapped, so the link's Position change
        ''' notifications are raised while the old motor is still attached.
        ''' </summary>
        Public Overrides Sub UpdateFromTemporaryValue()
            BackingMotorPositionLink.Position = TemporaryPosition
            Dim newMotor As Motor = CType(TemporaryMotorToWatch.BackingStagehand, Motor)
            ' Both handlers come off the old motor and its Position object and go onto the new
            ' ones, so only the motor now watched drives the progress band.
            RemoveHandler BackingMotorPositionLink.MotorToWatch.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            RemoveHandler BackingMotorPositionLink.MotorToWatch.Position.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            BackingMotorPositionLink.MotorToWatch = newMotor
            AddHandler BackingMotorPositionLink.MotorToWatch.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            AddHandler BackingMotorPositionLink.MotorToWatch.Position.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            LinkError = False
        End Sub

        ''' <summary>
        ''' Returns the fraction of the way from CachedStartPosition to targetPosition that
        ''' currentPosition has covered, in either direction, clamped to 0 through 1. For example
        ''' start 0, target 100, current 25 gives 0.25; start 100, target 20, current 60 gives 40 /
        ''' 80 = 0.5.
        ''' </summary>
        Public Function CalculatePercentReady(targetPosition As Double, currentPosition As Double) As Double
            ' When currentPosition equals targetPosition neither branch runs, so both stay 1 and
            ' the result is 1.
            Dim totalDelta As Double = 1
            Dim traveledDelta As Double = 1
            If (currentPosition < targetPosition) Then
                totalDelta = targetPosition - CachedStartPosition
                traveledDelta = currentPosition - CachedStartPosition
            ElseIf (currentPosition > targetPosition) Then
                totalDelta = CachedStartPosition - targetPosition
                traveledDelta = CachedStartPosition - currentPosition
            End If
            ' A motor that has moved away from the target, behind its cached start, gives a
            ' negative fraction that becomes 0 below.
            Dim percent As Double = traveledDelta / totalDelta
            percent = If(percent < 0, 0, percent)  'Cap value to 0 to 1.0
            percent = If(percent > 1, 1, percent)
            Return percent
        End Function

        ''' <summary>
        ''' Looks up the watched motor's movement inside the link's parent cue and passes the
        ''' motor's current position, the link's target position, the motor's speed value and that
        ''' movement's speed and acceleration to the trajectory calculation.
        ''' </summary>
        Protected Overrides Function GetLinkTime() As Double
            Dim moveBeingWatched As Movement = BackingMotorPositionLink.ParentCue.Children.GetMoveByStagehandId(BackingMotorPositionLink.MotorToWatch.ID)
            Return TrajectoryCalculation.CalculateRunningTimeNoDeceleration(BackingMotorPositionLink.MotorToWatch.Position.Value, BackingMotorPositionLink.Position, BackingMotorPositionLink.MotorToWatch.Speed.Value, moveBeingWatched.Speed, moveBeingWatched.Accel)
        End Function

        ''' <summary>
        ''' Movements of other types are ignored; for a motor movement the stagehand view model it
        ''' drives is added, not the movement itself.
        ''' </summary>
        Private Sub AddMotorVm(ByVal moveVm As MovementVM)
            Dim motorVm As MotorMovementVM = TryCast(moveVm, MotorMovementVM)
            If Not motorVm Is Nothing Then
                MotorsInParent.Add(motorVm.BackingStagehandVm)
            End If
        End Sub
        ''' <summary>
        ''' Raises LinkError when the removed movement drives the motor this link watches, since
        ''' that position will no longer be reached in the parent cue.
        ''' </summary>
        Private Sub RemoveMotorVm(ByVal moveVm As MovementVM)

            Dim motorVm As MotorMovementVM = TryCast(moveVm, MotorMovementVM)
            If Not motorVm Is Nothing Then
                MotorsInParent.Remove(motorVm.BackingStagehandVm)
                If BackingMotorPositionLink.MotorToWatch Is motorVm.BackingMotorMovement.Motor Then
                    LinkError = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' A different motor changes the name, the symbol and the text that includes that symbol,
        ''' so that case raises all three notifications.
        ''' </summary>
        Private Sub HandleBackingMotorPositionLinkPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "Position" Then
                NotifyPropertyChanged("DisplayPosition")
            End If
            If e.PropertyName = "MotorToWatch" Then
                NotifyPropertyChanged("MotorName")
                NotifyPropertyChanged("PositionSymbol")
                NotifyPropertyChanged("DisplayPosition")
            End If
        End Sub
        ''' <summary>
        ''' A Symbol change affects both PositionSymbol and DisplayPosition, which ends in the
        ''' symbol.
        ''' </summary>
        Private Sub HandleBackingMotorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If e.PropertyName = "Name" Then
                NotifyPropertyChanged("MotorName")
            End If
            If e.PropertyName = "Symbol" Then
                NotifyPropertyChanged("DisplayPosition")
            End If
            If e.PropertyName = "Symbol" Then
                NotifyPropertyChanged("PositionSymbol")
            End If

            'When watching.  If this trigger gets removed it will be because the linked motor position is no longer going to happen.
            If e.PropertyName = "Value" And
               ParentCueViewModel.BackingCue.Status = MovementStateEnum.Watching And
               Not ChildCueViewModel.BackingCue.Status = MovementStateEnum.Watching Then
                ' Only while the parent cue is watching and the child has not started watching; it
                ' relies on CachedStartPosition having been captured when the parent entered the
                ' Watching state.
                Dim percentReady As Double
                percentReady = CalculatePercentReady(BackingMotorPositionLink.Position, BackingMotorPositionLink.MotorToWatch.Position.Value)
                StartingBackgroundOffset = percentReady
                ' Places the band 0.01 wide at the current progress, for example 0.25 gives
                ' offsets 0.25 and 0.26.
                EndingBackgroundOffset = percentReady + 0.01
            End If
        End Sub

        ''' <summary>
        ''' Motor position recorded when the parent cue enters the Watching state;
        ''' CalculatePercentReady measures progress from here.
        ''' </summary>
        Public Property CachedStartPosition As Double

        ''' <summary>
        ''' Captures the start each time the parent cue's status changes to Watching, so every watch
        ''' measures progress from where the motor was when that watch began.
        ''' </summary>
        Private Sub HandleParentCueBackingCuePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            'When watching initializes the cached starting position to determine the move relative totoal time
            If e.PropertyName = "Status" And
               ParentCueViewModel.BackingCue.Status = MovementStateEnum.Watching Then
                CachedStartPosition = BackingMotorPositionLink.MotorToWatch.Position.Value
            End If
        End Sub

        ''' <summary>
        ''' Only Add and Remove actions are handled; other actions such as Replace or Reset leave
        ''' MotorsInParent unchanged.
        ''' </summary>
        Private Sub HandleParentCueChildrenChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If (e.Action() = Specialized.NotifyCollectionChangedAction.Add) Then
                For Each newItem In e.NewItems
                    AddMotorVm(newItem)
                Next
            End If

            If (e.Action = Specialized.NotifyCollectionChangedAction.Remove) Then
                For Each tossedItem In e.OldItems
                    RemoveMotorVm(tossedItem)
                Next
            End If
        End Sub
    End Class
End Namespace
