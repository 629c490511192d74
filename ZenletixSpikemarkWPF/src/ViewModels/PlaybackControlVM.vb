' Wraps a Playback model for WPF binding: it turns the model's number, speed, color, connection
' and armed go trigger into bindable properties and exposes Go, Stop, color picker and remove
' commands. The constructor reads the current model state first and then subscribes to the model's
' PropertyChanged, its ActiveSequences CollectionChanged and the color picker's PropertyChanged.
' From then on the handlers keep the VM in step by raising change notices, rebuilding the armed
' trigger VM and mirroring ActiveSequences into ActiveSequenceVMs through GetADispatcher. Color
' flows both ways: picker or model changes set PlaybackColor, which writes back to the model and
' recomputes the go button brushes.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands.CueCommands
Imports Zenletix.SpikemarkWPF.Commands.WorkspaceCommands
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands
Imports Zenletix.SpikemarkWPF.ViewModels.Triggers
Imports ZENLETIX.Logging


Namespace ViewModels
	Public Class PlaybackControlVM
		Inherits BaseViewModel

#Region "Fields"

		''' <summary>
		''' The backing model; most properties read and write straight through to it, and equality
		''' and hashing are based on it.
		''' </summary>
		Private ReadOnly _playback As Playback

		''' <summary>
		''' The ColorPickerVM lets the UI control edit the color.
		''' </summary>
		Private ReadOnly _colorPickerVM As ColorPickerVM

		Private ReadOnly _LaunchColorPickerCommand As ICommand

		Private ReadOnly _RemovePlaybackFromShowCommand As ICommand


		''' <summary>
		''' Mirror of _playback.ActiveSequences with one SequenceVM per sequence, kept in step by
		''' HandleRunningCuesCollectionChanged.
		''' </summary>
		Private _activeSequenceVMs As ObservableCollection(Of SequenceVM)

		'this field will hold the current go trigger's VM
		Private _armedPlaybackGoTriggerVM As PlaybackGoTriggerVM

		Private ReadOnly _GoCmd As ICommand

		Private _color As SolidColorBrush

		''' <summary>
		''' These three brushes are derived from the playback color in the PlaybackColor setter and
		''' are only returned while the playback is armed.
		''' </summary>
		Private _goButtonHoverColor As SolidColorBrush
		Private _goButtonBorderColor As SolidColorBrush
		Private _goButtonBackgroundColor As SolidColorBrush

		Private ReadOnly _StopCmd As ICommand

#End Region

		''' <summary>
		''' Design time use only!  Mostly.
		''' </summary>
		Public Sub New()
			' Builds a throwaway Playback over a PlaybackManager created with Nothing arguments,
			' and passes no cue commands, so RemovePlaybackFromShowCommand stays Nothing.
			Me.New(New Playback(New PlaybackManager(Nothing, Nothing)), Nothing)
		End Sub

		Public Sub New(ByVal playback As Playback)
			Me.New(playback, Nothing)
		End Sub

		Public Sub New(ByVal playback As Playback, ByVal cueCommands As Commands.CueCommands.CueCommands)
			MyBase.New(False)

			_GoCmd = New PlaybackGoCommand(Me)
			_StopCmd = New PlaybackStopCommand(Me)

			Me._playback = playback
			PlaybackNumber = playback.Number
			' Parses the model's color string through PlaybackColor, which also fills the go
			' button brushes; ConvertFromString throws on text it cannot parse.
			PlaybackColor = New SolidColorBrush(CType(ColorConverter.ConvertFromString(playback.Color), Color))
			' These run before the handlers below are attached, so the starting state is read once
			' here and only later changes arrive through the handlers.
			InitLoadedCueVM()
			InitActiveSequenceVMs()

			_colorPickerVM = New ColorPickerVM(playback.Color)
			_LaunchColorPickerCommand = New LaunchColorPickerCommand(_colorPickerVM)

			' Without cue commands the remove command is left as Nothing, so whatever binds to it
			' has no command.
			If Not cueCommands Is Nothing Then _RemovePlaybackFromShowCommand = cueCommands.DeletePlaybackCmd

			AddHandler _playback.PropertyChanged, AddressOf HandlePlaybackPropertyChanged
			AddHandler _playback.ActiveSequences.CollectionChanged, AddressOf HandleRunningCuesCollectionChanged
			AddHandler _colorPickerVM.PropertyChanged, AddressOf HandleColorPickerVMPropertyChanged

		End Sub

