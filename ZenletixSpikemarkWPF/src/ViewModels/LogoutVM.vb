' Exposes the current principal, a live logged-in flag read from the AuthProvider singleton, and a
' logout command. AuthProvider's IsLoggedIn notifications are relayed so bindings refresh.
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkCore
Imports System.Windows.Input

Namespace ViewModels
Public Class LogoutVM
	Inherits BaseViewModel

	Public Property CurrentUser As SpikemarkPrincipalVM
		Get
			Return _currentUser
		End Get
		Set(ByVal value As SpikemarkPrincipalVM)
			If _currentUser IsNot value Then
				_currentUser = value
				NotifyPropertyChanged("CurrentUser")
			End If
		End Set
	End Property


	Public ReadOnly Property IsLoggedIn As Boolean
		Get
			Return AuthProvider.Instance.IsLoggedIn
		End Get
	End Property
	Private _currentUser As SpikemarkPrincipalVM

	Public Sub New()
		LogoutCommand = New RelayCommand(Sub(prm As Object) Logout(), Nothing, Nothing)
		_currentUser = New SpikemarkPrincipalVM(AuthProvider.Instance.CurrentPrincipal)
		AddHandler AuthProvider.Instance.PropertyChanged, AddressOf OnAuthProviderPropertyChanged
	End Sub

	Public Property LogoutCommand As ICommand


	''' <summary>
	''' Playback is soft-stopped before logging out, so nothing is left playing under a logged-out
	''' session.
	''' </summary>
	Private Sub Logout()
		Show.Instance.PlaybackManager.SoftStop()
		AuthProvider.Instance.LogOut()
	End Sub


	''' <summary>
	''' Only the "IsLoggedIn" change is relayed; the getter reads AuthProvider directly, so it keeps
	''' no copy.
	''' </summary>
	Private Sub OnAuthProviderPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "IsLoggedIn" Then
			NotifyPropertyChanged("IsLoggedIn")
		End If
	End Sub


End Class
End Namespace
