' Edits a preset's description, notes and color through working copies held here, so the backing
' Preset changes only when SaveChanges runs, and CancelChanges reloads the stored values. The
' constructor seeds the copies from the PresetVM's preset, reuses that view model's delete
' command, and creates a ColorPickerVM whose property changes feed back into PresetColor. Color
' moves both ways: setting PresetColor pushes the string into the picker, and the picker's
' ShouldUpdate flag pushes its ColorString back. GetEditorControl hands out a PresetEditorControl
' bound to this instance.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.WorkspaceCommands
Imports Zenletix.SpikemarkWPF.Controls.Presets

Namespace ViewModels.Presets
Public Class PresetEditorVM
    Inherits BaseGoableEditorVM

    Private ReadOnly _backingPreset As Preset

    Public ReadOnly Property BackingPreset As Preset
        Get
            Return _backingPreset
        End Get
    End Property

    Public Sub New(preset As PresetVM)
        MyBase.New(preset)
        _backingPreset = preset.BackingPreset

        Description = _backingPreset.Description
        Notes = _backingPreset.Notes
        ' PresetColor is assigned before ColorPickerVM exists, which is why its setter checks the
        ' picker for Nothing.
        PresetColor = _backingPreset.Color

        DeletePresetCommand = preset.DeletePresetCmd

        ' The picker starts from the color just loaded; its edits return through
        ' HandleColorPickerVMPropertyChanged.
        ColorPickerVM = New ColorPickerVM(PresetColor)
        _LaunchColorPickerCommand = New LaunchColorPickerCommand(ColorPickerVM)

        AddHandler ColorPickerVM.PropertyChanged, AddressOf HandleColorPickerVMPropertyChanged
    End Sub


    Public Property DeletePresetCommand As ICommand


    Private ReadOnly _LaunchColorPickerCommand As ICommand
    Public ReadOnly Property LaunchColorPickerCommand As ICommand
        Get
            Return _LaunchColorPickerCommand
        End Get
    End Property

    Public Property ColorPickerVM As ColorPickerVM

    Private ReadOnly _WindowTitle As String = "Preset Editor"
    Public Overrides ReadOnly Property WindowTitle As String
        Get
            Return _WindowTitle
        End Get
    End Property

    Public Property IsNewing As Boolean = False

    Private _description As String

    Public Property Description As String
        Get
            Return _description
        End Get
        Set
            ' Value must not be Nothing, because Contains runs before any other check; text with
            ' an ampersand is rejected with InvalidOperationException and the field keeps its old
            ' text.
            If Value.Contains("&") Then Throw New InvalidOperationException("The name cannot contain the '&' character.")
            ' Equal text returns early, so reassigning the same value raises no PropertyChanged.
            If _description = Value Then Return
            _description = Value
            NotifyPropertyChanged("Description")
        End Set
    End Property

    Private _notes As String
    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set
            If Value.Contains("&") Then Throw New InvalidOperationException("Notes cannot contain the '&' character.")
            If _notes = Value Then Return
            _notes = Value
            NotifyPropertyChanged("Notes")
        End Set
    End Property

    Private _presetColor As String
    Public Property PresetColor As String
        Get
            Return _presetColor
        End Get
        Set
            If _presetColor = Value Then Return
            _presetColor = Value
            If ColorPickerVM IsNot Nothing Then ColorPickerVM.ColorString = Value
            NotifyPropertyChanged("PresetColor")
        End Set
    End Property

    Public Overrides Sub SaveChanges()
        ' Old values are captured first so the log lines compare what the preset held before and
        ' after the writes, not the editor's copies.
        Dim oldDesc = _backingPreset.Description
        Dim oldColor = _backingPreset.Color
        Dim oldNotes = _backingPreset.Notes
        ' If the preset's setter throws InvalidOperationException it is caught here, the preset
        ' keeps its old description and no change is logged for it; Color below is assigned
        ' without this guard.
        Try
            _backingPreset.Description = Description
        Catch ex As InvalidOperationException
        End Try
        _backingPreset.Color = PresetColor
        Try
            _backingPreset.Notes = Notes
        Catch ex As InvalidOperationException
        End Try
        IsNewing = False
        ' Example: a description changed from Intro to Act 1 logs "Description changed from Intro
        ' to Act 1" under "Edit Cue" followed by the preset's CueNumber.
        If oldDesc <> _backingPreset.Description Then
            Logging.ActivityLog.LogTrace(String.Format("Edit Cue {0}", _backingPreset.CueNumber), String.Format("Description changed from {0} to {1}", oldDesc, _backingPreset.Description))
        End If
        If oldColor <> _backingPreset.Color Then
            Logging.ActivityLog.LogTrace(String.Format("Edit Cue {0}", _backingPreset.CueNumber), String.Format("Color changed from {0} to {1}", oldColor, _backingPreset.Color))
        End If
        If oldNotes <> _backingPreset.Notes Then
            Logging.ActivityLog.LogTrace(String.Format("Edit Cue {0}", _backingPreset.CueNumber), String.Format("Notes changed from {0} to {1}", oldNotes, _backingPreset.Notes))
        End If

    End Sub

    Public Overrides Sub CancelChanges()
        ' Reloading through the setters raises notifications only for fields that differ, and
        ' PresetColor also resets the picker's color.
        Description = _backingPreset.Description
        PresetColor = _backingPreset.Color
        Notes = _backingPreset.Notes
    End Sub

    Public Overrides Sub Delete()
        Return
    End Sub

    Public Overrides Function GetEditorControl() As ContentControl
        ' A new control is built on every call; setting DataContext to this instance is what binds
        ' it to these properties.
        Dim control = New PresetEditorControl
        control.DataContext = Me
        Return control
    End Function

    Private Sub HandleColorPickerVMPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a ShouldUpdate change that arrives as True copies the picker's color; setting the
        ' flag back to False raises the event again, but the inner check makes that pass do
        ' nothing. Assigning PresetColor also writes the same string back into the picker's
        ' ColorString.
        If (e.PropertyName = "ShouldUpdate") Then
            If (ColorPickerVM.ShouldUpdate) Then
                PresetColor = ColorPickerVM.ColorString
                ColorPickerVM.ShouldUpdate = False
            End If
        End If
    End Sub

End Class
End Namespace
