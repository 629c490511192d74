' Shows one playback's go trigger inside a cue, tying together a Cue, a Playback and, when one
' exists, the PlaybackGoTrigger whose executee is the playback's sequence, for which it builds a
' SequenceVM. It can start without a trigger. It then watches the cue's children, binds to an
' added trigger whose Playback is its own, and unbinds when that trigger is removed. Dropping
' sequence-step items or another playback go trigger creates the trigger on demand and fills it.
' Dispose detaches the handlers on the cue, playback, trigger and sequence view model, clearing
' the bindings through the same setters.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace ViewModels.Triggers

	Public Class PlaybackGoTriggerVM
		Inherits BaseGoableVM

		''' <summary>
		''' Used when the trigger already exists; passing createChildVms False stops the trigger
		''' setter from building a SequenceVM.
		''' </summary>
		Public Sub New(playbackGoTrigger As PlaybackGoTrigger, Optional stagehandSource As IList(Of StagehandVM) = Nothing, Optional pbManager As IPlaybackManager = Nothing, Optional presets As PresetCollection = Nothing, Optional createChildVms As Boolean = True)
			MyBase.New(playbackGoTrigger, stagehandSource, pbManager, False)

			' Stored before BackingPlaybackGoTrigger is assigned, because that setter reads it to
			' decide whether to build the SequenceVM.
			_createChildVms = createChildVms

			' Assigning through the property subscribes to the trigger and creates the delete
			' command and the SequenceVM. The backing playback must be set before Init, whose
			' Color assignment writes into BackingPlayback.
			Me.BackingPlaybackGoTrigger = playbackGoTrigger
			_BackingCue = TryCast(playbackGoTrigger.Executor, Cue)
			_BackingPlayback = playbackGoTrigger.Playback
			Init(CType(playbackGoTrigger.Executor, Cue), playbackGoTrigger.Playback)

			DeleteCmd = New DeletePlaybackGoTriggerCommand(_backingPlaybackGoTrigger)
			AddPresetCmd = New PresetCommands.AddPresetCommand(presets, pbManager)
		End Sub

		''' <summary>
		''' Used for a playback in a cue that has no go trigger yet; the view model stays unbound
		''' until a trigger for this playback is added to the cue's children.
		''' </summary>
		Public Sub New(cue As Cue, playback As Playback, presets As PresetCollection, stagehandSource As IList(Of StagehandVM), pbManager As IPlaybackManager)
			MyBase.New(cue, stagehandSource, pbManager, False)

			_BackingCue = cue
			_BackingPlayback = playback
			Init(cue, playback)

			DeleteCmd = New DeletePlaybackGoTriggerCommand(_backingPlaybackGoTrigger)
			AddPresetCmd = New PresetCommands.AddPresetCommand(presets, pbManager)
		End Sub

		''' <summary>
		''' Takes the starting colour from the playback's colour string, then subscribes to the
		''' playback and the cue, including the cue's children collection that drives trigger
		''' binding.
		''' </summary>
		Private Sub Init(cue As Cue, playback As Playback)
			' set color
			Me.Color = New SolidColorBrush(ColorConverter.ConvertFromString(playback.Color))

			If _BackingPlayback IsNot Nothing Then
				AddHandler _BackingPlayback.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
			End If
			If _BackingCue IsNot Nothing Then
				AddHandler _BackingCue.PropertyChanged, AddressOf Me.HandleCuePropertyChanged
				AddHandler _BackingCue.Children.CollectionChanged, AddressOf HandleCuePlaybacksCollectionChanged
			End If
		End Sub

		Public Const PLAYBACK_GO_TRIGGER_TYPE As String = "PlaybackGoTrigger"

		Private _createChildVms As Boolean = True

		Public Overrides Property DeleteCmd As ICommand
			Set(value As ICommand)
				' A replaced DisposableCommand is disposed unless the same instance is assigned
				' again, so each trigger swap releases the previous delete command.
				Dim oldCmd As DisposableCommand = TryCast(_deleteCmd, DisposableCommand)
				If oldCmd IsNot Nothing AndAlso oldCmd IsNot value Then
					oldCmd.Dispose()
				End If
				_deleteCmd = value

				Me.NotifyPropertyChanged("DeleteCmd")
			End Set
			Get
				Return _deleteCmd
			End Get
		End Property

		Private _deleteCmd As ICommand

		'================================================================================
		' Add preset command
		'================================================================================

		Public Property AddPresetCmd As ICommand
			Set(value As ICommand)
				_AddPresetCmd = value
			End Set
			Get
				Return _AddPresetCmd
			End Get
		End Property
		Private _AddPresetCmd As ICommand

		''' <summary>
		''' Gets the Cue that is associated with this view.  This may be null.
		''' </summary>
		Public ReadOnly Property BackingCue As Cue
			Get
				Return _BackingCue
			End Get
		End Property
		Private _BackingCue As Cue

		''' <summary>
		''' Gets the playback that is controlled by this trigger
		''' </summary>
		Public ReadOnly Property BackingPlayback As Playback
			Get
				Return _BackingPlayback
			End Get
		End Property
		Private _BackingPlayback As Playback

		''' <summary>
		''' Gets the PlaybackGoTrigger that backs this view model
		''' </summary>
		Public Property BackingPlaybackGoTrigger As PlaybackGoTrigger
			Get
				Return _backingPlaybackGoTrigger
			End Get
			Set(value As PlaybackGoTrigger)
				' The old trigger is unhooked before the new one is hooked, so the view model
				' listens to one trigger at a time; a Nothing value only unhooks it and clears
				' SequenceVM.
				If value IsNot _backingPlaybackGoTrigger Then
					If _backingPlaybackGoTrigger IsNot Nothing Then
						RemoveHandler _backingPlaybackGoTrigger.PropertyChanged, AddressOf HandlePlaybackGoTriggerPropertyChanged
					End If

					_backingPlaybackGoTrigger = value

					If _backingPlaybackGoTrigger IsNot Nothing Then
						AddHandler _backingPlaybackGoTrigger.PropertyChanged, AddressOf HandlePlaybackGoTriggerPropertyChanged
						Me.DeleteCmd = New Commands.CueCommands.DeletePlaybackGoTriggerCommand(_backingPlaybackGoTrigger)
					End If

					' A SequenceVM is built only when the trigger has an executee and child view
					' models were requested; the executee is cast to Sequence.
					If _backingPlaybackGoTrigger IsNot Nothing AndAlso _backingPlaybackGoTrigger.Executee IsNot Nothing AndAlso _createChildVms Then
						SequenceVM = New SequenceVM(CType(_backingPlaybackGoTrigger.Executee, Sequence), StagehandVMSource, PlaybackManager, True)
					Else
						SequenceVM = Nothing
					End If
				End If
			End Set
		End Property
		Private _backingPlaybackGoTrigger As PlaybackGoTrigger

		''' <summary>
		''' This is used to show the colour of the playback directly on the PB trigger, rather than the
		'''  playback sequence.  This means that I can change the color of the playback from this control.
		''' </summary>
		Public Property Color As SolidColorBrush
			Get
				Return _color
			End Get
			Set(value As SolidColorBrush)
				' The playback stores its colour as text, and writing back only when the text
				' differs avoids assigning a colour the playback already holds.
				If Not value.ToString().Equals(Me.BackingPlayback.Color) Then
					Me.BackingPlayback.Color = value.Color.ToString
				End If

				If Not value.Equals(_color) Then
					Me._color = value

					NotifyPropertyChanged("Color")
				End If
			End Set
		End Property
		Private _color As SolidColorBrush

		''' <summary>
		''' Gets the description for the Cue which owns the pb this view model is attached to
		''' </summary>
		Public ReadOnly Property CueDescription As String
			Get
				Return _BackingCue.Description
			End Get
		End Property

		''' <summary>
		''' Gets the string showing the cue number for the cue that owns the PB this view model is attached to
		''' </summary>
		Public ReadOnly Property CueNumberLabel As String
			Get
				Return String.Format("Cue {0}", Me.BackingCue.CueNumber)
			End Get
		End Property

		Public Overrides Property DragDropDataType As String = PLAYBACK_GO_TRIGGER_TYPE

		Public Property HighlightBorderThickness As Integer
			Get
				Return _highlightBorderThickness
			End Get
			Set(value As Integer)
				If _highlightBorderThickness <> value Then
					_highlightBorderThickness = value

					Me.NotifyPropertyChanged("HighlightBorderThickness")
				End If
			End Set
		End Property

		Private _highlightBorderThickness As Integer = 0

		Public ReadOnly Property PlaybackNumberLabel As String
			Get
				Return String.Format("P{0}", Me.BackingPlayback.Number)
			End Get
		End Property

		Public Property SequenceVM As SequenceVM
			Get
				Return _sequenceVM
			End Get
			Set(value As SequenceVM)
				' Moves the PropertyChanged subscription to the new view model; ShowHelpMessage is
				' raised too, since it is True exactly when SequenceVM is Nothing.
				If Not _sequenceVM Is value Then
					If _sequenceVM IsNot Nothing Then
						RemoveHandler _sequenceVM.PropertyChanged, AddressOf HandleSequenceVMPropertyChanged
					End If

					_sequenceVM = value

					If _sequenceVM IsNot Nothing Then
						AddHandler _sequenceVM.PropertyChanged, AddressOf HandleSequenceVMPropertyChanged
					End If

					NotifyPropertyChanged("SequenceVM")
					Me.NotifyPropertyChanged("ShowHelpMessage")
				End If
			End Set
		End Property
		Private _sequenceVM As SequenceVM

		Public ReadOnly Property ShowHelpMessage As Boolean
			Get
				Return Me.SequenceVM Is Nothing
			End Get
		End Property

		Public Overrides ReadOnly Property StateBackgroundColor As SolidColorBrush
			Get
				' A missing state and a state that isn't running both use the disarmed brush; only
				' a running state gets the armed one, and the foreground below follows the same
				' rule.
				If State Is Nothing Then
					Return DisarmedBackgroundBrush
				Else
					If State.IsRunning Then
						Return ArmedBackgroundBrush
					Else
						Return DisarmedBackgroundBrush
					End If
				End If
			End Get
		End Property

		Public Overrides ReadOnly Property StateForegroundColor As SolidColorBrush
			Get
				If Me.State Is Nothing Then
					Return DisarmedForegroundBrush
				Else
					If State.IsRunning Then
						Return ArmedForegroundBrush
					Else
						Return DisarmedForegroundBrush
					End If
				End If
			End Get
		End Property

		Public Property Visibility As Visibility
			Get
				Return _visibility
			End Get
			Set(value As Visibility)
				If value <> _visibility Then
					_visibility = value

					Me.NotifyPropertyChanged("Visibility")
				End If
			End Set
		End Property
		Private _visibility As Visibility = Visibility.Visible

		Public Property DisplayName As String
			Get
				Return _backingPlaybackGoTrigger.DisplayName
			End Get
			Set(value As String)
				' DisplayNameVisible and CueNumberVisible depend on this name, so they are raised
				' along with it.
				_backingPlaybackGoTrigger.DisplayName = value

				Me.NotifyPropertyChanged("DisplayName")
				Me.NotifyPropertyChanged("DisplayNameVisible")
				Me.NotifyPropertyChanged("CueNumberVisible")
			End Set
		End Property

		Public ReadOnly Property DisplayNameVisible As Visibility
			Get
				' Exactly one of the name and the cue number is visible: a non-empty name shows
				' the name, while Nothing or "" shows the cue number instead.
				If Me.BackingPlaybackGoTrigger.DisplayName IsNot Nothing AndAlso Me.BackingPlaybackGoTrigger.DisplayName <> "" Then
					Return Visibility.Visible
				Else
					Return Visibility.Collapsed
				End If
			End Get
		End Property

		Public ReadOnly Property CueNumberVisible As Visibility
			Get
				If Me.BackingPlaybackGoTrigger.DisplayName Is Nothing OrElse Me.BackingPlaybackGoTrigger.DisplayName = "" Then
					Return Visibility.Visible
				Else
					Return Visibility.Collapsed
				End If
			End Get
		End Property

		Public Sub AddToFirstSequenceStep(addable As IAddableToSequenceStep)
			' With no sequence yet, a go trigger for this playback is added to the cue first. The
			' next line needs SequenceVM to be set by then, and here it is set when
			' HandleCuePlaybacksCollectionChanged binds a matching trigger that has an executee.
			If Me.SequenceVM Is Nothing Then
				BackingCue.AddNewPlaybackGoTrigger(BackingPlayback)
			End If
			Me.SequenceVM.AddToFirstSequenceStep(addable)
		End Sub

		Public Overrides Sub CopyAndAddToCue(cueVM As CueVM)
			' The target cue does the duplication, so the copy belongs to cueVM's cue and not to
			' this one.
			cueVM.BackingCue.DuplicateAndAddToMe(Me.BackingPlaybackGoTrigger)
		End Sub

		Public Sub SetFirstSequenceStep(sequenceStepVM As SequenceStepVM)
			If Me.SequenceVM Is Nothing Then
				BackingCue.AddNewPlaybackGoTrigger(BackingPlayback)
			End If
			Me.SequenceVM.SetSequenceStep(sequenceStepVM)
		End Sub

		Public Sub MoveSequenceToMe(pbTriggerVM As PlaybackGoTriggerVM)
			' A playback holds at most one sequence here, so a drop onto a filled trigger is
			' refused with a message and nothing changes.
			If Me.SequenceVM IsNot Nothing Then
				MessageBox.Show("This Playback already has a sequence. Please remove the existing sequence before adding a new one.")
				Return
			End If

			' Creates this playback's go trigger first, so there is a trigger to receive the moved
			' sequence.
			BackingCue.AddNewPlaybackGoTrigger(BackingPlayback)

			Dim s As Sequence = pbTriggerVM.SequenceVM.BackingSequence

			Me.BackingPlaybackGoTrigger.MoveGoableToMe(s)
		End Sub

		Public Overrides Sub OnDrop(e As DragEventArgs)
			' Both data formats are checked independently, so a drop carrying both runs each
			' branch. Either branch clears the highlight set in OnDragEnter and marks the event
			' handled.
			Dim addable As Object = e.Data.GetData(PlaybackGoTriggerVM.ADDABLE_TO_SEQUENCE_STEP_TYPE)
			If addable IsNot Nothing Then
				AddToFirstSequenceStep(CType(addable, IAddableToSequenceStep))
				Me.HighlightBorderThickness = 0
				e.Handled = True
			End If

			Dim pbTrigger As PlaybackGoTriggerVM = CType(e.Data.GetData(PlaybackGoTriggerVM.PLAYBACK_GO_TRIGGER_TYPE), PlaybackGoTriggerVM)

			If pbTrigger IsNot Nothing Then
				MoveSequenceToMe(pbTrigger)
				Me.HighlightBorderThickness = 0
				e.Handled = True
			End If
		End Sub

		Public Overrides Sub OnDragEnter(e As DragEventArgs)
			MyBase.OnDragEnter(e)

			' The 1-pixel border marks a drag over this trigger; OnDragLeave and OnDrop reset it
			' to 0.
			HighlightBorderThickness = 1
		End Sub

		Public Overrides Sub OnDragLeave(e As DragEventArgs)
			MyBase.OnDragLeave(e)

			Me.HighlightBorderThickness = 0
		End Sub

		Private Sub HandleCuePlaybacksCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
			' Set the BackingPlaybackGoTrigger which corresponds to my backing playback, and add any necessary
			'  functionality to that PB
			If e.Action = NotifyCollectionChangedAction.Add AndAlso BackingPlaybackGoTrigger Is Nothing Then
				For Each pbTrigger As PlaybackGoTrigger In e.NewItems
					If pbTrigger.Playback Is _BackingPlayback Then
						BackingPlaybackGoTrigger = pbTrigger
					End If
				Next
			End If

			' Removing the bound trigger unbinds it, which through the setter drops the SequenceVM
			' and shows the help message.
			If e.Action = NotifyCollectionChangedAction.Remove Then
				For Each pbTrigger As PlaybackGoTrigger In e.OldItems
					If pbTrigger Is BackingPlaybackGoTrigger Then
						BackingPlaybackGoTrigger = Nothing
					End If
				Next
			End If
		End Sub

		Private Sub HandleCuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			If e.PropertyName = "Description" Then
				Me.NotifyPropertyChanged("CueDescription")
			End If

			If e.PropertyName = "CueNumber" Then
				Me.NotifyPropertyChanged("CueNumberLabel")
			End If
		End Sub

		Private Sub HandlePlaybackGoTriggerPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			' When the executee changes, we need to generate a new SequenceVM
			If e.PropertyName = "Executee" AndAlso Me.BackingPlaybackGoTrigger IsNot Nothing Then
				If Me.BackingPlaybackGoTrigger.Executee IsNot Nothing Then
					SequenceVM = New SequenceVM(CType(Me.BackingPlaybackGoTrigger.Executee, Sequence), StagehandVMSource, PlaybackManager, True)
				Else
					SequenceVM = Nothing
					DeleteEmptyPlaybackGoTrigger()
				End If
			End If
		End Sub

		Public Sub DeleteEmptyPlaybackGoTrigger()
			' The guard keeps a trigger that still has an executee from being removed here.
			If Me.BackingPlaybackGoTrigger.Executee Is Nothing Then
				Me.BackingCue.Children.Remove(Me.BackingPlaybackGoTrigger)
			End If
		End Sub

		Private Sub HandlePlaybackPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			If e.PropertyName = "Color" Then
				' Rebuilding the brush raises Color for the view, and the setter's text check
				' avoids reassigning the colour the playback just reported.
				Me.Color = New SolidColorBrush(ColorConverter.ConvertFromString(Me.BackingPlayback.Color))
			End If

			If e.PropertyName = "Number" Then
				Me.NotifyPropertyChanged("PlaybackNumberLabel")
			End If
		End Sub

		Private Sub HandleSequenceVMPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
			' A change of the sequence's total time is raised again as TotalTimeLabel for bindings
			' on this view model.
			If e.PropertyName = "TotalTime" Then
				Me.NotifyPropertyChanged("TotalTimeLabel")
			End If
		End Sub

		Public Overrides Function ToString() As String
			Return String.Format("Playback {0} in {1} viewmodel", PlaybackNumberLabel, CueNumberLabel)
		End Function

		Public Overrides Sub Dispose()
			If _BackingPlayback IsNot Nothing Then
				RemoveHandler _BackingPlayback.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
			End If
			If _BackingCue IsNot Nothing Then
				RemoveHandler _BackingCue.PropertyChanged, AddressOf Me.HandleCuePropertyChanged
				RemoveHandler _BackingCue.Children.CollectionChanged, AddressOf HandleCuePlaybacksCollectionChanged
			End If

			' Clearing through the setters also removes the handlers they attached to the sequence
			' view model and the trigger.
			Me.SequenceVM = Nothing
			Me.BackingPlaybackGoTrigger = Nothing
			_BackingPlayback = Nothing
			_BackingCue = Nothing

			' Each of these commands must be a non-null DisposableCommand at this point, or the
			' cast or the Dispose call throws.
			DirectCast(CopyCmd, DisposableCommand).Dispose()
			DirectCast(DragEnterCmd, DisposableCommand).Dispose()
			DirectCast(DragLeaveCmd, DisposableCommand).Dispose()
			DirectCast(DropCmd, DisposableCommand).Dispose()
			DirectCast(DeleteCmd, DisposableCommand).Dispose()
			DirectCast(AddPresetCmd, DisposableCommand).Dispose()

			MyBase.Dispose()
		End Sub
	End Class
End Namespace
