' Wraps a PositionTrigger for display by resolving the trigger's Motor to the MotorVM with the
' same backing stagehand. It describes the trigger as that motor's name reaching the watch
' position, followed by the motor's position symbol. Changes arrive from two sources: the
' trigger's WatchPosition and Motor properties, and the watched motor's PositionVM, whose
' PositionSymbol changes refresh ExecutorDescription.
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers
Public Class PositionTriggerVM
  Inherits BaseTriggerVM
  Public Sub New(posTrigger As PositionTrigger, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
    MyBase.New(posTrigger, stagehandSource, pbManager)
    PasteCmd = New PasteSameGoableCommand(Of PositionTriggerVM)(Me)
    _BackingPositionTrigger = posTrigger

    ' Matches by reference on BackingStagehand. With no match, WatchMotor stays Nothing; a match
    ' that is not a MotorVM makes CType throw InvalidCastException.
    If BackingPositionTrigger.Motor IsNot Nothing AndAlso StagehandVMSource IsNot Nothing Then
      WatchMotor = CType(stagehandSource.FirstOrDefault(Function(m) m.BackingStagehand Is BackingPositionTrigger.Motor), MotorVM)
    End If
  End Sub

  Private _BackingPositionTrigger As PositionTrigger
  Public ReadOnly Property BackingPositionTrigger As PositionTrigger
    Get
      Return _BackingPositionTrigger
    End Get
  End Property

  Public Overrides Property PasteCmd As System.Windows.Input.ICommand

  Private _watchMotor As MotorVM
  Public Property WatchMotor As MotorVM
    Get
      Return _watchMotor
    End Get
    Protected Set(ByVal value As MotorVM)
      ' Unhooks the old motor's PositionVM before switching, so that motor stops refreshing this
      ' trigger's description, then hooks the new one.
      If _watchMotor IsNot Nothing Then RemoveHandler _watchMotor.PositionVM.PropertyChanged, AddressOf HandleWatchMotorVMPropertyChanged
      _watchMotor = value
      If _watchMotor IsNot Nothing Then AddHandler _watchMotor.PositionVM.PropertyChanged, AddressOf HandleWatchMotorVMPropertyChanged
      NotifyPropertyChanged("WatchMotor")
    End Set
  End Property

  Public Property DisplayWatchPosition As String
    Get
      Return Doubles.TwoDecimalDouble(BackingPositionTrigger.WatchPosition)
    End Get
    Set(value As String)
      'work around to some ViewModel designers messing with this property
      'there must be a publicly accessible setter on a property
    End Set
  End Property

  Public Overrides ReadOnly Property ExecutorDescription As String
    Get
      ' Shown whenever no motor is resolved, for example when the trigger's Motor is Nothing or is
      ' not found in the stagehand list.
      If WatchMotor Is Nothing Then Return "- reaches -"
      Return String.Format("{0} reaches {1}{2}", WatchMotor.Name, DisplayWatchPosition, WatchMotor.PositionVM.PositionSymbol)
    End Get
  End Property

  Public Overrides Function GetEditorVM() As BaseGoableEditorVM
    Return New PositionTriggerEditorVM(Me)
  End Function

  ''' <summary>
  ''' Both WatchPosition notifications are needed because DisplayWatchPosition and
  ''' ExecutorDescription are computed from it on each read and never cached. A Motor change re-runs
  ''' the constructor's lookup against StagehandVMSource.
  ''' </summary>
  Protected Overrides Sub HandleTriggerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    If e.PropertyName = "WatchPosition" Then NotifyPropertyChanged("DisplayWatchPosition")
    If e.PropertyName = "WatchPosition" Then NotifyPropertyChanged("ExecutorDescription")
    If e.PropertyName = "Motor" And StagehandVMSource IsNot Nothing Then
      WatchMotor = CType(StagehandVMSource.FirstOrDefault(Function(m) m.BackingStagehand Is BackingPositionTrigger.Motor), MotorVM)
      NotifyPropertyChanged("ExecutorDescription")
      NotifyPropertyChanged("WatchMotor")
    End If
  End Sub

  Private Sub HandleWatchMotorVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    If e.PropertyName = "PositionSymbol" Then NotifyPropertyChanged("ExecutorDescription")
  End Sub

  Public Overrides Function ToString() As String
    Return String.Format("Position Trigger for {0} viewmodel", ExecutorDescription)
  End Function
End Class
End Namespace