#Region "Properties"


		Public ReadOnly Property ConsoleComPort() As String
			Get
				' A missing provider and a provider that has no address for this playback number
				' both give the same fixed text.
				If _playback.ConnectionProvider Is Nothing Then Return "No COM port set"
				Dim connectedAddr = _playback.ConnectionProvider.GetAddressForComponent(_playback.Number)
				If connectedAddr Is Nothing Then Return "No COM port set"
				Return connectedAddr
			End Get
		End Property


		Public ReadOnly Property ConnectionStatus As ConnectionState
			Get
				Return _playback.ConnectionStatus
			End Get
		End Property

		''' <summary>
		''' Expresses the connection status of the playback at a given point in time as a String
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property ConnectionStatusString() As String
			Get
				Return _playback.ConnectionStatus.ToString()
			End Get
		End Property

		Public ReadOnly Property LaunchColorPickerCommand() As ICommand
			Get
				Return _LaunchColorPickerCommand
			End Get
		End Property

		Public ReadOnly Property RemovePlaybackFromShowCommand() As ICommand
			Get
				Return _RemovePlaybackFromShowCommand
			End Get
		End Property


		Public ReadOnly Property ActiveSequenceVMs() As ObservableCollection(Of SequenceVM)
			Get
				Return _activeSequenceVMs
			End Get
		End Property


		''' <summary>
		''' The Armed Playback Go Trigger is the trigger for the next press of the Go button.
		''' </summary>
		Public Property ArmedPlaybackGoTriggerVM() As PlaybackGoTriggerVM
			Set(ByVal value As PlaybackGoTriggerVM)
				' Compared by reference, so assigning the same VM again raises no notification.
				If Not (_armedPlaybackGoTriggerVM Is value) Then
					_armedPlaybackGoTriggerVM = value
					NotifyPropertyChanged("ArmedPlaybackGoTriggerVM")
				End If
			End Set
			Get
				Return _armedPlaybackGoTriggerVM
			End Get
		End Property

		Public ReadOnly Property ArmedPlaybackGoTriggerVisibility() As Visibility
			Get
				' Hidden rather than Collapsed, so the element keeps its layout space when
				' unarmed.
				If IsPlaybackArmed Then
					Return Visibility.Visible
				Else
					Return Visibility.Hidden
				End If
			End Get
		End Property

		''' <summary>
		''' Low-level access to the model stuff.  Necessary for binding to a GoTriggerSummaryControl.
		''' </summary>
		''' <remarks>Does that violate the MVVM type of thing?  I don't care right now.</remarks>
		Public ReadOnly Property BackingArmedGoTrigger As PlaybackGoTrigger
			Get
				Return _playback.ArmedPlaybackGoTrigger
			End Get
		End Property


		Public ReadOnly Property GoButtonBackgroundBrush() As SolidColorBrush
			Get
				If (IsPlaybackArmed) Then
					Return _goButtonBackgroundColor
				Else
					' When unarmed the button falls back to the application's shared brush
					' resource; FindResource throws if the key is missing.
					Return CType(Application.Current.FindResource("ButtonBackgroundBrush"), SolidColorBrush)
				End If
			End Get
		End Property

		Public ReadOnly Property GoButtonBorderBrush() As SolidColorBrush
			Get
				If (IsPlaybackArmed) Then
					Return _goButtonBorderColor
				Else
					Return CType(Application.Current.FindResource("ButtonBorderBrush"), SolidColorBrush)
				End If
			End Get
		End Property

		Public ReadOnly Property GoCmd() As ICommand
			Get
				Return _GoCmd
			End Get
		End Property

		Public ReadOnly Property GoButtonHoverBackgroundBrush() As SolidColorBrush
			Get
				If (IsPlaybackArmed) Then
					Return _goButtonHoverColor
				Else
					Return CType(Application.Current.FindResource("ButtonHoverBackgroundBrush"), SolidColorBrush)
				End If
			End Get
		End Property

		Public ReadOnly Property IsPlaybackArmed() As Boolean
			Get
				' Armed state is read from the model's trigger, not from
				' _armedPlaybackGoTriggerVM.
				Return Not (_playback.ArmedPlaybackGoTrigger Is Nothing)
			End Get
		End Property


		Public Property PlaybackColor() As SolidColorBrush
			Set(ByVal value As SolidColorBrush)
				' The model is written only when the brush text differs from its stored string,
				' and it is given value.Color's text.
				If Not value.ToString.Equals(_playback.Color) Then _playback.Color = value.Color.ToString
				If Not value.Equals(_color) Then
					_color = value
					_goButtonHoverColor = value
					_goButtonBorderColor = value
					Dim modifier = 0.4
					' PlaybackColor here already returns the new brush, since _color was set just
					' above. Each channel is cut by 40 percent, e.g. R=200 gives 200-80=120 and
					' R=255 gives 102.
					Dim r = (PlaybackColor.Color.R - (PlaybackColor.Color.R * modifier))
					Dim g = (PlaybackColor.Color.G - (PlaybackColor.Color.G * modifier))
					Dim b = (PlaybackColor.Color.B - (PlaybackColor.Color.B * modifier))
					' The channels are at most 0.6 of a byte, so CByte stays in range; it rounds
					' the fraction, and alpha is kept unchanged.
					_goButtonBackgroundColor = New SolidColorBrush(Color.FromArgb(PlaybackColor.Color.A, CByte(r), CByte(g), CByte(b)))
					' All brush properties are announced because each one depends on the new
					' color.
					NotifyPropertyChanged("PlaybackColor")
					NotifyPropertyChanged("GoButtonHoverBackgroundBrush")
					NotifyPropertyChanged("GoButtonBackgroundBrush")
					NotifyPropertyChanged("GoButtonBorderBrush")
				End If

			End Set
			Get
				Return _color
			End Get
		End Property


		Public ReadOnly Property PlaybackLabel() As String
			Get
				Return String.Format("Playback {0}", PlaybackNumber)
			End Get
		End Property

		Public Property PlaybackNumber() As Integer
			Set(ByVal value As Integer)
				' Writes only on a real change; the view learns of it through the model's "Number"
				' notification in HandlePlaybackPropertyChanged, not from this setter.
				If Not value.Equals(_playback.Number) Then
					_playback.Number = value
				End If
			End Set
			Get
				Return _playback.Number
			End Get
		End Property

		Public ReadOnly Property ShortPlaybackLabel() As String
			Get
				Return String.Format("P{0}", PlaybackNumber)
			End Get
		End Property


		Public Property Speed() As Integer
			Set(ByVal value As Integer)
				' Same pattern as PlaybackNumber: the model's "Speed" notification drives the
				' Speed and SpeedLabel updates.
				If Not value.Equals(_playback.Speed) Then
					_playback.Speed = value
				End If
			End Set
			Get
				Return _playback.Speed
			End Get
		End Property

		Public ReadOnly Property SpeedLabel() As String
			Get
				Return String.Format("{0}%", Speed)
			End Get
		End Property


		Public ReadOnly Property StopCmd() As ICommand
			Get
				Return _StopCmd
			End Get
		End Property

#End Region

		Public Sub GoButtonClicked()
			ActivityLog.LogInfo(Me, "Go button clicked.")
			' The button only forwards to the model; any change to the armed trigger or sequences
			' returns through the handlers below.
			_playback.Go()
		End Sub

		Public Sub StopButtonClicked()
			ActivityLog.LogTrace(Me, "Stop button clicked.")
			_playback.SoftStop()
		End Sub

#Region "Misc. Methods"

		Public Overrides Function ToString() As String
			Return String.Format("PlaybackControlVM {0}", PlaybackNumber)
		End Function

		''' <summary>
		''' Disposes the current trigger VM and then clears the property, which raises
		''' ArmedPlaybackGoTriggerVM once.
		''' </summary>
		Private Sub ClearArmedPlaybackGoTriggerVM()
			If Not ArmedPlaybackGoTriggerVM Is Nothing Then
				ArmedPlaybackGoTriggerVM.Dispose()
				ArmedPlaybackGoTriggerVM = Nothing
			End If
		End Sub

#End Region

#Region "Event Handlers"

		''' <summary>
		''' Translates model property names into the VM property names that depend on them; names
		''' not listed are ignored.
		''' </summary>
		Private Sub HandlePlaybackPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

			Select Case e.PropertyName

				Case "Number"
					NotifyPropertyChanged("PlaybackNumber")
					NotifyPropertyChanged("PlaybackLabel")
					NotifyPropertyChanged("ShortPlaybackLabel")

				Case "Color"
					' Goes through the PlaybackColor setter so the derived go button brushes are
					' recomputed too.
					PlaybackColor = New SolidColorBrush(CType(ColorConverter.ConvertFromString(_playback.Color), Color))

				Case "Speed"
					NotifyPropertyChanged("Speed")
					NotifyPropertyChanged("SpeedLabel")

				Case "ArmedPlaybackGoTrigger"
					If (_playback.ArmedPlaybackGoTrigger Is Nothing) Then
						ClearArmedPlaybackGoTriggerVM()
					Else
						' The new VM is put in place before the old one is disposed, so the
						' property never points at a disposed VM.
						Dim previousTriggerVM = ArmedPlaybackGoTriggerVM
						ArmedPlaybackGoTriggerVM = New PlaybackGoTriggerVM(_playback.ArmedPlaybackGoTrigger, Nothing, Nothing, Nothing, False)
						If Not previousTriggerVM Is Nothing Then previousTriggerVM.Dispose()
					End If
					' Every armed-dependent property is announced, since the go button brushes
					' switch between the playback color and the shared resources.
					NotifyPropertyChanged("BackingArmedGoTrigger")
					NotifyPropertyChanged("IsPlaybackArmed")
					NotifyPropertyChanged("ArmedPlaybackGoTriggerVisibility")
					NotifyPropertyChanged("GoButtonBackgroundBrush")
					NotifyPropertyChanged("GoButtonHoverBackgroundBrush")
					NotifyPropertyChanged("GoButtonBorderBrush")
					NotifyPropertyChanged("ArmedPlaybackGoTriggerVisibility")

				Case "ConnectionStatus"
					NotifyPropertyChanged("ConnectionStatusString")
					NotifyPropertyChanged("ConnectionStatus")

				' A new connection or provider can change the COM port text as well as the status.
				Case "Connection", "ConnectionProvider"
					NotifyPropertyChanged("ConsoleComPort")
					NotifyPropertyChanged("ConnectionStatusString")
					NotifyPropertyChanged("ConnectionStatus")
			End Select

		End Sub

		''' <summary>
		''' Handles adding and removing of sequences in the backing playback's sequences collection.
		''' When a cue is added as a sequence and played, it stays in the sequence collection until it is removed.
		''' </summary>
		Private Sub HandleRunningCuesCollectionChanged(ByVal sender As Object,
													   ByVal e As NotifyCollectionChangedEventArgs)

			' Only Add, Remove and Reset are acted on; any other action leaves ActiveSequenceVMs
			' as it is. Each change to the bound collection is done through GetADispatcher.Invoke.
			If e.Action = NotifyCollectionChangedAction.Add Then
				For Each item In e.NewItems
					'here we assume that all the sequences have a backing cue, bad idea?
					GetADispatcher.Invoke(Sub() Me._activeSequenceVMs.Add(New SequenceVM(CType(item, Sequence), Nothing, Nothing, False)))
				Next
			End If
			If e.Action = NotifyCollectionChangedAction.Remove Then
				For Each item In e.OldItems
					' Matched by reference to the backing sequence; a removed item with no
					' matching VM is skipped.
					Dim seq = _activeSequenceVMs.FirstOrDefault(Function(s) s.BackingSequence Is item)
					If Not seq Is Nothing Then
						GetADispatcher.Invoke(Sub()
												  _activeSequenceVMs.Remove(seq)
												  seq.Dispose()
											  End Sub)
					End If
				Next
			End If
			If e.Action = NotifyCollectionChangedAction.Reset Then
				GetADispatcher.Invoke(Sub()
										  ' Takes a snapshot first so each VM can still be
										  ' disposed after Clear has emptied the collection.
										  Dim oldSequenceVMs = _activeSequenceVMs.ToList()
										  _activeSequenceVMs.Clear()
										  For Each oldSequenceVM In oldSequenceVMs
											  oldSequenceVM.Dispose()
										  Next
									  End Sub)
			End If

		End Sub

		Private Sub HandleColorPickerVMPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			' ShouldUpdate works as a handshake: the picker sets it True, and this handler applies
			' ColorString and sets it back to False. That reset raises ShouldUpdate again, but
			' with False, so nothing is applied twice.
			If e.PropertyName = "ShouldUpdate" Then
				If _colorPickerVM.ShouldUpdate Then
					PlaybackColor = New SolidColorBrush(CType(ColorConverter.ConvertFromString(_colorPickerVM.ColorString), Color))
					_colorPickerVM.ShouldUpdate = False
				End If
			End If
		End Sub


#End Region

#Region "Initialization"

		Private Sub InitLoadedCueVM()
			If Not _playback.ArmedPlaybackGoTrigger Is Nothing Then
				' Passes True as the last argument, while the handler's rebuild at run time passes
				' False.
				ArmedPlaybackGoTriggerVM = New PlaybackGoTriggerVM(_playback.ArmedPlaybackGoTrigger, Nothing, Nothing, Nothing, True)
			End If
		End Sub


		Private Sub InitActiveSequenceVMs()
			' Each sequence already active in the model gets a VM with True as the last argument,
			' unlike run-time adds, which pass False.
			_activeSequenceVMs = New ObservableCollection(Of SequenceVM)
			For Each activeSequence In _playback.ActiveSequences
				GetADispatcher.Invoke(Sub() _activeSequenceVMs.Add(New SequenceVM(activeSequence, Nothing, Nothing, True)))
			Next
		End Sub

#End Region

#Region " IComparable "

		''' <summary>
		''' Two VMs are equal when they wrap equal playbacks, whatever their own state.
		''' </summary>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			If obj Is Nothing OrElse Not TypeOf obj Is PlaybackControlVM Then Return False

			Return CType(obj, PlaybackControlVM)._playback.Equals(_playback)
		End Function

		Public Overrides Function GetHashCode() As Integer
			' Uses the playback's hash so that it agrees with Equals.
			Return _playback.GetHashCode
		End Function

		Public Shared Operator =(ByVal left As PlaybackControlVM, ByVal right As PlaybackControlVM) As Boolean
			' Calls Equals on left, so the result follows the playback comparison above.
			Return left.Equals(right)

		End Operator

		Public Shared Operator <>(ByVal left As PlaybackControlVM, ByVal right As PlaybackControlVM) As Boolean
			Return Not left.Equals(right)
		End Operator

#End Region

	End Class
End Namespace
