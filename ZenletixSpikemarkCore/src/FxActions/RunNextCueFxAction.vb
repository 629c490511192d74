' When activated, this action loads the cue that follows the currently selected cue into the go
' buttons, then watches that cue's Status. It executes the cue through the supplied
' CueExecutionManager once the cue reports loaded. If the cue reports faulted, it logs the failure
' and stops watching. The watched cue is kept in _nextCue so a repeated activation can detach the
' earlier listener before attaching a new one. Deactivation does nothing.
Option Explicit On
Option Strict On

Imports System.ComponentModel

Namespace FxActions
Public Class RunNextCueFxAction
    Inherits AbstractStagehandFxAction
    ''' <summary>
    ''' Holds the cue whose Status is being watched. It stays Nothing until an activation finds a
    ''' next cue, and keeps the last such cue after an early return.
    ''' </summary>
    Private _nextCue As Cue = Nothing
    Private _cueExecutionManager As CueExecutionManager

    Public Sub New(cueExecutionManager As CueExecutionManager)
        MyBase.New()
        _cueExecutionManager = cueExecutionManager
    End Sub

    Protected Overrides Sub ActivatedAction()
        'first lets clear the previous cue listener if the user hit the button twice, which is easy to do by accident
        If _nextCue IsNot Nothing Then RemoveHandler _nextCue.PropertyChanged, AddressOf NextCueChangedState

        If Show.Instance.CueSelectionManager.CurrentCue Is Nothing Then
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Didn't run the next cue because there isn't a current cue to advance from.", TraceEventType.Information))
            Return
        End If


        _nextCue = Show.Instance.CueSelectionManager.CurrentCue.NextCue
        If _nextCue Is Nothing Then
            ActivityLog.Instance.AddLogItem(New LogItem(Me, "Didn't run the next cue because there isn't a next cue.", TraceEventType.Information))
            Return
        End If
        ' The handler is attached before loading so a Status change raised during
        ' LoadCueForGoButtons is still seen.
        AddHandler _nextCue.PropertyChanged, AddressOf NextCueChangedState

        Show.Instance.CueSelectionManager.LoadCueForGoButtons(_nextCue)

    End Sub

    Protected Overrides Sub DeactivatedAction()

    End Sub

    ''' <summary>
    ''' Only "Status" changes from the watched cue are acted on. The handler detaches itself on
    ''' faulted or on loaded before executing, so each activation can execute the cue at most once.
    ''' </summary>
    Private Sub NextCueChangedState(sender As Object, e As PropertyChangedEventArgs)
        If sender Is _nextCue AndAlso e.PropertyName = "Status" Then
            If _nextCue.Status = MovementStateEnum.faulted Then
                RemoveHandler _nextCue.PropertyChanged, AddressOf NextCueChangedState
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Couldn't run the next cue because it faulted", TraceEventType.Information))
            End If

            If _nextCue.Status = MovementStateEnum.loaded Then
                RemoveHandler _nextCue.PropertyChanged, AddressOf NextCueChangedState
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Running the next cue", TraceEventType.Information))
                _cueExecutionManager.Execute(_nextCue)
            End If

        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "FX Action Run Next Cue"
    End Function
End Class
End Namespace
