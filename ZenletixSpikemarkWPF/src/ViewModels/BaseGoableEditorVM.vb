' Provides the shared base for editor view models that edit one backing Goable view model,
' supplying the save, cancel and delete contract that derived editors implement and the WPF
' commands that route window buttons and key presses to it. The playback color and label are read
' from the Goable's PlaybackGoTrigger executor, if it has one. A time-units display preference
' drives two complementary Visibility properties and is written to the current user's registry.
' State changes on the backing view model are relayed to an overridable hook.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Triggers
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels
Public MustInherit Class BaseGoableEditorVM
	Inherits BaseViewModel

	''' <summary>
	''' Subscribes to the backing view model's PropertyChanged so that State changes reach
	''' HandleGoableStateChanged; a Nothing argument skips the subscription.
	''' </summary>
	Public Sub New(goableVM As BaseGoableVM)
		MyBase.New(False)
		_BackingGoableVM = goableVM
		If Me.BackingGoableVM IsNot Nothing Then AddHandler Me.BackingGoableVM.PropertyChanged, AddressOf HandleGoableVMPropertyChanged
	End Sub

	''' <summary>
	''' Do whatever is necessary for the editor to save its changes, and then close the editor.
	''' </summary>
	''' <remarks>
	''' This is called when the user hits the ENTER key or the editor window's Save button.
	''' </remarks>
	Public MustOverride Sub SaveChanges()

	''' <summary>
	''' Do whatever is necessary for the editor to cancel its changes, and then close the editor.
	''' </summary>
	''' <remarks>
	''' This is called when the user hits the ESC key or the editor window's Cancel button.
	''' </remarks>
	Public MustOverride Sub CancelChanges()

	''' <summary>
	''' Delete the backing Goable.
	''' </summary>
	Public MustOverride Sub Delete()

	Public ReadOnly Property BackingGoableVM As BaseGoableVM
		Get
			Return _BackingGoableVM
		End Get
	End Property
	Private _BackingGoableVM As BaseGoableVM

	''' <summary>
	''' Returns Nothing when the Goable has no PlaybackGoTrigger executor. Otherwise the playback's
	''' Color string is parsed by BrushConverter, so any WPF color text such as a named color or hex
	''' value becomes a Brush.
	''' </summary>
	Public Overridable ReadOnly Property PlaybackColor As Brush
		Get
			Dim pbTrig = _BackingGoableVM.BackingGoable.GetExecutorOfType(Of PlaybackGoTrigger)(_BackingGoableVM.BackingGoable)
			If pbTrig Is Nothing Then
				Return Nothing
			Else
				Return CType((New BrushConverter).ConvertFromString(pbTrig.Playback.Color), Brush)
			End If
		End Get
	End Property

	''' <summary>
	''' Builds the label from the playback number, so playback 3 gives "P3". Returns Nothing when
	''' there is no PlaybackGoTrigger.
	''' </summary>
	Public Overridable ReadOnly Property PlaybackLabel As String
		Get
			Dim pbTrig = _BackingGoableVM.BackingGoable.GetExecutorOfType(Of PlaybackGoTrigger)(_BackingGoableVM.BackingGoable)
			If pbTrig Is Nothing Then
				Return Nothing
			Else
				Return $"P{pbTrig.Playback.Number}"
			End If
		End Get
	End Property

	''' <summary>
	''' Returns Nothing by default; derived editors override this to supply their own content.
	''' </summary>
	Public Overridable Function GetEditorControl() As ContentControl
		Return Nothing
	End Function

	Public Overridable ReadOnly Property CancelChangesCmd As ICommand = New CancelChangesCommand(Me)

	Public Overridable ReadOnly Property SaveChangesCmd As ICommand = New SaveChangesCommand(Me)


	Public Overridable ReadOnly Property SaveChangesOnReturnKeyPressCmd As ICommand =
		New SaveChangesOnReturnKeyPressCommand(Me)


	Public Overridable ReadOnly Property TextBoxGotFocusCmd As ICommand = New TextBoxGotFocusCommand()


	Public Overridable ReadOnly Property WindowTitle As String = "Editor"


	Protected _displayTimeUnits As Boolean = False

	''' <summary>
	''' Setting a new value notifies the two Visibility properties as well, because they are
	''' computed from the same field and would not refresh otherwise. It then persists the choice.
	''' Setting the same value does nothing, including no registry write.
	''' </summary>
	Public Overridable Property DisplayTimeUnits As Boolean
		Get
			Return _displayTimeUnits
		End Get
		Set
			If _displayTimeUnits <> Value Then
				_displayTimeUnits = Value
				NotifyPropertyChanged(NameOf(DisplayTimeUnits))
				NotifyPropertyChanged(NameOf(EngineeringUnitsVisible))
				NotifyPropertyChanged(NameOf(TimeUnitsVisible))
				SaveDisplayTimeUnits()
			End If
		End Set
	End Property

	Private Sub SaveDisplayTimeUnits()
		Try
			' The key is opened for writing, and created if missing. Any registry
			' error is swallowed, so the preference is simply not persisted.
			Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
			If (key Is Nothing) Then
				key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Zenletix.SpikemarkCore.Authorization.REGISTRY_PATH, True)
			End If
			key.SetValue(Zenletix.SpikemarkCore.Authorization.SHOULD_DISPLAY_TIME_UNITS, DisplayTimeUnits)
			key.Close()
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Always the opposite of TimeUnitsVisible, so exactly one of the two unit displays is shown.
	''' </summary>
	Public ReadOnly Property EngineeringUnitsVisible As Visibility
		Get
			If _displayTimeUnits = True Then
				Return Visibility.Collapsed
			Else
				Return Visibility.Visible
			End If
		End Get
	End Property

	Public ReadOnly Property TimeUnitsVisible As Visibility
		Get
			If _displayTimeUnits = True Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property

	Private Sub HandleGoableVMPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = NameOf(BaseGoableVM.State) Then HandleGoableStateChanged()
	End Sub


	''' <summary>
	''' Empty hook called whenever the backing view model reports a State change; override to react
	''' to it.
	''' </summary>
	Protected Overridable Sub HandleGoableStateChanged()

	End Sub
End Class

#Region "Helper Classes"

Friend Class CancelChangesCommand
	Inherits BaseCommand

	Sub New(vm As BaseGoableEditorVM)
		_vm = vm
	End Sub


	Private ReadOnly _vm As BaseGoableEditorVM


	''' <summary>
	''' Always enabled; simply forwards to the editor's CancelChanges.
	''' </summary>
	Public Overrides Function CanExecute(parameter As Object) As Boolean
		Return True
	End Function

	Public Overrides Sub Execute(parameter As Object)
		_vm.CancelChanges()
	End Sub
