' Builds a restore cue from a map of stagehands to movements. The constructor copies each movement
' into a fresh backing object and wraps it in a matching movement view model. The UI then selects
' some of those view models, and the load command puts the selected movements that are not running
' into a new one-step cue, which it hands to the playback manager. Each selection change updates
' the IsEditing flags and recomputes MaxSpeed and the default speed, acceleration and deceleration
' from the selected motors and groups. Speed, Acceleration and Deceleration are strings: they are
' parsed on set, clamped to 0..MaxSpeed and shown with one decimal.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Movements
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.ViewModels.Movements
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels
  Public Class RestoreCueControlVM
    Inherits BaseViewModel

#Region "Constructor"
    Private ReadOnly _restoreDict As Dictionary(Of Stagehand, Movement)
    Private ReadOnly _stagehandSource As IList(Of StagehandVM)
    Public Sub New(restoreDict As Dictionary(Of Stagehand, Movement), stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
      MyBase.New(False)
      ' The command runs CreateAndLoadQuickCueFromSelected, which works only on whatever is in the
      ' selection list at that moment.
      LoadRestoreCueCmd = New LoadRestoreCueCommand(AddressOf CreateAndLoadQuickCueFromSelected)
      _restoreDict = restoreDict
      _stagehandSource = stagehandSource
      _pbManager = pbManager
      MovesToRestore = New System.Collections.ObjectModel.ObservableCollection(Of Movement)
      MovesToRestoreVM = New ObservableCollection(Of MovementVM)
      _selectedMovesToRestoreVM = New ObservableCollection(Of Object)
      ' The selection handler is hooked to the collection created here, so every add, remove or
      ' clear on it updates IsEditing, the speed limits and SelectionMessage.
      AddHandler DirectCast(_selectedMovesToRestoreVM, ObservableCollection(Of Object)).CollectionChanged, AddressOf HandleSelectedMovesToRestoreVMChanged

      ' Each value is tested against the movement types in a fixed order, and the first successful
      ' cast wins. LockedGroupMovement is tested before GroupMovement, so a value that matches
      ' both becomes a locked-group VM. A value that matches none of the types is skipped and gets
      ' no VM.
      For Each kvp In _restoreDict
        Dim movement As Movement
        movement = TryCast(kvp.Value, LockedGroupMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim lockedGroupMoveToRestore = New LockedGroupMovement(DirectCast(movement.Stagehand, MotorGroup))
          ' CopyFrom fills the new object from the dictionary's movement, so edits made through
          ' the VM change the copy and not the caller's movement.
          lockedGroupMoveToRestore.CopyFrom(movement)
          MovesToRestore.Add(lockedGroupMoveToRestore)
          Dim newLockedGroupMovementVM As New LockedGroupMovementVM(lockedGroupMoveToRestore, _stagehandSource, _pbManager, True)
          ' Motor and group VMs show the motor position as the previous position; the Fx, Modbus,
          ' UDP and OSC branches below do not set this flag.
          newLockedGroupMovementVM.ShowMotorPositionAsPreviousPosition = True
          newLockedGroupMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newLockedGroupMovementVM)
          Continue For
        End If
        movement = TryCast(kvp.Value, GroupMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim groupMovementToRestore = New GroupMovement(DirectCast(movement.Stagehand, MotorGroup), True)
          groupMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(groupMovementToRestore)
          Dim newGroupMovementVM As New SynchronousGroupMovementVM(groupMovementToRestore, _stagehandSource, _pbManager, True)
          newGroupMovementVM.ShowMotorPositionAsPreviousPosition = True
          newGroupMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newGroupMovementVM)
          Continue For
        End If
        movement = TryCast(kvp.Value, MotorMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim motorMovementToRestore = New MotorMovement(DirectCast(movement.Stagehand, Motor))
          motorMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(motorMovementToRestore)
          Dim newMotorMovementVM As New MotorMovementVM(motorMovementToRestore, _stagehandSource, _pbManager, True)
          newMotorMovementVM.ShowMotorPositionAsPreviousPosition = True
          newMotorMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newMotorMovementVM)
          Continue For
        End If
        ' From here on, each branch casts Stagehand to the type its constructor needs; the
        ' movement types above use Motor or MotorGroup in the same way.
        movement = TryCast(kvp.Value, FxMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim fxMovementToRestore = New FxMovement(DirectCast(movement.Stagehand, Fx))
          fxMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(fxMovementToRestore)
          Dim newMovementVM As New FxMovementVM(fxMovementToRestore, _stagehandSource, _pbManager, True)
          newMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newMovementVM)
          Continue For
        End If
        movement = TryCast(kvp.Value, ModbusWriteCoilMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim modbusMovementToRestore = New ModbusWriteCoilMovement(DirectCast(movement.Stagehand, ModbusEffect))
          modbusMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(modbusMovementToRestore)
          Dim newMovementVM As New ModbusWriteCoilMovementVM(modbusMovementToRestore, _stagehandSource, _pbManager, True)
          newMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newMovementVM)
          Continue For
        End If
        movement = TryCast(kvp.Value, MessengerMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim messengerMovementToRestore = New MessengerMovement(DirectCast(movement.Stagehand, Messenger))
          messengerMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(messengerMovementToRestore)
          Dim newMovementVM As New UdpMessengerMovementVM(messengerMovementToRestore, _stagehandSource, _pbManager, True)
          newMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newMovementVM)
          Continue For
        End If
        movement = TryCast(kvp.Value, OSCMessengerMovement)
        If movement IsNot Nothing Then
          ' Make new movement so vm and backing movement don't have the same backing movement
          Dim oscMovementToRestore = New OSCMessengerMovement(DirectCast(movement.Stagehand, OSCStagehand))
          oscMovementToRestore.CopyFrom(movement)
          MovesToRestore.Add(oscMovementToRestore)
          Dim newMovementVM As New OscMessengerMovementVM(oscMovementToRestore, _stagehandSource, _pbManager, True)
          newMovementVM.SequenceStepVisibility = Visibility.Collapsed
          MovesToRestoreVM.Add(newMovementVM)
          Continue For
        End If
      Next
      ' Defaults to the manager's first playback, or Nothing when it has none; the cue's go
      ' trigger targets whichever playback is selected at load time.
      SelectedPlayback = pbManager.Playbacks.FirstOrDefault()
    End Sub

#End Region


#Region "Commands"

#Region "LoadRestoreCue"
    Public Property LoadRestoreCueCmd As ICommand
#End Region

#Region "TextBoxGotFocus"
    Public Overridable ReadOnly Property TextBoxGotFocusCmd As ICommand = New TextBoxGotFocusCommand()
#End Region

#Region "ClearSelection"
    ''' <summary>
    ''' Bound to a clear action that empties the selection and zeroes the three motion values.
    ''' </summary>
    Public ReadOnly Property ClearSelectionCmd As ICommand = New RelayCommand(AddressOf ClearSelection, Nothing, Nothing)

#End Region

#End Region


#Region "Public Properties"

    Private _MovesToRestoreVM As System.Collections.ObjectModel.ObservableCollection(Of MovementVM)
    Public Property MovesToRestoreVM As System.Collections.ObjectModel.ObservableCollection(Of MovementVM)
      Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of MovementVM))
        _MovesToRestoreVM = value
      End Set
      Get
        Return _MovesToRestoreVM
      End Get
    End Property

    Private _MovesToRestore As System.Collections.ObjectModel.ObservableCollection(Of Movement)
    Public Property MovesToRestore As System.Collections.ObjectModel.ObservableCollection(Of Movement)
      Set(ByVal value As System.Collections.ObjectModel.ObservableCollection(Of Movement))
        _MovesToRestore = value
      End Set
      Get
        Return _MovesToRestore
      End Get
    End Property


    Private _selectedMovesToRestoreVM As System.Collections.IList
    Public Property SelectedMovesToRestoreVM As System.Collections.IList
      Set(ByVal value As System.Collections.IList)
        _selectedMovesToRestoreVM = value
        NotifyPropertyChanged("SelectedMovesToRestoreVM")
        ' SelectionMessage depends on this list's count, so it is raised together with the list.
        NotifyPropertyChanged("SelectionMessage")
      End Set
      Get
        Return _selectedMovesToRestoreVM
      End Get
    End Property

    Private ReadOnly _pbManager As IPlaybackManager
    Public ReadOnly Property PlaybackManager As IPlaybackManager
      Get
        Return _pbManager
      End Get
    End Property

    Private _selectedPlayback As Playback = Nothing
    Public Property SelectedPlayback As Playback
      Set(ByVal value As Playback)
        If value IsNot _selectedPlayback Then
          _selectedPlayback = value
          NotifyPropertyChanged("SelectedPlayback")
        End If
      End Set
      Get
        Return _selectedPlayback
      End Get
    End Property

    Private _speed As Double = 0.0
    ''' <summary>
    ''' Stored as a Double but bound as a string. The setter ignores text that fails
    ''' Double.TryParse, and ignores values within 0.001 of the current one.
    ''' </summary>
    Public Property Speed As String
      Set(ByVal value As String)
        Dim iValue As Double
        If Double.TryParse(value, iValue) Then
          If Not Doubles.AreEqual(_speed, iValue, 0.001) Then
            ' Clamped into 0..MaxSpeed. For example, with MaxSpeed 2, the input "3.5" stores 2 and
            ' "-1" stores 0.
            iValue = Math.Max(0, iValue)
            iValue = If(iValue > MaxSpeed, MaxSpeed, iValue)
            iValue = Math.Min(iValue, MaxSpeed)
            _speed = iValue
            NotifyPropertyChanged("Speed")
          End If
        End If
      End Set
      Get
        ' Shows one decimal place, so a stored 12.34 displays as "12.3".
        Return [String].Format("{0:##0.0}", _speed)
      End Get
    End Property

    Private _accel As Double = 0.0
    Public Property Acceleration As String
      Set(ByVal value As String)
        Dim iValue As Double
        If Double.TryParse(value, iValue) Then
          If Not Doubles.AreEqual(_accel, iValue, 0.001) Then
            iValue = Math.Max(0, iValue)
            ' Acceleration is capped by MaxSpeed as well, so it shares the same 0..MaxSpeed range
            ' as Speed.
            iValue = Math.Min(iValue, MaxSpeed)
            _accel = iValue
            NotifyPropertyChanged("Acceleration")
          End If
        End If
      End Set
      Get
        Return [String].Format("{0:##0.0}", _accel)
      End Get
    End Property

    Private _decel As Double = 0.0
    Public Property Deceleration As String
      Set(ByVal value As String)
        Dim iValue As Double
        If Double.TryParse(value, iValue) Then
          If Not Doubles.AreEqual(_decel, iValue, 0.001) Then
            iValue = Math.Max(0, iValue)
            ' Deceleration is capped by MaxSpeed in the same way as Acceleration.
            iValue = Math.Min(iValue, MaxSpeed)
            _decel = iValue
            NotifyPropertyChanged("Deceleration")
          End If
        End If
      End Set
      Get
        Return [String].Format("{0:##0.0}", _decel)
      End Get
    End Property

    Private _maxSpeed As Double = 1.0
    Public Property MaxSpeed As Double
      Set(ByVal value As Double)
        ' Changes within 0.001 of the current value are ignored.
        If Not Doubles.AreEqual(_maxSpeed, value, 0.001) Then ' we cant trust the slider's ticks are exactly on the boundaries
          _maxSpeed = value
          ' Lowering the limit re-clamps the existing values through their string setters. For
          ' example, with Speed at 3 and MaxSpeed dropping from 5 to 2, Speed becomes "2.0".
          Speed = Math.Min(_speed, _maxSpeed)
          Acceleration = Math.Min(_accel, _maxSpeed)
          Deceleration = Math.Min(_decel, _maxSpeed)
          NotifyPropertyChanged("MaxSpeed")
          ' The help texts embed MaxSpeed, so they are refreshed whenever it changes.
          NotifyPropertyChanged("SpeedHelpText")
          NotifyPropertyChanged("AccelerationHelpText")
          NotifyPropertyChanged("DecelerationHelpText")
        End If
      End Set
      Get
        Return _maxSpeed
      End Get
    End Property

    Public ReadOnly Property SpeedHelpText As String
      Get
        Dim toRet As String
        ' Double.MaxValue means no selected motor or group limits the range, so the help text is
        ' left empty.
        If Doubles.AreEqual(_maxSpeed, [Double].MaxValue, 0.001) Then
          toRet = ""
        Else

          toRet = [String].Format("0 units/s : {0} units/s", _maxSpeed)
        End If
        Return toRet
      End Get
    End Property

    Public ReadOnly Property AccelerationHelpText As String
      Get
        Dim toRet As String
        If Doubles.AreEqual(_maxSpeed, [Double].MaxValue, 0.001) Then
          toRet = ""
        Else

          ' ChrW(178) is the superscript two, so the range reads in units per second squared.
          toRet = [String].Format("0 units/s" & ChrW(178) & " : {0} units/s" & ChrW(178), _maxSpeed)
        End If
        Return toRet
      End Get
    End Property

    Public ReadOnly Property DecelerationHelpText As String
      Get
        Dim toRet As String
        If Doubles.AreEqual(_maxSpeed, [Double].MaxValue, 0.001) Then
          toRet = ""
        Else

          toRet = [String].Format("0 units/s" & ChrW(178) & " : {0} units/s" & ChrW(178), _maxSpeed)
        End If
        Return toRet
      End Get
    End Property


    Public ReadOnly Property SelectionMessage As String
      Get
        ' Counts every selected item, including Fx, Modbus and messenger movements that do not
        ' affect the speed limits.
        Return [String].Format("{0} Stagehands selected", SelectedMovesToRestoreVM.Count)
      End Get
    End Property

#End Region

#Region "Private Methods"
    Private Sub ClearSelection()
      ' Clearing raises Reset, so IsEditing is turned off and UpdateSpeedValues runs before the
      ' values are zeroed below.
      SelectedMovesToRestoreVM.Clear()
      ' Zeroing matters: UpdateSpeedValues fills speed, acceleration and deceleration from a
      ' motor's defaults only while they are zero, so the next selection picks up fresh defaults.
      Speed = 0
      Acceleration = 0
      Deceleration = 0
    End Sub

    Private Sub CreateAndLoadQuickCueFromSelected()

      ' The cue gets a single go trigger for the selected playback, and that trigger's sequence
      ' gets a single step that holds all restored movements.
      Dim newCue As Cue = New Cue(0)
      newCue.Description = "Restore Cue"
      Dim newQuickCueGo As BaseTrigger = newCue.AddNewPlaybackGoTrigger(Me.SelectedPlayback)
      ' Assumes the go trigger's Executee is a Sequence; the DirectCast throws if it is not.
      Dim newStep As SequenceStep = DirectCast(newQuickCueGo.Executee, Sequence).AddNewSequenceStep()
      For Each moveVM In SelectedMovesToRestoreVM
        Dim newMoveBacking As Movement = DirectCast(moveVM, MovementVM).BackingMovement
        ' Movements that are already running are left out of the cue.
        If Not newMoveBacking.State.IsRunning Then
          ' The executor is cleared before the movement is added to Children and then set to the
          ' new step, so a movement that was already attached to another step ends up attached to
          ' this one.
          newMoveBacking.Executor = Nothing 'prepare for add
          newStep.Children.Add(newMoveBacking)
          newMoveBacking.Executor = newStep 'reattach to newStep, whether or not it was previously assigned to a step
        End If
      Next

      ' Loading happens after every selected movement has been attached, so the playback manager
      ' receives the finished cue.
      _pbManager.LoadCue(newCue)
      ' Clearing the selection raises Reset, which turns off IsEditing and recomputes the speed
      ' limits for an empty selection.
      SelectedMovesToRestoreVM.Clear()

    End Sub

    ''' <summary>
    ''' Recomputes MaxSpeed as the lowest Speed.Max among the selected synchronous groups, locked
    ''' groups and single motors. It also fills speed, acceleration and deceleration from that
    ''' motor's defaults while they are still zero.
    ''' </summary>
    Private Sub UpdateSpeedValues()
      Dim newMaxSpeed As Double = [Double].MaxValue
      ' With nothing to restore, the limit falls back to 1.0. If there are moves but none of the
      ' selected items limits speed, it stays at Double.MaxValue and the help texts go blank.
      If MovesToRestoreVM.Count = 0 Then
        newMaxSpeed = 1.0
      End If
      For Each moveVM In SelectedMovesToRestoreVM
        Dim synchMovementVM = TryCast(moveVM, SynchronousGroupMovementVM)
        If synchMovementVM IsNot Nothing Then
          ' The running minimum means the strictest motor wins. For example, selecting motors with
          ' maxima 2.0 and 1.5 gives a MaxSpeed of 1.5, whatever the order.
          newMaxSpeed = Math.Min(newMaxSpeed, DirectCast(synchMovementVM.BackingGroupMovement.MotorGroup, Motor).Speed.Max)
          ' Setting MaxSpeed inside the loop clamps any values already set before the next item's
          ' defaults are considered.
          MaxSpeed = newMaxSpeed
          ' A default is taken only from the first item that finds the value at zero; later items
          ' keep that value and only tighten MaxSpeed.
          If Doubles.IsZero(_speed) Then
            Speed = DirectCast(synchMovementVM.BackingGroupMovement.MotorGroup, Motor).Speed.DefaultValue
          End If
          If Doubles.IsZero(_accel) Then
            Acceleration = DirectCast(synchMovementVM.BackingGroupMovement.MotorGroup, Motor).Speed.DefaultAccel
          End If
          If Doubles.IsZero(_decel) Then
            Deceleration = DirectCast(synchMovementVM.BackingGroupMovement.MotorGroup, Motor).Speed.DefaultDecel
          End If
          Continue For
        End If
        Dim lockedMovementVM = TryCast(moveVM, LockedGroupMovementVM)
        If lockedMovementVM IsNot Nothing Then
          ' For locked groups the limit comes from the group VM's backing motor group, treated as
          ' a Motor.
          newMaxSpeed = Math.Min(newMaxSpeed, DirectCast(lockedMovementVM.GroupVM.BackingMotorGroup, Motor).Speed.Max)
          MaxSpeed = newMaxSpeed
          If Doubles.IsZero(_speed) Then
            Speed = DirectCast(lockedMovementVM.GroupVM.BackingMotorGroup, Motor).Speed.DefaultValue
          End If
          If Doubles.IsZero(_accel) Then
            Acceleration = DirectCast(lockedMovementVM.GroupVM.BackingMotorGroup, Motor).Speed.DefaultAccel
          End If
          If Doubles.IsZero(_decel) Then
            Deceleration = DirectCast(lockedMovementVM.GroupVM.BackingMotorGroup, Motor).Speed.DefaultDecel
          End If
          Continue For
        End If
        Dim motorMovementVM = TryCast(moveVM, MotorMovementVM)
        If motorMovementVM IsNot Nothing Then
          newMaxSpeed = Math.Min(newMaxSpeed, motorMovementVM.MotorVM.BackingMotor.Speed.Max)
          MaxSpeed = newMaxSpeed
          If Doubles.IsZero(_speed) Then
            Speed = motorMovementVM.MotorVM.BackingMotor.Speed.DefaultValue
          End If
          If Doubles.IsZero(_accel) Then
            Acceleration = motorMovementVM.MotorVM.BackingMotor.Speed.DefaultAccel
          End If
          If Doubles.IsZero(_decel) Then
            Deceleration = motorMovementVM.MotorVM.BackingMotor.Speed.DefaultDecel
          End If
          Continue For
        End If
      Next
      ' Applied once more after the loop so the empty-selection cases (1.0 or Double.MaxValue)
      ' also reach MaxSpeed and its help texts.
      MaxSpeed = newMaxSpeed
    End Sub

    ''' <summary>
    ''' Keeps each VM's IsEditing flag in step with the selection: selected VMs are edited on the
    ''' paper, and deselected ones go back to the stagehand's edit box.
    ''' </summary>
    Private Sub HandleSelectedMovesToRestoreVMChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
      If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
        For Each stagehandSelected As MovementVM In e.NewItems
          ' Only VMs created by this class are flagged; a selected item that is not in
          ' MovesToRestoreVM is ignored.
          Dim correspondingVM = Me.MovesToRestoreVM.FirstOrDefault(Function(m) m Is stagehandSelected)
          If correspondingVM IsNot Nothing Then
            ' This vm is edited on the paper instead of in the stagehand's toolbox
            correspondingVM.IsEditing = True
          End If
        Next
      End If
      If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
        For Each stagehandRemoved As MovementVM In e.OldItems
          Dim correspondingVM = Me.MovesToRestoreVM.FirstOrDefault(Function(m) m Is stagehandRemoved)
          If correspondingVM IsNot Nothing Then
            ' This vm is edited in the stagehand's edit box instead of on the paper
            correspondingVM.IsEditing = False
          End If
        Next
      End If
      ' Reset carries no list of old items, so every restorable VM is returned to non-editing.
      If e.Action = Specialized.NotifyCollectionChangedAction.Reset Then
        For Each stagehand In Me.MovesToRestoreVM
          stagehand.IsEditing = False
        Next
      End If
      ' This runs after every change, including Replace and Move, so the limits and
      ' SelectionMessage always reflect the current selection.
      UpdateSpeedValues()
      NotifyPropertyChanged("SelectionMessage")
    End Sub

#End Region

  End Class

End Namespace
