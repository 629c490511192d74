''' <summary>
''' Keeps track of which OldPreset in the show's list is current, and steps that pointer forward or
''' back within the list for the Go button. Only SetCurrentSelection raises SelectionChanged; the
''' next and previous moves change the pointer without raising it. Every Go-button load is gated by
''' AllowedToChangePreset, which requires a non-empty preset list and a current preset. The load
''' itself unloads the show's current cue if it is loaded.
''' </summary>
Public Class OldPresetSelectionManager
    Inherits BaseComponent
    Implements ISelectionManager

    Private ReadOnly _show As Show

    Public Sub New(ByVal s As Show)
        _show = s
    End Sub

    'Holds a reference to what Preset is currently being pointed to by the system (used by CueGrid and GoButton)
    Private _currentOldPreset As Persistence.V2.Models.OldPreset

    Public ReadOnly Property SelectedString As String Implements ISelectionManager.SelectedString
        Get
            If _currentOldPreset Is Nothing Then
                Return ""
            Else
                Return _currentOldPreset.ToString()
            End If
        End Get
    End Property

    Public Event SelectionChanged(newSelection As Object) Implements ISelectionManager.SelectionChanged

    Public Sub SetCurrentSelection(selected As Object) Implements ISelectionManager.SetCurrentSelection
        ' DirectCast throws InvalidCastException for a non-null object of another type; Nothing
        ' passes through and leaves the selection unchanged with no event.
        Dim currentPreset As Persistence.V2.Models.OldPreset = DirectCast(selected, Persistence.V2.Models.OldPreset)
        If currentPreset Is Nothing Then
            Exit Sub
        End If
        _currentOldPreset = currentPreset
        RaiseEvent SelectionChanged(selected)
    End Sub

    Public Sub LoadNextForGoButton() Implements ISelectionManager.LoadNextForGoButton
        If AllowedToChangePreset() Then
            Dim currentIndex As Integer
            ' If the current preset is not in the list, IndexOf gives -1, so the next step lands
            ' on index 0.
            currentIndex = _show.OldPresets.IndexOf(_currentOldPreset)
            ' The pointer stays on the last preset at the end: with 3 presets and current index 2,
            ' 3 < 3 is false.
            If currentIndex + 1 < _show.OldPresets.Count Then
                _currentOldPreset = _show.OldPresets(currentIndex + 1)
            End If
            LoadGoButton(_currentOldPreset)
        End If
    End Sub


    Public Sub LoadPreviousForGoButton() Implements ISelectionManager.LoadPreviousForGoButton
        If AllowedToChangePreset() Then
            Dim currentIndex As Integer
            currentIndex = _show.OldPresets.IndexOf(_currentOldPreset)
            ' At index 0 the test -1 > -1 fails, so the pointer stays on the first preset; an
            ' unfound preset (-1) also stays put.
            If currentIndex - 1 > -1 Then
                _currentOldPreset = _show.OldPresets(currentIndex - 1)
            End If
            LoadGoButton(_currentOldPreset)
        End If
    End Sub

    Public Sub LoadCurrentForGoButton() Implements ISelectionManager.LoadCurrentForGoButton
        If AllowedToChangePreset() Then
            LoadGoButton(_currentOldPreset)
        End If
    End Sub

    Public Function IsCurrentSelectionSet() As Boolean Implements ISelectionManager.IsCurrentSelectionSet
        Return _currentOldPreset IsNot Nothing
    End Function

    Private Sub LoadGoButton(ByVal oldPreset As Persistence.V2.Models.OldPreset)
        ' CurrentCue is checked first because it may be Nothing, and reading its State would then
        ' throw.
        If _show.CueSelectionManager.CurrentCue IsNot Nothing Then
            If _show.CueSelectionManager.CurrentCue.State.IsLoaded = True Then
                _show.CueSelectionManager.CurrentCue.Unload()
            End If
        End If
    End Sub

    Private Function AllowedToChangePreset() As Boolean
        If _show.OldPresets Is Nothing Then Return False
        If _show.OldPresets.Count = 0 Then Return False
        If _currentOldPreset Is Nothing Then Return False
        Return True
    End Function
End Class