End Class

Friend Class SaveChangesCommand
	Inherits BaseCommand

	Sub New(vm As BaseGoableEditorVM)
		_vm = vm
	End Sub


	Private ReadOnly _vm As BaseGoableEditorVM

	Public Overrides Function CanExecute(parameter As Object) As Boolean
		Return True
	End Function

	Public Overrides Sub Execute(parameter As Object)
		_vm.SaveChanges()
	End Sub
End Class


Friend Class SaveChangesOnReturnKeyPressCommand
	Inherits BaseCommand

	Sub New(vm As BaseGoableEditorVM)
		_vm = vm
	End Sub


	Private ReadOnly _vm As BaseGoableEditorVM


	''' <summary>
	''' Enabled only when the parameter is KeyEventArgs raised from a TextBox, so key presses
	''' elsewhere are ignored.
	''' </summary>
	Public Overrides Function CanExecute(parameter As Object) As Boolean
		Dim eventArgs As KeyEventArgs = TryCast(parameter, KeyEventArgs)
		If eventArgs Is Nothing Then Return False
		If Not TypeOf eventArgs.Source Is TextBox Then Return False
		Return True
	End Function


	''' <summary>
	''' Saves only on the Return key.
	''' </summary>
	Public Overrides Sub Execute(parameter As Object)
		Dim eventArgs As KeyEventArgs = TryCast(parameter, KeyEventArgs)
		If eventArgs IsNot Nothing AndAlso (eventArgs.Key = System.Windows.Input.Key.Return OrElse eventArgs.Key = Key.Return) Then
			Dim sourceTextBox As TextBox = TryCast(eventArgs.Source, TextBox)
			If sourceTextBox IsNot Nothing Then
				' Explicitly update the source.
				BindingOperations.GetBindingExpression(sourceTextBox, TextBox.TextProperty)?.UpdateSource()
				_vm.SaveChanges()
			End If
		End If
	End Sub
End Class


Friend Class TextBoxGotFocusCommand
	Inherits BaseCommand


	Sub New()
	End Sub

	Public Overrides Function CanExecute(parameter As Object) As Boolean
		Return True
	End Function

	''' <summary>
	''' Selecting all text on focus lets typing replace the whole value; a non-TextBox parameter
	''' does nothing.
	''' </summary>
	Public Overrides Sub Execute(parameter As Object)
		Dim textBoxControl As TextBox = TryCast(parameter, TextBox)
		textBoxControl?.SelectAll()
	End Sub
End Class

#End Region

End Namespace
