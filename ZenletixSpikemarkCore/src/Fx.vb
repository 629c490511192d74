' Models a device with four switch inputs and four switch outputs that is reached over a network
' connection. Text responses are split on commas and sent by their first field through a handler
' table to parse methods. Those methods write the bit-mapped Inputs and Outputs values, which set
' each per-channel state and fire the actions attached to an input when it turns on or off.
' Mode-dependent behaviour is handed to one of a fixed set of state objects built in the
' constructor, which receives network, E-Stop, output and movement events. Edits to names, action
' lists, the actions themselves or the poller mark the object dirty.
#Region " Imports "

Imports ZENLETIX.Logging
Imports Zenletix.SpikemarkCore.FxStates
Imports System.Collections.ObjectModel
Imports Zenletix.SpikemarkCore.FxActions
Imports Zenletix.SpikemarkCore.StagehandHardware

#End Region

Public Class Fx

    Inherits Stagehand

    ''' <summary>
    ''' Holds one state object per enum value, filled once in the constructor. FxState is compared
    ''' against these exact instances by reference, as in Active and IsInactive, so replacing an
    ''' entry would make those checks fail.
    ''' </summary>
    Public states As New Dictionary(Of FxState.FxStateEnum, FxState)
    Private _pollingQueue As Queue
    ''' <summary>
    ''' Keyed by the first comma-separated field of a response. It is filled by InitResponseHandlers
    ''' and read only by ParseNetworkResponse.
    ''' </summary>
    Private _responseHandlers As Dictionary(Of String, ResponseHandler)
    ''' <summary>
    ''' Holds the actions fired when input 1 changes. The Add methods check Contains, so each list
    ''' holds an action at most once, but one action may sit in several lists.
    ''' </summary>
    Private _input1Actions As New ObservableCollection(Of IFXAction)
    Private _input2Actions As New ObservableCollection(Of IFXAction)
    Private _input3Actions As New ObservableCollection(Of IFXAction)
    Private _input4Actions As New ObservableCollection(Of IFXAction)
    Private _active As Boolean
    ''' <summary>
    ''' A value of -1 means the bits are not known. SetOutputValues and SetInputValues turn it into
    ''' Unknown on every channel, and SetStatusToUnknown writes it back when the connection drops.
    ''' </summary>
    Private _outputs As Integer = -1
    Private _inputs As Integer = -1
    Private _input1 As SwitchState = SwitchState.Unknown
    Private _input2 As SwitchState = SwitchState.Unknown
    Private _input3 As SwitchState = SwitchState.Unknown
    Private _input4 As SwitchState = SwitchState.Unknown
    Private _output1 As SwitchState = SwitchState.Unknown
    Private _output2 As SwitchState = SwitchState.Unknown
    Private _output3 As SwitchState = SwitchState.Unknown
    Private _output4 As SwitchState = SwitchState.Unknown
    ''' <summary>
    ''' Holds the last E-Stop condition passed to the state object. Keeping it means EStopChanged is
    ''' called only when the condition flips, not for every repeated "E-Stop" response.
    ''' </summary>
    Private _estop As Boolean = False
    Private _fxState As FxState
    Private _input1Name As String = "Input1"
    Private _input2Name As String = "Input2"
    Private _input3Name As String = "Input3"
    Private _input4Name As String = "Input4"
    Private _output1Name As String = "Output1"
    Private _output2Name As String = "Output2"
    Private _output3Name As String = "Output3"
    Private _output4Name As String = "Output4"

    Private _output1Active As Boolean = True
    Private _output2Active As Boolean = True
    Private _output3Active As Boolean = True
    Private _output4Active As Boolean = True
    Private _ConnectionPoller As ConnectionPoller

    Public Sub New(ByVal id As Guid)
        ' The id is stored only after the whole constructor chain has run, so it replaces whatever
        ' _guid those constructors left behind.
        Me.New()
        _guid = id
    End Sub

    Public Sub New()
        Me.New("FX")
    End Sub

    Public Sub New(ByVal fxName As String)
        ' A new Connection is created when the caller supplies none.
        Me.New(fxName, New Connection)
    End Sub

    Public Sub New(ByVal fxName As String, ByVal newConnection As IConnection)

        MyBase.New(fxName, newConnection)

        PollingQue = New Queue

        ' The states must exist before the current state is read from states further down. The
        ' handler table is filled here, before any response can reach ParseNetworkResponse.
        InitFXStates()
        InitResponseHandlers()
        ' The hardware info is assigned before the poller is built, so the polling delegate
        ' already has an object to read opcodes from.
        pk = New FxHardwareVersionUnknownInfo(Me)

        ' The poller gets a delegate rather than a fixed list. Each call reads the opcodes from
        ' the hardware info current at that moment, including after HardwareInfo is replaced.
        ConnectionPoller = New ConnectionPoller(newConnection, AddressOf GetPollingRequests)

        AddHandler ConnectionPoller.PropertyChanged, AddressOf HandleConnectionPollerPropertyChanged

        ' The object starts Disconnected. OnNetworkStateChanged moves it on by telling this state
        ' NetworkConnected.
        _fxState = states(FxState.FxStateEnum.Disconnected)

        ' All four lists share one handler, so any add, remove, replace or clear on any input
        ' marks the device dirty.
        AddHandler _input1Actions.CollectionChanged, AddressOf InputActionsCollectionChanged
        AddHandler _input2Actions.CollectionChanged, AddressOf InputActionsCollectionChanged
        AddHandler _input3Actions.CollectionChanged, AddressOf InputActionsCollectionChanged
        AddHandler _input4Actions.CollectionChanged, AddressOf InputActionsCollectionChanged

    End Sub

    Public Overrides ReadOnly Property StagehandType As StagehandTypes
        Get
            Return StagehandTypes.Fx
        End Get
    End Property

    Public Property ConnectionPoller As ConnectionPoller
        Get
            Return _ConnectionPoller
        End Get
        Set(ByVal value As ConnectionPoller)
            _ConnectionPoller = value
        End Set
    End Property

    Public Overrides Property HardwareInfo As StagehandHardwareInfo
        Get
            Return pk
        End Get
        Set(ByVal value As StagehandHardwareInfo)
            ' Compared by reference, so a change is announced only when a different object is
            ' assigned.
            If value IsNot pk Then
                pk = value
                NotifyPropertyChanged("HardwareInfo")
            End If
        End Set
    End Property

    Public ReadOnly Property IsInactive As Boolean
        Get
            Return (Me.FxState Is states(FxState.FxStateEnum.Inactive))
        End Get
    End Property

    Private Sub InputActionsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Me.IsDirty = True
        ' Replace appears in both branches, so the new item is subscribed and the old one
        ' unsubscribed. An action placed on two inputs is subscribed once per list. Removing it
        ' from one list drops one subscription and leaves the other in place.
        If e.Action = Specialized.NotifyCollectionChangedAction.Add OrElse e.Action = Specialized.NotifyCollectionChangedAction.Replace Then
            For Each cmp In e.NewItems
                Dim pc As PersistableComponent = TryCast(cmp, PersistableComponent)
                If pc IsNot Nothing Then
                    AddHandler pc.IsDirtyChanged, AddressOf InputActionIsDirtyChanged
                End If
            Next
        End If
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove OrElse e.Action = Specialized.NotifyCollectionChangedAction.Replace Then
            For Each cmp In e.OldItems
                Dim pc As PersistableComponent = TryCast(cmp, PersistableComponent)
                If pc IsNot Nothing Then
                    RemoveHandler pc.IsDirtyChanged, AddressOf InputActionIsDirtyChanged
                End If
            Next
        End If
    End Sub

    Private Sub InputActionIsDirtyChanged(ByVal sender As IPersistable)
        ' A cleared list reports no old items, so an action that is no longer on any input is
        ' unsubscribed here instead.
        Dim action As IFXAction = TryCast(sender, IFXAction)
        If action Is Nothing OrElse Not (_input1Actions.Contains(action) OrElse _input2Actions.Contains(action) OrElse _input3Actions.Contains(action) OrElse _input4Actions.Contains(action)) Then
            Dim pc As PersistableComponent = TryCast(sender, PersistableComponent)
            If pc IsNot Nothing Then
                RemoveHandler pc.IsDirtyChanged, AddressOf InputActionIsDirtyChanged
            End If
            Return
        End If
        ' Only a report that the action became dirty is passed up. An action becoming clean never
        ' clears the device's own IsDirty.
        If sender.IsDirty Then
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Copies the name, auto-reconnect setting and the eight channel names; a source that is not an
    ''' Fx leaves this object unchanged. Actions, output-enable flags and switch states are not
    ''' copied. For example, copying "Rig A" without its address gives "Rig A - Copy" and keeps this
    ''' object's own address; with copyIpAddress the name is taken as is and the address is copied
    ''' too.
    ''' </summary>
    Public Overrides Sub CopyFrom(ByVal stagehandToCopy As Stagehand, Optional ByVal copyIpAddress As Boolean = False)
        If TypeOf stagehandToCopy Is Fx Then
            Dim fxToCopy As Fx = DirectCast(stagehandToCopy, Fx)
            Me.Name = fxToCopy.Name
            If copyIpAddress = False Then
                Me.Name = String.Format("{0} - Copy", Me.Name)
            End If
            Me.Connection.IsAutoReconnect = fxToCopy.Connection.IsAutoReconnect
            If copyIpAddress Then
                Me.Connection.Address = fxToCopy.Connection.Address
            End If
            Me.Input1Name = fxToCopy.Input1Name
            Me.Input2Name = fxToCopy.Input2Name
            Me.Input3Name = fxToCopy.Input3Name
            Me.Input4Name = fxToCopy.Input4Name
            Me.Output1Name = fxToCopy.Output1Name
            Me.Output2Name = fxToCopy.Output2Name
            Me.Output3Name = fxToCopy.Output3Name
            Me.Output4Name = fxToCopy.Output4Name
        End If
    End Sub

    Public Sub AddInputAction(ByVal inputNumber As Integer, ByVal newAction As IFXAction)
        ' The range is checked before dispatch, so 0 or 5 throws IndexOutOfRangeException and the
        ' Select below always matches a case.
        If inputNumber < 1 OrElse inputNumber > 4 Then
            Throw New IndexOutOfRangeException()
        End If
        Select Case inputNumber
            Case 1
                AddInput1Action(newAction)
            Case 2
                AddInput2Action(newAction)
            Case 3
                AddInput3Action(newAction)
            Case 4
                AddInput4Action(newAction)
        End Select
    End Sub

    Public Sub AddInput1Action(ByVal newAction As IFXAction)
        ' A duplicate is ignored silently. Add raises CollectionChanged, which subscribes the
        ' action's dirty tracking and marks the device dirty.
        If Not _input1Actions.Contains(newAction) Then
            _input1Actions.Add(newAction)
        End If
    End Sub

    Public Sub AddInput2Action(ByVal newAction As IFXAction)
        If Not _input2Actions.Contains(newAction) Then
            _input2Actions.Add(newAction)
        End If
    End Sub

    Public Sub AddInput3Action(ByVal newAction As IFXAction)
        If Not _input3Actions.Contains(newAction) Then
            _input3Actions.Add(newAction)
        End If
    End Sub

    Public Sub AddInput4Action(ByVal newAction As IFXAction)
        If Not _input4Actions.Contains(newAction) Then
            _input4Actions.Add(newAction)
        End If
    End Sub

    ''' <summary>
    ''' Clears the action from every input list; a list that doesn't hold it is left alone.
    ''' </summary>
    Public Sub RemoveInputAction(ByVal oldAction As IFXAction)
        RemoveInput1Action(oldAction)
        RemoveInput2Action(oldAction)
        RemoveInput3Action(oldAction)
        RemoveInput4Action(oldAction)
    End Sub


    Public Sub RemoveInputAction(ByVal inputNumber As Integer, ByVal oldAction As IFXAction)
        If inputNumber < 1 OrElse inputNumber > 4 Then
            Throw New IndexOutOfRangeException()
        End If
        Select Case inputNumber
            Case 1
                RemoveInput1Action(oldAction)
            Case 2
                RemoveInput2Action(oldAction)
            Case 3
                RemoveInput3Action(oldAction)
            Case 4
                RemoveInput4Action(oldAction)
        End Select
    End Sub

    Public Sub RemoveInput1Action(ByVal oldAction As IFXAction)
        If _input1Actions.Contains(oldAction) Then
            ' Remove raises CollectionChanged with the action as the old item, which drops this
            ' list's dirty-tracking subscription.
            _input1Actions.Remove(oldAction)
        End If
    End Sub

    Public Sub RemoveInput2Action(ByVal oldAction As IFXAction)
        If _input2Actions.Contains(oldAction) Then
            _input2Actions.Remove(oldAction)
        End If
    End Sub

    Public Sub RemoveInput3Action(ByVal oldAction As IFXAction)
        If _input3Actions.Contains(oldAction) Then
            _input3Actions.Remove(oldAction)
        End If
    End Sub

    Public Sub RemoveInput4Action(ByVal oldAction As IFXAction)
        If _input4Actions.Contains(oldAction) Then
            _input4Actions.Remove(oldAction)
        End If
    End Sub

    Public Property PollingQue As Queue
        Get
            Return _pollingQueue
        End Get
        Set(ByVal value As Queue)
            _pollingQueue = value
        End Set
    End Property

    ''' <summary>
    ''' Active means any state other than Inactive, including Disconnected and Fault.
    ''' </summary>
    Public Overrides Property Active As Boolean
        Get
            Return Not (Me.FxState Is states(FxState.FxStateEnum.Inactive))
        End Get
        Set(ByVal value As Boolean)
            ' The setter only asks the current state object to change. "Active" is announced after
            ' that request whether or not the state actually moved.
            If value <> Not (Me.FxState Is states(FxState.FxStateEnum.Inactive)) Then
                If value Then
                    Me.FxState.SetActive()
                Else
                    Me.FxState.SetInactive()
                End If
                NotifyPropertyChanged("Active")
            End If
        End Set
    End Property

    Public Property Input1Name As String
        Get
            Return _input1Name
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them is
            ' not a change. A real change notifies and marks the device dirty, which also happens
            ' when CopyFrom writes a differing name.
            If value <> _input1Name Then
                _input1Name = value
                NotifyPropertyChanged("Input1Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Input2Name As String
        Get
            Return _input2Name
        End Get
        Set(ByVal value As String)
            If value <> _input2Name Then
                _input2Name = value
                NotifyPropertyChanged("Input2Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Input3Name As String
        Get
            Return _input3Name
        End Get
        Set(ByVal value As String)
            If value <> _input3Name Then
                _input3Name = value
                NotifyPropertyChanged("Input3Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Input4Name As String
        Get
            Return _input4Name
        End Get
        Set(ByVal value As String)
            If value <> _input4Name Then
                _input4Name = value
                NotifyPropertyChanged("Input4Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Output1Name As String
        Get
            Return _output1Name
        End Get
        Set(ByVal value As String)
            If value <> _output1Name Then
                _output1Name = value
                NotifyPropertyChanged("Output1Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Output2Name As String
        Get
            Return _output2Name
        End Get
        Set(ByVal value As String)
            If value <> _output2Name Then
                _output2Name = value
                NotifyPropertyChanged("Output2Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Output3Name As String
        Get
            Return _output3Name
        End Get
        Set(ByVal value As String)
            If value <> _output3Name Then
                _output3Name = value
                NotifyPropertyChanged("Output3Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Output4Name As String
        Get
            Return _output4Name
        End Get
        Set(ByVal value As String)
            If value <> _output4Name Then
                _output4Name = value
                NotifyPropertyChanged("Output4Name")
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the name properties, these raise no change notification and don't mark the device
    ''' dirty; a change only writes an activity-log entry.
    ''' </summary>
    Public Property Output1Active As Boolean
        Get
            Return _output1Active
        End Get
        Set(ByVal value As Boolean)
            If value <> _output1Active Then
                _output1Active = value
                ActivityLog.LogInfo(Me, String.Format("Output 1 enabled is {0}", _output1Active))
            End If
        End Set
    End Property

    Public Property Output2Active As Boolean
        Get
            Return _output2Active
        End Get
        Set(ByVal value As Boolean)
            If value <> _output2Active Then
                _output2Active = value
                ActivityLog.LogInfo(Me, String.Format("Output 2 enabled is {0}", _output2Active))
            End If
        End Set
    End Property

    Public Property Output3Active As Boolean
        Get
            Return _output3Active
        End Get
        Set(ByVal value As Boolean)
            If value <> _output3Active Then
                _output3Active = value
                ActivityLog.LogInfo(Me, String.Format("Output 3 enabled is {0}", _output3Active))
            End If
        End Set
    End Property

    Public Property Output4Active As Boolean
        Get
            Return _output4Active
        End Get
        Set(ByVal value As Boolean)
            If value <> _output4Active Then
                _output4Active = value
                ActivityLog.LogInfo(Me, String.Format("Output 4 enabled is {0}", _output4Active))
            End If
        End Set
    End Property

    Public Overridable Property Inputs As Integer
        Get
            Return Me._inputs
        End Get
        Protected Set(ByVal value As Integer)
            ' The bits are decoded into the four per-input states before "Inputs" is announced.
            ' Listeners to Inputs therefore see the per-input values already updated.
            If value <> Me._inputs Then
                Me._inputs = value
                SetInputValues(Me._inputs)
                NotifyPropertyChanged("Inputs")
            End If
        End Set
    End Property

    Public Overridable Property Input1State As SwitchState
        Get
            Return _input1
        End Get
        Protected Set(ByVal value As SwitchState)
            ' Actions run only on a change into Activated or Clear, and after the property
            ' notification. Clear to Activated runs InputActivated on each input-1 action.
            ' Activated to Unknown on a disconnect runs nothing. Unknown to Activated after
            ' reconnecting runs InputActivated again, even though the input never went clear.
            If value <> _input1 Then
                _input1 = value
                NotifyPropertyChanged("Input1State")
                If _input1 = SwitchState.Activated Then
                    RaiseInput1Activated()
                ElseIf _input1 = SwitchState.Clear Then
                    RaiseInput1Deactivated()
                End If
            End If
        End Set
    End Property

    Public Overridable Property Input2State As SwitchState
        Get
            Return _input2
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _input2 Then
                _input2 = value
                NotifyPropertyChanged("Input2State")
                If _input2 = SwitchState.Activated Then
                    RaiseInput2Activated()
                ElseIf _input2 = SwitchState.Clear Then
                    RaiseInput2Deactivated()
                End If
            End If
        End Set
    End Property

    Public Overridable Property Input3State As SwitchState
        Get
            Return _input3
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _input3 Then
                _input3 = value
                NotifyPropertyChanged("Input3State")
                If _input3 = SwitchState.Activated Then
                    RaiseInput3Activated()
                ElseIf _input3 = SwitchState.Clear Then
                    RaiseInput3Deactivated()
                End If
            End If
        End Set
    End Property

    Public Overridable Property Input4State As SwitchState
        Get
            Return _input4
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _input4 Then
                _input4 = value
                NotifyPropertyChanged("Input4State")
                If _input4 = SwitchState.Activated Then
                    RaiseInput4Activated()
                ElseIf _input4 = SwitchState.Clear Then
                    RaiseInput4Deactivated()
                End If
            End If
        End Set
    End Property

    ''' <summary>Fx outputs as a bit mapped integer.</summary>
    ''' <value>3 = output 1 and 2; 0 = no outputs active</value>
    Public Overridable Property Outputs As Integer
        Get
            Return Me._outputs
        End Get
        Protected Set(ByVal value As Integer)
            ' For example, 10 (binary 1010) sets outputs 2 and 4 Activated and outputs 1 and 3
            ' Clear. The per-output states are written before FxState.OutputsChanged, so the state
            ' object sees them already decoded.
            If value <> Me._outputs Then
                Me._outputs = value
                SetOutputValues(Me._outputs)
                Me.FxState.OutputsChanged()
                NotifyPropertyChanged("Outputs")
            End If
        End Set
    End Property

    Public Overridable Property Output1State As SwitchState
        Get
            Return _output1
        End Get
        Protected Set(ByVal value As SwitchState)
            ' Output states only notify; no actions are attached to outputs.
            If value <> _output1 Then
                _output1 = value
                NotifyPropertyChanged("Output1State")
            End If
        End Set
    End Property

    Public Overridable Property Output2State As SwitchState
        Get
            Return _output2
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _output2 Then
                _output2 = value
                NotifyPropertyChanged("Output2State")
            End If
        End Set
    End Property

    Public Overridable Property Output3State As SwitchState
        Get
            Return _output3
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _output3 Then
                _output3 = value
                NotifyPropertyChanged("Output3State")
            End If
        End Set
    End Property

    Public Overridable Property Output4State As SwitchState
        Get
            Return _output4
        End Get
        Protected Set(ByVal value As SwitchState)
            If value <> _output4 Then
                _output4 = value
                NotifyPropertyChanged("Output4State")
            End If
        End Set
    End Property

    Public Overridable Property FxState As FxState
        Get
            Return _fxState
        End Get
        Set(ByVal value As FxState)
            ' Compared by reference against the state instances held in states.
            If value IsNot _fxState Then
                _fxState = value
                NotifyPropertyChanged("FxState")
                ' The new state is already stored and announced, so an exception from logging is
                ' caught here and does not escape the setter.
                Try
                    ActivityLog.LogInfo(Me, String.Format("State changed: {0}", FxState.ToString))
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the live collection. Edits made through it get the same dirty tracking as the Add
    ''' methods but skip their duplicate check.
    ''' </summary>
    Public ReadOnly Property Input1Actions As ObservableCollection(Of IFXAction)
        Get
            Return _input1Actions
        End Get
    End Property

    Public ReadOnly Property Input2Actions As ObservableCollection(Of IFXAction)
        Get
            Return _input2Actions
        End Get
    End Property

    Public ReadOnly Property Input3Actions As ObservableCollection(Of IFXAction)
        Get
            Return _input3Actions
        End Get
    End Property

    Public ReadOnly Property Input4Actions As ObservableCollection(Of IFXAction)
        Get
            Return _input4Actions
        End Get
    End Property

    Public Overrides Property IsSimulating As Boolean
        Get
            Return MyBase.IsSimulating
        End Get
        Set(ByVal value As Boolean)
            ' The poller is repointed at Connection after the base setter runs, so it follows
            ' whatever connection object the base now holds.
            MyBase.IsSimulating = value
            ConnectionPoller.Connection = Connection
            If IsSimulating Then
                Dim sim As New Simulation.Stagehand.FX.FxSim
                ' DirectCast throws InvalidCastException if Connection is not a SimConnection at
                ' this point. Each assignment of True builds a fresh simulator and calls Connect
                ' again.
                DirectCast(Connection, Simulation.Connection.SimConnection).Simulator = sim
                Connection.Connect()
            End If
        End Set
    End Property

    ''' <summary>Returns currently handled polling opcodes.</summary>
    ''' <returns>Array of opcode strings</returns>
    Public Function GetPollingRequests() As String()
        Return pk.PollingOpcodes
    End Function

    ''' <summary>
    ''' This only starts the request through the current state, with outputNumber passed on
    ''' unchecked. Completion arrives later, when an ENABLE_OUTPUT response with status "0" reaches
    ''' EndEnableOutput.
    ''' </summary>
    Public Sub EnableOutput(ByVal outputNumber As Integer)
        FxState.BeginEnableOutput(outputNumber)
    End Sub

    Public Sub DisableOutput(ByVal outputNumber As Integer)
        FxState.BeginDisableOutput(outputNumber)
    End Sub

    ''' <summary>
    ''' Loading and unloading go to the current state object, so whether a movement is accepted
    ''' depends on that state.
    ''' </summary>
    Public Overrides Sub LoadMovement(ByVal move As Movements.Movement)
        _fxState.LoadMovement(move)
    End Sub

    Public Overrides Sub UnloadMovement(ByVal move As Movements.Movement)
        _fxState.UnLoadMovement(move)
    End Sub

    Public Overrides Sub RunMovement(ByVal move As Movements.Movement)
        ' The movement is compared by reference with CurrentMovement. Any other movement is only
        ' logged, and the state is not touched.
        If move Is CurrentMovement Then
            Me.FxState.RunMovement()
        Else
            ActivityLog.LogError(Me, "Tried to run a movement that wasn't loaded.")
        End If
    End Sub

    Public Overrides Sub SoftStop()
        Me.FxState.SoftStop()
    End Sub

    Public Overrides Function ToString() As String
        Return "FX: " & Me.Name
    End Function

    Public Sub RemoveInput1ActionsRelatedToStagehand(ByVal s As Stagehand)
        ' The loop walks a ToList snapshot because removing items while enumerating an
        ' ObservableCollection throws InvalidOperationException.
        For Each action In Input1Actions.ToList
            If IsActionRelatedToStagehand(action, s) Then
                RemoveInput1Action(action)
            End If
        Next
    End Sub

    Public Sub RemoveInput2ActionsRelatedToStagehand(ByVal s As Stagehand)
        For Each action In Input2Actions.ToList
            If IsActionRelatedToStagehand(action, s) Then
                RemoveInput2Action(action)
            End If
        Next
    End Sub

    Public Sub RemoveInput3ActionsRelatedToStagehand(ByVal s As Stagehand)
        For Each action In Input3Actions.ToList
            If IsActionRelatedToStagehand(action, s) Then
                RemoveInput3Action(action)
            End If
        Next
    End Sub

    Public Sub RemoveInput4ActionsRelatedToStagehand(ByVal s As Stagehand)
        For Each action In Input4Actions.ToList
            If IsActionRelatedToStagehand(action, s) Then
                RemoveInput4Action(action)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only AbstractStagehandFxAction instances can match, and only by reference to the given
    ''' stagehand. Other action types are never removed by the RemoveInputNActionsRelatedToStagehand
    ''' methods.
    ''' </summary>
    Private Function IsActionRelatedToStagehand(ByVal action As IFXAction, ByVal relatedStagehand As Stagehand) As Boolean
        If TypeOf action Is AbstractStagehandFxAction Then
            If DirectCast(action, AbstractStagehandFxAction).Stagehand Is relatedStagehand Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub InitPollingRequests()
    End Sub

    Private Sub InitResponseHandlers()
        ' Dictionary.Add throws ArgumentException on a repeated key, so the opcode constants must
        ' be distinct or construction fails.
        _responseHandlers = New Dictionary(Of String, ResponseHandler)
        With _responseHandlers
            .Add(FxOpcodes.DISABLE_OUTPUT, AddressOf ParseDisableOutputResponse)
            .Add(FxOpcodes.ENABLE_OUTPUT, AddressOf ParseEnableOutputResponse)
            .Add(FxOpcodes.READ_ALL_INPUTS, AddressOf ParseReadAllInputsResponse)
            .Add(FxOpcodes.READ_ALL_OUTPUTS, AddressOf ParseReadAllOutputResponse)
            .Add(FxOpcodes.READ_INPUT, AddressOf ParseReadInputResponse)
        End With
    End Sub

    Private Sub InitFXStates()
        ' Implement statemachine from drawing
        Me.states.Add(FxState.FxStateEnum.Disconnected, New Disconnected(Me))
        ' Each enum value is added once; a repeated value would make Add throw during
        ' construction.
        Me.states.Add(FxState.FxStateEnum.Idle, New Idle(Me))
        Me.states.Add(FxState.FxStateEnum.ManualOutput, New ManualOutput(Me))
        Me.states.Add(FxState.FxStateEnum.Complete, New Complete(Me))
        Me.states.Add(FxState.FxStateEnum.EStop, New EStopped(Me))
        Me.states.Add(FxState.FxStateEnum.Fault, New Faulted(Me))
        Me.states.Add(FxState.FxStateEnum.MovementLoaded, New MovementLoaded(Me))
        Me.states.Add(FxState.FxStateEnum.Running, New Running(Me))
        Me.states.Add(FxState.FxStateEnum.SoftStopping, New SoftStopping(Me))
        Me.states.Add(FxState.FxStateEnum.Inactive, New FXStates.Inactive(Me))
    End Sub

    Protected Overloads Overrides Sub OnNetworkStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Events from any other sender are ignored.
        If sender Is Connection Then
            Select Case e.PropertyName
                Case "Status"
                    ' Only a change of Status reaches the state object; Disconnected and Errors
                    ' take the same path.
                    Select Case Connection.Status
                        Case ConnectionState.Connected
                            _fxState.NetworkConnected()
                            ActivityLog.LogInfo(Me, "Established network connection.")
                        Case ConnectionState.Disconnected
                            _fxState.NetworkClosed()
                            ' The state is told the network closed before the values are reset.
                            ' Resetting Outputs then calls OutputsChanged on whichever state that
                            ' closure left current.
                            SetStatusToUnknown()
                            ActivityLog.LogInfo(Me, "Closed network connection.")
                        Case ConnectionState.Errors
                            _fxState.NetworkClosed()
                            SetStatusToUnknown()
                            ActivityLog.LogInfo(Me, "Network connection errors.")
                    End Select
            End Select
            ' This notification is raised for every property change of the connection, not only
            ' Status.
            NotifyPropertyChanged("StagehandConnectionStateChanged")
        End If
    End Sub

    Private Sub RaiseInput1Activated()
        ' The loop enumerates the live collection, so an action must not change the input-1 list
        ' from inside its callback.
        For Each action In Input1Actions
            action.InputActivated()
        Next
    End Sub

    Private Sub RaiseInput1Deactivated()
        For Each action In Input1Actions
            action.InputDeactivated()
        Next
    End Sub

    Private Sub RaiseInput2Activated()
        For Each action In Input2Actions
            action.InputActivated()
        Next
    End Sub

    Private Sub RaiseInput2Deactivated()
        For Each action In Input2Actions
            action.InputDeactivated()
        Next
    End Sub

    Private Sub RaiseInput3Activated()
        For Each action In Input3Actions
            action.InputActivated()
        Next
    End Sub

    Private Sub RaiseInput3Deactivated()
        For Each action In Input3Actions
            action.InputDeactivated()
        Next
    End Sub

    Private Sub RaiseInput4Activated()
        For Each action In Input4Actions
            action.InputActivated()
        Next
    End Sub

    Private Sub RaiseInput4Deactivated()
        For Each action In Input4Actions
            action.InputDeactivated()
        Next
    End Sub

    Private Sub SetStatusToUnknown()
        ' Outputs is reset first, then Inputs. Setting -1 makes every channel Unknown, and since
        ' Unknown is neither Activated nor Clear, no input actions fire.
        Me.Outputs = -1
        Me.Inputs = -1
    End Sub

    Protected Overloads Overrides Sub ParseNetworkResponse(ByVal sourceConnection As IConnection, ByVal response As String)
        ' The literal "E-Stop" is checked before any splitting, so it never reaches the handler
        ' table.
        If response = "E-Stop" Then
            If Not _estop Then
                _estop = True
                _fxState.EStopChanged(True)
            End If
        Else
            ' Any other response means the E-Stop has cleared; the state is told once and the
            ' response is still parsed below.
            If _estop AndAlso response <> "E-Stop" Then
                _estop = False
                _fxState.EStopChanged(False)
            End If
            ' For example, a response of "<opcode>,5" splits into two fields; the first selects
            ' the handler and the parsers read the second. An unknown first field raises
            ' KeyNotFoundException from the dictionary lookup. A response with no comma yields one
            ' field, and the parsers' read of index 1 throws IndexOutOfRangeException.
            Dim responseList() As String = response.Split(","c)
            _responseHandlers(responseList(0)).Invoke(responseList)
        End If
    End Sub

    Private Sub ParseReadAllInputsResponse(ByVal responseList() As String)
        ' Integer.Parse throws FormatException on a non-numeric field; a value of -1 is treated as
        ' unknown like the reset value.
        Me.Inputs = Integer.Parse(responseList(1))
    End Sub

    Private Sub ParseReadInputResponse(ByVal responseList() As String)
    End Sub

    Private Sub ParseEnableOutputResponse(ByVal responseList() As String)
        ' Only a second field of exactly "0" completes the pending enable; any other value is
        ' logged and the state is not told.
        If responseList(1).Equals("0") Then
            _fxState.EndEnableOutput()
        Else
            ActivityLog.LogError(Me, "Command error in EnableOutputResponse")
        End If
    End Sub

    Private Sub ParseDisableOutputResponse(ByVal responseList() As String)
        ' Only a second field of exactly "0" completes the pending disable; any other value is
        ' logged and the state is not told.
        If responseList(1).Equals("0") Then
            _fxState.EndDisableOutput()
        Else
            ActivityLog.LogError(Me, "Command error in DisableOutputResponse")
        End If
    End Sub


    Private Sub ParseReadAllOutputResponse(ByVal responseList() As String)
        Me.Outputs = Integer.Parse(responseList(1))
    End Sub

    Private Sub SetOutputValues(ByVal outputBits As Integer)
        ' -1 is the unknown value. Any other number is read bit by bit, and bits above 8 are
        ' ignored. For example, -2 sets outputs 2 to 4 Activated and output 1 Clear.
        If outputBits = -1 Then
            Me.Output1State = SwitchState.Unknown
            Me.Output2State = SwitchState.Unknown
            Me.Output3State = SwitchState.Unknown
            Me.Output4State = SwitchState.Unknown
        Else
            If ((outputBits And 1) <> 0) Then
                Me.Output1State = SwitchState.Activated
            Else
                Me.Output1State = SwitchState.Clear
            End If
            If ((outputBits And 2) <> 0) Then
                Me.Output2State = SwitchState.Activated
            Else
                Me.Output2State = SwitchState.Clear
            End If
            If ((outputBits And 4) <> 0) Then
                Me.Output3State = SwitchState.Activated
            Else
                Me.Output3State = SwitchState.Clear
            End If
            If ((outputBits And 8) <> 0) Then
                Me.Output4State = SwitchState.Activated
            Else
                Me.Output4State = SwitchState.Clear
            End If
        End If
    End Sub

    Protected Sub SetInputValues(ByVal inputBits As Integer)
        If inputBits = -1 Then
            Me.Input1State = SwitchState.Unknown
            Me.Input2State = SwitchState.Unknown
            Me.Input3State = SwitchState.Unknown
            Me.Input4State = SwitchState.Unknown
        Else
            ' Input 1 alone also needs inputBits > 0. VB converts True to -1 and False to 0. For
            ' 5: (5 > 0) gives -1, 1 And -1 gives 1, and 5 And 1 gives 1, so the input is
            ' Activated. For a negative value other than -1, the inner term is 0, so input 1 is
            ' Clear while inputs 2 to 4 are still decoded from their bits.
            If ((inputBits And (1 And (inputBits > 0))) <> 0) Then
                Me.Input1State = SwitchState.Activated
            Else
                Me.Input1State = SwitchState.Clear
            End If
            If ((inputBits And 2) <> 0) Then
                Me.Input2State = SwitchState.Activated
            Else
                Me.Input2State = SwitchState.Clear
            End If
            If ((inputBits And 4) <> 0) Then
                Me.Input3State = SwitchState.Activated
            Else
                Me.Input3State = SwitchState.Clear
            End If
            If ((inputBits And 8) <> 0) Then
                Me.Input4State = SwitchState.Activated
            Else
                Me.Input4State = SwitchState.Clear
            End If
        End If
    End Sub

    Private Sub HandleConnectionPollerPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsDirty" Then
            ' Dirtiness only flows from the poller to the device; this handler never clears
            ' IsDirty.
            If ConnectionPoller.IsDirty = True And Me.IsDirty = False Then
                Me.IsDirty = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches the signature of the Parse methods stored in the handler table, each of which
    ''' receives the full split response.
    ''' </summary>
    Private Delegate Sub ResponseHandler(ByVal responseList() As String)

End Class
