' Presents one motor movement to the WPF view as display strings and a progress fraction. The
' constructor attaches three PropertyChanged handlers, on the movement, on its Motor and on that
' motor's Position, and these handlers re-raise source property names as the view-model names the
' view binds to. Progress is measured against a snapshot of the previous, target and starting
' positions, which CachePositionsForCalculation takes when the status turns Paused or InProgress.
' While the move is InProgress, each motor position change recomputes CalculatePercentageDone and
' writes the result into the background offsets. Direction label and color both come from
' comparing the target value with the previous value.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Persistence.V2.Models
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Movements
    Public Class OldMotorMovementVM
        Inherits OldMovementVM
        ''' <summary>
        ''' The movement that all display strings and progress read from; the constructor also hooks
        ''' its Motor and Motor.Position, as those instances are at construction.
        ''' </summary>
        Private ReadOnly _backingOldMotorMovement As OldMotorMovement
        ''' <summary>
        ''' Stored as MotorVM but handed out through the StagehandVM-typed override below.
        ''' </summary>
        Private ReadOnly _backingStagehandVm As MotorVM
        ''' <summary>
        ''' The three cached positions stay 0.0 until CachePositionsForCalculation runs. That
        ''' happens only when the move's status becomes Paused or InProgress or when the progress
        ''' comes out infinite.
        ''' </summary>
        Private _cachedStartPosition As Double = 0.0
        ''' <summary>
        ''' Move1 holds the previous spike's value and Move2 the target's; their order decides
        ''' whether progress is measured low-to-high or high-to-low.
        ''' </summary>
        Private _cachedMove1Position As Double = 0.0
        Private _cachedMove2Position As Double = 0.0
        Public Sub New(oldMotorMove As OldMotorMovement, motorVm As MotorVM, authProvider As IAuthorizationProvider)
            MyBase.New(oldMotorMove, authProvider)
            _backingOldMotorMovement = oldMotorMove
            _backingStagehandVm = motorVm
            ' Three sources are hooked: target, previous, speed and status changes come from the
            ' movement, axis type and labels from the motor, and units and the live value from the
            ' position.
            AddHandler _backingOldMotorMovement.PropertyChanged, AddressOf HandleBackingMovePropertyChanged
            AddHandler _backingOldMotorMovement.Motor.PropertyChanged, AddressOf HandleBackingMotorPropertyChanged
            AddHandler _backingOldMotorMovement.Motor.Position.PropertyChanged, AddressOf HandleMotorPositionPropertyChanged
        End Sub

        Public ReadOnly Property BackingOldMotorMovement As OldMotorMovement
            Get
                Return _backingOldMotorMovement
            End Get
        End Property

        Public Overrides ReadOnly Property BackingStagehandVm As StagehandVM
            Get
                Return _backingStagehandVm
            End Get
        End Property

        Public ReadOnly Property PreviousPosition As String
            Get
                ' A Nothing name also takes the numeric branch, since VB string comparison treats
                ' Nothing as equal to "". Without a name, the value is grouped with two decimals
                ' and followed by the unit symbol, so 1234.5 gives 1,234.50 and then the symbol,
                ' with separators from the current culture.
                If _backingOldMotorMovement.Previous.Position.Name <> "" Then
                    Return _backingOldMotorMovement.Previous.Position.Name
                Else
                    Dim sb As New Text.StringBuilder
                    sb.Append(Format(_backingOldMotorMovement.Previous.Position.Value, "###,###,###,##0.00"))
                    sb.Append(_backingOldMotorMovement.Motor.Position.Symbol)
                    Return sb.ToString
                End If
            End Get
        End Property

        Public ReadOnly Property TotalTime As String
            Get
                ' Formats TimeRemaining with one decimal, so 12.5 shows as 12.5s; the move handler
                ' raises this property when TimeRemaining changes.
                Return String.Format("{0:F1}s", _backingOldMotorMovement.TimeRemaining)
            End Get
        End Property

        Public ReadOnly Property TargetPosition As String
            Get
                ' Same naming rule and numeric format as PreviousPosition, applied to the target
                ' spike.
                If _backingOldMotorMovement.Position.Name <> "" Then
                    Return _backingOldMotorMovement.Position.Name
                Else
                    Dim sb As New Text.StringBuilder
                    sb.Append(Format(_backingOldMotorMovement.Position.Value, "###,###,###,##0.00"))
                    sb.Append(_backingOldMotorMovement.Motor.Position.Symbol)
                    Return sb.ToString
                End If
            End Get
        End Property

        Public ReadOnly Property Speed As String
            Get
                ' One decimal, then the motor's position symbol, then /s; a speed of 2.5 gives
                ' 2.5, the symbol and /s.
                Return String.Format("{0:F1}{1}/s", _backingOldMotorMovement.Speed, _backingOldMotorMovement.Motor.Position.Symbol)
            End Get
        End Property

        Public Overrides ReadOnly Property ActionLabel() As String
            Get
                ' Checked in order; NONE and any axis type not listed fall through to
                ' OTHER_ACTION_LABEL.
                If _backingOldMotorMovement.Motor.AxisType = AxisTypes.DECK_WINCH Then Return DECK_WINCH_ACTION_LABEL
                If _backingOldMotorMovement.Motor.AxisType = AxisTypes.HOIST Then Return HOIST_ACTION_LABEL
                If _backingOldMotorMovement.Motor.AxisType = AxisTypes.LIFT Then Return LIFT_ACTION_LABEL
                If _backingOldMotorMovement.Motor.AxisType = AxisTypes.ROTATOR Then Return ROTATOR_ACTION_LABEL
                Return OTHER_ACTION_LABEL
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionLabel() As String
            Get
                ' Forward when the target is at or past the previous value, so a move to the same
                ' value counts as forward. The motor's own label is shown, except that the literal
                ' texts Clockwise and Counter Clockwise are swapped for the rotating constants.
                Dim fwdFlag As Boolean = _backingOldMotorMovement.Position.Value >= _backingOldMotorMovement.Previous.Position.Value
                If fwdFlag = True Then
                    If _backingOldMotorMovement.Motor.FwdLabel = "Clockwise" Then Return ROTATING_FWD_LABEL
                    Return _backingOldMotorMovement.Motor.FwdLabel
                Else
                    If _backingOldMotorMovement.Motor.RevLabel = "Counter Clockwise" Then Return ROTATING_REV_LABEL
                    Return _backingOldMotorMovement.Motor.RevLabel
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property DirectionColor() As String
            Get
                Dim fwdFlag As Boolean = _backingOldMotorMovement.Position.Value >= _backingOldMotorMovement.Previous.Position.Value
                ' Uses the same >= test as DirectionLabel, so label and color agree on direction.
                ' Hoist and lift share one pair of literal colors; NONE and any unlisted axis get
                ' the default.
                Dim axis As AxisTypes = _backingOldMotorMovement.Motor.AxisType
                If axis = AxisTypes.NONE Then
                    Return DEFAULT_DIRECTION_COLOR
                ElseIf axis = AxisTypes.DECK_WINCH And fwdFlag Then
                    Return TRACKING_FWD_COLOR
                ElseIf axis = AxisTypes.DECK_WINCH And Not fwdFlag Then
                    Return TRACKING_REV_COLOR
                ElseIf axis = AxisTypes.HOIST And fwdFlag Then
                    Return "#FFADD5F7"
                ElseIf axis = AxisTypes.HOIST And Not fwdFlag Then
                    Return "#FFA0D68A"
                ElseIf axis = AxisTypes.LIFT And fwdFlag Then
                    Return "#FFADD5F7"
                ElseIf axis = AxisTypes.LIFT And Not fwdFlag Then
                    Return "#FFA0D68A"
                ElseIf axis = AxisTypes.ROTATOR And fwdFlag Then
                    Return ROTATING_FWD_COLOR
                ElseIf axis = AxisTypes.ROTATOR And Not fwdFlag Then
                    Return ROTATING_REV_COLOR
                Else
                    Return DEFAULT_DIRECTION_COLOR
                End If
            End Get
        End Property

        Public Function CalculatePercentageDone() As Double
            ' Starts at 1.0, which is the value kept when none of the branches below applies.
            Dim percentageDone As Double = 1.0
            Dim curPosition As Double = _backingOldMotorMovement.Motor.Position.Value

            ' The end point is always the target; the helpers measure from _cachedStartPosition,
            ' not from Move1. With start 0 and target 100, a motor at 25 gives 25 / 100 = 0.25.
            If _cachedMove1Position < _cachedMove2Position Then percentageDone = CalculateLowToHighPercentage(_cachedMove2Position, curPosition)
            If _cachedMove1Position > _cachedMove2Position Then percentageDone = CalculateHighToLowPercentage(_cachedMove2Position, curPosition)

            'Check if both move values are the same
            If (Doubles.AreEqual(_cachedMove1Position, _cachedMove2Position, 0.001)) Then
                ' With previous and target equal, the spikes give no direction, so the motor's
                ' side of the target picks the helper, and a motor within 0.001 of the target
                ' counts as done. Both fields are 0.0 until the first snapshot, so this path is
                ' also the one taken then.
                If curPosition < _cachedMove1Position Then percentageDone = CalculateLowToHighPercentage(_cachedMove2Position, curPosition)
                If curPosition > _cachedMove1Position Then percentageDone = CalculateHighToLowPercentage(_cachedMove2Position, curPosition)
                If Doubles.AreEqual(curPosition, _cachedMove1Position, 0.001) Then percentageDone = 1.0
            End If

            'This is last thing to do, regardless, this will handle NaN, Infinity, and also Inf, etc
            If Double.IsInfinity(percentageDone) Then CachePositionsForCalculation()

            ' An infinite result means a zero total distance, where the start equals the target.
            ' The re-snapshot above only helps later calls; this call still clamps +Infinity to
            ' 1.0 and -Infinity to 0.0. A 0/0 NaN fails both comparisons and so ends as 1.0.
            percentageDone = If(percentageDone < 0.0, 0.0, percentageDone)
            percentageDone = If(percentageDone <= 1.0, percentageDone, 1.0)
            Return percentageDone
        End Function

        ''' <summary>
        ''' Snapshots the previous and target values and picks the start point. The start is the
        ''' previous value when the motor sits between previous and target in either order, and
        ''' otherwise the motor's current position. For example, with previous 0, target 100 and the
        ''' motor at 120, the start is 120, so progress runs downward to 100 and reads 0.5 at 110.
        ''' </summary>
        Private Sub CachePositionsForCalculation()
            Dim curMotorPosition = _backingOldMotorMovement.Motor.Position.Value
            _cachedMove1Position = _backingOldMotorMovement.Previous.Position.Value
            _cachedMove2Position = _backingOldMotorMovement.Position.Value

            'Need to check for a change in direction. 
            If (curMotorPosition >= _cachedMove1Position And curMotorPosition <= _cachedMove2Position) Then
                _cachedStartPosition = _cachedMove1Position
            ElseIf (curMotorPosition <= _cachedMove1Position And curMotorPosition >= _cachedMove2Position) Then
                _cachedStartPosition = _cachedMove1Position
            Else
                _cachedStartPosition = curMotorPosition
            End If
        End Sub

        ''' <summary>
        ''' A start above the end means the move is really heading down, so it hands over to the
        ''' high-to-low form. The two redirect tests exclude each other, so there is at most one
        ''' hop. Example: start 20, end 80, motor at 50 gives 30 / 60 = 0.5.
        ''' </summary>
        Private Function CalculateLowToHighPercentage(endPosition As Double, currentPosition As Double)
            'Check for change of direction... If _cachedStartPosition is > endPosition, then do calc high to low.
            If _cachedStartPosition > endPosition Then Return CalculateHighToLowPercentage(endPosition, currentPosition)

            Dim totalDistance = endPosition - _cachedStartPosition
            Dim distanceDone = currentPosition - _cachedStartPosition
            Dim percentDone = distanceDone / totalDistance
            Return percentDone
        End Function

        ''' <summary>
        ''' Mirror of the low-to-high form: start 100, end 20, motor at 60 gives (100 - 60) / (100 -
        ''' 20) = 0.5. A motor past the end gives more than 1, and a motor behind the start gives a
        ''' negative value; the caller clamps both.
        ''' </summary>
        Private Function CalculateHighToLowPercentage(endPosition As Double, currentPosition As Double)
            'Check for change of direction... If _cachedStartPosition < endPosition, then do calc low to high.
            If _cachedStartPosition < endPosition Then Return CalculateLowToHighPercentage(endPosition, currentPosition)

            Dim totalDistance = _cachedStartPosition - endPosition
            Dim distanceDone = _cachedStartPosition - currentPosition
            Dim percentDone = distanceDone / totalDistance
            Return percentDone
        End Function

