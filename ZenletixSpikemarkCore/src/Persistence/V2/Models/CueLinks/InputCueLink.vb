' Links a parent cue to a child cue through one input of an Fx. The link arms when the parent
' starts running. When the chosen input (1 to 4) switches to Activated, it disarms and calls
' Execute. Arming is held in WaitingForInput, which also sets LinkStatus to Loaded or Idle.
' PropertyChanged handlers on the watched Fx, the parent cue and the shared global link switch
' drive it. Each of these can disarm it: a parent fault, an Fx Fault or EStop state, or links
' being globally disabled. Deactivate detaches all three.
Imports System.ComponentModel
Imports ZENLETIX.Logging

Namespace Persistence.V2.Models.CueLinks
Public Class InputCueLink
    Inherits BaseCueLink

#Region "Properties"

    Private _fx As Fx
    ''' <summary>
    ''' Kept in 1 to 4 by the Input setter; while it is still 0, no Case in FxPropertyChanged
    ''' matches, so the link never fires.
    ''' </summary>
    Private _inputNumber As Integer
    Private _waitingForInput As Boolean = False

#End Region

#Region "Constructors"

    Public Sub New(parentOldCue As OldCue, childOldCue As OldCue, fxToWatch As Fx)
        MyBase.New(parentOldCue, childOldCue)
        _fx = fxToWatch
        If _fx IsNot Nothing Then
            AddHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
        End If
        AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
        AddHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
    End Sub

    Private Sub GlobalLinkChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a global disable matters here; re-enabling does not re-arm the link, which waits
        ' for the parent's next running status.
        If e.PropertyName = "AllLinksEnabled" Then
            If _allLinksEnabled = False Then
                WaitingForInput = False
            End If
        End If
    End Sub

#End Region

#Region "Modifiers"

    Overrides Property ParentOldCue As OldCue
        Get
            Return MyBase.ParentOldCue
        End Get
        Set(value As OldCue)
            ' A link from a cue to itself is rejected before anything changes.
            If value Is _childOldCue Then
                Throw New Exception("Parent cue and child cue cannot be the same.")
            End If
            If value IsNot Me._parentOldCue Then
                ' The handler moves from the old parent to the new one, so status changes of the
                ' old parent no longer arm this link.
                If _parentOldCue IsNot Nothing Then
                    RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                End If
                _parentOldCue = value
                AddHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
                NotifyPropertyChanged("ParentCue")
                IsDirty = True
            End If
        End Set
    End Property

    Private Sub ParentCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("Status") Then
            ' Running arms the link and a fault disarms it. Other statuses, such as complete,
            ' leave it armed, so an input after the parent finishes can still fire.
            If _parentOldCue.Status = MovementStateEnum.running Then
                WaitingForInput = True
            ElseIf _parentOldCue.Status = MovementStateEnum.faulted Then
                WaitingForInput = False
            End If
        End If
    End Sub

    Property FxToWatch As Fx
        Get
            Return _fx
        End Get
        Set(value As Fx)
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

    Property WaitingForInput As Boolean
        Get
            Return _waitingForInput
        End Get
        Protected Set(value As Boolean)
            ' Only real changes update LinkStatus and notify, so repeated arm or disarm calls are
            ' silent.
            If value <> _waitingForInput Then
                _waitingForInput = value
                If _waitingForInput Then LinkStatus = CueLinkStatus.Loaded Else LinkStatus = CueLinkStatus.Idle
                NotifyPropertyChanged("WaitingForInput")
            End If
        End Set
    End Property

    Property Input As Integer
        Get
            Return _inputNumber
        End Get
        Set(value As Integer)
            If value <> _inputNumber Then
                ' Clamped to 1..4: setting 7 stores 4, and setting 0 or -2 stores 1.
                _inputNumber = Math.Min(value, 4)
                _inputNumber = Math.Max(_inputNumber, 1)
                NotifyPropertyChanged("Input")
                IsDirty = True
            End If
        End Set
    End Property

#End Region

#Region "Accessors"

    Overrides ReadOnly Property LinkType As CueLinkType
        Get
            Return CueLinkType.input
        End Get
    End Property

#End Region

#Region "Events"

    Private Sub FxPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("FxState") Then
            ' A Fault or EStop state disarms the link before the trigger checks below, so that
            ' same event cannot fire it.
            If _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.Fault) Or _fx.FxState Is _fx.states(FxStates.FxState.FxStateEnum.EStop) Then
                'fx has exited input waiting state
                WaitingForInput = False
            End If
        End If
        If AllLinksEnabled AndAlso WaitingForInput Then 'our test works since other applications can enable or disable links.
            ' Acts only when the recorded run id differs from the parent's current RunId.
            If _parentCueRunId <> _parentOldCue.RunId Then 'if we just ran our parent; 
                ' A child that is already faulted, loaded, partially loaded or running is left
                ' alone, and the input is only logged.
                If ChildOldCue.Status = MovementStateEnum.faulted Or ChildOldCue.Status = MovementStateEnum.loaded Or ChildOldCue.Status = MovementStateEnum.partiallyLoaded Or ChildOldCue.Status = MovementStateEnum.running Then
                    ActivityLog.LogInfo(Me, "Link did not load child cue, because child cue was already loaded, running, or faulted.")
                ElseIf ParentOldCue.Status <> MovementStateEnum.running And ParentOldCue.Status <> MovementStateEnum.complete And ParentOldCue.Status <> MovementStateEnum.unloaded Then
                    ActivityLog.LogInfo(Me, $"Link did not load child cue because parent cue was not running, complete, or unloaded. Instead status is {ParentOldCue.Status}")
                Else
                    ' Only the change event naming the selected input counts. For example, with
                    ' Input = 2, an Input1State change does nothing, and so does Input2State
                    ' changing to any state other than Activated.
                    Select Case _inputNumber
                        Case 1
                            If e.PropertyName.Equals("Input1State") AndAlso _fx.Input1State = Stagehand.SwitchState.Activated Then
                                ' Disarming before Execute means an Fx event raised during
                                ' execution finds WaitingForInput False and cannot fire the link
                                ' again.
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
        End If
    End Sub

    Overrides Sub Deactivate()
        ' CueLinkCollection calls this when the link is removed or the collection is cleared; it
        ' unhooks every source so none of them keeps driving or referencing this link.
        _active = False
        If _fx IsNot Nothing Then
            RemoveHandler _fx.PropertyChanged, AddressOf FxPropertyChanged
        End If
        If _parentOldCue IsNot Nothing Then
            RemoveHandler _parentOldCue.PropertyChanged, AddressOf ParentCuePropertyChanged
        End If
        RemoveHandler SharedGlobalCueLink.Instance.PropertyChanged, AddressOf GlobalLinkChanged
        RemoveHandler _childOldCue.PropertyChanged, AddressOf Me.ChildCuePropertyChanged
    End Sub

#End Region

End Class
End Namespace
