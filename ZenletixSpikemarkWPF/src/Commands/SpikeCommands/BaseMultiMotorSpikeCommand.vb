' Base for spike commands that act on the current stagehand selection, with subclasses supplying
' Execute. CanExecute checks the authorization provider's run-only flag and whether the selection
' holds at least one motor or motor group. The constructor subscribes to property changes on both
' the selection manager and the authorization provider. Each relevant change raises
' CanExecuteChanged so that bound controls query CanExecute again.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkWPF.ViewModels.Stagehands

Namespace Commands.SpikeCommands
Public MustInherit Class BaseMultiMotorSpikeCommand
	Implements ICommand

	Public MustOverride Sub Execute(parameter As Object) Implements ICommand.Execute
	Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

	Protected ReadOnly _selectionManager As IStagehandSelectionManager
	Protected ReadOnly _authProvider As IAuthorizationProvider

	Sub New(authProvider As IAuthorizationProvider, selectionManager As IStagehandSelectionManager)
		_selectionManager = selectionManager
		_authProvider = authProvider

		AddHandler _selectionManager.PropertyChanged, AddressOf StagehandSelectionChanged
		' The provider must also implement INotifyPropertyChanged, or DirectCast throws here.
		AddHandler DirectCast(_authProvider, System.ComponentModel.INotifyPropertyChanged).PropertyChanged, AddressOf HandleAuthPropertyChanged
	End Sub

	Public Overridable Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
		If _authProvider.RunOnlyMode Then
			Return False
		End If

		If _selectionManager.SelectedStagehands.Count < 1 Then
			Return False
		ElseIf _selectionManager.SelectedStagehands.FirstOrDefault(Function(vm) TypeOf vm Is MotorVM) IsNot Nothing Then
			Return True
		ElseIf _selectionManager.SelectedStagehands.FirstOrDefault(Function(vm) TypeOf vm Is MotorGroupVM) IsNot Nothing Then
			Return True
		Else
			Return False
		End If
	End Function

	Protected Sub RaiseCanExecuteChanged()
		RaiseEvent CanExecuteChanged(Me, New EventArgs())
	End Sub

	Private Sub StagehandSelectionChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		RaiseCanExecuteChanged()
	End Sub

	Private Sub HandleAuthPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "IsNotRunOnlyMode" Then
			RaiseCanExecuteChanged()
		End If
	End Sub
End Class
End Namespace
