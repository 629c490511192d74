' Edits one cue for a CueVM inside the editor framework it inherits: the constructor copies the
' cue's number, description, notes and color into local fields, SaveChanges writes them back and
' logs each value that changed, and CancelChanges either deletes a cue that was just created or
' reloads the fields from the cue. A ColorPickerVM is kept in step in both directions: setting
' CueColor pushes the string into the picker, and the picker's ShouldUpdate flag pulls its color
' back into CueColor. Description and Notes reject '&' in their setters, before anything reaches
' the cue.
Imports System.Windows
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Forms
Imports System.Windows.Media.Animation
Imports Zenletix.SpikemarkWPF.Commands.WorkspaceCommands

Namespace ViewModels

    Public Class CueEditorVM
        Inherits BaseGoableEditorVM

        Private _backingVM As CueVM
        Private _WindowTitle As String = "Cue Editor"
        Public Overrides ReadOnly Property WindowTitle As String
            Get
                Return _WindowTitle
            End Get
        End Property
        Public Property ColorPickerVM As ColorPickerVM
        Private _DeleteCueCommand As ICommand
        Private _LaunchColorPickerCommand As ICommand
        Public ReadOnly Property DeleteCueCommand As ICommand
            Get
                Return _DeleteCueCommand
            End Get
        End Property
        Private _BackingCue As Cue
        ''' <summary>
        ''' Held as Object and returned as Double by the CueNumber getter.
        ''' </summary>
        Private _cueNumber As Object
        Private _otherCueNumber As Double = 0.0
        Private _description As String
        Private _notes As String
        Private _cueColor As String
        Public ReadOnly Property LaunchColorPickerCommand As ICommand
            Get
                Return _LaunchColorPickerCommand
            End Get
        End Property
        Public ReadOnly Property BackingCue As Cue
            Get
                Return _BackingCue
            End Get
        End Property
        Public Property CueNumber As Double
            Set(value As Double)
                ' Changes under 0.001 are ignored; a real change must pass IsValidCueNumber or the
                ' setter throws and the field keeps its old value.
                If Not Doubles.AreEqual(_cueNumber, value, 0.001) Then
                    'See if this CueNumber is already being used
                    If Not _BackingCue.IsValidCueNumber(value) Then
                        Throw New InvalidOperationException("Duplicate cue ID not allowed")
                    End If
                    _cueNumber = value
                    NotifyPropertyChanged("CueNumber")
                End If
            End Set
            Get
                Return _cueNumber
            End Get

        End Property
        Public Property OtherCueNumber As Double
            Set(value As Double)
                If Not Doubles.AreEqual(_otherCueNumber, value, 0.001) Then
                    _otherCueNumber = value
                    NotifyPropertyChanged("OtherCueNumber")
                End If
            End Set
            Get
                Return _otherCueNumber
            End Get
        End Property
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' Contains is called before any comparison, so a Nothing value throws
                ' NullReferenceException here instead of being stored.
                If value.Contains("&") Then
                    Throw New InvalidOperationException("The name cannot contain the '&' character.")
                End If
                If value <> _description Then
                    _description = value
                    NotifyPropertyChanged("Description")
                End If
            End Set
        End Property
        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set(value As String)
                If value.Contains("&") Then
                    Throw New InvalidOperationException("Notes cannot contain the '&' character.")
                End If
                If value <> _notes Then
                    _notes = value
                    NotifyPropertyChanged("Notes")
                End If
            End Set
        End Property
        Public Property CueColor As String
            Get
                Return _cueColor
            End Get
            Set(value As String)
                If value <> _cueColor Then
                    _cueColor = value
                    ' ColorPickerVM is still Nothing while the constructor first assigns CueColor,
                    ' so the push to the picker is guarded.
                    If ColorPickerVM IsNot Nothing Then
                        ColorPickerVM.ColorString = value
                    End If

                    NotifyPropertyChanged("CueColor")
                End If
            End Set
        End Property
        ''' <summary>
        ''' True while the cue has been created but not yet saved; CancelChanges deletes the cue in
        ''' that state and SaveChanges clears it.
        ''' </summary>
        Public Property IsNewing As Boolean = False

        ''' <summary>
        ''' Sets up no backing cue, commands or color picker.
        ''' </summary>
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Sub New(cueVM As CueVM)
            MyBase.New(cueVM)
            _backingVM = cueVM
            _BackingCue = cueVM.BackingCue
            ' Written to the field directly, so the cue's existing number skips the duplicate
            ' check and the notification in the CueNumber setter.
            _cueNumber = _BackingCue.CueNumber
            ' These go through the setters, so a cue whose description or notes contain '&' makes
            ' the constructor throw.
            Description = _BackingCue.Description
            Notes = _BackingCue.Notes
            CueColor = _BackingCue.Color
            IsNewing = cueVM.IsNewing
            _DeleteCueCommand = New DeleteCueCommand(_BackingCue)
            ' The picker is created after CueColor is set so that it starts with the cue's color,
            ' and the handlers below are attached only once both exist.
            ColorPickerVM = New ColorPickerVM(CueColor)
            _LaunchColorPickerCommand = New LaunchColorPickerCommand(ColorPickerVM)
            ' WeakEventManager holds this subscription weakly, so the cue does not keep the editor
            ' alive; the picker subscription below is an ordinary one, since the picker is created
            ' and held by this editor.
            WeakEventManager(Of Cue, System.ComponentModel.PropertyChangedEventArgs).AddHandler(_BackingCue, "PropertyChanged", AddressOf HandleBackingCuePropertyChanged)
            AddHandler ColorPickerVM.PropertyChanged, AddressOf HandleColorPickerVMPropertyChanged
        End Sub

        Public Overrides Sub SaveChanges()
            ' Old values are captured first so that the log below can compare them with what the
            ' cue holds after the writes.
            Dim oldCueNumber = _BackingCue.CueNumber
            Dim oldDescription = _BackingCue.Description
            Dim oldColor = _BackingCue.Color
            Dim oldNotes = _BackingCue.Notes
            ' A rejection from the cue's Description or Notes setter is swallowed, leaving that
            ' cue value unchanged and producing no log line; exceptions from Color and CueNumber
            ' still propagate.
            Try
                _BackingCue.Description = Me.Description
            Catch ex As InvalidOperationException
            End Try

            _BackingCue.Color = Me.CueColor
            ' If this throws, the description and color already written stay on the cue and
            ' IsNewing is not cleared.
            _BackingCue.CueNumber = Me.CueNumber
            Try
                _BackingCue.Notes = Me.Notes
            Catch ex As InvalidOperationException
            End Try
            ' Clearing IsNewing on both the editor and the CueVM keeps a later CancelChanges from
            ' deleting a cue that has now been saved.
            _backingVM.IsNewing = False
            IsNewing = False
            ' Uses the same 0.001 tolerance as the setter, so a change from 1.0 to 1.0004 is not
            ' logged; each log title uses the new number.
            If Doubles.AreNotEqual(oldCueNumber, _BackingCue.CueNumber, 0.001) Then
                ZENLETIX.Logging.ActivityLog.LogTrace($"Edit Cue {_BackingCue.CueNumber}", $"Cue ID changed from {oldCueNumber} to {_BackingCue.CueNumber}")
            End If
            If oldDescription <> _BackingCue.Description Then
                ZENLETIX.Logging.ActivityLog.LogTrace($"Edit Cue {_BackingCue.CueNumber}", $"Description changed from {oldDescription} to {_BackingCue.Description}")
            End If
            If oldColor <> _BackingCue.Color Then
                ZENLETIX.Logging.ActivityLog.LogTrace($"Edit Cue {_BackingCue.CueNumber}", $"Color changed from {oldColor} to {_BackingCue.Color}")
            End If
            If oldNotes <> _BackingCue.Notes Then
                ZENLETIX.Logging.ActivityLog.LogTrace($"Edit Cue {_BackingCue.CueNumber}", $"Notes changed from {oldNotes} to {_BackingCue.Notes}")
            End If

        End Sub

        Public Overrides Sub CancelChanges()
            If IsNewing Then
                ' A cue that was never saved is removed instead of reverted; if CanExecute
                ' refuses, the cue stays and the fields keep their edited values.
                Dim deleteCueCommand As DeleteCueCommand = New DeleteCueCommand(_BackingCue)
                If deleteCueCommand.CanExecute(_BackingCue) Then
                    deleteCueCommand.Execute(_BackingCue)
                End If
            Else
                ' Values are reloaded through the setters so the color also reaches the picker;
                ' the number bypasses its setter and therefore needs the explicit notification
                ' below.
                Description = _BackingCue.Description
                CueColor = _BackingCue.Color
                _cueNumber = _BackingCue.CueNumber
                Notes = _BackingCue.Notes
                NotifyPropertyChanged("CueNumber")
            End If
        End Sub

        Public Overrides Sub Delete()
        End Sub

        Public Overrides Function GetEditorControl() As ContentControl
            ' A new control is created on each call and bound to this editor through its
            ' DataContext.
            Dim newControl As CueEditorControl = New CueEditorControl
            newControl.DataContext = Me
            Return newControl
        End Function


        Private Sub HandleBackingCuePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        End Sub

        Private Sub HandleColorPickerVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Only a true ShouldUpdate is acted on; if resetting it to False raises this event
            ' again, the inner check ignores that call.
            If e.PropertyName = "ShouldUpdate" Then
                If ColorPickerVM.ShouldUpdate Then
                    ' Goes through the CueColor setter, which also writes the same string back
                    ' into ColorPickerVM.ColorString.
                    CueColor = ColorPickerVM.ColorString
                    ColorPickerVM.ShouldUpdate = False
                End If
            End If
        End Sub

    End Class
End Namespace
