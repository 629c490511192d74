' Wraps a caller-supplied parameterless delegate as a secured command: it can always execute, and
' executing it runs the delegate under an authorization aspect that names the RunCue permission.
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace ViewModels
    Public Class LoadRestoreCueCommand
        Inherits Commands.SecuredCommand

        Private _loadRestoreCue As DoLoadRestoreCue

        Private _Name As String = "Load Restore Cue"

        Public Delegate Sub DoLoadRestoreCue()

        Public Sub New(ByVal method As DoLoadRestoreCue)
            MyBase.New()
            _loadRestoreCue = method
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ' The delegate is called without a null check, so a command built with Nothing fails
            ' only at this point.
            _loadRestoreCue()
        End Sub

    End Class
End Namespace
