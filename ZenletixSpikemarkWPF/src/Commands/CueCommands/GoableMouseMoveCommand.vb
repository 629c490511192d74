' Exposes a mouse-move callback as a secured command: the parameter is cast to MouseEventArgs and
' handed to the delegate given at construction. CanExecute checks the Goable Editor permission
' through the auth provider. Because SecuredCommand re-raises CanExecuteChanged when the user
' changes, the command enables and disables as users log in and out.
Option Explicit On
Option Strict On

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects

Imports System.Windows
Imports System.Windows.Input

Namespace Commands.CueCommands
    Public Class GoableMouseMoveCommand
        Inherits SecuredCommand


#Region "Constructors"

        Public Sub New(ByVal handler As MouseEventHandler)
            MyBase.New()
            _handler = handler
        End Sub

#End Region


#Region "Events"

        Public Delegate Sub MouseEventHandler(e As MouseEventArgs)

#End Region


        Private _Name As String = "Mouse Move Goable"

        Private ReadOnly _handler As MouseEventHandler


#Region "Base Method"

        ''' <summary>
        ''' Gets the Name of this command.
        ''' </summary>
        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return AuthProvider.Instance.IsAuthorized("Goable Editor")
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(param As Object)

            ' The parameter must be a MouseEventArgs or Nothing; any other type makes CType throw
            ' InvalidCastException.
            _handler.Invoke(CType(param, MouseEventArgs))

        End Sub

#End Region

    End Class
End Namespace
