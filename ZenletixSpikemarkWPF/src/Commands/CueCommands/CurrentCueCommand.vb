Imports System.Windows.Input
Imports Zenletix.SpikemarkCore


Namespace Commands.CueCommands
''' <remarks>I can't tell you why this exists, and why it is good.  It sounds good.  Maybe I should consider all the ramifications before I write the code.</remarks>
Public MustInherit Class CurrentCueCommand : Implements ICommand
    ''' <summary>
    ''' The cue whose PropertyChanged is hooked. It follows CurrentCue, so only one cue is hooked at
    ''' a time.
    ''' </summary>
    Protected _cue As Cue
    Protected ReadOnly _cueSelectionManager As ICueSelectionManager
    Protected ReadOnly _cueExecutionManager As CueExecutionManager

    Public Sub New(ByVal cueSelectionManager As ICueSelectionManager, ByVal cueExecutionManager As CueExecutionManager)
        _cueSelectionManager = cueSelectionManager
        _cueExecutionManager = cueExecutionManager
        AddHandler CType(_cueSelectionManager, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf HandleCueSelectionManagerPropertyChanged
        _cue = _cueSelectionManager.CurrentCue
        If Not _cue Is Nothing Then
            AddHandler _cue.PropertyChanged, AddressOf CueChanged
        End If
    End Sub

#Region "ICommand implementation"
    ''' <summary>
    ''' Executable only while the current cue is Error_Cancel or Paused. Any other status, or no
    ''' current cue, gives False.
    ''' </summary>
    Public Overridable Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        If _cueSelectionManager.CurrentCue Is Nothing Then
            Return False
        End If

        If _cueSelectionManager.CurrentCue.Status = MovementStateEnum.Error_Cancel Then
            Return True
        End If
        If _cueSelectionManager.CurrentCue.Status = MovementStateEnum.Paused Then
            Return True
        End If
        Return False
    End Function

    Public MustOverride Sub Execute(ByVal parameter As Object) Implements ICommand.Execute

    ''' <summary>
    ''' CanExecuteChanged needs to be raised, so other classes know that the RunningItem has changed status.  Many of the cue controls are bound to this.
    ''' </summary>
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged
#End Region

#Region "HandleCueSelectionManagerPropertyChanged"
    Protected Overridable Sub HandleCueSelectionManagerPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' A change of CurrentCue rehooks the cue and raises CanExecuteChanged so bound controls
        ' re-query against the new cue.
        If e.PropertyName.Equals("CurrentCue") Then
            ' Unhook the previous cue first, or it keeps a reference to this command and keeps
            ' triggering CueChanged.
            If Not _cue Is Nothing Then
                RemoveHandler _cue.PropertyChanged, AddressOf CueChanged
            End If
            _cue = _cueSelectionManager.CurrentCue
            If Not _cue Is Nothing Then
                AddHandler _cue.PropertyChanged, AddressOf CueChanged
            End If
            CueCommands.GetADispatcher().Invoke(Sub() RaiseEvent CanExecuteChanged(Me, New EventArgs()))
        End If
    End Sub

#End Region

#Region "CueChanged"
    Protected Overridable Sub CueChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Events from a cue that is no longer current are ignored.
        If sender Is _cue Then
            ' Only Status changes re-query CanExecute; other cue properties raise nothing.
            If e.PropertyName.Equals("Status") Then
                'If the cue is not in an editable state, ie cue.status = running
                'Then change buttons as needed.
                'We are changing the UI binding to do this.

                ' changed to invoke delegate, for 'cross thread' issue.
                CueCommands.GetADispatcher().Invoke(Sub() RaiseEvent CanExecuteChanged(Me, New EventArgs()))
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
