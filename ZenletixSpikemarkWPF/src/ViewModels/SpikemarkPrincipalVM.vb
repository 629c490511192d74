Imports Zenletix.SpikemarkCore.Auth

Namespace ViewModels
    ''' <summary>
    ''' The signed-in user as the toolbar and the log-in popups show it: name, role and whether the
    ''' role holds every permission.
    ''' </summary>
    Public Class SpikemarkPrincipalVM
        Inherits BaseViewModel

        Private ReadOnly _principal As ISpikemarkPrincipal

        Public Sub New(principal As ISpikemarkPrincipal)
            _principal = principal
        End Sub

        Public ReadOnly Property Username As String
            Get
                Return _principal?.Identity?.Name
            End Get
        End Property

        Public ReadOnly Property RoleName As String
            Get
                If _principal Is Nothing Then Return Nothing
                Return _principal.Role.Name
            End Get
        End Property

        Public ReadOnly Property HasUniversalPermissions As Boolean
            Get
                If _principal Is Nothing Then Return False
                Return _principal.Role.HasUniversalPermissions
            End Get
        End Property
    End Class
End Namespace
