Imports Zenletix.SpikemarkCore
Namespace Commands
Public Class UnloadCurrentCueCommand
    Inherits CurrentCueCommand

    ''' <summary>
    ''' Determines if the command can be executed
    ''' </summary>
    ''' <param name="parameter">Parameter to the command (not used)</param>
    ''' <returns>True if possible, false otherwise</returns>
    ''' <remarks></remarks>
    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        ' Without a current cue there is nothing to unload. This also guards the CurrentCue
        ' dereference in Execute.
        If Show.Instance.CueSelectionManager.CurrentCue Is Nothing Then Return False
        ' Only Running or Locked cues can be unloaded. Every other status disables the command.
        If Show.Instance.CueSelectionManager.CurrentCue.Status = MovementStateEnum.Running OrElse Show.Instance.CueSelectionManager.CurrentCue.Status = MovementStateEnum.Locked Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unloads the current cue, releasing motors for use
    ''' </summary>
    ''' <param name="parameter">parameter to the command (not used) </param>
    ''' <remarks></remarks>
    Public Overrides Sub Execute(ByVal parameter As Object)
        ' The log entry is written before UnLoad, so it records the attempt even if UnLoad throws.
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Unloading.  Cue #" & Show.Instance.CueSelectionManager.CurrentCue.ID, TraceEventType.Information))
        Show.Instance.CueSelectionManager.CurrentCue.UnLoad()
    End Sub

    Public Overrides Function ToString() As String
        Return "Unload Cue Command"
    End Function

End Class
End Namespace
