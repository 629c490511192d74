' Copies the command parameter to the shared clipboard, replacing what it held before. It is
' always enabled, and the Goable Editor permission is named only by the attribute on
' SecureExecute.
Option Explicit On
Option Strict On

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects
Namespace Commands.CueCommands
    Public Class CopyGoableCommand
        Inherits SecuredCommand

        Private _Name As String = "Copy Goable"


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
            Return True
        End Function

        <AuthorizationAspect(PermissionName:="Goable Editor")>
        Protected Overrides Sub SecureExecute(parameter As Object)

            ' Clearing first means the clipboard afterwards holds just this parameter.
            SpikemarkClipboard.Instance.Clear()
            SpikemarkClipboard.Instance.Copy(parameter)

        End Sub

#End Region

    End Class
End Namespace
