' Base class for commands that act on the current cue. Whenever the cue selection manager reports
' a "CurrentCue" change, the subscription moves from the old cue to the new one. A "Status" change
' on the tracked cue raises CanExecuteChanged. Subclasses supply CanExecute and Execute and read
' _cue.
Imports System.Windows.Input
Imports System.ComponentModel
Imports Zenletix.SpikemarkCore

Namespace Commands
Public MustInherit Class CurrentCueCommand
    Implements ICommand

    ''' <summary>
    ''' Stays Nothing until the first CurrentCue notification arrives, even if a cue is already
    ''' current at construction.
    ''' </summary>
    Protected _cue As Cue

    Public Sub New()
        AddHandler (CType(Show.Instance.CueSelectionManager, INotifyPropertyChanged)).PropertyChanged, AddressOf ShowChanged
    End Sub

#Region "ICommand Members"
    Public MustOverride Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute

    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements ICommand.CanExecuteChanged

    Public MustOverride Sub Execute(ByVal parameter As Object) Implements ICommand.Execute

#End Region

    Protected Overridable Sub ShowChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("CurrentCue") Then
            ' Unhooking before reassigning keeps at most one cue subscribed. VB matches the
            ' AddressOf delegate by target and method, so the removal finds the earlier handler.
            If Not _cue Is Nothing Then RemoveHandler (CType(_cue, INotifyPropertyChanged)).PropertyChanged, AddressOf CueChanged
            _cue = Show.Instance.CueSelectionManager.CurrentCue
            If Not _cue Is Nothing Then AddHandler (CType(_cue, INotifyPropertyChanged)).PropertyChanged, AddressOf CueChanged
        End If
    End Sub

    Protected Overridable Sub CueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' The sender check discards late events from a cue that has already been replaced.
        If sender Is _cue Then
            If e.PropertyName.Equals("Status") Then
                RaiseEvent CanExecuteChanged(Me, New EventArgs)
            End If
        End If
    End Sub

End Class
End Namespace
