' Forwards a Go press to the playback control view model given at construction. CanExecute always
' returns True, so availability does not follow the current user. The RunCue permission is named
' by the attribute on SecureExecute, and SecuredCommand turns an UnauthorizedAccessException into
' a logged warning and a message box.
Option Explicit On
Option Strict On

Imports Zenletix.SpikemarkCore
Imports Zenletix.SpikemarkCore.Auth
Imports Zenletix.SpikemarkCore.Auth.Aspects
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Commands.CueCommands
    Public Class PlaybackGoCommand
        Inherits SecuredCommand


#Region "Constructors"

        Public Sub New(ByVal playbackControlVM As PlaybackControlVM)
            MyBase.New()
            _playbackControlVM = playbackControlVM
        End Sub

#End Region


        Private _Name As String = "Playback Go"

        Private ReadOnly _playbackControlVM As PlaybackControlVM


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

        <AuthorizationAspect(PermissionName:="RunCue")>
        Protected Overrides Sub SecureExecute(param As Object)
            ' All playback logic lives in the view model; this command only relays the press.
            _playbackControlVM.GoButtonClicked()
        End Sub

#End Region

    End Class
End Namespace
