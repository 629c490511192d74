' Wraps a StateTrigger that watches a goable for a given state, and supplies its editor.
' StateTriggerVM turns WatchState into a verb and describes itself as the watched goable followed
' by that verb, so a trigger watching for Complete reads as the goable followed by "completes".
' WatchState reads and writes go straight to the backing trigger. The trigger's WatchState and
' WatchGoable changes come back through HandleTriggerPropertyChanged as notifications for the
' bound properties. StateTriggerEditorVM labels the trigger type from the same state.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports System.ComponentModel

Namespace ViewModels.Triggers
Public Class StateTriggerVM
  Inherits BaseTriggerVM

  ''' <summary>
  ''' Holds WatchState while no backing trigger is assigned. This is the case throughout MyBase.New,
  ''' because _BackingStateTrigger is only set after it returns.
  ''' </summary>
  Private _preConstructionWatchState As StateTrigger.StateTriggerStates

  Public Sub New(stateTrigger As StateTrigger, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
    MyBase.New(stateTrigger, stagehandSource, pbManager)
    PasteCmd = New PasteSameGoableCommand(Of StateTriggerVM)(Me)
    _BackingStateTrigger = stateTrigger
  End Sub

  Private _BackingStateTrigger As StateTrigger
  Public ReadOnly Property BackingStateTrigger As StateTrigger
    Get
      Return _BackingStateTrigger
    End Get
  End Property

  Public ReadOnly Property BackingWatchGoable As IGoable
    Get
      Return BackingStateTrigger.WatchGoable
    End Get

  End Property

  Public Overrides ReadOnly Property ExecutorDescription As String
    Get
      ' BackingWatchGoable is formatted through its ToString. A Nothing goable becomes an empty
      ' string, giving for example " completes".
      Return String.Format("{0} {1}", BackingWatchGoable, PrimaryVerb)
    End Get
  End Property

  Public ReadOnly Property PrimaryVerb As String
    Get
      ' Any value outside the seven listed states falls through to the generic wording rather than
      ' failing.
      Select Case WatchState
        Case StateTrigger.StateTriggerStates.Complete : Return "completes"
        Case StateTrigger.StateTriggerStates.Faulted : Return "faults"
        Case StateTrigger.StateTriggerStates.Idle : Return "turns idle"
        Case StateTrigger.StateTriggerStates.Inactive : Return "turns inactive"
        Case StateTrigger.StateTriggerStates.Loaded : Return "loads"
        Case StateTrigger.StateTriggerStates.PartiallyLoaded : Return "partially loads"
        Case StateTrigger.StateTriggerStates.Running : Return "runs"
        Case Else : Return "is in an unknown state"
      End Select
    End Get
  End Property

  Public Overrides Property PasteCmd As System.Windows.Input.ICommand

  Public Property WatchState() As StateTrigger.StateTriggerStates
    Get
      If BackingStateTrigger Is Nothing Then Return _preConstructionWatchState

      Return BackingStateTrigger.WatchState
    End Get
    Set(value As StateTrigger.StateTriggerStates)
      If BackingTrigger Is Nothing Then
        _preConstructionWatchState = value
        Return
      End If

      If value <> BackingStateTrigger.WatchState Then
        BackingStateTrigger.WatchState = value
      End If
    End Set
  End Property

  Public Overrides Function GetEditorVM() As BaseGoableEditorVM
    Return New StateTriggerEditorVM(Me)
  End Function

  Public Overrides Function ToString() As String
    Return String.Format("State Trigger watching {0} for {1} to trigger {2} viewmodel", BackingWatchGoable, PrimaryVerb, BackingStateTrigger.Executee)
  End Function

  Protected Overrides Sub HandleTriggerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    'these props screens data-bind to unless otherwise listed, we assume it is just "ExecutorDescription"
    If e.PropertyName = "WatchState" Then

      NotifyPropertyChanged("WatchState")
      NotifyPropertyChanged("Description")
      NotifyPropertyChanged("ExecutorDescription")
    End If
    ' BackingWatchGoable reads through to the trigger, so it has to be re-announced here for
    ' bindings to pick up the new goable.
    If e.PropertyName = "WatchGoable" Then
      NotifyPropertyChanged("BackingWatchGoable")
      NotifyPropertyChanged("ExecutorDescription")
    End If
  End Sub

End Class

''' <summary>
''' Editor for a StateTriggerVM; its label is recomputed from the view model's WatchState on every
''' read.
''' </summary>
Public Class StateTriggerEditorVM
  Inherits BaseTriggerEditorVM

  Public Sub New(stateTriggerVM As StateTriggerVM)
    MyBase.New(stateTriggerVM)
    _BackingStateTriggerVM = stateTriggerVM
  End Sub

  Private _BackingStateTriggerVM As StateTriggerVM
  Public ReadOnly Property BackingStateTriggerVM As StateTriggerVM
    Get
      Return _BackingStateTriggerVM
    End Get
  End Property

  Public Overrides ReadOnly Property TriggerTypeLabel As String
    Get
      Select Case BackingStateTriggerVM.WatchState
        Case StateTrigger.StateTriggerStates.Complete : Return "Completion Trigger"
        Case StateTrigger.StateTriggerStates.Faulted : Return "Fault Trigger"
        Case StateTrigger.StateTriggerStates.Idle : Return "Idle Trigger"
        Case StateTrigger.StateTriggerStates.Inactive : Return "Inactive Trigger"
        Case StateTrigger.StateTriggerStates.Loaded : Return "Load Trigger"
        Case StateTrigger.StateTriggerStates.PartiallyLoaded : Return "Partial Load Trigger"
        Case StateTrigger.StateTriggerStates.Running : Return "Run Trigger"
        Case Else : Return "State Trigger"
      End Select
    End Get
  End Property

  ''' <summary>
  ''' There is nothing to commit or roll back here: WatchState changes made through the view model
  ''' are already written to the backing trigger, and cancelling does not undo them.
  ''' </summary>
  Public Overrides Sub SaveChanges()
    'no-op
  End Sub

  Public Overrides Sub CancelChanges()
    'no-op
  End Sub

End Class
End Namespace
