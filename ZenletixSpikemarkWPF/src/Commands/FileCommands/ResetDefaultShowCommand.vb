' Resets the options view model's DefaultShow by assigning it an empty string, under the "Default
' Show" permission attribute. Its own check always allows the command.
Option Explicit On
Option Strict On
Option Compare Binary
Imports System

Imports Zenletix.SpikemarkWPF.ViewModels
Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.FileCommands

    Public Class ResetDefaultShowCommand
        Inherits SecuredCommand

        Dim _vm As SpikemarkOptionsViewModel
        Dim _Name As String = "Reset Default Show"
        Public Sub New(ByVal vm As SpikemarkOptionsViewModel)
            MyBase.New()
            _vm = vm
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(ByVal parameter As Object) As Boolean
            Return _CanExecute(parameter)
        End Function

        <AuthorizationAspect(PermissionName:="Default Show")>
        Protected Overrides Sub SecureExecute(ByVal parameter As Object)
            ' _vm is not checked for Nothing here or in the constructor, so a view model must be
            ' supplied.
            _vm.DefaultShow = ""
        End Sub


        Private Function _CanExecute(
         ByVal parameter As Object
        ) As Boolean

            ' The parameter is ignored and the result is constant.
            Return True
        End Function


    End Class

End Namespace
