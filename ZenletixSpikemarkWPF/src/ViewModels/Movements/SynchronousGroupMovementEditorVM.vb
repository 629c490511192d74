' Edits the timing values of a synchronous group movement through text labels that a bound editor
' control reads and writes. Each of the six values (total time, the two ramp times, speed, accel,
' decel) has a pending Double that starts at -1 and a changed flag. A label setter parses input
' into the pending value and raises its flag, and SaveChanges writes only flagged values to the
' backing GroupMovement and logs each one. With nothing pending, a label shows what the child
' movements share, or "varies" with the group's own value. When the group reports a change to one
' of its three time properties, the matching pending edit is discarded.
Imports System.Windows.Controls
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands


Namespace ViewModels.Movements

Public Class SynchronousGroupMovementEditorVM
    Inherits MovementEditorVM

    ''' <summary>
    ''' The label setters set these flags, and SaveChanges or the group-change handler clears them;
    ''' SaveChanges writes a value only while its flag is True.
    ''' </summary>
    Private _totalTimeChanged As Boolean = False
    Private _accelRampTimeChanged As Boolean = False
    Private _decelRampTimeChanged As Boolean = False
    Private _speedChanged As Boolean = False
    Private _accelChanged As Boolean = False
    Private _decelChanged As Boolean = False

    ''' <summary>
    ''' Passes Nothing to the base and leaves the backing movement and analyze command unset; the
    ''' labels, SaveChanges and the handler all read BackingGroupMovement, so they need the other
    ''' constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Takes the group from the movement VM's BackingGroupMovement, so this editor and that VM work
    ''' on one GroupMovement object.
    ''' </summary>
    Public Sub New(ByVal pbManager As SpikemarkCore.IPlaybackManager, ByVal groupMovementVM As SynchronousGroupMovementVM)
        MyBase.New(groupMovementVM)

        Me._AnalyzeMovementCmd = New Zenletix.SpikemarkWPF.Commands.CueCommands.AnalyzeMovementCommand(pbManager)
        Me._BackingMovementVM = groupMovementVM

        Me._BackingGroupMovement = groupMovementVM.BackingGroupMovement

        ' This subscription is what lets changes made to the group elsewhere reset the pending
        ' time edits, through HandleGroupMovementPropertyChanged.
        AddHandler Me.BackingGroupMovement.PropertyChanged, AddressOf HandleGroupMovementPropertyChanged
    End Sub

    Private _AnalyzeMovementCmd As Windows.Input.ICommand
    Public Overrides ReadOnly Property AnalyzeMovementCmd As Windows.Input.ICommand
        Get
            Return Me._AnalyzeMovementCmd
        End Get
    End Property

    ''' <summary>
    ''' Visible for every instance, whatever the group contains.
    ''' </summary>
    Public Overrides ReadOnly Property ShowAnalyzeMovementButton As Windows.Visibility
        Get
            Return Windows.Visibility.Visible
        End Get
    End Property

    Private _BackingMovementVM As SynchronousGroupMovementVM
    Public ReadOnly Property BackingMovementVM As SynchronousGroupMovementVM
        Get
            Return Me._BackingMovementVM
        End Get
    End Property

    Private _BackingGroupMovement As SpikemarkCore.Movements.GroupMovement
    Public ReadOnly Property BackingGroupMovement As SpikemarkCore.Movements.GroupMovement
        Get
            Return Me._BackingGroupMovement
        End Get
    End Property

    Private _DeleteGroupMoveCommand As Windows.Input.ICommand = New Commands.CueCommands.DeleteMovementCommand()
    Public ReadOnly Property DeleteGroupMoveCommand As Windows.Input.ICommand
        Get
            Return Me._DeleteGroupMoveCommand
        End Get
    End Property

    ''' <summary>
    ''' Pending values, where -1 means nothing has been entered; any value not above zero makes the
    ''' label fall back to the derived text. A setter can still store zero or a negative number and
    ''' raise the flag, and SaveChanges then writes it even though the label shows derived text.
    ''' </summary>
    Public Property AccelRampTime As Double = -1
    Public Property DecelRampTime As Double = -1
    Public Property TotalTime As Double = -1
    Public Property Speed As Double = -1
    Public Property Accel As Double = -1
    Public Property Decel As Double = -1

    ''' <summary>
    ''' Shows the pending value with one decimal when it is above zero. Otherwise it reads TotalTime
    ''' from the children that are Movements, ignoring other children, and shows the first value if
    ''' all lie within 0.01 of it. Example: 4.00, 4.005 and 3.995 give "4.0". Values of 4.0 and 5.0
    ''' give "varies (max …)" with the group's own TotalTime, and no Movement children also give
    ''' "varies".
    ''' </summary>
    Public Property TotalTimeLabel As String
        Get
            If Me.TotalTime > 0 Then
                Return $"{Me.TotalTime.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.TotalTime).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    ' Each value is compared with the first value, not with the others, so 3.991
                    ' and 4.009 against a first value of 4.0 still count as equal though they are
                    ' 0.018 apart.
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.TotalTime.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.TotalTime.ToString("F1")})"
                End If
            End If
        End Get
        Set(value As String)
            ' A plain number is parsed first, and other text goes to EquationSolver.Solve. A NaN
            ' result drops the input and leaves the pending value and flag alone. The setter
            ' raises no change notification itself.
            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.TotalTime = Val
            Me._totalTimeChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Same scheme as TotalTimeLabel, over each child's AccelRampTime and the group's
    ''' AccelRampTime.
    ''' </summary>
    Public Property AccelRampTimeLabel As String
        Get
            If Me.AccelRampTime > 0 Then
                Return $"{Me.AccelRampTime.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.AccelRampTime).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.AccelRampTime.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.AccelRampTime.ToString("F1")})"
                End If
            End If
        End Get
        Set

            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.AccelRampTime = Val
            Me._accelRampTimeChanged = True


        End Set
    End Property

    ''' <summary>
    ''' Same scheme, over DecelRampTime.
    ''' </summary>
    Public Property DecelRampTimeLabel As String
        Get
            If Me.DecelRampTime > 0 Then
                Return $"{Me.DecelRampTime.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.DecelRampTime).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.DecelRampTime.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.DecelRampTime.ToString("F1")})"
                End If
            End If
        End Get
        Set

            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.DecelRampTime = Val
            Me._decelRampTimeChanged = True


        End Set
    End Property

    ''' <summary>
    ''' Same scheme, over Speed; the list named alltimes holds speeds here.
    ''' </summary>
    Public Property SpeedLabel As String
        Get
            If Me.Speed > 0 Then
                Return $"{Me.Speed.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.Speed).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.Speed.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.Speed.ToString("F1")})"
                End If
            End If
        End Get
        Set

            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.Speed = Val
            Me._speedChanged = True


        End Set
    End Property

    ''' <summary>
    ''' Same scheme, reading Acceleration from children and group, while the pending value is Accel.
    ''' </summary>
    Public Property AccelLabel As String
        Get
            If Me.Accel > 0 Then
                Return $"{Me.Accel.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.Acceleration).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.Acceleration.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.Acceleration.ToString("F1")})"
                End If
            End If
        End Get
        Set

            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.Accel = Val
            Me._accelChanged = True


        End Set
    End Property

    ''' <summary>
    ''' Same scheme, reading Deceleration from children and group, while the pending value is Decel.
    ''' </summary>
    Public Property DecelLabel As String
        Get
            If Me.Decel > 0 Then
                Return $"{Me.Decel.ToString("F1")}"
            Else
                Dim alltimes = (From move In Me.BackingGroupMovement.Children.OfType(Of SpikemarkCore.Movements.Movement)
                                Select move.Deceleration).ToList
                If (alltimes.Count > 0) Then
                    Dim frstTime = alltimes(0)
                    If (alltimes.All(Function(t) Math.Abs(t - frstTime) < 0.01)) Then
                        Return $"{frstTime.ToString("F1")}"
                    Else
                        Return $"varies (max {Me.BackingGroupMovement.Deceleration.ToString("F1")})"
                    End If
                Else
                    Return $"varies (max {Me.BackingGroupMovement.Deceleration.ToString("F1")})"
                End If
            End If
        End Get
        Set

            Dim Val As Double
            If Not Double.TryParse(value, Val) Then
                Val = SpikemarkCore.EquationSolver.EquationSolver.Solve(value)
                If Double.IsNaN(Val) Then
                    Return
                End If
            End If

            Me.Decel = Val
            Me._decelChanged = True


        End Set
    End Property

    Private _WindowTitle As String = "Synchronous Group Movement Editor"
    Public Overrides ReadOnly Property WindowTitle As String
        Get
            Return Me._WindowTitle
        End Get
    End Property

    ''' <summary>
    ''' The editor holds nothing of its own to remove, so this override does nothing.
    ''' </summary>
    Public Overrides Sub Delete()
        'nothing to delete
    End Sub

    ''' <summary>
    ''' Builds a new control on each call with this editor as its DataContext, so the control's
    ''' bindings reach the labels and commands here.
    ''' </summary>
    Public Overrides Function GetEditorControl() As ContentControl
        Dim cont As New SynchronousGroupMovementEditorControl()
        cont.DataContext = Me
        Return cont
    End Function

    ''' <summary>
    ''' Writes run in a fixed order: total time, the two ramp times, speed, accel, then decel. A
    ''' write may make the group raise PropertyChanged, and for the three time properties the
    ''' handler then resets the pending value to -1 and clears the flag. Because of this, the log
    ''' reads the new value back from the group, recording what the group holds after the write. If
    ''' a write makes the group report a later time property as changed, that property's flag is
    ''' cleared and its block is skipped.
    ''' </summary>
    Public Overrides Sub SaveChanges()
        If Me._totalTimeChanged Then
            ' The old value is captured before the write only for the log message.
            Dim ResetVal = Me.BackingGroupMovement.TotalTime
            Me.BackingGroupMovement.TotalTime = Me.TotalTime
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Total Time from {ResetVal} to {Me.BackingGroupMovement.TotalTime}")
            ' Clearing the flag keeps a second SaveChanges from writing the same value again; the
            ' pending value itself stays.
            Me._totalTimeChanged = False
        End If

        If Me._accelRampTimeChanged Then
            Dim ResetVal = Me.BackingGroupMovement.AccelRampTime
            Me.BackingGroupMovement.AccelRampTime = Me.AccelRampTime
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Accel Ramp Time from {ResetVal} to {Me.BackingGroupMovement.AccelRampTime}")
            Me._accelRampTimeChanged = False
        End If

        If Me._decelRampTimeChanged Then
            Dim ResetVal = Me.BackingGroupMovement.DecelRampTime
            Me.BackingGroupMovement.DecelRampTime = Me.DecelRampTime
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Decel Ramp Time from {ResetVal} to {Me.BackingGroupMovement.DecelRampTime}")
            Me._decelRampTimeChanged = False
        End If

        If Me._speedChanged Then
            Dim ResetVal = Me.BackingGroupMovement.Speed
            Me.BackingGroupMovement.Speed = Me.Speed
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Speed from {ResetVal} to {Me.BackingGroupMovement.Speed}")
            Me._speedChanged = False
        End If

        If Me._accelChanged Then
            Dim ResetVal = Me.BackingGroupMovement.Acceleration
            Me.BackingGroupMovement.Acceleration = Me.Accel
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Accel from {ResetVal} to {Me.BackingGroupMovement.Acceleration}")
            Me._accelChanged = False
        End If

        If Me._decelChanged Then
            Dim ResetVal = Me.BackingGroupMovement.Deceleration
            Me.BackingGroupMovement.Deceleration = Me.Decel
            ZENLETIX.Logging.ActivityLog.LogTrace(Me.BackingGroupMovement.Name, $"Changing Decel from {ResetVal} to {Me.BackingGroupMovement.Deceleration}")
            Me._decelChanged = False
        End If

    End Sub

    ''' <summary>
    ''' Only raises change notifications for the three time labels so bound views re-read them;
    ''' pending values and flags are left as they are.
    ''' </summary>
    Public Overrides Sub CancelChanges()
        ' nothing to cancel
        NotifyPropertyChanged("TotalTimeLabel")
        NotifyPropertyChanged("AccelRampTimeLabel")
        NotifyPropertyChanged("DecelRampTimeLabel")
    End Sub

    ''' <summary>
    ''' For TotalTime, AccelRampTime or DecelRampTime, the pending value returns to -1 and its flag
    ''' is cleared. An unsaved edit of that value is discarded, and the label re-derives from the
    ''' children. Other property names are ignored.
    ''' </summary>
    Private Sub HandleGroupMovementPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        If e.PropertyName = "TotalTime" Then
            Me.TotalTime = -1
            Me._totalTimeChanged = False
            NotifyPropertyChanged("TotalTimeLabel")
        End If

        If e.PropertyName = "AccelRampTime" Then
            Me.AccelRampTime = -1
            Me._accelRampTimeChanged = False
            NotifyPropertyChanged("AccelRampTimeLabel")
        End If

        If e.PropertyName = "DecelRampTime" Then
            Me.DecelRampTime = -1
            Me._decelRampTimeChanged = False
            NotifyPropertyChanged("DecelRampTimeLabel")
        End If
    End Sub
End Class

End Namespace
