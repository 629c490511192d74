Imports Zenletix.SpikemarkCore.MotorStates
Imports Zenletix.SpikemarkCore.Stagehand

''' <summary>
''' The switches and fault inputs one motor reports in its status. Every change is passed to the
''' motor's current state first and then raised as PropertyChanged, so the state has already
''' reacted when listeners hear of it. A switch reads Unknown until the motor has reported it.
''' </summary>
Public Class Faults
    Inherits BaseComponent

    Public Delegate Function GetState() As IStateFaults

    ''' <summary>
    ''' The limit status code the stagehand reports: bit 0 is the forward limit and bit 1 the
    ''' reverse limit.
    ''' </summary>
    Public Enum LimitSwitches
        NoLimits = 0
        FwdLimit = 1
        RevLimit = 2
        FwdAndRevLimits = 3
    End Enum

    Protected ReadOnly _state As GetState

    Private _fwdLimitSwitch As SwitchState = SwitchState.Unknown
    Private _revLimitSwitch As SwitchState = SwitchState.Unknown
    Private _ultimateLimitSwitch As SwitchState = SwitchState.Unknown
    Private _xGrooveSwitch As SwitchState = SwitchState.Unknown
    Private _driveFault As SwitchState = SwitchState.Unknown
    Private _brakeFault As SwitchState = SwitchState.Unknown
    Private _externalFault As SwitchState = SwitchState.Unknown
    Private _fwdInterlock As SwitchState = SwitchState.Unknown
    Private _revInterlock As SwitchState = SwitchState.Unknown
    Private _allStopInterlock As SwitchState = SwitchState.Unknown
    Private _stagehandBusyFault As SwitchState = SwitchState.Unknown
    Private _slzAbort As SwitchState = SwitchState.Unknown
    Private _fwdLimOverriden As SwitchState = SwitchState.Unknown
    Private _revLimOverriden As SwitchState = SwitchState.Unknown
    Private _ultLimOverriden As SwitchState = SwitchState.Unknown
    Private _sensorLimOverriden As SwitchState = SwitchState.Unknown
    Private _eStop As Boolean = False

    Public Sub New(ByVal state As GetState)
        _state = state
    End Sub

    ''' <summary>
    ''' The stagehand whose faults these are, taken from its current state.
    ''' </summary>
    Public ReadOnly Property Stagehand As Stagehand
        Get
            Return _state.Invoke().Stagehand
        End Get
    End Property

    Public Overridable ReadOnly Property FwdLimitSwitch() As SwitchState
        Get
            Return _fwdLimitSwitch
        End Get
    End Property

    Public Overridable ReadOnly Property RevLimitSwitch() As SwitchState
        Get
            Return _revLimitSwitch
        End Get
    End Property

    Public Overridable Property UltimateLimitSwitch() As SwitchState
        Get
            Return _ultimateLimitSwitch
        End Get
        Set(ByVal value As SwitchState)
            If value <> _ultimateLimitSwitch Then
                _ultimateLimitSwitch = value
                _state.Invoke().UltimateLimitSwitchChanged()
                NotifyPropertyChanged("UltimateLimitSwitch")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raised as "xGrooveSwitch", the name GroupFaults listens for.
    ''' </summary>
    Public Overridable Property XGrooveSwitch() As SwitchState
        Get
            Return _xGrooveSwitch
        End Get
        Set(ByVal value As SwitchState)
            If value <> _xGrooveSwitch Then
                _xGrooveSwitch = value
                _state.Invoke().XGrooveSwitchChanged()
                NotifyPropertyChanged("xGrooveSwitch")
            End If
        End Set
    End Property

    Public Overridable Property DriveFault() As SwitchState
        Get
            Return _driveFault
        End Get
        Set(ByVal value As SwitchState)
            If value <> _driveFault Then
                _driveFault = value
                _state.Invoke().DriveFaultChanged()
                NotifyPropertyChanged("DriveFault")
            End If
        End Set
    End Property

    Public Overridable Property BrakeFault() As SwitchState
        Get
            Return _brakeFault
        End Get
        Set(ByVal value As SwitchState)
            If value <> _brakeFault Then
                _brakeFault = value
                _state.Invoke().BrakeFaultChanged()
                NotifyPropertyChanged("BrakeFault")
            End If
        End Set
    End Property

    Public Overridable Property ExternalFault() As SwitchState
        Get
            Return _externalFault
        End Get
        Set(ByVal value As SwitchState)
            If value <> _externalFault Then
                _externalFault = value
                _state.Invoke().ExternalFaultChanged()
                NotifyPropertyChanged("ExternalFault")
            End If
        End Set
    End Property

    Public Overridable Property FwdInterlock() As SwitchState
        Get
            Return _fwdInterlock
        End Get
        Set(ByVal value As SwitchState)
            If value <> _fwdInterlock Then
                _fwdInterlock = value
                _state.Invoke().FwdInterlockChanged()
                NotifyPropertyChanged("FwdInterlock")
            End If
        End Set
    End Property

    Public Overridable Property RevInterlock() As SwitchState
        Get
            Return _revInterlock
        End Get
        Set(ByVal value As SwitchState)
            If value <> _revInterlock Then
                _revInterlock = value
                _state.Invoke().RevInterlockChanged()
                NotifyPropertyChanged("RevInterlock")
            End If
        End Set
    End Property

    Public Overridable Property AllStopInterlock() As SwitchState
        Get
            Return _allStopInterlock
        End Get
        Set(ByVal value As SwitchState)
            If value <> _allStopInterlock Then
                _allStopInterlock = value
                _state.Invoke().AllStopInterlockChanged()
                NotifyPropertyChanged("AllStopInterlock")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set by the motor states, which decide what an emergency stop does. Only a change is
    ''' announced.
    ''' </summary>
    Public Overridable Property EStop() As Boolean
        Get
            Return _eStop
        End Get
        Set(ByVal value As Boolean)
            If value <> _eStop Then
                _eStop = value
                _state.Invoke().EStopChanged()
                NotifyPropertyChanged("EStop")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Activated while the stagehand is busy with its own menu and takes no commands.
    ''' </summary>
    Public Property StagehandBusyFault() As SwitchState
        Get
            Return _stagehandBusyFault
        End Get
        Set(ByVal value As SwitchState)
            If value <> _stagehandBusyFault Then
                _stagehandBusyFault = value
                _state.Invoke().StagehandBusyFaultChanged()
                NotifyPropertyChanged("StagehandBusyFault")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Activated when the stagehand aborted a move for entering a speed limited zone too fast.
    ''' </summary>
    Public Property SlzAbort() As SwitchState
        Get
            Return _slzAbort
        End Get
        Set(ByVal value As SwitchState)
            If value <> _slzAbort Then
                _slzAbort = value
                _state.Invoke().SlzAbortChanged()
                NotifyPropertyChanged("SlzAbort")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The override buttons on the stagehand. They only inform; no state reacts to them.
    ''' </summary>
    Public Property FwdLimOverriden() As SwitchState
        Get
            Return _fwdLimOverriden
        End Get
        Set(ByVal value As SwitchState)
            If value <> _fwdLimOverriden Then
                _fwdLimOverriden = value
                NotifyPropertyChanged("FwdLimOverriden")
            End If
        End Set
    End Property

    Public Property RevLimOverriden() As SwitchState
        Get
            Return _revLimOverriden
        End Get
        Set(ByVal value As SwitchState)
            If value <> _revLimOverriden Then
                _revLimOverriden = value
                NotifyPropertyChanged("RevLimOverriden")
            End If
        End Set
    End Property

    Public Property UltLimOverriden() As SwitchState
        Get
            Return _ultLimOverriden
        End Get
        Set(ByVal value As SwitchState)
            If value <> _ultLimOverriden Then
                _ultLimOverriden = value
                NotifyPropertyChanged("UltLimOverriden")
            End If
        End Set
    End Property

    Public Property SensorLimOverriden() As SwitchState
        Get
            Return _sensorLimOverriden
        End Get
        Set(ByVal value As SwitchState)
            If value <> _sensorLimOverriden Then
                _sensorLimOverriden = value
                NotifyPropertyChanged("SensorLimOverriden")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes the combined limit code. For example, 1 activates the forward limit and clears the
    ''' reverse one.
    ''' </summary>
    Public Overridable Sub SetLimitSwitchStatus(ByVal value As LimitSwitches)
        SetLimitSwitchStatusFromSeparateLimits(If((value And LimitSwitches.FwdLimit) <> 0, SwitchState.Activated, SwitchState.Clear),
                                               If((value And LimitSwitches.RevLimit) <> 0, SwitchState.Activated, SwitchState.Clear))
    End Sub

    ''' <summary>
    ''' Both switches are stored before the state hears of the change, so it sees the pair as
    ''' reported. The state is told once even when both changed.
    ''' </summary>
    Public Overridable Sub SetLimitSwitchStatusFromSeparateLimits(ByVal fwdLim As SwitchState, ByVal revLim As SwitchState)
        Dim fwdChanged As Boolean = fwdLim <> _fwdLimitSwitch
        Dim revChanged As Boolean = revLim <> _revLimitSwitch
        If Not fwdChanged AndAlso Not revChanged Then Return
        _fwdLimitSwitch = fwdLim
        _revLimitSwitch = revLim
        _state.Invoke().LimitSwitchesChanged()
        If fwdChanged Then NotifyPropertyChanged("FwdLimitSwitch")
        If revChanged Then NotifyPropertyChanged("RevLimitSwitch")
    End Sub

    ''' <summary>
    ''' Either ultimate limit activates the single ultimate switch; an unknown one leaves it
    ''' unknown unless the other is activated.
    ''' </summary>
    Public Overridable Sub SetUltimateLimitFromUltimateLimits(ByVal fwdLimit As SwitchState, ByVal revLimit As SwitchState)
        If fwdLimit = SwitchState.Activated OrElse revLimit = SwitchState.Activated Then
            UltimateLimitSwitch = SwitchState.Activated
        ElseIf fwdLimit = SwitchState.Unknown OrElse revLimit = SwitchState.Unknown Then
            UltimateLimitSwitch = SwitchState.Unknown
        Else
            UltimateLimitSwitch = SwitchState.Clear
        End If
    End Sub

    ''' <summary>
    ''' Used when the link is lost: nothing is known about the switches any more. The emergency
    ''' stop flag is left as it is, since the states own it.
    ''' </summary>
    Public Overridable Sub SetToUnknown()
        SetLimitSwitchStatusFromSeparateLimits(SwitchState.Unknown, SwitchState.Unknown)
        UltimateLimitSwitch = SwitchState.Unknown
        XGrooveSwitch = SwitchState.Unknown
        DriveFault = SwitchState.Unknown
        BrakeFault = SwitchState.Unknown
        ExternalFault = SwitchState.Unknown
        FwdInterlock = SwitchState.Unknown
        RevInterlock = SwitchState.Unknown
        AllStopInterlock = SwitchState.Unknown
        StagehandBusyFault = SwitchState.Unknown
        SlzAbort = SwitchState.Unknown
    End Sub

    Public Overrides Function ToString() As String
        Return "Faults"
    End Function

End Class
