''' <summary>
''' The PresetSelectionManager manages the currently selected preset.
''' </summary>
''' <remarks></remarks>
Public Class PresetSelectionManager
    Inherits BaseComponent
    Implements ISelectionManager

#Region " Fields "
    Private ReadOnly _show As Show
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Initializes a new instance of the PresetSelectionManager class.
    ''' </summary>
    ''' <param name="s">The show on which this manager is working.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal s As Show)
        _show = s
    End Sub
#End Region

#Region " Properties "
    Private _currentPreset As Preset

    ''' <summary>
    ''' Gets the currently selected preset.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedString As String Implements Zenletix.SpikemarkCore.ISelectionManager.SelectedString
        Get
            If _currentPreset Is Nothing Then
                Return ""
            Else
                Return _currentPreset.ToString
            End If
        End Get
    End Property

#End Region

#Region " Public Events "
    ''' <summary>
    ''' Raised when the selected preset changes.
    ''' </summary>
    ''' <param name="selected">The currently selected preset.</param>
    ''' <remarks></remarks>
    Public Event SelectionChanged(ByVal selected As Object) Implements Zenletix.SpikemarkCore.ISelectionManager.SelectionChanged
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Sets the current selection to the specified object
    ''' </summary>
    ''' <param name="selected">The object to be selected</param>
    ''' <remarks>The parameter must be an instance of Preset or this method will do nothing</remarks>
    Public Sub SetCurrentSelection(ByVal selected As Object) Implements Zenletix.SpikemarkCore.ISelectionManager.SetCurrentSelection

        ' Nothing and non-Preset objects are ignored, and the event is not raised. Membership in
        ' the show's presets is not checked.
        Dim sel As Preset = TryCast(selected, Preset)

        If Not sel Is Nothing Then
            _currentPreset = sel
            RaiseEvent SelectionChanged(selected)
        End If
    End Sub

    ''' <summary>
    ''' Selects the next cue in sequence and assigns its beginning spike positions to the GO button.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadNextForGoButton() Implements ISelectionManager.LoadNextForGoButton

        If AllowedToChangePreset() Then

            ' When the current preset is not in the list, IndexOf gives -1, so this moves to the
            ' first preset. At the last preset the selection stays put, but the GO button is still
            ' reloaded.
            Dim currentPos As Integer = _show.Presets.IndexOf(_currentPreset)
            If currentPos + 1 < _show.Presets.Count Then
                ' Stepping this way raises SelectionChanged neither here nor in
                ' LoadPreviousForGoButton. Only a SelectedString property change is signalled.
                _currentPreset = _show.Presets(currentPos + 1)
            End If

            LoadGoButton(_currentPreset)

        End If

    End Sub

    ''' <summary>
    ''' Selects the previous cue in sequence and assigns its beginning spike positions to the GO button.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadPreviousForGoButton() Implements ISelectionManager.LoadPreviousForGoButton

        If AllowedToChangePreset() Then

            ' At the first preset, or when the current preset is not in the list (-1), the
            ' selection stays put and is reloaded.
            Dim currentPos As Integer = _show.Presets.IndexOf(_currentPreset)
            If currentPos - 1 > -1 Then
                _currentPreset = _show.Presets(currentPos - 1)
            End If

            LoadGoButton(_currentPreset)

        End If

    End Sub

    ''' <summary>
    ''' Loads the current preset and assigns its end spike positions to the go button.
    ''' </summary>
    Public Sub LoadCurrentForGoButton() Implements ISelectionManager.LoadCurrentForGoButton

        If AllowedToChangePreset() Then

            LoadGoButton(_currentPreset)

        End If

    End Sub

    ''' <summary>
    ''' Returns whether a preset is currently selected
    ''' </summary>
    ''' <returns></returns>
    Public Function IsCurrentSelectionSet() As Boolean Implements Zenletix.SpikemarkCore.ISelectionManager.IsCurrentSelectionSet

        Return Not _currentPreset Is Nothing

    End Function

#End Region

#Region " Private Methods "
    Private Sub LoadGoButton(ByVal preset As Preset)

        ' A cue that is still in the loaded state is unloaded before the preset's base cue is
        ' loaded for GO.
        If _show.CueSelectionManager.CurrentCue IsNot Nothing AndAlso _show.CueSelectionManager.CurrentCue.Status = MovementStateEnum.loaded Then
            _show.CueSelectionManager.CurrentCue.UnLoad()
        End If

        _show.CueSelectionManager.LoadCueForGoButtons(preset)

        NotifyPropertyChanged("SelectedString")

    End Sub

    ''' <summary>
    ''' Stepping and loading do nothing until a preset has been selected with SetCurrentSelection
    ''' and the show has at least one preset.
    ''' </summary>
    Private Function AllowedToChangePreset() As Boolean

        If _show.Presets Is Nothing Then
            Return False
        End If

        If _show.Presets.Count = 0 Then
            Return False
        End If

        If _currentPreset Is Nothing Then
            Return False
        End If

        Return True

    End Function

#End Region

End Class
