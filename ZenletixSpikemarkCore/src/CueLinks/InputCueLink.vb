' Links a child cue to one of four inputs on an Fx, firing the child only after the parent cue has
' started running. The parent entering running arms the link through WaitingForInput, which shows
' as Loaded; a parent fault, an Fx fault or e-stop, or a global disable disarms it. While armed,
' an Activated change on the chosen input disarms the link and calls the base Execute, provided
' the child is idle and the parent is running, complete or unloaded. The run id recorded by the
' base class stops a second firing within the same parent run.
Namespace CueLinks
    Public Class InputCueLink
        Inherits BaseCueLink
        Private _fx As Fx
        Private _inputNumber As Integer
        ''' <summary>
        ''' Armed state: set when the parent cue starts and cleared by every path that fires, faults
        ''' or disables the link.
        ''' </summary>
        Private _waitingForInput As Boolean = False

        Public Sub New(parentCue As Cue, childCue As Cue, fxToWatch As Fx)
            MyBase.New(parentCue, childCue)
            _fx = fxToWatch
            If _fx IsNot Nothing Then
                AddHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
            End If
            AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            ' Global enable changes are raised by the shared instance rather than by this link, so
            ' this subscription is how a disable reaches it.
            AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        End Sub

        Private Sub GlobalLinkChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' _allLinksEnabled is shared, so it already holds the new value. Re-enabling does not
            ' re-arm the link, which waits for the parent to run again.
            If e.PropertyName = "AllLinksEnabled" AndAlso Not _allLinksEnabled Then
                WaitingForInput = False
            End If
        End Sub

        Public Overrides Property ParentCue As Cue
            Get
                Return MyBase.ParentCue
            End Get
            Set(ByVal value As Cue)
                ' Mirrors the base ChildCue setter by moving the Status listener to the new
                ' parent; value must not be Nothing.
                If value Is _childCue Then
                    Throw New Exception("Parent cue and child cue cannot be the same.")
                Else
                    If value IsNot _parentCue Then
                        If _parentCue IsNot Nothing Then
                            RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        End If
                        _parentCue = value
                        AddHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                        NotifyPropertyChanged("ParentCue")
                        IsDirty = True
                    End If
                End If
            End Set
        End Property

        Private Sub ParentCuePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName.Equals("Status") Then
                ' Only running arms and only faulted disarms; other parent statuses leave the
                ' armed state as it is, so an input can still fire after the parent completes.
                If _parentCue.Status = MovementStateEnum.running Then
                    WaitingForInput = True
                ElseIf _parentCue.Status = MovementStateEnum.faulted Then
                    WaitingForInput = False
                End If
            End If
        End Sub

        Public Property FxToWatch As Fx
            Get
                Return _fx
            End Get
            Set(ByVal value As Fx)
                If value IsNot _fx Then
                    If _fx IsNot Nothing Then
                        RemoveHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
                    End If
                    _fx = value
                    If _fx IsNot Nothing Then
                        AddHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
                    End If
                    NotifyPropertyChanged("FxToWatch")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property WaitingForInput As Boolean
            Get
                Return _waitingForInput
            End Get
            Protected Set(value As Boolean)
                ' Keeps LinkStatus in step: armed shows Loaded and disarmed shows Idle, and the
                ' base Execute then sets Running when the child load starts.
                If value <> _waitingForInput Then
                    _waitingForInput = value
                    If _waitingForInput Then
                        LinkStatus = CueLinkStatus.Loaded
                    Else
                        LinkStatus = CueLinkStatus.Idle
                    End If
                    NotifyPropertyChanged("WaitingForInput")
                End If
            End Set
        End Property

        Public Property Input As Integer
            Get
                Return _inputNumber
            End Get
            Set(ByVal value As Integer)
                ' Clamps to 1..4, so 7 becomes 4 and 0 or -2 becomes 1. The field starts at 0,
                ' which matches no case in FxPropertyChanged, so the link cannot fire until Input
                ' is set; setting 0 while the field is 0 leaves it at 0 because the change test
                ' fails first.
                If value <> _inputNumber Then
                    _inputNumber = Math.Min(value, 4)
                    _inputNumber = Math.Max(_inputNumber, 1)
                    NotifyPropertyChanged("Input")
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property LinkType As CueLinkType
            Get
                Return CueLinkType.input
            End Get
        End Property

        Private Sub FxPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
            ' A fault or e-stop disarms the link before the trigger test below, which then sees
            ' WaitingForInput False and does nothing.
            If e.PropertyName.Equals("FxState") Then
                If _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.Fault) Or _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.EStop) Then
                    WaitingForInput = False
                End If
            End If
            ' Runs for every Fx property change; the RunId test skips a parent whose current run
            ' has already fired this link.
            If AllLinksEnabled AndAlso WaitingForInput AndAlso Not _parentCueRunId = _parentCue.RunId Then
                ' A child that is already loaded, partially loaded, running or faulted is not
                ' reloaded; the link stays armed, so a later input can try again.
                If ChildCue.Status = MovementStateEnum.faulted Or ChildCue.Status = MovementStateEnum.loaded Or ChildCue.Status = MovementStateEnum.partiallyLoaded Or ChildCue.Status = MovementStateEnum.running Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Link did not load child cue, because child cue was already loaded, running, or faulted.", TraceEventType.Information))
                ElseIf ParentCue.Status <> MovementStateEnum.running And ParentCue.Status <> MovementStateEnum.complete And ParentCue.Status <> MovementStateEnum.unloaded Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Link did not load child cue because parent cue was not running, complete, or unloaded.  Instead status is " & ParentCue.Status.ToString, TraceEventType.Information))
                Else
                    ' Only a change of the selected input's own property counts, and only when it
                    ' reaches Activated. Disarming before Execute means a repeated activation
                    ' cannot load the child twice.
                    Select Case _inputNumber
                        Case 1
                            If e.PropertyName.Equals("Input1State") AndAlso _fx.Input1State = Stagehand.SwitchState.Activated Then
                                WaitingForInput = False
                                Execute()
                            End If
                        Case 2
                            If e.PropertyName.Equals("Input2State") AndAlso _fx.Input2State = Stagehand.SwitchState.Activated Then
                                WaitingForInput = False
                                Execute()
                            End If
                        Case 3
                            If e.PropertyName.Equals("Input3State") AndAlso _fx.Input3State = Stagehand.SwitchState.Activated Then
                                WaitingForInput = False
                                Execute()
                            End If
                        Case 4
                            If e.PropertyName.Equals("Input4State") AndAlso _fx.Input4State = Stagehand.SwitchState.Activated Then
                                WaitingForInput = False
                                Execute()
                            End If
                    End Select
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clearing _active first makes any late Execute log a warning. All four subscriptions made
        ''' at construction are removed, so the cues, the Fx and the shared instance stop calling
        ''' this link.
        ''' </summary>
        Public Overrides Sub Deactivate()
            _active = False
            If _fx IsNot Nothing Then
                RemoveHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
            End If
            RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
            RemoveHandler _parentCue.PropertyChanged, AddressOf ParentCuePropertyChanged
            RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
        End Sub

    End Class

End Namespace
