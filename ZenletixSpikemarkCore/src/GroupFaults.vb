' Combines the fault state of the motors in a MotorGroup into one group-level fault object. Each
' getter reports Activated (or True for EStop) when any active motor's own Faults reports it, and
' Clear otherwise. The constructor subscribes to the group's Motors collection, so motors added
' later get their fault PropertyChanged wired to HandleChildFaultsChanged, and removed motors get
' unwired. That handler calls the matching notifier on the shared state's Invoke and then raises
' PropertyChanged under the same name, so listeners re-read the combined value. Setters and
' limit-switch setters ignore their input, while SetToUnknown is passed down to the motors.
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore.Stagehand

''' <summary>
''' Collection of faults across all stagehands within a group.
''' For most faults, if any stagehand has the fault, then the group will
''' also be faulted.
''' </summary>
''' <remarks></remarks>
Public Class GroupFaults
    Inherits Faults

    ''' <summary>
    ''' The group whose ActiveMotors every getter reads and whose Motors collection decides which
    ''' child fault objects are subscribed.
    ''' </summary>
    Private ReadOnly _group As MotorGroup

    ''' <summary>
    ''' The state argument goes to the base constructor; the change handler reaches it later through
    ''' _state.
    ''' </summary>
    Public Sub New(ByVal group As MotorGroup, ByVal state As GetState)
        MyBase.New(state)
        _group = group

        ' Subscriptions change only through later collection notifications, which
        ' HandleMotorsCollectionChanged turns into per-motor fault handlers.
        AddHandler _group.Motors.CollectionChanged, AddressOf HandleMotorsCollectionChanged
    End Sub


    Public Overrides ReadOnly Property FwdLimitSwitch() As SwitchState
        Get
            ' Example: with three active motors where only the second reports Activated, Any stops
            ' at the second and the group reads Activated; with no active motors Any is False and
            ' the result is Clear. Only ActiveMotors count, so a motor outside that set does not
            ' affect the result.
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.FwdLimitSwitch = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
    End Property

    Public Overrides ReadOnly Property RevLimitSwitch() As SwitchState
        Get
            ' Same any-of rule as the forward limit, applied to each active motor's reverse limit.
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.RevLimitSwitch = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
    End Property

    ''' <summary>
    ''' Writable to match the base property, but the setter discards the value, so reading always
    ''' recomputes from the active motors.
    ''' </summary>
    Public Overrides Property UltimateLimitSwitch() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.UltimateLimitSwitch = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property XGrooveSwitch() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.XGrooveSwitch = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    ''' <summary>
    ''' Drive faults follow the same any-of rule; assigning a value has no effect.
    ''' </summary>
    Public Overrides Property DriveFault() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.DriveFault = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property BrakeFault() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.BrakeFault = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property ExternalFault() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.ExternalFault = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property FwdInterlock() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.FwdInterlock = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property RevInterlock() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.RevInterlock = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property AllStopInterlock() As SwitchState
        Get
            If _group.ActiveMotors.Any(Function(motor) motor.Faults.AllStopInterlock = SwitchState.Activated) Then
                Return SwitchState.Activated
            End If

            Return SwitchState.Clear
        End Get
        Set(ByVal value As SwitchState)
        End Set
    End Property

    Public Overrides Property EStop() As Boolean
        Get
            ' Boolean rather than SwitchState: True as soon as one active motor reports EStop,
            ' False when none do or the group has no active motors.
            Return _group.ActiveMotors.Any(Function(motor) motor.Faults.EStop)
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Fixed label, independent of the group or its current faults.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Group Faults"
    End Function

    ''' <summary>
    ''' Group limit states are derived only from child motors, so direct limit updates are ignored
    ''' here and in the two overloads below.
    ''' </summary>
    Public Overrides Sub SetLimitSwitchStatus(ByVal value As Faults.LimitSwitches)
        'no-op
    End Sub

    Public Overrides Sub SetLimitSwitchStatusFromSeparateLimits(ByVal fwdLim As SwitchState, ByVal revLim As SwitchState)
        'no-op
    End Sub

    Public Overrides Sub SetUltimateLimitFromUltimateLimits(ByVal fwdLimit As SwitchState, ByVal revLimit As SwitchState)
        'no-op
    End Sub

    ''' <summary>
    ''' Unlike the getters, this walks every motor in Motors, not just ActiveMotors, so inactive
    ''' motors are reset too; any change events from subscribed motors flow back through
    ''' HandleChildFaultsChanged.
    ''' </summary>
    Public Overrides Sub SetToUnknown()
        For Each motor As Motor In _group.Motors
            motor.Faults.SetToUnknown()
        Next
    End Sub

    ''' <summary>
    ''' Update group faults when any child faults change
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HandleChildFaultsChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'Invoke property changed on the state faults object as well
        If e.PropertyName = "FwdLimitSwitch" Then
            ' The state notifier runs before this object's own PropertyChanged. Forward and
            ' reverse limit changes share the single LimitSwitchesChanged notifier.
            _state.Invoke.LimitSwitchesChanged()
            NotifyPropertyChanged("FwdLimitSwitch")
        End If

        If e.PropertyName = "RevLimitSwitch" Then
            _state.Invoke.LimitSwitchesChanged()
            NotifyPropertyChanged("RevLimitSwitch")
        End If

        If e.PropertyName = "UltimateLimitSwitch" Then
            ' Each fault name maps to its own notifier on the state; only the two limit switches
            ' share one.
            _state.Invoke.UltimateLimitSwitchChanged()
            NotifyPropertyChanged("UltimateLimitSwitch")
        End If

        If e.PropertyName = "xGrooveSwitch" Then
            _state.Invoke.XGrooveSwitchChanged()
            NotifyPropertyChanged("xGrooveSwitch")
        End If

        If e.PropertyName = "DriveFault" Then
            _state.Invoke.DriveFaultChanged()
            NotifyPropertyChanged("DriveFault")
        End If

        If e.PropertyName = "BrakeFault" Then
            _state.Invoke.BrakeFaultChanged()
            NotifyPropertyChanged("BrakeFault")
        End If

        If e.PropertyName = "ExternalFault" Then
            _state.Invoke.ExternalFaultChanged()
            NotifyPropertyChanged("ExternalFault")
        End If

        If e.PropertyName = "FwdInterlock" Then
            _state.Invoke.FwdInterlockChanged()
            NotifyPropertyChanged("FwdInterlock")
        End If

        If e.PropertyName = "RevInterlock" Then
            _state.Invoke.RevInterlockChanged()
            NotifyPropertyChanged("RevInterlock")
        End If

        If e.PropertyName = "AllStopInterlock" Then
            _state.Invoke.AllStopInterlockChanged()
            NotifyPropertyChanged("AllStopInterlock")
        End If

        If e.PropertyName = "EStop" Then
            ' A child EStop change is forwarded even if the group value stays the same, for
            ' example when another active motor still reports EStop.
            _state.Invoke.EStopChanged()
            NotifyPropertyChanged("EStop")
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove actions change subscriptions. On Add each new motor's Faults gets the
    ''' handler; on Remove the same delegate is detached, so removed motors stop raising group
    ''' notifications.
    ''' </summary>
    Private Sub HandleMotorsCollectionChanged(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Add Then
            ' Each entry of NewItems is cast to Motor by the loop variable's declared type.
            For Each item As Motor In e.NewItems
                AddHandler item.Faults.PropertyChanged, AddressOf HandleChildFaultsChanged
            Next
        End If

        If e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each item As Motor In e.OldItems
                RemoveHandler item.Faults.PropertyChanged, AddressOf HandleChildFaultsChanged
            Next
        End If
    End Sub

End Class
