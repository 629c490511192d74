' An Fx action that loads a chosen cue when activated and hands it to the CueExecutionManager once
' the cue reports loaded. ActivatedAction sets a ready flag and calls Load.
' ChildCuePropertyChanged consumes that flag on the next Status change: it runs the cue, keeps
' waiting on partiallyLoaded, or logs a faulted or complete cue.
Imports System.ComponentModel

Namespace FxActions
    Public Class RunCueFxAction
        Inherits AbstractStagehandFxAction
        Private _childCue As Cue = Nothing
        Private _readyToRun As Boolean = False
        Private _cueExecutionManager As CueExecutionManager

        ''' <summary>
        ''' Goes through the ChildCue setter so that the Status handler is attached.
        ''' </summary>
        Public Sub New(ByVal cueToRun As Cue, ByVal cueExecutionManager As CueExecutionManager)
            ChildCue = cueToRun
            _cueExecutionManager = cueExecutionManager
        End Sub

        Public Sub New(ByVal cueExecutionManager As CueExecutionManager)
            _cueExecutionManager = cueExecutionManager
        End Sub

        Public Sub New()
        End Sub

        Protected Overrides Sub ActivatedAction()
            If ChildCue IsNot Nothing Then
                ActivityLog.Instance.AddLogItem(New LogItem(Me, "Loading", TraceEventType.Information))
                _readyToRun = True
                _childCue.Load()
            End If
        End Sub

        ''' <summary>
        ''' Deactivation does nothing, so a load that was already requested still leads to a run.
        ''' </summary>
        Protected Overrides Sub DeactivatedAction()
        End Sub

        Public Property ChildCue As Cue
            Get
                Return _childCue
            End Get
            Set(ByVal value As Cue)
                ' A Nothing value is accepted and leaves no cue subscribed.
                If value IsNot _childCue Then
                    If _childCue IsNot Nothing Then
                        RemoveHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
                    End If
                    _childCue = value
                    If _childCue IsNot Nothing Then
                        AddHandler _childCue.PropertyChanged, AddressOf ChildCuePropertyChanged
                    End If
                    NotifyPropertyChanged("ChildCue")
                    IsDirty = True
                End If
            End Set
        End Property

        Private Sub ChildCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If _readyToRun AndAlso e.PropertyName.Equals("Status") Then
                ' Any Status change clears the flag, so a running or unloaded status ends the
                ' request silently; only partiallyLoaded sets it back to keep waiting.
                _readyToRun = False
                If _childCue.Status = MovementStateEnum.loaded Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executing cue.", TraceEventType.Information))
                    _cueExecutionManager.Execute(_childCue)
                ElseIf _childCue.Status = MovementStateEnum.partiallyLoaded Then
                    _readyToRun = True
                ElseIf _childCue.Status = MovementStateEnum.faulted Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was faulted.", TraceEventType.Warning))
                ElseIf _childCue.Status = MovementStateEnum.complete Then
                    ActivityLog.Instance.AddLogItem(New LogItem(Me, "Could not execute because child Cue #" & _childCue.ID & " was complete.", TraceEventType.Warning))
                End If
            End If
        End Sub

        Public Overrides Function ToString() As String
            Dim childCueString As String
            If _childCue IsNot Nothing Then
                childCueString = _childCue.ID.ToString
            Else
                childCueString = "Nothing"
            End If
            Return String.Format("FX Action Run Cue #{0}", childCueString)
        End Function
    End Class
End Namespace
