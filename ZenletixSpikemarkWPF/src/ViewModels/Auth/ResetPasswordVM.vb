' Collects a new password twice for one user, keeps ErrorText in step with whether the two entries
' match, and enables UpdatePasswordCommand only when both are non-empty and equal. Running the
' command passes the user name and the new password to AuthProvider, saves, and raises
' PasswordResetCompleted so the owner can react. The parameterless constructor targets the
' logged-in principal, and Reset clears the fields so the instance can be reused.
Imports System.Windows.Input
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkWPF.Commands

Namespace ViewModels.Auth

    Public Class ResetPasswordVM
        Inherits BaseViewModel

        'Events
        Public Event PasswordResetCompleted As EventHandler

        'Properties
        Public Property User As UserDataVM
        Public Property NewPassword As String
            Get
                Return _newPassword
            End Get
            Set(value As String)
                ' VB string equality treats Nothing and "" as equal, so assigning "" to an unset
                ' field returns early without a notification.
                If value = _newPassword Then Exit Property
                _newPassword = value
                NotifyPropertyChanged(NameOf(NewPassword))
                ' Runs after every accepted change to either field, so the error text and the
                ' command state track each keystroke.
                OnPasswordChanged()
            End Set
        End Property
        Private _newPassword As String

        Public Property ConfirmPassword As String
            Get
                Return _confirmPassword
            End Get
            Set(value As String)
                If value = _confirmPassword Then Exit Property
                _confirmPassword = value
                NotifyPropertyChanged(NameOf(ConfirmPassword))
                OnPasswordChanged()
            End Set
        End Property
        Private _confirmPassword As String

        Public Property ErrorText As String
            Get
                Return _errorText
            End Get
            Set(value As String)
                If value = _errorText Then Exit Property
                _errorText = value
                NotifyPropertyChanged(NameOf(ErrorText))
            End Set
        End Property
        Private _errorText As String

        'Commands
        Public Property UpdatePasswordCommand As ICommand

        'Constructor
        Public Sub New(user As UserDataVM)
            Me.User = user
            UpdatePasswordCommand = New RelayCommand(AddressOf UpdatePassword, AddressOf CanUpdatePassword, Nothing)
            ' Initialises the error text to "" before either password has been entered.
            ErrorText = ""
        End Sub

        Public Sub New()
            Me.New(New UserDataVM(AuthProvider.Instance.CurrentPrincipal.UserData))
        End Sub

        'Methods
        Private Sub UpdatePassword()
            ' Re-checks the rule because Execute can be called without consulting CanExecute; any
            ' failure, including empty fields, shows the mismatch message.
            If Not CanUpdatePassword() Then
                ErrorText = "Passwords do not match"
                Exit Sub
            End If

            AuthProvider.Instance.UpdatePassword(User.UserName, NewPassword)
            AuthProvider.Instance.Save()
            RaiseEvent PasswordResetCompleted(Me, EventArgs.Empty)
        End Sub

        Private Function CanUpdatePassword() As Boolean
            ' Example: "abc" and "abc" enables the command, "abc" and "abd" disables it, and ""
            ' and "" also disables it even though the two entries match.
            Return Not String.IsNullOrEmpty(NewPassword) _
               AndAlso Not String.IsNullOrEmpty(ConfirmPassword) _
               AndAlso NewPassword = ConfirmPassword
        End Function

        Public Sub Reset()
            NewPassword = ""
            ConfirmPassword = ""
            ErrorText = ""
        End Sub

        Public Sub OnPasswordChanged()
            ' Uses VB string comparison, so Nothing and "" count as equal: two blank fields show
            ' no error, while "abc" against Nothing shows the mismatch message.
            If NewPassword <> ConfirmPassword Then
                ErrorText = "Passwords do not match"
            Else
                ErrorText = ""
            End If

            Dim command = TryCast(UpdatePasswordCommand, RelayCommand)
            If command IsNot Nothing Then Call command.RaiseCanExecuteChanged()
        End Sub

    End Class

End Namespace
