' Links a child cue to a motor passing a set position while the parent cue is driving that motor.
' Changes on both the motor and its Position object feed one handler, which calls the base Execute
' once per parent run. It fires when a forward-running motor reaches or passes the target from
' below, or a reverse-running motor reaches or passes it from above. The parent starting shows the
' link as Loaded, and the shared enable flag switches it between Idle and Inactive.
Namespace CueLinks
    Public Class MotorPositionCueLink
        Inherits BaseCueLink
        Private _motor As Motor
        ''' <summary>
        ''' Target in the motor's position units, kept within the watched motor's
        ''' MinReverse..MaxForward range by the Position setter.
        ''' </summary>
        Private _position As Double

        Public Sub New(parentCue As Cue, childCue As Cue, motorToWatch As Motor)
            MyBase.New(parentCue, childCue)
            ' With no motor given, the first MotorGroup in the show's stagehands supplies its
            ' first motor, and setting i to Count ends the loop. At least one MotorGroup must then
            ' exist, since the handlers below dereference the motor.
            If motorToWatch Is Nothing Then
                'Find the first Motor object and assign it to the trigger motor
                For i As Integer = 0 To Show.Instance.Stagehands.Count - 1
                    Dim motorGroup As MotorGroup = TryCast(Show.Instance.Stagehands.Item(i), MotorGroup)
                    If motorGroup IsNot Nothing Then
                        motorToWatch = motorGroup.Motors.Item(0)
                        i = Show.Instance.Stagehands.Count
                    End If
                Next
            End If
            _motor = motorToWatch
            ' Both objects raise into the same handler: Position supplies Value changes and the
            ' motor supplies state changes.
            AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
            AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        End Sub

        Public Overrides Property ParentCue As Cue
            Get
                Return MyBase.ParentCue
            End Get
            Set(ByVal value As Cue)
                If value Is _childCue Then
                    Throw New Exception("Parent cue and child cue cannot be the same.")
                Else
                    If value IsNot _parentCue Then
                        ' A Nothing parent is allowed here, since handlers are touched only for a
                        ' non-Nothing cue.
                        If _parentCue IsNot Nothing Then RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        _parentCue = value
                        If _parentCue IsNot Nothing Then AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        NotifyPropertyChanged("ParentCue")
                    End If
                End If
            End Set
        End Property

        Public Property MotorToWatch As Motor
            Get
                Return _motor
            End Get
            Set(ByVal value As Motor)
                ' Both the old and new motor must be non-Nothing, since handlers are removed and
                ' added without checks; the stored Position is not re-clamped to the new motor's
                ' limits.
                If value IsNot _motor Then
                    RemoveHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
                    RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
                    _motor = value
                    AddHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
                    AddHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
                    NotifyPropertyChanged("MotorToWatch")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Position As Double
            Get
                Return _position
            End Get
            Set(ByVal value As Double)
                ' Changes smaller than 0.001 are ignored; for example, with MaxForward 10 and
                ' MinReverse -2, setting 12 stores 10 and setting -5 stores -2.
                If Not Math.Abs(value - _position) < 0.001 Then
                    Dim maxForward As Double = MotorToWatch.Position.MaxForward
                    Dim minReverse As Double = MotorToWatch.Position.MinReverse
                    Dim clampedPosition As Double = If(value > maxForward, maxForward, value)
                    clampedPosition = If(clampedPosition < minReverse, minReverse, clampedPosition)
                    _position = clampedPosition
                    NotifyPropertyChanged("Position")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.position
            End Get
        End Property

        Public Overrides Sub Deactivate()
            _active = False
            RemoveHandler _motor.Position.PropertyChanged, AddressOf MotorPropertyChanged
            RemoveHandler _motor.PropertyChanged, AddressOf MotorPropertyChanged
            If _parentCue IsNot Nothing Then RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
        End Sub

        Private Sub MotorPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' Acts only when the motor's current movement belongs to the parent cue and that
            ' parent run has not yet executed this link, so motion from other cues is ignored.
            If _motor.CurrentMovement IsNot Nothing AndAlso _motor.CurrentMovement.GetExecutorOfType(Of Cue)(_motor.CurrentMovement) Is _parentCue AndAlso _parentCueRunId <> _parentCue.RunId Then
                ' With links disabled this only logs. The ElseIf compares the child status with
                ' Nothing, which is the enum's zero value; any other child status is only logged,
                ' and only for changes other than Value.
                If Not AllLinksEnabled Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Position link did not load child cue, because all links are disabled.", TraceEventType.Information))
                ElseIf ChildCue.Status = Nothing Then
                    'The Value property is used for motor position since it represents the current position.
                    If e.PropertyName.Equals("Value") Then
                        ' Example: for a target of 5.0, forward readings of 4.98 then 5.02 fire on
                        ' 5.02, and in a reverse run a fall from 6 to 4.9 fires.
                        If _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTiming) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetTolerance) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningFwdStrictTimingWithAnotherLoaded) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningFwdTargetToleranceWithAnotherLoaded) Then
                            ' Execute records the run id, so after the first crossing the outer
                            ' test already blocks further calls; _readyToRun is an added guard
                            ' while the child loads.
                            If _motor.Position.Value >= _position AndAlso Not _readyToRun Then
                                Execute()
                            End If
                        End If
                        If _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTiming) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningRevTargetTolerance) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningRevStrictTimingWithAnotherLoaded) Or
                        _motor.State Is _motor.States(MotorStates.MotorState.MotorStateEnum.RunningRevTargetToleranceWithAnotherLoaded) Then
                            If _motor.Position.Value <= _position AndAlso Not _readyToRun Then
                                Execute()
                            End If
                        End If
                    End If
                Else
                    ' Value changes are skipped so that the log does not get an entry for every
                    ' position update.
                    If Not e.PropertyName.Equals("Value") Then
                        ActivityLog.Instance.AddLogItem(New LogItem(Me, String.Format("Position link did not load child cue, because child cue state = {0}. Trigger motor state = {1}. Property change = {2}", ChildCue.Status, _motor.State, e.PropertyName), TraceEventType.Information))
                    End If
                End If
            End If
        End Sub

        Private Sub ParentCuePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                ' Shows the link as Loaded while the parent runs, unless links are disabled or the
                ' child is already running; apart from Execute and the enable flag, nothing in
                ' these classes clears it.
                If (_parentCue.Status = MovementStateEnum.running And AllLinksEnabled And _childCue.Status <> MovementStateEnum.running) Then
                    LinkStatus = CueLinkStatus.Loaded
                End If
            End If
        End Sub

        Private Sub GlobalLinkChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' Both tests read the shared field, which the global instance has already updated.
            If e.PropertyName = "AllLinksEnabled" Then
                If _allLinksEnabled Then
                    LinkStatus = CueLinkStatus.Idle
                End If

                If Not _allLinksEnabled Then
                    LinkStatus = CueLinkStatus.Inactive
                End If
            End If
        End Sub
    End Class

End Namespace
