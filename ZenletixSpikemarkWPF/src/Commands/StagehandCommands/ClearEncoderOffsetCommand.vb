' Clears the encoder offset of one Position supplied at construction. The command is enabled only
' while that position uses an absolute encoder, and it re-checks this when IsAbsoluteEncoder
' changes.
Imports System.ComponentModel
Imports Zenletix.SpikeMarkCore
Imports Zenletix.SpikemarkCore.Auth.Aspects

Namespace Commands.StagehandCommands
    Public Class ClearEncoderOffsetCommand
        Inherits SecuredCommand

        Private _position As Position

        Private _Name As String = "Clear Encoder Offset"

        ''' <Sub>
        ''' Constructor for ClearEncoderOffsetCommand
        ''' </Sub>
        Public Sub New(pos As Position)
            _position = pos
            ' The handler is attached immediately, so pos must not be Nothing when the command is
            ' constructed.
            AddHandler _position.PropertyChanged, AddressOf HandlePositionPropertyChanged
        End Sub


        Private Sub HandlePositionPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "IsAbsoluteEncoder" Then
                RaiseCanExecuteChanged(Nothing, Nothing)
            End If
        End Sub

        Protected Overrides ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Protected Overrides Function SecureCanExecute(parameter As Object) As Boolean
            Return _position.IsAbsoluteEncoder
        End Function

        <AuthorizationAspect(PermissionName:="Clear Encoder Offset")>
        Protected Overrides Sub SecureExecute(parameter As Object)
            If _position IsNot Nothing Then
                ZENLETIX.Logging.ActivityLog.LogInfo("Clear Encoder Offset Command", "Execute")
                ' Invoke runs the clear on the dispatcher's thread and blocks the caller until
                ' ClearEncoderOffset returns.
                GetADispatcher().Invoke(
                    Sub()
                        _position.ClearEncoderOffset()
                    End Sub)
            End If
        End Sub
    End Class
End Namespace
