' Drives the login screen by wrapping the shared AuthProvider singleton. The authenticate command
' first checks whether the user is flagged for a forced password reset and opens a modal reset
' dialog instead of authenticating. Otherwise it authenticates with the Password property and sets
' or clears the error message. AuthProvider events keep LoggedInUser and IsLoggedIn current and
' re-evaluate whether the command is enabled.
Imports Zenletix.SpikemarkWPF.Commands
Imports Zenletix.SpikemarkCore
Imports System.Windows.Input

Namespace ViewModels
Public Class LoginVM
	Inherits BaseViewModel

	Public Structure LoginInfo
		Public Property Username As String
		Public Property Password As String
	End Structure

	Public Property LoggedInUser As SpikemarkPrincipalVM
		Get
			Return _loggedInUser
		End Get
		Set(ByVal value As SpikemarkPrincipalVM)
			If value IsNot _loggedInUser Then
				_loggedInUser = value
				NotifyPropertyChanged("LoggedInUser")
			End If
		End Set
	End Property


	Public Property IsLoggedIn As Boolean
		Get
			Return _isLoggedIn
		End Get
		Set(ByVal value As Boolean)
			If value <> _isLoggedIn Then
				_isLoggedIn = value
				NotifyPropertyChanged("IsLoggedIn")
			End If
		End Set
	End Property


	''' <summary>
	''' Unlike the other properties, this one raises no PropertyChanged.
	''' </summary>
	Public Property Password As String
		Get
			Return _Password
		End Get
		Set(ByVal value As String)
			_Password = value
		End Set
	End Property
	Private _loggedInUser As SpikemarkPrincipalVM
	Private _isLoggedIn As Boolean
	Private _Password As String

	Public Property ErrorMessage As String
		Get
			Return _errorMessage
		End Get
		Set(value As String)
			' In VB, Nothing and "" compare equal, so the constructor's assignment of "" leaves
			' the field Nothing and raises no notification.
			If value = _errorMessage Then Return
			_errorMessage = value
			NotifyPropertyChanged("ErrorMessage")
		End Set
	End Property
	Private _errorMessage As String

	Public Sub New()
		AuthProvider = AuthProvider.Instance
		AuthenticateUserCommand = New RelayCommand(Sub(prm As Object) AuthenticateUser(prm),
												   Function(prm As Object) CanAuthenticateUser(prm), Nothing)


		AuthProvider = AuthProvider.Instance
		AddHandler AuthProvider.PropertyChanged, AddressOf OnAuthProviderPropertyChanged
		AddHandler AuthProvider.UserChanged, AddressOf OnAuthProviderUserChanged

		LoggedInUser = New SpikemarkPrincipalVM(AuthProvider.CurrentPrincipal)
		IsLoggedIn = AuthProvider.IsLoggedIn
		ErrorMessage = ""
	End Sub

	Public Const IncorrectCredentialsMessage As String = "Incorrect username or password."

	''' <summary>
	''' The password comes from the Password property, not from the LoginInfo argument; only the
	''' username is read from it. When a reset is needed, Authenticate is not called at all.
	''' </summary>
	Private Sub AuthenticateUser(param As LoginInfo)


		If NeedsResetPassword(param.Username) Then
			ShowResetPasswordWindow(param.Username)
		Else
			If Not AuthProvider.Instance.Authenticate(param.Username, Password) Then
				ErrorMessage = IncorrectCredentialsMessage
			Else
				ErrorMessage = ""
			End If
		End If
	End Sub

	Public Property AuthProvider As AuthProvider
	Public Property AuthenticateUserCommand As ICommand

	''' <summary>
	''' The command is enabled only when authentication is required and nobody is logged in yet.
	''' </summary>
	Private Function CanAuthenticateUser(param As LoginInfo) As Boolean
		Return AuthProvider.AuthenticationRequired And Not AuthProvider.IsLoggedIn
	End Function

	Private Sub OnAuthProviderUserChanged(sender As Object, e As EventArgs)
		LoggedInUser = New SpikemarkPrincipalVM(AuthProvider.CurrentPrincipal)
		IsLoggedIn = AuthProvider.IsLoggedIn
	End Sub


	''' <summary>
	''' Any AuthProvider property change re-queries CanExecute, so the login command is enabled or
	''' disabled as the login state changes.
	''' </summary>
	Private Sub OnAuthProviderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		Dim cmd = TryCast(AuthenticateUserCommand, RelayCommand)
		If cmd IsNot Nothing Then
			cmd.RaiseCanExecuteChanged()
		End If
	End Sub

	''' <summary>
	''' Unknown users, for whom GetUser returns Nothing, are treated as not needing a reset, so they
	''' fall through to normal authentication and fail there.
	''' </summary>
	Public Function NeedsResetPassword(ByVal username As String)

		Dim forceResetPassword = AuthProvider.GetUser(username)
		If forceResetPassword = Nothing Then
			Return False
		Else
			Return forceResetPassword.ForceResetPassword
		End If
	End Function

	''' <summary>
	''' ShowDialog blocks until the dialog closes. A successful reset only clears Password, so the
	''' user still has to log in with the new password.
	''' </summary>
	Private Sub ShowResetPasswordWindow(ByVal username As String)
		Dim userData = AuthProvider.GetUser(username)
		Dim resetPasswordWindow As New ResetPasswordWindow(New ViewModels.Auth.UserDataVM(userData))
		resetPasswordWindow.ShowDialog()

		If resetPasswordWindow.PasswordResetSuccessful Then
			Password = String.Empty
		Else
			ErrorMessage = "Password reset failed. Please contact an admin for assistance."
		End If

	End Sub


End Class
End Namespace
