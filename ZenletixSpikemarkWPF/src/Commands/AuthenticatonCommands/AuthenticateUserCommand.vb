' Sends the user name and password from a login form to the shared authentication provider. The
' command is enabled only while authentication is required and no user is logged in.
Imports Zenletix.SpikemarkCore.Auth

Namespace Commands.AuthenticatonCommands
Public Class AuthenticateUserCommand
    Inherits BaseCommand

    Public Sub New()

    End Sub

    Public Overrides Sub Execute(param As Object)
        ' Any other parameter type is silently ignored.
        If TypeOf param Is ViewModels.LoginVM.LoginInfo Then
            Dim info As ViewModels.LoginVM.LoginInfo = param
            SpikemarkCore.AuthProvider.Instance.Authenticate(info.Username, info.Password)
        End If
    End Sub

    Public Overrides Function CanExecute(parameter As Object) As Boolean
        Return SpikemarkCore.AuthProvider.Instance.AuthenticationRequired And Not SpikemarkCore.AuthProvider.Instance.IsLoggedIn
    End Function
End Class
End Namespace
