' Removes a single cue from the cue collection after a yes/no confirmation that names the cue's
' ID.
Imports System.Windows
Imports Zenletix.SpikemarkCore

Namespace Commands.CueCommands
Public Class RemoveCueCommand : Inherits BaseCueCommand
    Private ReadOnly _cueSource As CueCollection

    Public Sub New(ByVal cueSelectionManager As ICueSelectionManager, ByVal cueSource As CueCollection)
        MyBase.New(cueSelectionManager)
        _cueSource = cueSource
    End Sub

#Region "ICommand Implementation"
    Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
        ' Run-only mode short-circuits here, so the base class check is consulted only when
        ' editing is allowed.
        If _cueSelectionManager.IsRunOnlyMode Then Return False

        Return MyBase.CanExecute(parameter)
    End Function

    Public Overrides Sub Execute(ByVal parameter As Object)
        'We only want to remove one item at a time.
        Dim rmvCue As Cue = SelectCue(parameter)

        ' Yes is the default button, so pressing Enter confirms. Any other answer leaves the
        ' collection untouched.
        Dim result As MessageBoxResult = MessageBox.Show("Do you want to remove Cue #" & rmvCue.ID & "?", "Remove cue", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes, MessageBoxOptions.None)
        If result = MessageBoxResult.Yes Then
            RemoveCue(rmvCue)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Logs and removes at once with no prompt, so callers that reach this method directly skip the
    ''' confirmation that Execute shows.
    ''' </summary>
    Public Sub RemoveCue(ByVal cue As Object)
        ActivityLog.Instance.AddLogItem(New LogItem(Me, "Executed", TraceEventType.Information))
        _cueSource.Remove(CType(cue, Movement))
    End Sub

    Public Overrides Function ToString() As String
        Return "Remove Cue Command"
    End Function


End Class
End Namespace