#Region "Event Handlers"

        ''' <summary>
        ''' AxisType, FwdLabel and RevLabel changes on the motor refresh direction text and color;
        ''' AxisType also changes the action label.
        ''' </summary>
        Private Sub HandleBackingMotorPropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ShouldNotifyDirectionLabelChanged(e)
            If (e.PropertyName = "AxisType") Then NotifyPropertyChanged("ActionLabel")
        End Sub

        Private Sub HandleMotorPositionPropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' A Units change re-raises the three strings that are built with the position's
            ' Symbol.
            If (e.PropertyName = "Units") Then
                NotifyPropertyChanged("PreviousPosition")
                NotifyPropertyChanged("TargetPosition")
                NotifyPropertyChanged("Speed")
            End If
            ' Progress follows the live position only while InProgress. The two offsets are set a
            ' hundredth apart, so a finished move gives an ending offset of 1.01.
            If (e.PropertyName = "Value" AndAlso BackingOldMotorMovement.Status = MovementStateEnum.InProgress) Then
                Dim newOffset = CalculatePercentageDone()
                StartingBackgroundOffset = newOffset
                EndingBackgroundOffset = newOffset + 0.01
            End If
        End Sub

        Private Sub HandleBackingMovePropertyChanged(sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ShouldNotifyDirectionLabelChanged(e)
            If (e.PropertyName = "Position") Then NotifyPropertyChanged("TargetPosition")

            If (e.PropertyName = "Previous") Then
                NotifyPropertyChanged("PreviousPosition")
            End If

            If (e.PropertyName = "TotalTime") Then
                NotifyPropertyChanged("PreviousPosition")
            End If
            ' TimeRemaining feeds the TotalTime string, so its change is re-raised under that
            ' name.
            If (e.PropertyName = "TimeRemaining") Then
                NotifyPropertyChanged("TotalTime")
            End If
            If (e.PropertyName = "Speed") Then NotifyPropertyChanged("Speed")

            ' Pausing re-snapshots positions, so a resumed or reversed move measures progress from
            ' where it stopped. Starting or resuming re-snapshots them so current positions are used.
            If (e.PropertyName = "Status" And (BackingOldMovement.Status = MovementStateEnum.Paused Or BackingOldMovement.Status = MovementStateEnum.InProgress)) Then
                CachePositionsForCalculation()
            End If
        End Sub

        ''' <summary>
        ''' One list serves both the movement and the motor handlers; a matching name from either
        ''' source raises DirectionLabel and DirectionColor together.
        ''' </summary>
        Private Sub ShouldNotifyDirectionLabelChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Dim shouldUpdate = e.PropertyName = "AxisType"
            shouldUpdate = shouldUpdate Or e.PropertyName = "FwdLabel"
            shouldUpdate = shouldUpdate Or e.PropertyName = "RevLabel"
            shouldUpdate = shouldUpdate Or e.PropertyName = "Position"
            shouldUpdate = shouldUpdate Or e.PropertyName = "RampTime"
            shouldUpdate = shouldUpdate Or e.PropertyName = "TotalTime"
            shouldUpdate = shouldUpdate Or e.PropertyName = "Previous"
            If (shouldUpdate = True) Then
                NotifyPropertyChanged("DirectionLabel")
                NotifyPropertyChanged("DirectionColor")
            End If
        End Sub

#End Region

    End Class
End Namespace
