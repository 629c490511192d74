Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.MotorStates

Namespace Jogging
    ''' <summary>
    ''' A lone selected Motor takes the motor path and a lone MotorGroup the group path; a selection
    ''' of several stagehands takes the multi path. Every public jog call follows that same order.
    ''' </summary>
    <Obsolete("This class is being deprecated. Consider other IJogManager implementations that are more specific for each use case.")>
    Public Class StagehandJogManager
        Implements IJogManager

        ''' <summary>
        ''' Minimum paddle-speed difference that ChangeGroupJogSpeed forwards to a group. For
        ''' example, with LastJogSpeed 130, a new speed of 132 (difference 2) is dropped and 133
        ''' (difference 3) is sent.
        ''' </summary>
        Private Const GROUP_PADDLE_JOG_THROTTLE As Integer = 3
        ''' <summary>
        ''' Running total of the increments requested on the multi path. MultiPreJog and EndMultiJog
        ''' reset it to 0. IncrementAmount shows it when neither a lone motor nor a lone group is
        ''' selected.
        ''' </summary>
        Private _incrementOffset As Double = 0
        ''' <summary>
        ''' IncrementJogPosition stores the caller's delay here before dispatching.
        ''' IncrementGroupJogPosition takes no delay parameter and reads it from this field.
        ''' </summary>
        Private _incrementDelayStartMS As Integer = 700
        ''' <summary>
        ''' Starts as an empty collection, so SelectedMotor and SelectedGroup can be read before any
        ''' selection is assigned. An empty selection gives JoggingName "NO MOTOR".
        ''' </summary>
        Private _selectedStagehands As ObservableCollection(Of Stagehand) = New ObservableCollection(Of Stagehand)

        Public Sub New()

        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
            Implements INotifyPropertyChanged.PropertyChanged
        Public Property Stagehands As IdentityStagehandList Implements IJogManager.Stagehands

        Public ReadOnly Property IsAnythingSelected As Boolean Implements IJogManager.IsAnythingSelected
            Get
                ' True for a lone motor, a lone group, or any non-empty selection, including a
                ' single stagehand that is neither a Motor nor a MotorGroup.
                If SelectedMotor IsNot Nothing Then Return True
                If SelectedGroup IsNot Nothing Then Return True
                If SelectedStagehands IsNot Nothing AndAlso SelectedStagehands.Count > 0 Then Return True
                Return False
            End Get
        End Property

        Public ReadOnly Property JoggingName As String Implements IJogManager.JoggingName
            Get
                ' Precedence is lone motor, then lone group, then any non-empty selection, which
                ' shows a fixed label instead of a name.
                If SelectedMotor IsNot Nothing Then Return SelectedMotor.Name
                If SelectedGroup IsNot Nothing Then Return SelectedGroup.Name
                If SelectedStagehands IsNot Nothing AndAlso SelectedStagehands.Count > 0 Then Return "Multi-Select"
                Return "NO MOTOR"
            End Get
        End Property

        Public ReadOnly Property JoggingPosition As String Implements IJogManager.JoggingPosition
            Get
                ' Only a lone motor shows a live position. For example, Value 12.5 in degrees
                ' gives "12.50d".
                If SelectedMotor IsNot Nothing Then Return $"{SelectedMotor.Position.Value:F2}{ConvertUnitsToString(SelectedMotor.Position.Units)}"
                ' Groups and multi-selections get a single space here, not a position.
                Return " "
            End Get
        End Property

        Public ReadOnly Property JoggingFaults As String Implements IJogManager.JoggingFaults
            Get
                ' A multi-selection always reports a space here, even if some of its stagehands
                ' are faulted.
                If SelectedMotor IsNot Nothing Then Return If(SelectedMotor.IsFaulted, "FAULT", " ")
                If SelectedGroup IsNot Nothing Then Return If(SelectedGroup.IsFaulted, "FAULT", " ")
                Return " "
            End Get
        End Property

        Public ReadOnly Property IncrementAmount As String Implements IJogManager.IncrementAmount
            Get
                ' A lone motor shows its absolute jog target, which is start plus accumulated
                ' amount. For example, start 10 and amount 2.5 in inches gives "12.50" followed by
                ' a double-quote sign.
                If SelectedMotor IsNot Nothing Then Return $"{SelectedMotor.IncrementalJogStartPosition + SelectedMotor.IncrementalJogIncrementAmount:F2}{ConvertUnitsToString(SelectedMotor.Position.Units)}"
                ' A lone group shows its own IncrementAmount without a unit suffix.
                If SelectedGroup IsNot Nothing Then Return $"{SelectedGroup.IncrementAmount:F2}"
                ' Reached for any selection that is not a lone motor or group, including an empty
                ' one, where the reset offset shows "0.00".
                If SelectedStagehands IsNot Nothing Then Return $"{_incrementOffset:F2}"
                Return " "
            End Get
        End Property

        Public ReadOnly Property IsJogging As Boolean Implements IJogManager.IsJogging
            Get
                Return _IsJogging
            End Get
        End Property
        Private _IsJogging As Boolean

        Public ReadOnly Property JoggingPositions As List(Of Position) Implements IJogManager.JoggingPositions
            Get
                Return _JoggingPositions
            End Get
        End Property
        Private _JoggingPositions As List(Of Position)

        ''' <summary>
        ''' Nothing when several stagehands are selected. SelectedStagehands must not be Nothing when
        ''' this is read, or reading it throws.
        ''' </summary>
        Public ReadOnly Property SelectedMotor As Motor
            Get
                ' With more than one item the lone-motor path is skipped, even if the first item
                ' is a Motor. With a single item the type filter returns Nothing when that item is
                ' a group, so SelectedMotor and SelectedGroup are never both set.
                If SelectedStagehands.Count > 1 Then Return Nothing
                Return DirectCast(SelectedStagehands.FirstOrDefault(Function(stagehand) TypeOf stagehand Is Motor), Motor)
            End Get
        End Property

        Public ReadOnly Property SelectedGroup As MotorGroup
            Get
                ' Mirrors SelectedMotor: a single MotorGroup is returned, and a single Motor or a
                ' multi-selection gives Nothing.
                If SelectedStagehands.Count > 1 Then Return Nothing
                Return DirectCast(SelectedStagehands.FirstOrDefault(Function(stagehand) TypeOf stagehand Is MotorGroup), MotorGroup)
            End Get
        End Property

        ''' <summary>
        ''' A new value must be an ObservableCollection(Of Stagehand) or Nothing, otherwise
        ''' DirectCast throws InvalidCastException.
        ''' </summary>
        Public Property SelectedStagehands As IList(Of Stagehand) Implements IJogManager.SelectedStagehands
            Get
                Return _selectedStagehands
            End Get
            Set(value As IList(Of Stagehand))
                ' This is a reference comparison. Assigning the same instance does nothing, while
                ' a different collection with the same items replaces the field.
                If Not value Is _selectedStagehands Then
                    ' The caller's collection instance is kept, not copied, so later edits the
                    ' caller makes to it change what every jog call acts on.
                    _selectedStagehands = DirectCast(value, ObservableCollection(Of Stagehand))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each public jog call picks its path from the current selection. If the selection changes
        ''' between PrepJog and EndJog, later calls reach different stagehands than the ones
        ''' prepared.
        ''' </summary>
        Public Sub PrepJog() Implements IJogManager.PrepJog
            If SelectedMotor IsNot Nothing Then
                MotorPreJog(SelectedMotor)
            ElseIf SelectedGroup IsNot Nothing Then
                GroupPreJog(SelectedGroup)
            ElseIf SelectedStagehands IsNot Nothing Then
                ' An empty selection also lands here. The loop does nothing and only the offset is
                ' reset.
                MultiPreJog()
            End If
        End Sub

        Public Sub StartJog(startSpeed As Integer) Implements IJogManager.StartJog
            If SelectedMotor IsNot Nothing Then
                StartMotorJog(SelectedMotor)
            ElseIf SelectedGroup IsNot Nothing Then
                StartGroupJog(SelectedGroup, startSpeed)
            ElseIf SelectedStagehands IsNot Nothing Then
                StartMultiJog(startSpeed)
            End If
        End Sub

        ''' <summary>
        ''' Returns the speed the hardware was left at, or -1 when nothing is selected.
        ''' </summary>
        Public Function ChangeJogSpeed(newSpeed As Integer) As Integer Implements IJogManager.ChangeJogSpeed
            ' On the motor path the result is whatever SetNonLinearManualSpeed returns. On the
            ' group path it is the last sent speed. On the multi path it is newSpeed.
            If SelectedMotor IsNot Nothing Then
                Return ChangeMotorJogSpeed(SelectedMotor, newSpeed)
            ElseIf SelectedGroup IsNot Nothing Then
                Return ChangeGroupJogSpeed(SelectedGroup, newSpeed)
            ElseIf SelectedStagehands IsNot Nothing Then
                Return ChangeMultiJogSpeed(newSpeed)
            End If
            ' Reached only when no branch above applies.
            Return -1
        End Function

        Public Sub IncrementJogPosition(increment As Double, Optional delayStartMS As Integer = 700) Implements IJogManager.IncrementJogPosition
            ' Stored before dispatch. Only the group path, directly or through the multi path,
            ' uses it.
            _incrementDelayStartMS = delayStartMS
            If SelectedMotor IsNot Nothing Then
                IncrementMotorJogPosition(SelectedMotor, increment)
            ElseIf SelectedGroup IsNot Nothing Then
                IncrementGroupJogPosition(SelectedGroup, increment)
            ElseIf SelectedStagehands IsNot Nothing Then
                IncrementMultiJogPosition(increment)
            End If
        End Sub

        Public Sub EndJog() Implements IJogManager.EndJog
            If SelectedMotor IsNot Nothing Then
                EndMotorJog(SelectedMotor)
            ElseIf SelectedGroup IsNot Nothing Then
                EndGroupJog(SelectedGroup)
            ElseIf SelectedStagehands IsNot Nothing Then
                EndMultiJog()
            End If
        End Sub

        Private Sub MotorPreJog(ByVal motor As Motor)
            If motor Is Nothing Then Return
            ' The amount is zeroed and the start set to the current position, so the first readout
            ' and target equal where the motor already is.
            motor.IncrementalJogIncrementAmount = 0
            motor.IncrementalJogStartPosition = motor.Position.Value
        End Sub

        Private Sub StartMotorJog(ByVal motor As Motor)
            If motor Is Nothing Then Return
            ' Manual mode is set here, before ChangeMotorJogSpeed sends any speed.
            motor.SetManualMode()
            ActivityLog.LogInfo(Me, "Starting motor jog")
        End Sub

        Private Function ChangeMotorJogSpeed(ByVal motor As Motor, ByVal newSpeed As Integer) As Integer
            If motor Is Nothing Then Return -1
            Return motor.SetNonLinearManualSpeed(newSpeed)
        End Function

        ''' <summary>
        ''' increment is ByVal, so clamping here never changes the caller's value. In multi jog each
        ''' motor is clamped separately.
        ''' </summary>
        Private Sub IncrementMotorJogPosition(ByVal motor As Motor, ByVal increment As Double)
            If motor Is Nothing Then Return

            ' The whole step is dropped, not cut down to reach the limit, so the motor can stop
            ' short of MaxForward. For example, start 10, amount 2, increment 1 and MaxForward
            ' 12.5 gives 13 > 12.5, so the increment becomes 0.
            If motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount + increment > motor.Position.MaxForward Then
                increment = If(increment > 0, 0, increment)
            End If
            ' Mirror case. For example, start 0, amount -1, increment -0.5 and MinReverse -1.2
            ' gives -1.5 < -1.2, so the increment becomes 0, while +0.5 is still allowed.
            If motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount + increment < motor.Position.MinReverse Then
                increment = If(increment < 0, 0, increment)
            End If

            motor.IncrementalJogIncrementAmount += increment
            ' The target is absolute from the recorded start. Repeated increments add up from
            ' PrepJog's position, not from the motor's live position.
            motor.MoveToPosition(motor.IncrementalJogStartPosition + motor.IncrementalJogIncrementAmount)
        End Sub

        Private Sub EndMotorJog(ByVal motor As Motor)
            If motor Is Nothing Then Return
            ' Returning to auto mode and rebasing the start leaves the motor with a zero jog
            ' offset at its current position.
            motor.SetAutoMode()
            motor.IncrementalJogStartPosition = motor.Position.Value
            motor.IncrementalJogIncrementAmount = 0
        End Sub

        Private Sub GroupPreJog(ByVal group As MotorGroup)
        End Sub

        ''' <summary>
        ''' Thread.Sleep blocks the calling thread. In multi jog each group adds another 100 ms
        ''' before the next stagehand starts.
        ''' </summary>
        Private Sub StartGroupJog(ByVal group As MotorGroup, ByVal startSpeed As Integer)
            If group Is Nothing Then Return
            ' Only the direction of startSpeed is passed. For example, 200 starts the group in
            ' direction 1.
            group.StartJog(JogDirection(startSpeed))
            ActivityLog.LogInfo(Me, "Starting group jog")
            ' Added to give time for group jog to start moving
            System.Threading.Thread.Sleep(100)
        End Sub

        Private Function ChangeGroupJogSpeed(ByVal group As MotorGroup, ByVal newSpeed As Integer) As Integer
            If group Is Nothing Then Return -1
            ' Paddle changes smaller than 3 from the last sent speed are dropped to avoid flooding
            ' the group. The last sent speed is returned so the caller keeps an accurate value.
            If Math.Abs(group.LastJogSpeed - newSpeed) < GROUP_PADDLE_JOG_THROTTLE Then
                Return group.LastJogSpeed
            End If
            ' Magnitude is the distance from 128 and direction comes from JogDirection. For
            ' example, 100 gives direction 0 with change 28, and 200 gives direction 1 with change
            ' 72.
            Dim change As Integer = If(newSpeed < 128, 128 - newSpeed, newSpeed - 128)
            ' LastJogSpeed moves only when a change is sent, so small steps add up. Going 130,
            ' 131, 132, 133, only 133 is sent, because it differs from 130 by 3.
            group.ChangeJogSpeed(JogDirection(newSpeed), change)
            group.LastJogSpeed = newSpeed
            Return newSpeed
        End Function

        Private Sub IncrementGroupJogPosition(ByVal group As MotorGroup, ByVal increment As Double)
            If group Is Nothing Then Return
            ' The raw increment goes to the group, with none of the MaxForward/MinReverse clamping
            ' applied to motors.
            group.StartIncrementalMove(increment, _incrementDelayStartMS)
        End Sub

        Private Sub EndGroupJog(ByVal group As MotorGroup)
            If group Is Nothing Then Return
            group.EndJog()
        End Sub

        Private Sub MultiPreJog()
            If SelectedStagehands Is Nothing Then Return
            For Each stagehand In SelectedStagehands
                ' Each stagehand is tried as a Motor and then as a MotorGroup. One that is neither
                ' is skipped without error.
                Dim motor = TryCast(stagehand, Motor)
                If motor IsNot Nothing Then MotorPreJog(motor)
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then GroupPreJog(group)
            Next
            _incrementOffset = 0
        End Sub

        Private Sub StartMultiJog(ByVal startSpeed As Integer)
            If SelectedStagehands Is Nothing Then Return
            ' One log line covers the whole multi jog, and StartMotorJog adds another for each
            ' motor.
            ActivityLog.LogInfo(Me, "Starting multi jog")
            For Each stagehand In SelectedStagehands
                Dim motor = TryCast(stagehand, Motor)
                If motor IsNot Nothing Then StartMotorJog(motor)
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then StartGroupJog(group, startSpeed)
            Next
        End Sub

        Private Function ChangeMultiJogSpeed(ByVal newSpeed As Integer) As Integer
            If SelectedStagehands Is Nothing Then Return -1
            For Each stagehand In SelectedStagehands
                Dim motor = TryCast(stagehand, Motor)
                ' Results from each stagehand are discarded. If a group's throttle drops 131 and
                ' keeps 130, the caller is still told 131.
                If motor IsNot Nothing Then ChangeMotorJogSpeed(motor, newSpeed)
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then ChangeGroupJogSpeed(group, newSpeed)
            Next
            Return newSpeed
        End Function

        Private Sub IncrementMultiJogPosition(ByVal increment As Double)
            If SelectedStagehands Is Nothing Then Return
            For Each stagehand In SelectedStagehands
                Dim motor = TryCast(stagehand, Motor)
                ' Each motor clamps its own copy of increment, so a motor at a limit holds while
                ' the others keep moving. This differs from MotorsJogManager, which clamps once
                ' for all motors.
                If motor IsNot Nothing Then IncrementMotorJogPosition(motor, increment)
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then IncrementGroupJogPosition(group, increment)
            Next
            ' Adds the requested increment, not any per-motor clamped value, so the readout can
            ' run ahead of a motor held at a limit.
            _incrementOffset += increment
        End Sub

        Private Sub EndMultiJog()
            If SelectedStagehands Is Nothing Then Return
            For Each stagehand In SelectedStagehands
                Dim motor = TryCast(stagehand, Motor)
                ' Each motor returns to auto mode and is rebased, and each group is ended, before
                ' the shared offset is cleared.
                If motor IsNot Nothing Then EndMotorJog(motor)
                Dim group = TryCast(stagehand, MotorGroup)
                If group IsNot Nothing Then EndGroupJog(group)
            Next
            _incrementOffset = 0
        End Sub

        ''' <summary>
        ''' 128 and above count as direction 1, and anything below as 0. The same split is used for
        ''' the magnitude in ChangeGroupJogSpeed.
        ''' </summary>
        Private Function JogDirection(ByVal speed As Integer) As Integer
            If speed >= 128 Then
                Return 1
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Units not listed give an empty string, so the readout shows the bare number.
        ''' </summary>
        Private Shared Function ConvertUnitsToString(ByVal units As PositionUnits) As String
            Select Case units
                Case PositionUnits.counts
                    Return "cts"
                Case PositionUnits.degrees
                    Return "d"
                Case PositionUnits.feet
                    Return "'"
                Case PositionUnits.inches
                    ' The doubled quote is a single double-quote character, the inch sign.
                    Return """"
                Case PositionUnits.millimeters
                    Return "mm"
                Case PositionUnits.meters
                    Return "m"
                Case Else
                    Return ""
            End Select
        End Function

        Public Overrides Function ToString() As String
            ' A fixed label, independent of selection or jog state.
            Return "Stagehand Jog Manager"
        End Function
    End Class
End Namespace
